<%@ Page Language="C#" Inherits="home" AutoEventWireup="false" %>
<html>
<head><title>首页</title>
<style type="text/css">
.block { width: 100%; margin-bottom: 8px; border: 1px solid #9cf; }
.headtxt { font-weight: bold; background: #eef5ff; }
.rtd { text-align: right; background: #eef5ff; }
.ltd { width: 4px; background: #eef5ff; }
.date { color: #888; }
.dot { color: #36c; }
</style>
</head>
<body>
<form id="Form1" runat="server">
<div id="Div1" runat="server">
<table width="100%"><tr><td id="panel" runat="server">
<span id="smsIcon" runat="server"></span>
<div id="infos" runat="server"></div>
</td></tr></table>
</div>
</form>
</body>
</html>
