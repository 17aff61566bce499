<%@ Page Language="C#" Inherits="mymsg" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<%@ Register TagPrefix="dg" Namespace="System.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head>
<title>我的消息</title>
<script type="text/javascript">
function mon(r) { r.style.backgroundColor = '#eef3ff'; }
function mout(r) { r.style.backgroundColor = ''; }
function chkEnterKey() {
    var e = window.event;
    if (e && e.keyCode == 13) { document.getElementById('ibFind').click(); return false; }
    return true;
}
function dg_reload() { document.getElementById('btnReloadDG').click(); }
</script>
</head>
<body>
<form id="Form1" runat="server">
<iewc:TabStrip id="mytab" runat="server" AutoPostBack="True">
    <iewc:Tab Text="收件箱"></iewc:Tab>
    <iewc:Tab Text="已读消息"></iewc:Tab>
    <iewc:Tab Text="发件箱"></iewc:Tab>
</iewc:TabStrip>
<div>
    <input type="button" value="写消息" onclick="parent.detail('msg.aspx');" />
    <input id="btnMsms" type="button" runat="server" value="发手机短信" onclick="top.sendsms();" />
    <input id="btnMail" type="button" runat="server" value="发邮件" onclick="top.sendmail();" />
    <asp:DropDownList id="dplFileds" runat="server">
        <asp:ListItem Value="subject">主题</asp:ListItem>
        <asp:ListItem Value="content">内容</asp:ListItem>
        <asp:ListItem Value="FromID">发送人</asp:ListItem>
    </asp:DropDownList>
    <asp:TextBox id="tbKeyWord" runat="server" Width="120px"></asp:TextBox>
    <asp:ImageButton id="ibFind" runat="server" ImageUrl="images/find.gif" ImageAlign="AbsMiddle"></asp:ImageButton>
    <asp:ImageButton id="ibRestore" runat="server" ImageUrl="images/restore.gif" ImageAlign="AbsMiddle"></asp:ImageButton>
    <input id="btnReloadDG" type="button" runat="server" style="display:none" />
</div>
<asp:Label id="lblMsg" runat="server"></asp:Label>
<asp:DataGrid id="dgMysms" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" Width="100%">
    <PagerStyle Mode="NumericPages" />
    <Columns>
        <asp:BoundColumn DataField="ID" Visible="False"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="主题">
            <ItemTemplate><a href="<%# getUrl(Eval("ID")) %>" onclick="parent.detail(this.href);return false;"><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("subject"))) %></a></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="发送人">
            <ItemTemplate><%# makeName((System.Data.DataRowView)Container.DataItem) %></ItemTemplate>
        </asp:TemplateColumn>
        <asp:BoundColumn DataField="sendTime" HeaderText="发送时间" DataFormatString="{0:yyyy-MM-dd HH:mm}"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="删除">
            <ItemTemplate><dg:DataGridLinkButton runat="server" CommandName="Delete" Text="删除"></dg:DataGridLinkButton></ItemTemplate>
        </asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
</form>
</body>
</html>
