<%@ Page Language="C#" AutoEventWireup="false" Inherits="LiveSupport.Captcha" %>
<form id="JpegImage" runat="server"></form>
