<%@ Page Language="C#" AutoEventWireup="false" Inherits="LiveSupport.Admin" %>
<%@ Register Src="ctlHeader.ascx" TagName="Header" TagPrefix="ls" %>
<%@ Register Src="ctlPoweredby.ascx" TagName="Poweredby" TagPrefix="ls" %>
<%@ Register Src="ctlOM.ascx" TagName="OM" TagPrefix="ls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Live Support - Sign in</title>
</head>
<body>
    <ls:Header ID="OMHeader" runat="server" />
    <form id="frm" runat="server">
        <p>
            <label for="Username">User name</label>
            <asp:TextBox ID="Username" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="Username" ErrorMessage="User name is required" />
        </p>
        <p>
            <label for="Password">Password</label>
            <asp:TextBox ID="Password" runat="server" TextMode="Password" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="Password" ErrorMessage="Password is required" />
        </p>
        <p><asp:Label ID="lblError" runat="server" ForeColor="Red" /></p>
        <asp:Button ID="Submit" runat="server" Text="Sign in" />
        <input type="hidden" id="SessionKey" runat="server" />
    </form>
    <ls:Poweredby ID="OMPoweredby" runat="server" />
    <ls:OM ID="ctlOMLabel" runat="server" />
</body>
</html>
