<%@ Page Language="C#" Inherits="rereg" AutoEventWireup="false" %>
<html>
<head><title>软件注册</title></head>
<body>
<form id="Form1" runat="server">
<p id="prompt" runat="server">用户数已超过未注册版本的限制，请输入软件注册码：</p>
<asp:TextBox ID="tbRegcode" runat="server" Columns="40" />
<asp:Button ID="btnReg" runat="server" Text="注册" />
</form>
</body>
</html>
