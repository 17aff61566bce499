<%@ Page Language="C#" Inherits="index" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>内部办公</title>
<script type="text/javascript">
var sections = { btn0: 'home.aspx', btn1: 'InfoCenter.aspx', btn2: 'taskList.aspx', btn3: 'myCalendar.aspx', btn4: 'mymsg.aspx', btn5: 'contactList.aspx' };
function buttonClick() {
  var id = document.getElementById('tbar').clickedItem;
  if (sections[id]) frames['mainframe'].location = 'board.aspx?listUrl=' + sections[id];
  else if (id == 'btn6') location = 'orgadmin.aspx';
  else if (id == 'btn7') frames['mainframe'].location = 'admin.aspx';
  else if (id == 'btn8') pop('personal.aspx');
}
function showDetail(list, url) { frames['mainframe'].location = 'board.aspx?listUrl=' + list + '&detailUrl=' + encodeURIComponent(url); }
function sendmail(to, subject) { window.open('mail.aspx?to=' + encodeURIComponent(to || '') + '&subject=' + encodeURIComponent(subject || '')); return false; }
function sendsms(to) { window.open('msms.aspx?to=' + encodeURIComponent(to || '')); return false; }
function pop(url) { frames['popframe'].location = url; document.getElementById('pop').style.display = ''; }
function closePop() { document.getElementById('pop').style.display = 'none'; }
// personal.aspx closes its pop-up through parent.$.fn.colorbox.close()
var $ = { fn: { colorbox: { close: closePop } } };
// callback.aspx (reloaded in cbframe every minute) hands its three boxes here; new items open notify.aspx
function hrefs(el) { var a = el.getElementsByTagName('a'), s = '|'; for (var i = 0; i < a.length; i++) s += a[i].getAttribute('href') + '|'; return s; }
function refreshBoxes(doc) {
  var n = [0, 0, 0];
  for (var i = 1; i <= 3; i++) {
    var o = document.getElementById('box' + i), c = doc.getElementById('box' + i), old = hrefs(o), a = c.getElementsByTagName('a');
    for (var j = 0; j < a.length; j++) if (old.indexOf('|' + a[j].getAttribute('href') + '|') < 0) n[i - 1]++;
    o.innerHTML = c.innerHTML;
  }
  if (n[0] || n[1]) window.open('notify.aspx?task=' + (n[0] ? 1 : 0) + '&sms=' + (n[1] ? 1 : 0), 'notify');
}
setInterval(function () { frames['cbframe'].location.replace('callback.aspx'); }, 60000);
</script>
</head>
<body>
<form id="Form1" runat="server">
<table id="headTab" runat="server" width="100%">
<tr>
<td id="icon" runat="server"></td>
<td id="corptd" runat="server"><%= bc.ClientSide.Vars["comAbbName"] %><%= bc.ClientSide.Vars["sysName"] %></td>
<td id="rtd" runat="server" align="right"><div id="links" runat="server"></div><a href="OA_help.aspx?subject=index" target="_blank">帮助</a></td>
</tr>
</table>
<iewc:Toolbar ID="tbar" runat="server">
<iewc:ToolbarLabel ID="lblUser" />
<iewc:ToolbarButton ID="btn0" Text="首页" AutoPostBack="false" />
<iewc:ToolbarButton ID="btn1" Text="信息中心" AutoPostBack="false" />
<iewc:ToolbarButton ID="btn2" Text="我的任务" AutoPostBack="false" />
<iewc:ToolbarButton ID="btn3" Text="我的日程" AutoPostBack="false" />
<iewc:ToolbarButton ID="btn4" Text="我的消息" AutoPostBack="false" />
<iewc:ToolbarButton ID="btn5" Text="通讯录" AutoPostBack="false" />
<iewc:ToolbarSeparator />
<iewc:ToolbarButton ID="btn6" Text="组织机构" AutoPostBack="false" />
<iewc:ToolbarSeparator />
<iewc:ToolbarButton ID="btn7" Text="系统设置" AutoPostBack="false" />
<iewc:ToolbarSeparator />
<iewc:ToolbarButton ID="btn8" Text="个人信息" AutoPostBack="false" />
<iewc:ToolbarButton ID="btn9" Text="退出" />
</iewc:Toolbar>
<table width="100%">
<tr valign="top">
<td width="220">
<asp:Panel ID="Panel3" runat="server">
<h4>待办任务</h4><div id="box1">
<asp:Label ID="nonerec" runat="server" />
<asp:Repeater ID="Repeater1" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><a href="javascript:top.showDetail('taskList.aspx','taskDetail.aspx?id=<%# Eval("ID") %>')" style="color:<%# setColor(Eval("endTime")) %>"><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("subject"))) %></a></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
<div id="more1" runat="server" align="right"><a href="board.aspx?listUrl=taskList.aspx" target="mainframe">更多…</a></div>
</div>
<h4>新消息</h4><div id="box2">
<asp:Label ID="nosms" runat="server" />
<asp:Repeater ID="Repeater2" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><a href="javascript:top.showDetail('mymsg.aspx','msgdetail.aspx?smsid=<%# Eval("ID") %>&yet=false')">【<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("fromName"))) %>】<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("subject"))) %></a></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
<div id="more2" runat="server" align="right"><a href="board.aspx?listUrl=mymsg.aspx" target="mainframe">更多…</a></div>
</div>
<h4>近期日程</h4><div id="box3">
<asp:Label ID="norc" runat="server" />
<asp:Repeater ID="Repeater3" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><a href="javascript:top.showDetail('myCalendar.aspx','rcdetail.aspx?id=<%# Eval("ID") %>')" style="color:<%# setColor(Eval("startTime")) %>"><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("subject"))) %></a></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
<div id="more3" runat="server" align="right"><a href="board.aspx?listUrl=myCalendar.aspx" target="mainframe">更多…</a></div>
</div>
</asp:Panel>
</td>
<td><iframe name="mainframe" src="<%= ViewState["mfsrc"] %>" width="100%" height="600" frameborder="0"></iframe></td>
</tr>
</table>
<div id="pop" style="display:none;position:absolute;left:240px;top:90px;width:480px;background:#fff;border:1px solid #888">
<div align="right"><a href="javascript:closePop()">关闭</a></div>
<iframe name="popframe" width="100%" height="360" frameborder="0"></iframe>
</div>
<iframe name="cbframe" style="display:none"></iframe>
</form>
</body>
</html>
