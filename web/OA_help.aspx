<%@ Page Language="C#" Inherits="help" AutoEventWireup="false" %>
<html>
<head><title>帮助</title></head>
<body>
<form id="Form1" runat="server">
<h3>帮助<span id="subject_txt" runat="server"></span></h3>
<asp:Label ID="lblMsg" runat="server" Visible="false" />
<asp:Panel ID="index" runat="server" Visible="false">
<p>登录后的主界面。上方工具栏切换各功能模块，左侧显示待办任务、新消息和近期日程，点击“退出”注销登录。</p>
</asp:Panel>
<asp:Panel ID="InfoCenter" runat="server" Visible="false">
<p>按信息类别浏览已发布的信息，点击标题查看内容和评论；作者可以编辑自己发布的信息。</p>
</asp:Panel>
<asp:Panel ID="InfoEdit" runat="server" Visible="false">
<p>填写标题、类别、密级和正文后发布信息；可指定阅读人，不指定时按密级开放；可设置是否允许评论。</p>
</asp:Panel>
<asp:Panel ID="tasklist" runat="server" Visible="false">
<p>按页签查看进行中、已超期、未开始、已完成的任务和我发布的任务，点击任务标题在下方查看详细内容并处理。</p>
</asp:Panel>
<asp:Panel ID="makeTask" runat="server" Visible="false">
<p>填写任务主题、起止时间、类别、重要程度、执行人和内容后保存。</p>
</asp:Panel>
<asp:Panel ID="myCalendar" runat="server" Visible="false">
<p>查看自己的日程安排，点击编辑图标修改日程；也可查看下属的日程。</p>
</asp:Panel>
<asp:Panel ID="makeCalendar" runat="server" Visible="false">
<p>填写日程的时间、主题和内容后保存。</p>
</asp:Panel>
<asp:Panel ID="contactList" runat="server" Visible="false">
<p>查看和查找联系人，点击邮箱或手机号码可直接发送邮件或短信。</p>
</asp:Panel>
<asp:Panel ID="makeContact" runat="server" Visible="false">
<p>填写联系人的姓名、单位、电话、邮箱等信息，可上传照片。</p>
</asp:Panel>
<asp:Panel ID="msg" runat="server" Visible="false">
<p>选择接收人，填写内容后发送内部消息。</p>
</asp:Panel>
<asp:Panel ID="mail" runat="server" Visible="false">
<p>选择或填写收件人地址，填写主题和正文后发送电子邮件。</p>
</asp:Panel>
<asp:Panel ID="msms" runat="server" Visible="false">
<p>填写手机号码和短信内容后发送手机短信。</p>
</asp:Panel>
<asp:Panel ID="orgTree" runat="server" Visible="false">
<p>左侧显示组织机构树，点击机构或人员在右侧查看和维护。</p>
</asp:Panel>
<asp:Panel ID="unit" runat="server" Visible="false">
<p>在机构上点击鼠标右键，可新建、修改、删除机构和人员。</p>
</asp:Panel>
<asp:Panel ID="usersAdm" runat="server" Visible="false">
<p>设置用户的权限级别、上传、系统管理和短信权限，可重置密码或禁用用户。</p>
</asp:Panel>
<asp:Panel ID="admin" runat="server" Visible="false">
<p>设置单位名称、系统名称、初始密码、登录方式、任务和信息类别、快速入口、邮件和短信等系统参数。</p>
</asp:Panel>
<asp:Panel ID="templetEdit" runat="server" Visible="false"></asp:Panel>
<asp:Panel ID="templet" runat="server" Visible="false"></asp:Panel>
<asp:Panel ID="searchInAll" runat="server" Visible="false"></asp:Panel>
<asp:Panel ID="searchInTem" runat="server" Visible="false"></asp:Panel>
<asp:Panel ID="SaveCond" runat="server" Visible="false"></asp:Panel>
<asp:Panel ID="prodforedit" runat="server" Visible="false"></asp:Panel>
<asp:Panel ID="prodtree" runat="server" Visible="false"></asp:Panel>
</form>
</body>
</html>
