<%@ Page Language="C#" Inherits="SmsPage" AutoEventWireup="false" %>
<html>
<head>
<title>发送手机短信</title>
<style type="text/css">.hide { display: none; }</style>
<script type="text/javascript">
function $f(id) { return document.getElementById(id); }
// The number box grows with its text.
function setBox(el) { el.style.height = 'auto'; el.style.height = Math.min(el.scrollHeight + 2, 120) + 'px'; }
function setCount() { $f('count').innerHTML = $f('smsBody').value.length; }
// A picked number (or all of a list) is added to the box once; [清除] empties it.
function setNumbers() {
  var box = $f('nums'), lists = [$f('dplUsers'), $f('dplContact')];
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
  if ($f('nums').value.replace(/[\s,;，；、]/g, '') == '') { alert('请输入或选择手机号码！'); return false; }
  if ($f('smsBody').value.replace(/\s/g, '') == '') { alert('请输入短信内容！'); return false; }
  return true;
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<div id="divMsg" runat="server"></div>
<div id="sendBox" runat="server">
<table width="100%">
  <tr><td width="60">手机号码：</td><td><asp:TextBox id="nums" runat="server" TextMode="MultiLine" Rows="1" Width="70%" oninput="setBox(this);" />
    <asp:DropDownList id="dplUsers" runat="server" /> <asp:DropDownList id="dplContact" runat="server" /></td></tr>
  <tr><td>短信内容：</td><td><asp:TextBox id="smsBody" runat="server" TextMode="MultiLine" Rows="6" Width="90%" oninput="setCount();" /><br />
    已输入 <span id="count">0</span> 字</td></tr>
</table>
</div>
<asp:Button id="btnSend" runat="server" Text="发送" />
<a id="DownloadLink" runat="server" href="http://sms.example/download.aspx" target="_blank">下载短信客户端</a>
</form>
</body>
</html>
