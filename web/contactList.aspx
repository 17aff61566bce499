<%@ Page Language="C#" Inherits="contactList" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<%@ Register TagPrefix="dg" Namespace="System.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head>
<title>通讯录</title>
<style type="text/css">.charCss { margin:0 2px; } .curFilter { font-weight:bold; color:red; }</style>
<script type="text/javascript">
function $f(id) { return document.getElementById(id); }
function mon(r) { r.style.backgroundColor = '#eef3ff'; }
function mout(r) { r.style.backgroundColor = ''; }
function chkEnterKey() {
    var e = window.event;
    if (e && e.keyCode == 13) { $f('ibFind').click(); return false; }
    return true;
}
function chkSelected() {
    var n = 0, boxes = $f('cblFileds').getElementsByTagName('input');
    for (var i = 0; i < boxes.length; i++) if (boxes[i].checked) n++;
    if (n < 1 || n > 8) { alert('可显示的列数必须介于1～8之间！'); return false; }
    return true;
}
function dg_reload() { $f('btnReloadDG').click(); }
</script>
</head>
<body>
<form id="Form1" runat="server">
<iewc:TabStrip id="mytab" runat="server" AutoPostBack="True">
    <iewc:Tab Text="私人联系人"></iewc:Tab>
    <iewc:Tab Text="公共联系人"></iewc:Tab>
    <iewc:Tab Text="显示设置"></iewc:Tab>
</iewc:TabStrip>
<table id="filterTab" runat="server" width="100%">
<tr>
    <td><asp:PlaceHolder id="phChars" runat="server"></asp:PlaceHolder></td>
    <td align="right">
        <input type="button" value="新建联系人" onclick="parent.detail('makeContact.aspx');" />
        <asp:TextBox id="tbKeyWord" runat="server" Width="100px"></asp:TextBox>
        <asp:ImageButton id="ibFind" runat="server" ImageUrl="images/find.gif" ImageAlign="AbsMiddle"></asp:ImageButton>
        <asp:DropDownList id="dplClassFilter" runat="server" AutoPostBack="True"></asp:DropDownList>
    </td>
</tr>
</table>
<input id="btnReloadDG" type="button" runat="server" style="display:none" />
<asp:DataGrid id="dgContact" runat="server" AutoGenerateColumns="False" AllowPaging="True" PageSize="10" Width="100%">
    <PagerStyle Mode="NumericPages" />
    <Columns>
        <asp:BoundColumn DataField="ID" HeaderText="编号"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="名称"><ItemTemplate><a href="#" onclick="parent.detail('contactdetail.aspx?id=<%# Eval("ID") %>');return false;"><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("name"))) %></a></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="post" HeaderText="职务"></asp:BoundColumn>
        <asp:BoundColumn DataField="org" HeaderText="单位"></asp:BoundColumn>
        <asp:BoundColumn DataField="address" HeaderText="地址"></asp:BoundColumn>
        <asp:BoundColumn DataField="zip" HeaderText="邮编"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="电话"><ItemTemplate><%# makeLink(Eval("tel"), "tel") %></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="fax" HeaderText="传真"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="生日"><ItemTemplate><%# parseBirthday(Eval("birthday")) %></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="E-Mail"><ItemTemplate><%# makeLink(Eval("email"), "email") %></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="网址"><ItemTemplate><%# makeLink(Eval("web"), "web") %></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="QQ"><ItemTemplate><%# makeLink(Eval("qq"), "qq") %></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="MSN"><ItemTemplate><%# makeLink(Eval("msn"), "msn") %></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="class" HeaderText="分类"></asp:BoundColumn>
        <asp:TemplateColumn HeaderText="照片"><ItemTemplate><a href="<%# getHref(Eval("photo")) %>" target="detailframe">查看</a></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="编辑"><ItemTemplate><%# makeEditLink((System.Data.DataRowView)Container.DataItem) %></ItemTemplate></asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="删除"><ItemTemplate><dg:DataGridLinkButton runat="server" CommandName="Delete" Text="<img src='images/delete.gif' border='0' alt='删除' />"></dg:DataGridLinkButton></ItemTemplate></asp:TemplateColumn>
    </Columns>
</asp:DataGrid>
<asp:Panel id="pnlSetting" runat="server">
    选择要显示的列（1～8 列）：
    <asp:CheckBoxList id="cblFileds" runat="server" RepeatColumns="7">
        <asp:ListItem>名称</asp:ListItem>
        <asp:ListItem>职务</asp:ListItem>
        <asp:ListItem>单位</asp:ListItem>
        <asp:ListItem>地址</asp:ListItem>
        <asp:ListItem>邮编</asp:ListItem>
        <asp:ListItem>电话</asp:ListItem>
        <asp:ListItem>传真</asp:ListItem>
        <asp:ListItem>生日</asp:ListItem>
        <asp:ListItem>E-Mail</asp:ListItem>
        <asp:ListItem>网址</asp:ListItem>
        <asp:ListItem>QQ</asp:ListItem>
        <asp:ListItem>MSN</asp:ListItem>
        <asp:ListItem>分类</asp:ListItem>
        <asp:ListItem>照片</asp:ListItem>
    </asp:CheckBoxList>
    <asp:Button id="btnSaveSetting" runat="server" Text="保存设置"></asp:Button>
</asp:Panel>
</form>
</body>
</html>
