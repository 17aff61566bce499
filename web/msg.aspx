<%@ Page Language="C#" Inherits="SendMessagePage" AutoEventWireup="false" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="FredCK.FCKeditorV2" Assembly="FredCK.FCKeditorV2" %>
<html>
<head>
<title>发送消息</title>
<script type="text/javascript">
var uploading = false;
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
    var d = byId('dplUsers'), v = d.value, names = [];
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
function formVal() {
    if (uploading) { alert('正在上传附件，请稍候！'); return false; }
    if (byId('tbSubject').value.replace(/\s/g, '') == '') { alert('请输入主题！'); return false; }
    if (byId('tbUsers').value.replace(/\s/g, '') == '') { alert('请输入或选择接收人！'); return false; }
    return true;
}
</script>
</head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<table width="100%">
    <tr><td width="60">主题：</td><td><asp:TextBox id="tbSubject" runat="server" Width="90%" MaxLength="100"></asp:TextBox></td></tr>
    <tr><td>接收人：</td><td><asp:TextBox id="tbUsers" runat="server" Width="60%"></asp:TextBox> <asp:DropDownList id="dplUsers" runat="server"></asp:DropDownList></td></tr>
    <tr><td>内容：</td><td><FCKeditorV2:FCKeditor id="content" runat="server" Height="260px"></FCKeditorV2:FCKeditor></td></tr>
    <tr><td>附件：</td><td>
        <table id="tabFiles" runat="server">
            <tr><td><input id="UploadFile" type="file" runat="server" />
                <asp:ImageButton id="btnUpload" runat="server" OnClick="UpLoad" OnClientClick="uploading=true;" ImageUrl="images/upload.gif" ToolTip="上传附件" ImageAlign="AbsMiddle"></asp:ImageButton></td></tr>
            <tr id="filestr" runat="server" visible="false"><td><asp:CheckBoxList id="cblFiles" runat="server" RepeatLayout="Flow"></asp:CheckBoxList>
                <asp:ImageButton id="btnDelFiles" runat="server" ImageUrl="images/delete.gif" ToolTip="删除选中的附件" ImageAlign="AbsMiddle"></asp:ImageButton></td></tr>
        </table>
    </td></tr>
    <tr><td></td><td><asp:Button id="btnSubmit" runat="server" Text="发送"></asp:Button></td></tr>
</table>
</form>
</body>
</html>
