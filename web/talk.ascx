<%@ Control Language="C#" Inherits="talk" AutoEventWireup="false" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="FredCK.FCKeditorV2" Assembly="FredCK.FCKeditorV2" %>
<h4>讨论</h4>
<asp:Repeater id="rptReplys" runat="server">
    <ItemTemplate>
    <div>
        <b><%# makeName((System.Data.DataRowView)Container.DataItem) %></b>
        <span><%# DataBinder.Eval(Container.DataItem, "TimeMark", "{0:yyyy-MM-dd HH:mm}") %></span>
        <%# (bool)DataBinder.Eval(Container.DataItem, "OnlyForMaker") ? "(仅发布人可见)" : "" %>
        <asp:ImageButton id="ibDelReply" runat="server" ImageUrl="images/del_gray.gif" AlternateText="删除" OnClick="DelReply"></asp:ImageButton>
        <div><%# DataBinder.Eval(Container.DataItem, "Content") %></div>
    </div>
    </ItemTemplate>
</asp:Repeater>
<FCKeditorV2:FCKeditor id="content" runat="server"></FCKeditorV2:FCKeditor>
<asp:CheckBox id="cbOnlyForMaker" runat="server" Text="仅发布人可见"></asp:CheckBox>
<asp:Button id="btnReply" runat="server" Text="回复"></asp:Button>
