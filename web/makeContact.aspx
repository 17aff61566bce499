<%@ Page Language="C#" Inherits="makeContact" AutoEventWireup="false" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="FredCK.FCKeditorV2" Assembly="FredCK.FCKeditorV2" %>
<html>
<head>
<title>联系人</title>
<script type="text/javascript">
// The date picker is not shipped: dates are typed as yyyy-MM-dd.
function WdatePicker(opts) { }
function byId(id) { return id ? document.getElementById(id) : null; }
// Arrow keys move between the fields: up, right, down, left (right and left with Ctrl).
function moveFocus(up, right, down, left) {
    var e = window.event, k = e ? e.keyCode : 0;
    var t = byId(k == 38 ? up : k == 40 ? down : k == 39 && e.ctrlKey ? right : k == 37 && e.ctrlKey ? left : null);
    if (t) { t.focus(); return false; }
    return true;
}
function chkFileType(id) {
    var v = byId(id).value;
    if (v == '') { alert('请先选择照片文件！'); return false; }
    if (!/\.(jpg|jpeg|gif|png)$/i.test(v)) { alert('只能粘贴 jpg、gif、png 格式的照片！'); return false; }
    return true;
}
function formVal() {
    if (byId('tbName').value.replace(/\s/g, '') == '') { alert('必须输入名称！'); return false; }
    return true;
}
// The contact classes: list in select listId, edited in box boxId, saved by btnSaveCls.
function EditOptions(listId, boxId, val) {
    var l = byId(listId), a = val.split('|');
    l.options.length = 0;
    for (var i = 0; i < a.length; i++) if (a[i] != '') l.options.add(new Option(a[i], a[i]));
    byId(boxId).style.display = '';
}
function addItem() {
    var t = byId('newItem'), v = t.value.replace(/[|'"<>]/g, '').replace(/^\s+|\s+$/g, ''), l = byId('Items');
    for (var i = 0; i < l.options.length; i++) if (l.options[i].value == v) v = '';
    if (v != '') l.options.add(new Option(v, v));
    t.value = '';
}
function delItem() { var l = byId('Items'); if (l.selectedIndex >= 0) l.remove(l.selectedIndex); }
function saveItems() {
    var l = byId('Items'), a = [];
    for (var i = 0; i < l.options.length; i++) a.push(l.options[i].value);
    byId('dplItems').value = a.join('|');
}
</script>
</head>
<body>
<form id="Form1" runat="server" enctype="multipart/form-data">
<h3><%= ViewState["title"] %></h3>
<table>
<tr><td>名称：</td><td><asp:TextBox id="tbName" runat="server"></asp:TextBox></td>
    <td rowspan="6"><asp:Image id="imgPict" runat="server" ImageUrl="images/nopict.gif"></asp:Image>
        <asp:ImageButton id="ibDelPict" runat="server" ImageUrl="images/delete.gif" Visible="False"></asp:ImageButton><br />
        <input id="UploadFile" type="file" runat="server" />
        <asp:ImageButton id="btnUpload" runat="server" ImageUrl="images/upload.gif" ImageAlign="AbsMiddle" OnClick="UpLoad"></asp:ImageButton></td></tr>
<tr><td>职务：</td><td><asp:TextBox id="tbPost" runat="server"></asp:TextBox></td></tr>
<tr><td>单位：</td><td><asp:TextBox id="tbOrg" runat="server" Width="240px"></asp:TextBox></td></tr>
<tr><td>地址：</td><td><asp:TextBox id="tbAddress" runat="server" Width="240px"></asp:TextBox></td></tr>
<tr><td>邮编：</td><td><asp:TextBox id="tbZip" runat="server"></asp:TextBox></td></tr>
<tr><td>电话：</td><td><asp:TextBox id="tbTel" runat="server"></asp:TextBox></td></tr>
<tr><td>传真：</td><td><asp:TextBox id="tbFax" runat="server"></asp:TextBox></td>
    <td>生日：<asp:TextBox id="tbBirthday" runat="server"></asp:TextBox></td></tr>
<tr><td>网址：</td><td><asp:TextBox id="tbWeb" runat="server"></asp:TextBox></td>
    <td>MSN：<asp:TextBox id="tbMsn" runat="server"></asp:TextBox></td></tr>
<tr><td>E-Mail：</td><td><asp:TextBox id="tbEmail" runat="server"></asp:TextBox></td>
    <td>分类：<asp:DropDownList id="dplClass" runat="server"></asp:DropDownList>
        <a id="aEditCls" runat="server" href="javascript:void(0);">编辑分类</a></td></tr>
<tr><td>QQ：</td><td><asp:TextBox id="tbQQ" runat="server"></asp:TextBox></td>
    <td>归属：<asp:DropDownList id="dplBelong" runat="server">
        <asp:ListItem Value="false">私人联系人</asp:ListItem>
        <asp:ListItem Value="true">公共联系人</asp:ListItem>
    </asp:DropDownList></td></tr>
</table>
<div id="ItemSet" style="display:none">
    <select id="Items" size="6" style="width:160px"></select>
    <input id="newItem" type="text" /><input type="button" value="添加" onclick="addItem();" />
    <input type="button" value="删除" onclick="delItem();" />
    <input id="btnSaveCls" type="button" runat="server" value="保存分类" onclick="saveItems();" />
    <input id="dplItems" type="hidden" runat="server" />
</div>
备注：<FCKeditorV2:FCKeditor id="comment" runat="server"></FCKeditorV2:FCKeditor>
<asp:Button id="btnSubmit1" runat="server" Text="保存并新建"></asp:Button>
<asp:Button id="btnSubmit2" runat="server" Text="保存"></asp:Button>
</form>
</body>
</html>
