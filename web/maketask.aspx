<%@ Page Language="C#" Inherits="maketask" AutoEventWireup="false" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="FredCK.FCKeditorV2" Assembly="FredCK.FCKeditorV2" %>
<html>
<head>
<title>任务</title>
<script type="text/javascript">
// The date picker is not shipped: times are typed as yyyy-MM-dd HH:mm.
function WdatePicker(opts) { }
function byId(id) { return document.getElementById(id); }
function setUserSltControl() {
    var priv = byId('dplClass').value == '私事';
    byId('tbUsers').disabled = priv;
    byId('dplUsers').disabled = priv;
}
function addUsers(names) {
    var tb = byId('tbUsers'), list = tb.value == '' ? [] : tb.value.replace(/，/g, ',').split(',');
    for (var i = 0; i < names.length; i++) {
        if (names[i] != '' && list.indexOf(names[i]) < 0) list.push(names[i]);
    }
    tb.value = list.join(',');
}
function setUsers() {
    var d = byId('dplUsers'), v = d.value, names = [];
    if (v == '-1') {
        for (var i = 0; i < d.options.length; i++) if (parseInt(d.options[i].value) > 0) names.push(d.options[i].text);
        addUsers(names);
    } else if (v == '-2') {
        byId('tbUsers').value = '';
    } else if (v == '-3') {
        window.open('tree.aspx?from=maketask', 'orgTree', 'width=300,height=450,scrollbars=yes');
    } else if (parseInt(v) > 0) {
        addUsers([d.options[d.selectedIndex].text]);
    }
    d.selectedIndex = 0;
}
function formVal() {
    if (byId('tbSubject').value.replace(/\s/g, '') == '') { alert('请输入主题！'); return false; }
    if (byId('tbStartTime').value == '') { alert('请输入开始时间！'); return false; }
    return true;
}
</script>
</head>
<body onload="setUserSltControl();">
<form id="Form1" runat="server">
<h3><%= ViewState["title"] %></h3>
<table>
<tr><td>主题：</td><td><asp:TextBox id="tbSubject" runat="server" Width="400px"></asp:TextBox></td></tr>
<tr><td>分类：</td><td><asp:DropDownList id="dplClass" runat="server"></asp:DropDownList>
    重要程度：<asp:DropDownList id="dplImport" runat="server"></asp:DropDownList></td></tr>
<tr><td>开始时间：</td><td><asp:TextBox id="tbStartTime" runat="server"></asp:TextBox>
    计划完成时间：<asp:TextBox id="tbEndTime" runat="server"></asp:TextBox></td></tr>
<tr><td>执行人：</td><td><asp:TextBox id="tbUsers" runat="server" Width="320px"></asp:TextBox>
    <asp:DropDownList id="dplUsers" runat="server"></asp:DropDownList></td></tr>
<tr><td>内容：</td><td><FCKeditorV2:FCKeditor id="content" runat="server"></FCKeditorV2:FCKeditor>
    <div id="prompt" runat="server">可在内容中插入图片和附件。</div></td></tr>
<tr><td></td><td><asp:CheckBox id="enOtherJoin" runat="server" Text="允许其他可查看者参与讨论"></asp:CheckBox></td></tr>
<tr><td></td><td><asp:Button id="btnSubmit" runat="server" Text="提交"></asp:Button></td></tr>
</table>
</form>
</body>
</html>
