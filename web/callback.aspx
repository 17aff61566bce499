<%@ Page Language="C#" Inherits="callback" AutoEventWireup="false" %>
<html>
<head><title></title></head>
<body>
<form id="Form1" runat="server">
<div id="box1">
<asp:Label ID="nonerec" runat="server" />
<asp:Repeater ID="Repeater1" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><a href="javascript:top.showDetail('taskList.aspx','taskDetail.aspx?id=<%# Eval("ID") %>')" style="color:<%# setColor(Eval("endTime")) %>"><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("subject"))) %></a></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
<div id="more1" runat="server" align="right"><a href="board.aspx?listUrl=taskList.aspx" target="mainframe">更多…</a></div>
</div>
<div id="box2">
<asp:Label ID="nosms" runat="server" />
<asp:Repeater ID="Repeater2" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><a href="javascript:top.showDetail('mymsg.aspx','msgdetail.aspx?smsid=<%# Eval("ID") %>&yet=false')">【<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("fromName"))) %>】<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("subject"))) %></a></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
<div id="more2" runat="server" align="right"><a href="board.aspx?listUrl=mymsg.aspx" target="mainframe">更多…</a></div>
</div>
<div id="box3">
<asp:Label ID="norc" runat="server" />
<asp:Repeater ID="Repeater3" runat="server">
<HeaderTemplate><ul></HeaderTemplate>
<ItemTemplate><li><a href="javascript:top.showDetail('myCalendar.aspx','rcdetail.aspx?id=<%# Eval("ID") %>')" style="color:<%# setColor(Eval("startTime")) %>"><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("subject"))) %></a></li></ItemTemplate>
<FooterTemplate></ul></FooterTemplate>
</asp:Repeater>
<div id="more3" runat="server" align="right"><a href="board.aspx?listUrl=myCalendar.aspx" target="mainframe">更多…</a></div>
</div>
</form>
<script type="text/javascript">
if (parent != window && parent.refreshBoxes) parent.refreshBoxes(document);
</script>
</body>
</html>
