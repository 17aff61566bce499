<%@ Page Language="C#" Inherits="makecalendar" AutoEventWireup="false" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="FredCK.FCKeditorV2" Assembly="FredCK.FCKeditorV2" %>
<html>
<head>
<title>日程</title>
</head>
<body>
<form id="Form1" runat="server">
<h3><%= ViewState["title"] %></h3>
<table>
<tr><td>主题：</td><td><asp:TextBox id="tbSubject" runat="server" Width="400px"></asp:TextBox></td></tr>
<tr><td>类型：</td><td><asp:DropDownList id="dplClass" runat="server"></asp:DropDownList></td></tr>
<tr><td>时间：</td><td><asp:TextBox id="tbStartTime" runat="server"></asp:TextBox> (yyyy-MM-dd HH:mm)</td></tr>
<tr><td>内容：</td><td><FCKeditorV2:FCKeditor id="content" runat="server"></FCKeditorV2:FCKeditor></td></tr>
<tr><td></td><td><asp:Button id="btnSubmit" runat="server" Text="保存"></asp:Button></td></tr>
</table>
</form>
</body>
</html>
