<%@ Page Language="C#" Inherits="Admin" AutoEventWireup="false" %>
<%@ Register TagPrefix="iewc" Namespace="Microsoft.Web.UI.WebControls" Assembly="Microsoft.Web.UI.WebControls" %>
<html>
<head><title>系统设置</title>
<script type="text/javascript">
function $f(id) { return document.getElementById(id); }
// The page sits in the shell's mainframe, which grows with the shown tab.
function set_height() { var f = window.frameElement; if (f) f.height = Math.max(600, document.body.scrollHeight + 20); }
// The same-grade box means nothing when the mode already takes everyone (3).
function setOption(span, dpl) { $f(span).style.display = dpl.value == '3' ? 'none' : ''; }
function toggleSmsArea(cb) { $f('smsArea').style.display = cb.checked ? '' : 'none'; }
function setAuthArea() { $f('authArea').style.display = $f('cbNeedAuth').checked ? '' : 'none'; }
function queryAccount() {
  var d = $f('detail'), x = new XMLHttpRequest();
  d.innerHTML = '正在查询…';
  x.open('GET', 'agent.aspx?plat=' + $f('dplSmsType').value + '&uid=' + encodeURIComponent($f('tbUserID').value) + '&pwd=' + encodeURIComponent($f('tbPass').value) + '&t=' + new Date().getTime());
  x.onreadystatechange = function () { if (x.readyState == 4) d.innerHTML = x.status == 200 ? x.responseText : '查询失败！'; };
  x.send();
}
window.onload = function () {
  setOption('spanAssign', $f('dplAssignMode')); setOption('spanBrowse', $f('dplBrowseMode'));
  toggleSmsArea($f('cbEnSms')); setAuthArea(); set_height();
};
</script>
</head>
<body>
<form id="Form1" runat="server">
<iewc:TabStrip id="mytab" runat="server" TargetID="theMP" AutoPostBack="False">
  <iewc:Tab Text="常规设置" />
  <iewc:Tab Text="短信设置" />
  <iewc:Tab Text="邮件设置" />
  <iewc:Tab Text="软件注册" />
</iewc:TabStrip>
<iewc:MultiPage id="theMP" runat="server">
<iewc:PageView runat="server">
<table>
<tr><td>公司简称：</td><td><asp:TextBox id="tbname" runat="server" /></td></tr>
<tr><td>公司全称：</td><td><asp:TextBox id="tbFullname" runat="server" Width="300px" /></td></tr>
<tr><td>系统名称：</td><td><asp:TextBox id="tbSysName" runat="server" /></td></tr>
<tr><td>初始密码：</td><td><asp:TextBox id="tbInitpass" runat="server" MaxLength="50" /> 新用户和重置密码后的密码</td></tr>
<tr><td>分派任务：</td><td><asp:DropDownList id="dplAssignMode" runat="server">
  <asp:ListItem Value="0">不能给他人分派任务</asp:ListItem>
  <asp:ListItem Value="1">可给直接下属分派任务</asp:ListItem>
  <asp:ListItem Value="2">可给所有下属分派任务</asp:ListItem>
  <asp:ListItem Value="3">可给所有人分派任务</asp:ListItem>
</asp:DropDownList> <span id="spanAssign"><asp:CheckBox id="cbSameGrade1" runat="server" Text="同级之间也可分派" /></span></td></tr>
<tr><td>查看任务和日程：</td><td><asp:DropDownList id="dplBrowseMode" runat="server">
  <asp:ListItem Value="0">只能查看自己的</asp:ListItem>
  <asp:ListItem Value="1">可查看直接下属的</asp:ListItem>
  <asp:ListItem Value="2">可查看所有下属的</asp:ListItem>
  <asp:ListItem Value="3">可查看所有人的</asp:ListItem>
</asp:DropDownList> <span id="spanBrowse"><asp:CheckBox id="cbSameGrade2" runat="server" Text="同级之间也可查看" /></span></td></tr>
<tr><td>登录方式：</td><td><asp:DropDownList id="dplLoginMode" runat="server">
  <asp:ListItem Value="inputName">输入用户名</asp:ListItem>
  <asp:ListItem Value="selectName">从列表中选择用户名</asp:ListItem>
</asp:DropDownList></td></tr>
<tr><td>任务回复：</td><td><asp:CheckBox id="cbEnReMark" runat="server" Text="允许回复任务" /><br />
  <asp:CheckBoxList id="cbEnDelReply" runat="server" RepeatLayout="Flow" RepeatDirection="Horizontal">
    <asp:ListItem Value="1">可删除自己的回复</asp:ListItem>
    <asp:ListItem Value="2">任务发起人可删除其任务的所有回复</asp:ListItem>
    <asp:ListItem Value="3">系统管理员可删除所有回复</asp:ListItem>
  </asp:CheckBoxList></td></tr>
<tr><td>任务类型：</td><td><asp:TextBox id="tbTaskType" runat="server" Width="300px" /> 以分号分隔</td></tr>
<tr><td>信息类别：</td><td><asp:TextBox id="tbInfoType" runat="server" Width="300px" /> 以分号分隔</td></tr>
<tr><td>快捷链接：</td><td>
  网址 <asp:TextBox id="tbUrl1" runat="server" Width="200px" /> 名称 <asp:TextBox id="tbTxt1" runat="server" /><br />
  网址 <asp:TextBox id="tbUrl2" runat="server" Width="200px" /> 名称 <asp:TextBox id="tbTxt2" runat="server" /><br />
  网址 <asp:TextBox id="tbUrl3" runat="server" Width="200px" /> 名称 <asp:TextBox id="tbTxt3" runat="server" /></td></tr>
<tr><td></td><td><asp:Button id="btnSet" runat="server" Text="保存设置" /></td></tr>
</table>
<div id="prom" runat="server">局域网内可用以下地址访问本系统：<ul id="urlul" runat="server"></ul></div>
</iewc:PageView>
<iewc:PageView runat="server">
<asp:CheckBox id="cbEnSms" runat="server" Text="启用手机短信功能" />
<div id="smsArea">
<table>
<tr><td>短信平台：</td><td><asp:DropDownList id="dplSmsType" runat="server">
  <asp:ListItem Value="A">短信平台A</asp:ListItem>
  <asp:ListItem Value="B">短信平台B</asp:ListItem>
  <asp:ListItem Value="C">短信平台C</asp:ListItem>
  <asp:ListItem Value="Z">定制开发的短信接口</asp:ListItem>
</asp:DropDownList></td></tr>
<tr><td>账户名：</td><td><asp:TextBox id="tbUserID" runat="server" /></td></tr>
<tr><td>密码：</td><td><asp:TextBox id="tbPass" runat="server" TextMode="Password" />
  <input id="dl" type="button" runat="server" value="查询账户状态" onclick="queryAccount();" /></td></tr>
<tr><td></td><td><div id="detail" runat="server"></div></td></tr>
<tr><td>短信通知：</td><td><asp:CheckBox id="cbTaskNotify" runat="server" Text="新任务" />
  <asp:CheckBox id="cbFinish" runat="server" Text="任务完成" />
  <asp:CheckBox id="cbEdit" runat="server" Text="任务修改" /></td></tr>
</table>
</div>
<asp:Button id="btnSmsSet" runat="server" Text="保存短信设置" />
<asp:Button id="btnDownloadLog" runat="server" Text="下载短信日志" />
<asp:Button id="btnDelLog" runat="server" Text="删除短信日志" />
<asp:Button id="btnErrLog" runat="server" Text="查看错误日志" />
</iewc:PageView>
<iewc:PageView runat="server">
<table>
<tr><td>发件邮箱：</td><td><asp:TextBox id="tbFromEamil" runat="server" Width="200px" /></td></tr>
<tr><td>发件人名称：</td><td><asp:TextBox id="tbDisplayName" runat="server" /></td></tr>
<tr><td>SMTP服务器：</td><td><asp:TextBox id="tbSmtpHost" runat="server" Width="200px" />
  端口 <asp:TextBox id="tbSmtpPort" runat="server" Width="50px" Text="25" />
  <asp:CheckBox id="cbSSL" runat="server" Text="使用SSL" /></td></tr>
<tr><td></td><td><asp:CheckBox id="cbNeedAuth" runat="server" Text="SMTP服务器需要身份验证" /></td></tr>
<tr id="authArea"><td>认证帐号：</td><td><asp:TextBox id="tbUserName" runat="server" />
  密码 <asp:TextBox id="tbPassWord" runat="server" TextMode="Password" /></td></tr>
<tr><td>邮件通知：</td><td><asp:CheckBox id="mailTaskNotify" runat="server" Text="新任务" />
  <asp:CheckBox id="mailFinishNotify" runat="server" Text="任务完成" />
  <asp:CheckBox id="mailEditNotify" runat="server" Text="任务修改" /></td></tr>
<tr><td></td><td><asp:Button id="btnSaveMailSetting" runat="server" Text="保存邮件设置" />
  <asp:Button id="smtpTest" runat="server" Text="发送测试邮件" /></td></tr>
</table>
</iewc:PageView>
<iewc:PageView runat="server">
<asp:Label id="lblMsg" runat="server" Text="本软件已注册。" />
<asp:Panel id="pnlReg" runat="server">
<table>
<tr><td>机器码：</td><td><asp:TextBox id="tbMcode" runat="server" ReadOnly="True" Width="240px" /></td></tr>
<tr><td>注册码：</td><td><asp:TextBox id="tbRegcode" runat="server" TextMode="MultiLine" Rows="4" Width="400px" /></td></tr>
<tr><td></td><td><asp:Button id="btnReg" runat="server" Text="注册" /></td></tr>
</table>
</asp:Panel>
</iewc:PageView>
</iewc:MultiPage>
</form>
</body>
</html>
