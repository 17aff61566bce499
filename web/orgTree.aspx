<%@ Page Language="C#" Inherits="orgTree" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>组织机构</title>
<style type="text/css">
#tvOrg a.selected { background:#cde; }
#menu { position:absolute; display:none; background:#fff; }
</style>
<script type="text/javascript">
function sel() { return document.getElementById('tvOrg_sel').value; }
function selNode() { return document.querySelector('#tvOrg a[data-index="' + sel() + '"]'); }
function showmenu() {
  var e = window.event, m = document.getElementById('menu'), cut = document.getElementById('idxToMove').value;
  e.preventDefault();
  document.getElementById('srcIndex').value = sel();
  // A unit (or the root) that is not the cut node nor inside it takes the paste.
  document.getElementById('btnPaste').style.display = cut != '' && selNode().parentNode.getAttribute('data-id').indexOf('Unit') == 0
    && sel() != cut && sel().indexOf(cut + '.') != 0 ? '' : 'none';
  m.style.left = e.clientX + 'px'; m.style.top = e.clientY + 'px'; m.style.display = 'block';
}
function hidemenu() { document.getElementById('menu').style.display = 'none'; }
function cutNode() { document.getElementById('idxToMove').value = sel(); hidemenu(); }
function openNode() { selNode().click(); hidemenu(); }
function tv_reload() { document.getElementById('btnReloadTV').click(); }
</script>
</head>
<body onclick="hidemenu();">
<form id="Form1" runat="server">
<iewc:TreeView id="tvOrg" runat="server" Target="mframe">
<iewc:TreeNode ID="Unit_0" Text="公司" Expanded="true" Checked="true" />
</iewc:TreeView>
<input type="hidden" id="srcIndex" runat="server" />
<input type="hidden" id="idxToMove" runat="server" />
<div id="menu">
<input type="button" id="btnOpen" runat="server" value="打开" onclick="openNode();" />
<input type="button" value="剪切" onclick="cutNode();" />
<input type="button" id="btnPaste" runat="server" value="粘贴" />
<input type="button" id="btnUp" runat="server" value="上移" />
<input type="button" id="btnDown" runat="server" value="下移" />
<asp:Button id="btnReloadTV" runat="server" Text="刷新" OnClick="tvreload" />
</div>
</form>
</body>
</html>
