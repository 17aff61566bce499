<%@ Page Language="C#" Inherits="usersAdm" AutoEventWireup="false" %>
<html>
<head><title>用户权限设置</title>
<script type="text/javascript">
function mon(r) { r.style.backgroundColor = '#eef3ff'; }
function mout(r) { r.style.backgroundColor = ''; }
function setUnits(tb) {
  var d = event.srcElement || event.target, t = document.getElementById(tb), n = d.options[d.selectedIndex].text;
  if (d.selectedIndex > 0 && (',' + t.value + ',').indexOf(',' + n + ',') < 0) t.value = t.value == '' ? n : t.value + ',' + n;
  d.selectedIndex = 0;
  return false;
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<h3><%= ViewState["title"] %></h3>
<asp:DataGrid id="dgUsers" runat="server" AutoGenerateColumns="False" Width="100%">
<Columns>
<asp:BoundColumn DataField="ID" HeaderText="编号" ReadOnly="True" />
<asp:BoundColumn DataField="name" HeaderText="姓名" ReadOnly="True" />
<asp:BoundColumn DataField="unitname" HeaderText="机构" ReadOnly="True" />
<asp:TemplateColumn HeaderText="主管">
<ItemTemplate><asp:CheckBox runat="server" Enabled="False" Checked='<%# Eval("IsRector") %>' /></ItemTemplate>
<EditItemTemplate><asp:CheckBox id="Checkbox2" runat="server" Checked='<%# Eval("IsRector") %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="系统管理">
<ItemTemplate><asp:CheckBox runat="server" Enabled="False" Checked='<%# Eval("sysAdm") %>' /></ItemTemplate>
<EditItemTemplate><asp:CheckBox id="Checkbox3" runat="server" Checked='<%# Eval("sysAdm") %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="上传">
<ItemTemplate><asp:CheckBox runat="server" Enabled="False" Checked='<%# Eval("enUpload") %>' /></ItemTemplate>
<EditItemTemplate><asp:CheckBox id="Checkbox4" runat="server" Checked='<%# Eval("enUpload") %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="短信">
<ItemTemplate><asp:CheckBox runat="server" Enabled="False" Checked='<%# Eval("allowSendSms") %>' /></ItemTemplate>
<EditItemTemplate><asp:CheckBox id="Checkbox5" runat="server" Checked='<%# Eval("allowSendSms") %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="级别">
<ItemTemplate><%# Eval("powerLev") %></ItemTemplate>
<EditItemTemplate><asp:DropDownList id="Dropdownlist5" runat="server" DataSource='<%# SecLevel %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="管理机构">
<ItemTemplate><%# getUnitNames((System.Data.DataRowView)Container.DataItem) %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="Textbox1" runat="server" Columns="16" Text='<%# getUnitNames((System.Data.DataRowView)Container.DataItem) %>' /><asp:DropDownList id="Dropdownlist1" runat="server" /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="手机">
<ItemTemplate><%# Eval("mobilePhone") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tb2" runat="server" Columns="12" Text='<%# Eval("mobilePhone") %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="邮箱">
<ItemTemplate><%# Eval("Mail") %></ItemTemplate>
<EditItemTemplate><asp:TextBox id="tb3" runat="server" Columns="18" Text='<%# Eval("Mail") %>' /></EditItemTemplate>
</asp:TemplateColumn>
<asp:EditCommandColumn HeaderText="编辑" EditText="编辑" UpdateText="更新" CancelText="取消" />
<asp:TemplateColumn HeaderText="密码/状态">
<ItemTemplate><asp:ImageButton id="ibPwdReset" runat="server" ImageUrl="images/lock.gif" ToolTip="重置为初始密码" OnClick="PwdReset" />
<asp:ImageButton id="ibSwitch" runat="server" OnClick="SwitchStatus" /></ItemTemplate>
</asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
