<%@ Page Language="C#" AutoEventWireup="false" Inherits="LiveSupport.Service" %>
