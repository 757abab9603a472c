<%@ Control Language="C#" AutoEventWireup="false" Inherits="LiveSupport.ctlHeader" %>
<h1 class="header"><asp:Literal ID="litHeader" runat="server" /></h1>
