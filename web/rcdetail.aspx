<%@ Page Language="C#" Inherits="rcDetail" AutoEventWireup="false" %>
<html>
<head>
<title>日程详情</title>
</head>
<body>
<form id="Form1" runat="server">
<h3><asp:Label id="lblSubj" runat="server"></asp:Label></h3>
<table>
<tr><td>时间</td><td><asp:Label id="lblStart" runat="server"></asp:Label></td>
    <asp:PlaceHolder id="phtd" runat="server"></asp:PlaceHolder></tr>
<tr><td>状态</td><td colspan="3"><asp:Label id="lblState" runat="server"></asp:Label></td></tr>
<tr><td id="taskCont" runat="server" colspan="4"></td></tr>
</table>
<div id="divFooter" runat="server">
    <asp:Button id="btnChgState" runat="server"></asp:Button>
    <asp:Button id="btnEdit" runat="server" Text="编辑"></asp:Button>
    <asp:Button id="btnDel" runat="server" Text="删除"></asp:Button>
</div>
</form>
</body>
</html>
