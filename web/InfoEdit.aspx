<%@ Page Language="C#" Inherits="InfoEdit" AutoEventWireup="false" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="FredCK.FCKeditorV2" Assembly="FredCK.FCKeditorV2" %>
<html>
<head>
<title>信息</title>
<script type="text/javascript">
function byId(id) { return document.getElementById(id); }
// Also called by the tree picker (tree.aspx) with the names checked there.
function addUsers(names) {
    var tb = byId('tbUsers'), list = tb.value == '' ? [] : tb.value.replace(/，/g, ',').split(',');
    for (var i = 0; i < names.length; i++) {
        if (names[i] != '' && list.indexOf(names[i]) < 0) list.push(names[i]);
    }
    tb.value = list.join(',');
}
function setUsers() {
    var d = byId('ddlUsers'), v = d.value, names = [];
    if (v == '-1') {
        for (var i = 0; i < d.options.length; i++) if (parseInt(d.options[i].value) > 0) names.push(d.options[i].text);
        addUsers(names);
    } else if (v == '-2') {
        byId('tbUsers').value = '';
    } else if (v == '-3') {
        window.open('tree.aspx', 'orgTree', 'width=300,height=450,scrollbars=yes');
    } else if (parseInt(v) > 0) {
        addUsers([d.options[d.selectedIndex].text]);
    }
    d.selectedIndex = 0;
}
function valForm() {
    if (byId('tbSubject').value.replace(/\s/g, '') == '') { alert('请输入标题！'); return false; }
    if (byId('content').value.replace(/\s/g, '') == '') { alert('请输入正文！'); return false; }
    return true;
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<h3><%= ViewState["title"] %></h3>
<table width="100%">
    <tr><td width="60">标题：</td><td><asp:TextBox id="tbSubject" runat="server" Width="90%" MaxLength="100"></asp:TextBox></td></tr>
    <tr><td>类别：</td><td><asp:DropDownList id="ddlInfoType" runat="server"></asp:DropDownList>
        密级：<asp:DropDownList id="dplSecLev" runat="server"></asp:DropDownList>
        <asp:CheckBox id="cbEnOpin" runat="server" Text="允许评论" Checked="True"></asp:CheckBox></td></tr>
    <tr><td>阅读人：</td><td><asp:TextBox id="tbUsers" runat="server" Width="60%" ToolTip="以逗号分隔的用户名，不填则按密级开放"></asp:TextBox> <asp:DropDownList id="ddlUsers" runat="server"></asp:DropDownList></td></tr>
    <tr><td>正文：</td><td><FCKeditorV2:FCKeditor id="content" runat="server" Height="300px"></FCKeditorV2:FCKeditor>
        <div id="prompt" runat="server">可在正文中插入图片和附件。</div></td></tr>
    <tr><td></td><td><asp:Button id="btnSubmit" runat="server"></asp:Button></td></tr>
</table>
</form>
</body>
</html>
