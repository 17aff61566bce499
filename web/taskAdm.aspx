<%@ Page Language="C#" Inherits="taskAdm" AutoEventWireup="false" %>
<%@ Register TagPrefix="uc" TagName="talk" Src="talk.ascx" %>
<html>
<head>
<title>任务管理</title>
</head>
<body>
<form id="Form1" runat="server">
<h3><asp:Label id="lblSubj" runat="server"></asp:Label></h3>
<table>
<tr><td>编号：</td><td><asp:Label id="lblNum" runat="server"></asp:Label></td>
    <td>重要程度：</td><td><asp:Label id="lblLev" runat="server"></asp:Label></td></tr>
<tr><td>开始时间：</td><td><asp:Label id="lblStart" runat="server"></asp:Label></td>
    <td>计划完成：</td><td><asp:Label id="lblEnd" runat="server"></asp:Label></td></tr>
<tr><td>发布时间：</td><td colspan="3"><asp:Label id="lblMakeTime" runat="server"></asp:Label></td></tr>
<tr><td id="taskCont" runat="server" colspan="4"></td></tr>
</table>
<table id="tabDetail" runat="server">
<tr><td>执行人</td><td>状态</td><td>操作</td></tr>
</table>
<div>
    <asp:LinkButton id="lbEditLink" runat="server" Text="编辑任务"></asp:LinkButton>
    <asp:LinkButton id="lbDel" runat="server" Text="删除任务"></asp:LinkButton>
</div>
<uc:talk id="Talk1" runat="server"></uc:talk>
</form>
</body>
</html>
