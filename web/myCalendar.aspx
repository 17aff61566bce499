<%@ Page Language="C#" Inherits="myCalendar" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<%@ Register TagPrefix="dg" Namespace="System.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head>
<title>我的日程</title>
<script type="text/javascript">
function mon(r) { r.style.backgroundColor = '#eef3ff'; }
function mout(r) { r.style.backgroundColor = ''; }
function chkEnterKey() {
    var e = window.event;
    if (e && e.keyCode == 13) { document.getElementById('ibFind').click(); return false; }
    return true;
}
function preFilter() {
    document.getElementById('dateFilter').style.display = document.getElementById('cbFilter').checked ? '' : 'none';
}
function dg_reload() { document.getElementById('btnReloadDG').click(); }
</script>
</head>
<body onload="preFilter();">
<form id="Form1" runat="server">
<iewc:TabStrip id="mytab" runat="server" AutoPostBack="True">
    <iewc:Tab Text="待办事项"></iewc:Tab>
    <iewc:Tab Text="已完成"></iewc:Tab>
</iewc:TabStrip>
<div>
    <input type="button" value="新建日程" onclick="parent.detail('makecalendar.aspx');" />
    <asp:Button id="btnVOT" runat="server" Text="查看他人日程"></asp:Button>
    <asp:DropDownList id="dplFileds" runat="server">
        <asp:ListItem Value="subject">主题</asp:ListItem>
        <asp:ListItem Value="content">内容</asp:ListItem>
        <asp:ListItem Value="class">类型</asp:ListItem>
    </asp:DropDownList>
    <asp:TextBox id="tbKeyWord" runat="server" Width="120px"></asp:TextBox>
    <asp:ImageButton id="ibFind" runat="server" ImageUrl="images/find.gif" ImageAlign="AbsMiddle"></asp:ImageButton>
    <asp:ImageButton id="ibRestore" runat="server" ImageUrl="images/restore.gif" ImageAlign="AbsMiddle"></asp:ImageButton>
    <asp:CheckBox id="cbFilter" runat="server" Text="按日期"></asp:CheckBox>
    <span id="dateFilter">
        <asp:TextBox id="tbStart" runat="server" Width="80px"></asp:TextBox> 至
        <asp:TextBox id="tbEnd" runat="server" Width="80px"></asp:TextBox>
        <input id="btnFilter" type="button" runat="server" value="筛选" />
    </span>
    <input id="btnReloadDG" type="button" runat="server" style="display:none" />
</div>
<asp:Label id="lblMsg" runat="server"></asp:Label>
<asp:DataGrid id="dgMyCalendar" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" Width="100%">
    <PagerStyle Mode="NumericPages" />
    <Columns>
        <asp:BoundColumn DataField="ID" Visible="False"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="序号">
            <ItemTemplate><%# serial() %></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="主题">
            <ItemTemplate><a href="rcdetail.aspx?id=<%# Eval("ID") %>" onclick="parent.detail(this.href);return false;"><%# Eval("subject") %></a></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="startTime" HeaderText="时间" DataFormatString="{0:yyyy-MM-dd HH:mm}"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="状态">
            <ItemTemplate><dg:DataGridLinkButton runat="server" CommandName="chgMark"></dg:DataGridLinkButton></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="编辑">
            <ItemTemplate><%# makeEditLink((System.Data.DataRowView)Container.DataItem) %></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="删除">
            <ItemTemplate><dg:DataGridLinkButton runat="server" CommandName="Delete" Text="<img src='images/delete.gif' border='0' alt='删除' />"></dg:DataGridLinkButton></ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
</form>
</body>
</html>
