<%@ Page Language="C#" Inherits="taskDetail" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="talk" Src="talk.ascx" %>
<html>
<head>
<title>任务详情</title>
</head>
<body>
<form id="Form1" runat="server">
<h3><asp:Label id="lblSubj" runat="server"></asp:Label></h3>
<table>
<tr><td>编号：</td><td><asp:Label id="lblNum" runat="server"></asp:Label></td>
    <td>重要程度：</td><td><asp:Label id="lblLev" runat="server"></asp:Label></td></tr>
<tr><td>发布人：</td><td><asp:Label id="lblMaker" runat="server"></asp:Label></td>
    <td>发布时间：</td><td><asp:Label id="lblMakeTime" runat="server"></asp:Label></td></tr>
<tr><td>开始时间：</td><td><asp:Label id="lblStart" runat="server"></asp:Label></td>
    <td>计划完成：</td><td><asp:Label id="lblEnd" runat="server"></asp:Label></td></tr>
<tr><td>我的状态：</td><td colspan="3"><asp:Label id="lblState" runat="server"></asp:Label></td></tr>
<tr><td id="tdCont" runat="server" colspan="4"></td></tr>
</table>
<div id="others" runat="server">其他执行人：<ul id="ulOthers" runat="server"></ul></div>
<div id="divFooter" runat="server"><asp:Button id="btnChgState" runat="server"></asp:Button></div>
<div>
    <asp:Button id="btnForward" runat="server" Text="转发"></asp:Button>
    <input id="btnAdm" type="button" runat="server" value="管理任务" />
</div>
<uc:talk id="Talk1" runat="server"></uc:talk>
</form>
</body>
</html>
