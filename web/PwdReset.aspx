<%@ Page Language="C#" Inherits="PwdReset" AutoEventWireup="false" %>
<html>
<head><title>修改密码</title></head>
<body>
<form id="Form1" runat="server">
<asp:ValidationSummary ID="ValSum" runat="server" ShowSummary="false" ShowMessageBox="true" />
<table>
<tr><td>原密码：</td><td><asp:TextBox ID="tbOldpass" runat="server" TextMode="Password" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="tbOldpass" ErrorMessage="请输入原密码！" Text="*" /></td></tr>
<tr><td>新密码：</td><td><asp:TextBox ID="tbNewpass" runat="server" TextMode="Password" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="tbNewpass" ErrorMessage="请输入新密码！" Text="*" />
<asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="tbNewpass" ValidationExpression="[\s\S]{4,16}" ErrorMessage="新密码长度须为4～16位！" Text="*" />
<asp:RegularExpressionValidator ID="RegularExpressionValidator2" runat="server" ControlToValidate="tbNewpass" ValidationExpression="\S*" ErrorMessage="新密码不能含空格！" Text="*" /></td></tr>
<tr><td>确认新密码：</td><td><asp:TextBox ID="tbRetype" runat="server" TextMode="Password" />
<asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="tbRetype" ErrorMessage="请再次输入新密码！" Text="*" />
<asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="tbRetype" ControlToCompare="tbNewpass" ErrorMessage="两次输入的新密码不一致！" Text="*" /></td></tr>
<tr><td></td><td><asp:Button ID="btnSubmit" runat="server" Text="修改密码" /></td></tr>
</table>
</form>
</body>
</html>
