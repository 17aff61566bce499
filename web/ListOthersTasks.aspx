<%@ Page Language="C#" Inherits="ListOthersTasks" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head>
<title>他人任务</title>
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
</script>
</head>
<body onload="preFilter();">
<h3><%= ViewState["title"] %></h3>
<form id="Form1" runat="server">
<iewc:TabStrip id="mytab" runat="server" AutoPostBack="True">
    <iewc:Tab Text="进行中"></iewc:Tab>
    <iewc:Tab Text="已超期"></iewc:Tab>
    <iewc:Tab Text="未开始"></iewc:Tab>
    <iewc:Tab Text="已完成"></iewc:Tab>
    <iewc:Tab Text="全部任务"></iewc:Tab>
</iewc:TabStrip>
<div>
    <asp:DropDownList id="dplFileds" runat="server">
        <asp:ListItem Value="subject">主题</asp:ListItem>
        <asp:ListItem Value="taskCont">内容</asp:ListItem>
        <asp:ListItem Value="MakerID">发布人</asp:ListItem>
        <asp:ListItem Value="class">分类</asp:ListItem>
        <asp:ListItem Value="importLev">重要程度</asp:ListItem>
    </asp:DropDownList>
    <asp:TextBox id="tbKeyWord" runat="server" Width="120px"></asp:TextBox>
    <asp:ImageButton id="ibFind" runat="server" ImageUrl="images/find.gif" ImageAlign="AbsMiddle"></asp:ImageButton>
    <asp:ImageButton id="ibRestore" runat="server" ImageUrl="images/restore.gif" ImageAlign="AbsMiddle"></asp:ImageButton>
    <asp:CheckBox id="cbFilter" runat="server" Text="按发布日期"></asp:CheckBox>
    <span id="dateFilter">
        <asp:TextBox id="tbStart" runat="server" Width="80px"></asp:TextBox> 至
        <asp:TextBox id="tbEnd" runat="server" Width="80px"></asp:TextBox>
        <input id="btnFilter" type="button" runat="server" value="筛选" />
    </span>
</div>
<asp:DataGrid id="dgMytasks" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" Width="100%">
    <PagerStyle Mode="NumericPages" />
    <Columns>
        <asp:TemplateColumn HeaderText="执行人">
            <ItemTemplate><%# makeName((System.Data.DataRowView)Container.DataItem) %></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="Maker" HeaderText="发布人"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="主题"></asp:TemplateColumn>
        <asp:BoundColumn DataField="class" HeaderText="分类"></asp:BoundColumn>
        <asp:BoundColumn DataField="startTime" HeaderText="开始时间" DataFormatString="{0:yyyy-MM-dd HH:mm}"></asp:BoundColumn>
        <asp:BoundColumn DataField="endTime" HeaderText="计划完成" DataFormatString="{0:yyyy-MM-dd HH:mm}"></asp:BoundColumn>
        <asp:BoundColumn DataField="importLev" HeaderText="重要程度"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="状态"></asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
<asp:Panel id="pnlDpl" runat="server" style="float:right">
    查看：<asp:DropDownList id="dplUsers" runat="server" AutoPostBack="True"></asp:DropDownList>
</asp:Panel>
</form>
</body>
</html>
