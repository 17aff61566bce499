<%@ Page Language="C#" Inherits="Login" AutoEventWireup="false" %>
<html>
<head><title>登录</title></head>
<body>
<form id="Form1" runat="server">
<h2><asp:Label ID="company" runat="server" /></h2>
<table>
<tr><td>用户名：</td><td><asp:DropDownList ID="dplName" runat="server" /><asp:TextBox ID="tbName" runat="server" /></td></tr>
<tr><td>密&nbsp;&nbsp;码：</td><td><asp:TextBox ID="tbPass" runat="server" TextMode="Password" /></td></tr>
<tr><td></td><td><asp:ImageButton ID="btnSubmit" runat="server" ImageUrl="images/login_out.jpg" AlternateText="登录" /></td></tr>
</table>
<asp:Panel ID="Panel1" runat="server">
<asp:ImageButton ID="ImageButton1" runat="server" ImageUrl="images/info.gif" OnClientClick="location='download.aspx';return false;" />
<asp:HyperLink ID="theLink" runat="server" NavigateUrl="download.aspx" Text="下载桌面快捷方式" />
</asp:Panel>
</form>
</body>
</html>
