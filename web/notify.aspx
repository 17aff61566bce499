<%@ Page Language="C#" Inherits="notify" AutoEventWireup="true" %>
<html>
<head><title>新消息提醒</title></head>
<body>
<form id="Form1" runat="server">
<span id="msg" runat="server"></span>
</form>
</body>
</html>
