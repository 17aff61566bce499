<%@ Page Language="C#" Inherits="personal" AutoEventWireup="false" %>
<html>
<head><title>个人信息</title></head>
<body>
<form id="Form1" runat="server">
<table>
<tr><td>姓名：</td><td><asp:Literal ID="lName" runat="server" /></td></tr>
<tr><td>所在部门：</td><td><asp:Literal ID="lUnit" runat="server" /></td></tr>
<tr><td>权限级别：</td><td><asp:Literal ID="lLevel" runat="server" /></td></tr>
<tr><td>上传附件：</td><td><asp:Literal ID="lUpload" runat="server" /></td></tr>
<tr><td>系统管理：</td><td><asp:Literal ID="lSysAdmin" runat="server" /></td></tr>
<tr><td>发送短信：</td><td><asp:Literal ID="lSms" runat="server" /></td></tr>
<tr><td>手机号码：</td><td><asp:TextBox ID="tbPhone" runat="server" /></td></tr>
<tr><td>电子邮箱：</td><td><asp:TextBox ID="tbMail" runat="server" /></td></tr>
<tr><td></td><td><asp:Button ID="btnSave" runat="server" Text="保存" /> <a href="PwdReset.aspx">修改密码</a></td></tr>
</table>
</form>
</body>
</html>
