<%@ Page Language="C#" Inherits="InfoDetail" AutoEventWireup="false" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="FredCK.FCKeditorV2" Assembly="FredCK.FCKeditorV2" %>
<script runat="server">
// Mono keeps a naming container's name table when a child's ID changes after a lookup (.NET refreshes it),
// so the delete buttons renamed in ItemDataBound are not found when their click comes back; adding a control
// to each comment refreshes it.
protected override void OnLoad(EventArgs e) {
    base.OnLoad(e);
    foreach (Control item in rptOpition.Controls) item.Controls.Add(new LiteralControl());
}
</script>
<html>
<head>
<title><%= ViewState["title"] %></title>
<script type="text/javascript">
// The comment editor is absent while the user may not comment (disOpin shows why).
function showReply() { var w = document.getElementById('writeOpin'); if (w) w.style.display = ''; }
</script>
</head>
<body>
<form id="Form1" runat="server">
<asp:DataList id="dlDoc" runat="server" Width="100%">
    <ItemTemplate>
        <h3><%# Eval("title") %></h3>
        <div>发布人：<%# getAuthName((System.Data.DataRowView)Container.DataItem) %>　时间：<%# Eval("buildTime", "{0:yyyy-MM-dd HH:mm}") %>　类别：<%# Eval("infoType") %>　密级：<%# Eval("secLev") %>　点击：<%# Eval("clickTimes") %></div>
        <hr />
        <div><%# Eval("content") %></div>
    </ItemTemplate>
</asp:DataList>
<div>
    <input id="btnEdit" type="button" runat="server" value="编辑" />
    <input id="btnReply" type="button" runat="server" value="发表评论" onclick="showReply();" />
</div>
<div id="OpinArea" runat="server">
    <asp:Repeater id="rptOpition" runat="server">
        <HeaderTemplate><h4>评论</h4></HeaderTemplate>
        <ItemTemplate>
            <div><b><%# getAuthName((System.Data.DataRowView)Container.DataItem) %></b>　<%# Eval("buildTime", "{0:yyyy-MM-dd HH:mm}") %>
                <asp:ImageButton id="ibDelOpin" runat="server" OnClick="DelOpin" ImageUrl="images/delete.gif" ImageAlign="AbsMiddle"></asp:ImageButton></div>
            <div><%# Eval("content") %></div>
            <hr />
        </ItemTemplate>
    </asp:Repeater>
    <asp:Label id="disOpin" runat="server" Visible="False" Text="你已连续发表了多条评论，请等待他人评论后再发表！"></asp:Label>
    <div id="writeOpin" runat="server" style="display:none">
        <FCKeditorV2:FCKeditor id="content" runat="server" Height="160px"></FCKeditorV2:FCKeditor>
        <asp:Button id="btnSubmit" runat="server" Text="发 表"></asp:Button>
    </div>
</div>
</form>
</body>
</html>
