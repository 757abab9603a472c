<%@ Page Language="C#" AutoEventWireup="false" Inherits="LiveSupport.Chat" %>
<%@ Register Src="ctlHeader.ascx" TagName="Header" TagPrefix="ls" %>
<%@ Register Src="ctlPoweredby.ascx" TagName="Poweredby" TagPrefix="ls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Live Support - Chat</title>
    <script src="Scripts/jquery.min.js" type="text/javascript"></script>
    <script src="Scripts/livesupport.chat.js" type="text/javascript"></script>
</head>
<body>
    <ls:Header ID="OMHeader" runat="server" />
    <input type="hidden" id="Question" runat="server" />
    <div id="transcript" style="white-space:pre-line"></div>
    <div id="chat" style="display:none">
        <form id="sendForm">
            <input type="text" id="message" size="50" autocomplete="off" />
            <input type="submit" value="Send" />
            <input type="button" id="buzz" value="Buzz" />
            <input type="button" id="end" value="End" />
        </form>
    </div>
    <ls:Poweredby ID="OMPoweredby" runat="server" />
    <asp:Literal ID="litScript" runat="server" />
</body>
</html>
