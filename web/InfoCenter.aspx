<%@ Page Language="C#" Inherits="InfoCenter" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<%@ Register TagPrefix="dg" Namespace="System.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head>
<title>信息中心</title>
<script type="text/javascript">
function mon(r) { r.style.backgroundColor = '#eef3ff'; }
function mout(r) { r.style.backgroundColor = ''; }
function chkEnterKey() {
    var e = window.event;
    if (e && e.keyCode == 13) { document.getElementById('ibFind').click(); return false; }
    return true;
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<iewc:TabStrip id="mytab" runat="server" AutoPostBack="True">
    <iewc:Tab Text="所有信息"></iewc:Tab>
    <iewc:Tab Text="我发布的信息"></iewc:Tab>
</iewc:TabStrip>
<div>
    <input type="button" value="发布信息" onclick="parent.detail('InfoEdit.aspx');" />
    <asp:DropDownList id="ddlInfoType" runat="server" AutoPostBack="True"></asp:DropDownList>
    <asp:DropDownList id="dplFileds" runat="server">
        <asp:ListItem Value="title">标题</asp:ListItem>
        <asp:ListItem Value="content">内容</asp:ListItem>
        <asp:ListItem Value="authorName">发布人</asp:ListItem>
    </asp:DropDownList>
    <asp:TextBox id="tbKeyWord" runat="server" Width="120px"></asp:TextBox>
    <asp:ImageButton id="ibFind" runat="server" ImageUrl="images/find.gif" ImageAlign="AbsMiddle"></asp:ImageButton>
    <asp:ImageButton id="ibRestore" runat="server" ImageUrl="images/restore.gif" ImageAlign="AbsMiddle"></asp:ImageButton>
</div>
<asp:Label id="lblMsg" runat="server"></asp:Label>
<asp:DataGrid id="dgDocs" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="15" Width="100%">
    <PagerStyle Mode="NumericPages" />
    <Columns>
        <asp:BoundColumn DataField="ID" Visible="False"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="标题">
            <ItemTemplate><a href="javascript:parent.detail('InfoDetail.aspx?id=<%# Eval("ID") %>')"><%# Eval("title") %></a></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="发布人">
            <ItemTemplate><%# getAuthName((System.Data.DataRowView)Container.DataItem) %></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="buildTime" HeaderText="发布时间" DataFormatString="{0:yyyy-MM-dd HH:mm}"></asp:BoundColumn>
        <asp:BoundColumn DataField="clickTimes" HeaderText="点击"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="评论">
            <ItemTemplate><%# opinStat(Convert.ToInt32(Eval("ID"))) %></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="编辑">
            <ItemTemplate><%# makeEditLink((System.Data.DataRowView)Container.DataItem) %></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="删除">
            <ItemTemplate><dg:DataGridLinkButton runat="server" CommandName="Delete" Text="<img src='images/delete.gif' border='0' alt='删除' />"></dg:DataGridLinkButton></ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
<%-- Moved into the grid's pager at run time; last in the form so the view state of the others keeps its place. --%>
<asp:DropDownList id="dplPager" runat="server" AutoPostBack="True"></asp:DropDownList>
</form>
</body>
</html>
