<%@ Page Language="C#" AutoEventWireup="false" Inherits="LiveSupport.Setting_" %>
<%@ Register Src="ctlHeader.ascx" TagName="Header" TagPrefix="ls" %>
<%@ Register Src="ctlPoweredby.ascx" TagName="Poweredby" TagPrefix="ls" %>
<%@ Register Src="ctlOM.ascx" TagName="OM" TagPrefix="ls" %>
<!DOCTYPE html>
<html>
<head>
    <title>Live Support - Settings</title>
    <script src="Scripts/jquery.min.js" type="text/javascript"></script>
    <script src="Scripts/setting.js" type="text/javascript"></script>
</head>
<body>
    <ls:Header ID="OMHeader" runat="server" />
    <p><a href="Logout.aspx">Sign out</a></p>

    <h2>Settings</h2>
    <form id="settingForm">
        <p><label for="LiveUserGroupKey">Live user group</label> <select id="LiveUserGroupKey" name="LiveUserGroupKey"></select></p>
        <p><label for="AuthenticationUserName">Authentication user name</label> <input type="text" id="AuthenticationUserName" name="AuthenticationUserName" /></p>
        <p><label for="AuthenticationPassword">Authentication password</label> <input type="password" id="AuthenticationPassword" name="AuthenticationPassword" /></p>
        <p class="error" id="settingError" style="color:red;white-space:pre-line"></p>
        <input type="submit" value="Save settings" />
    </form>

    <h2>Departments</h2>
    <table id="departmentList">
        <thead><tr><th>Department</th><th>Operators</th><th></th></tr></thead>
        <tbody></tbody>
    </table>
    <form id="departmentForm">
        <input type="hidden" id="id" name="id" value="0" />
        <p><label for="DepartmentName">Department name</label> <input type="text" id="DepartmentName" name="DepartmentName" /></p>
        <p><label for="searchablems2side__dx">Operators</label><br /><select id="searchablems2side__dx" name="searchablems2side__dx" multiple="multiple" size="8"></select></p>
        <p class="error" id="departmentError" style="color:red;white-space:pre-line"></p>
        <input type="submit" value="Save department" /> <input type="reset" value="New department" />
    </form>

    <h2>Embed on your site</h2>
    <p>Copy this snippet into the pages that show the live support badge:</p>
    <textarea id="SupportScript" runat="server" cols="100" rows="7" readonly="readonly"></textarea>

    <ls:Poweredby ID="OMPoweredby" runat="server" />
    <ls:OM ID="ctlOMLabel" runat="server" />
</body>
</html>
