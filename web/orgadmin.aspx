<%@ Page Language="C#" Inherits="orgAdmin" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>组织机构和用户</title>
<script type="text/javascript">
function ToolClick() {
  var id = document.getElementById('tbar').clickedItem;
  if (id == 'btn7' || id == 'btn8') frames['mframe'].location = id == 'btn7' ? 'admin.aspx' : 'personal.aspx';
  else if (id != 'btn9') top.location = id == 'btn6' ? 'orgadmin.aspx' : 'index.aspx?btnidx=' + id.substring(3);
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<table id="headTab" runat="server" width="100%"><tr>
<td id="icon" runat="server"></td>
<td id="corptd" runat="server"><div id="links" runat="server"></div></td>
<td align="right">
<iewc:Toolbar id="tbar" runat="server">
<iewc:ToolbarLabel id="lblUser" />
<iewc:ToolbarButton id="btn0" Text="首页" AutoPostBack="false" />
<iewc:ToolbarButton id="btn1" Text="信息中心" AutoPostBack="false" />
<iewc:ToolbarButton id="btn2" Text="我的任务" AutoPostBack="false" />
<iewc:ToolbarButton id="btn3" Text="我的日程" AutoPostBack="false" />
<iewc:ToolbarButton id="btn4" Text="我的消息" AutoPostBack="false" />
<iewc:ToolbarButton id="btn5" Text="通讯录" AutoPostBack="false" />
<iewc:ToolbarSeparator />
<iewc:ToolbarButton id="btn6" Text="组织机构" AutoPostBack="false" />
<iewc:ToolbarSeparator />
<iewc:ToolbarButton id="btn7" Text="系统设置" AutoPostBack="false" />
<iewc:ToolbarSeparator />
<iewc:ToolbarButton id="btn8" Text="个人信息" AutoPostBack="false" />
<iewc:ToolbarButton id="btn9" Text="退出" />
</iewc:Toolbar>
</td></tr></table>
<table width="100%" cellpadding="0" cellspacing="0"><tr>
<td width="220"><iframe id="lframe" name="lframe" runat="server" src="orgTree.aspx" style="width:220px;height:560px" frameborder="0"></iframe></td>
<td id="rtd" runat="server"><iframe name="mframe" src="board.aspx?listUrl=unit.aspx" style="width:100%;height:560px" frameborder="0"></iframe></td>
</tr></table>
</form>
</body>
</html>
