<%@ Page Language="C#" AutoEventWireup="false" Inherits="LiveSupport._Default" %>
<%@ Register Src="ctlHeader.ascx" TagName="Header" TagPrefix="ls" %>
<%@ Register Src="ctlPoweredby.ascx" TagName="Poweredby" TagPrefix="ls" %>
<%@ Register Src="ctlOM.ascx" TagName="OM" TagPrefix="ls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Live Support</title>
    <script src="Scripts/jquery.min.js" type="text/javascript"></script>
    <script src="Scripts/livesupport.chat.js" type="text/javascript"></script>
    <script type="text/javascript">
        // marks a department online when one of its operators is
        function init() {
            _LSCHAT.onlineUsers($('#SessionKey').val(), function (keys) {
                $.each(_LSCHAT.supportUsers, function (i, s) {
                    if ($.inArray(s.UserKey, keys) >= 0) {
                        var option = $('#ddlDepartment option[value="' + s.DepartmentID + '"]');
                        option.text(option.text().replace(' (Offline)', ' (Online)'));
                    }
                });
            });
        }
    </script>
</head>
<body>
    <ls:Header ID="OMHeader" runat="server" />
    <p><asp:Label ID="lblError" runat="server" ForeColor="Red" /></p>
    <form id="frm" runat="server">
        <p>
            <label for="Name">Name</label>
            <asp:TextBox ID="Name" runat="server" MaxLength="100" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="Name" ErrorMessage="Name is required" />
        </p>
        <p>
            <label for="Email">Email</label>
            <asp:TextBox ID="Email" runat="server" MaxLength="100" />
            <asp:RegularExpressionValidator ID="revtxtEmail" runat="server" ControlToValidate="Email" ErrorMessage="Email is not valid"
                ValidationExpression="\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="Email" ErrorMessage="Email is required" />
        </p>
        <p>
            <label for="Phone">Phone</label>
            <asp:TextBox ID="Phone" runat="server" MaxLength="50" />
        </p>
        <p>
            <label for="ddlDepartment">Department</label>
            <asp:DropDownList ID="ddlDepartment" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator5" runat="server" ControlToValidate="ddlDepartment" InitialValue="0" ErrorMessage="Department is required" />
        </p>
        <p>
            <label for="Question">Question</label>
            <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="Question" ErrorMessage="Question is required" /><br />
            <asp:TextBox ID="Question" runat="server" TextMode="MultiLine" Rows="5" Columns="50" />
        </p>
        <p>
            <img src="Captcha.aspx" alt="Code" /><br />
            <label for="txtCaptchaCode">Type the code shown</label>
            <asp:TextBox ID="txtCaptchaCode" runat="server" MaxLength="6" autocomplete="off" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="txtCaptchaCode" ErrorMessage="Code is required" />
            <asp:CustomValidator ID="CustomValidator1" runat="server" ControlToValidate="txtCaptchaCode" OnServerValidate="CheckCaptcha" ErrorMessage="The code does not match" />
        </p>
        <asp:Button ID="Submit" runat="server" Text="Start chat" />
        <input type="hidden" id="SessionKey" runat="server" />
    </form>
    <ls:Poweredby ID="OMPoweredby" runat="server" />
    <ls:OM ID="ctlOMLabel" runat="server" />
    <asp:Literal ID="litScript" runat="server" />
</body>
</html>
