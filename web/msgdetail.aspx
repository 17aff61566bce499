<%@ Page Language="C#" Inherits="msgdetail" AutoEventWireup="false" %>
<html>
<head>
<title>消息</title>
</head>
<body>
<form id="Form1" runat="server">
<table width="100%">
    <tr><td width="60">主题：</td><td><asp:Label id="lblSubj" runat="server" Font-Bold="True"></asp:Label> （编号：<asp:Label id="lblNum" runat="server"></asp:Label>）</td></tr>
    <tr><td>发送人：</td><td><asp:Label id="lblFrom" runat="server"></asp:Label></td></tr>
    <tr><td>时间：</td><td><asp:Label id="lblSendTime" runat="server"></asp:Label></td></tr>
    <tr id="FilesTr" runat="server"><td>附件：</td><td id="FilesTd" runat="server"></td></tr>
    <tr><td colspan="2" id="conTd" runat="server"></td></tr>
</table>
<div>
    <asp:Button id="btnReply" runat="server" Text="回复"></asp:Button>
    <asp:Button id="btnSmsReply" runat="server" Text="短信回复"></asp:Button>
    <asp:Button id="btnMail" runat="server" Text="邮件回复"></asp:Button>
    <asp:Button id="btnFw" runat="server" Text="转发"></asp:Button>
    <asp:Button id="btnDelSms" runat="server" Text="删除"></asp:Button>
</div>
</form>
</body>
</html>
