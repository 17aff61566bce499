<%@ Page Language="C#" Inherits="unit" AutoEventWireup="false" %>
<html>
<head><title>机构和人员维护</title>
<style type="text/css">
#menu { position:absolute; display:none; background:#fff; }
#menu a { display:block; }
</style>
<script type="text/javascript">
var nodeId = '<%= NodeID %>', cur = '';
function showMenu(e, items) {
  var m = document.getElementById('menu'), h = '';
  for (var i = 0; i < items.length; i += 2) h += '<a href="javascript:' + items[i + 1] + '">' + items[i] + '</a>';
  m.innerHTML = h; m.style.left = e.clientX + 'px'; m.style.top = e.clientY + 'px'; m.style.display = 'block';
  if (e.stopPropagation) e.stopPropagation();
  return false;
}
function pagemenu(e) { cur = ''; return showMenu(e, ['新建机构', "addItem('addunit')", '新建用户', "addItem('adduser')"]); }
function unitmenu(id, txt) { cur = id; return showMenu(event, ['打开', 'openItem()', '用户管理', 'unitUsers()', '重命名', 'renameItem()', '删除', 'delItem()']); }
function usermenu(id) { cur = id; return showMenu(event, ['打开', 'openItem()', '重命名', 'renameItem()', '克隆用户', 'cloneUser()', '删除', 'delItem()']); }
function itemId() { return cur.substring(cur.indexOf('_') + 1); }
function isUnit() { return cur.indexOf('Unit') == 0; }
function openItem() { document.getElementById(cur).click(); }
function unitUsers() { parent.detail('usersAdm.aspx?IsUnit=true&id=' + itemId()); }
function showHelp() { window.open('OA_help.aspx?subject=unit'); }
// editorg.aspx decodes its text parameters once more, so they go encoded twice.
function enc(s) { return encodeURIComponent(encodeURIComponent(s)); }
function org(q) {
  var x = new XMLHttpRequest();
  x.open('GET', 'editorg.aspx?' + q + '&t=' + new Date().getTime(), false); x.send(null);
  var r = x.responseText;
  if (r == '1' || /^[12]_/.test(r)) { try { parent.parent.lframe.tv_reload(); } catch (e) { } location.reload(); }
  else alert(r == '9' ? '用户数已达到上限，请注册后再添加用户！' : r == '0' ? '操作失败！' : r);
}
function addItem(action) { var n = prompt(action == 'addunit' ? '新机构名称：' : '新用户名称：', ''); if (n) org('action=' + action + '&pid=' + nodeId + '&name=' + enc(n)); }
function cloneUser() { var n = prompt('新用户名称：', ''); if (n) org('action=cloneuser&id=' + itemId() + '&pid=' + nodeId + '&newname=' + enc(n)); }
function renameItem() { var n = prompt('新名称：', document.getElementById(cur).textContent); if (n) org('action=rename&IsUnit=' + isUnit() + '&itemid=' + itemId() + '&newname=' + enc(n)); }
function delItem() { if (confirm('确定删除吗？')) org('action=delitem&IsUnit=' + isUnit() + '&itemid=' + itemId()); }
</script>
</head>
<body oncontextmenu="return pagemenu(event);" onclick="document.getElementById('menu').style.display='none';">
<form id="Form1" runat="server">
<div><b><%= Server.HtmlEncode(NodeTxt) %></b> <input type="button" id="btn2" runat="server" value="上一级" /></div>
<asp:DataList id="dlpre" runat="server" RepeatLayout="Flow" RepeatDirection="Horizontal">
<ItemTemplate><div id="box" runat="server"><a id='<%# makeID((System.Data.DataRowView)Container.DataItem) %>' href="<%# makeUrl((System.Data.DataRowView)Container.DataItem) %>"><%# Server.HtmlEncode(Eval("NodeTxt").ToString()) %></a></div></ItemTemplate>
</asp:DataList>
<asp:PlaceHolder id="phProm" runat="server" />
<div id="menu"></div>
</form>
</body>
</html>
