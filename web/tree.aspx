<%@ Page Language="C#" Inherits="tree" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head>
<title>选择用户</title>
<script type="text/javascript">
// Hands the names of the checked users (nodes "User_<ID>") to the opening page.
function pick() {
    var boxes = document.getElementById('tvOrg').getElementsByTagName('input'), names = [];
    for (var i = 0; i < boxes.length; i++) {
        var b = boxes[i];
        if (b.type == 'checkbox' && b.checked && b.value.indexOf('User_') == 0) names.push(b.nextSibling.innerText || b.nextSibling.textContent);
    }
    if (window.opener && !window.opener.closed) window.opener.addUsers(names);
    window.close();
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<iewc:TreeView id="tvOrg" runat="server" CheckBoxes="True">
    <iewc:TreeNode ID="Unit_0" Expanded="True"></iewc:TreeNode>
</iewc:TreeView>
<input id="btnOpen" type="button" runat="server" value="确定" onclick="pick();" />
</form>
</body>
</html>
