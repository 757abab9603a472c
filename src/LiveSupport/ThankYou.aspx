<%@ Page Language="C#" AutoEventWireup="false" Inherits="LiveSupport.ThankYou" %>
<%@ Register Src="ctlPoweredby.ascx" TagName="Poweredby" TagPrefix="ls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Live Support - Thank you</title>
</head>
<body>
    <h1>Thank you</h1>
    <p>No operator is online now. Your question has been sent, and we will answer you by email.</p>
    <ls:Poweredby ID="OMPoweredby" runat="server" />
</body>
</html>
