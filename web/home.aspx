<%@ Page Language="C#" Inherits="home" AutoEventWireup="false" %>
<html>
<head><title>首页</title></head>
<body>
<form id="Form1" runat="server">
<div id="Div1" runat="server">
<table><tr><td id="panel" runat="server">
<span id="smsIcon" runat="server"></span>
<div id="infos" runat="server"></div>
</td></tr></table>
</div>
</form>
</body>
</html>
