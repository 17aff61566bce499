<%@ Page Language="C#" Inherits="mail" AutoEventWireup="false" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="FredCK.FCKeditorV2" Assembly="FredCK.FCKeditorV2" %>
<html>
<head>
<title>发送电子邮件</title>
<style type="text/css">.hide { display: none; }</style>
<script type="text/javascript">
function $f(id) { return document.getElementById(id); }
// The address box grows with its text.
function setBox(el) { el.style.height = 'auto'; el.style.height = Math.min(el.scrollHeight + 2, 120) + 'px'; }
// A picked address (or all of a list) is added to the box once; [清除] empties it.
function setAddrs() {
  var box = $f('addrs'), lists = [$f('dplUsers'), $f('dplContact')];
  for (var i = 0; i < lists.length; i++) {
    var d = lists[i], vals = [];
    if (!d || d.selectedIndex < 1) continue;
    if (d.value == '-2') box.value = '';
    else if (d.value == '-1') { for (var j = 3; j < d.options.length; j++) vals.push(d.options[j].value); }
    else vals.push(d.value);
    for (var j = 0; j < vals.length; j++)
      if ((',' + box.value.replace(/\s/g, '') + ',').indexOf(',' + vals[j] + ',') < 0) box.value += (box.value.replace(/\s/g, '') == '' ? '' : ',') + vals[j];
    d.selectedIndex = 0;
  }
  setBox(box);
}
function sending() {
  if ($f('addrs').value.replace(/[\s,;，；]/g, '') == '') { alert('请输入或选择收件人地址！'); return false; }
  return true;
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<div id="divMsg" runat="server"></div>
<div id="sendBox" runat="server">
<table width="100%">
  <tr><td width="60">收件人：</td><td><asp:TextBox id="addrs" runat="server" TextMode="MultiLine" Rows="1" Width="70%" oninput="setBox(this);" />
    <asp:DropDownList id="dplUsers" runat="server" /> <asp:DropDownList id="dplContact" runat="server" /></td></tr>
  <tr><td>主题：</td><td><asp:TextBox id="tbSubject" runat="server" Width="90%" MaxLength="200" /></td></tr>
  <tr><td>正文：</td><td><FCKeditorV2:FCKeditor id="content" runat="server" Height="300px" /></td></tr>
</table>
</div>
<div id="prompt" runat="server">提示：多个地址之间用逗号分隔；正文中可插入已上传的图片。</div>
<asp:Button id="btnSend" runat="server" Text="发送" />
</form>
</body>
</html>
