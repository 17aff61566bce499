<%@ Page Language="C#" Inherits="notify" AutoEventWireup="true" %>
<html>
<head><title>新消息提醒</title></head>
<body>
<form id="Form1" runat="server">
<p><img src="images/prom.gif" alt="" /> <span id="msg" runat="server"></span></p>
<p><a href="javascript:window.close();">关闭</a></p>
</form>
</body>
</html>
