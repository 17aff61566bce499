<%@ Page Language="C#" Inherits="contactDetail" AutoEventWireup="false" %>
<html>
<head>
<title><%= ViewState["title"] %></title>
</head>
<body>
<form id="Form1" runat="server">
<table border="1" cellspacing="0" cellpadding="3">
<tr><td>名称</td><td><asp:Label id="lblName" runat="server"></asp:Label></td>
    <td rowspan="5" id="pict" runat="server"><asp:Image id="imgPict" runat="server"></asp:Image></td></tr>
<tr><td>职务</td><td><asp:Label id="lblPost" runat="server"></asp:Label></td></tr>
<tr><td>单位</td><td><asp:Label id="lblOrg" runat="server"></asp:Label></td></tr>
<tr><td>地址</td><td><asp:Label id="lblAddress" runat="server"></asp:Label></td></tr>
<tr><td>邮编</td><td><asp:Label id="lblZip" runat="server"></asp:Label></td></tr>
<tr><td>电话</td><td><asp:Label id="lblTel" runat="server"></asp:Label></td>
    <td>生日：<asp:Label id="lblBirthday" runat="server"></asp:Label></td></tr>
<tr><td>传真</td><td><asp:Label id="lblFax" runat="server"></asp:Label></td>
    <td>MSN：<asp:Label id="lblMsn" runat="server"></asp:Label></td></tr>
<tr><td>网址</td><td><asp:Label id="lblWeb" runat="server"></asp:Label></td>
    <td>分类：<asp:Label id="lblClass" runat="server"></asp:Label></td></tr>
<tr><td>E-Mail</td><td><asp:Label id="lblEmail" runat="server"></asp:Label></td>
    <td>QQ：<asp:Label id="lblQQ" runat="server"></asp:Label></td></tr>
<tr><td>备注</td><td colspan="2" id="content" runat="server"></td></tr>
</table>
</form>
</body>
</html>
