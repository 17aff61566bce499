' Renders and saves the administrator settings page: company and system names, initial password,
' assignment and browse modes, task and info types, quick links, the SMS account, the mail server
' and registration. Each setting is a row of the setting table, keyed by keyword with a single val
' column, and is mirrored in the shared ClientSide.Vars dictionary. setSetting fills the form from
' Vars on the first load. Each save handler writes the table first and copies values into Vars
' only after that write succeeds. The general settings are written in one transaction, while the
' SMS, mail and registration settings go row by row through DB.ExecuteNonQuery.
Imports System.Data.OleDb
Imports bc

Partial Public Class Admin
    Inherits ClientSide
    ''' <summary>
    ''' Three display labels for low, medium and high, indexed 0 to 2.
    ''' </summary>
    Public ReadOnly SecLevel() As String = New String() {"低", "中", "高"}

    ''' <summary>
    ''' Runs on every request. Control wiring and setSetting run only on the first GET, so stored
    ''' values do not overwrite posted ones before a save handler reads them. The URL list is
    ''' rebuilt on every request because literal controls added at runtime are not kept in view
    ''' state.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim listed As Integer
        Dim ip As System.Net.IPAddress
        ' Late-bound lookup of the admin flag inside the session's user info. A user without it
        ' gets the error message through ToShowMsg.
        If Not Session("userInfo")("sysAdm") Then ToShowMsg("该页面要求具有数据维护权限!", "err")

        listed = 0

        Dim urlPrefix As String
        Dim sip As String

        If Not Me.IsPostBack Then
            Me.theMP.Attributes.Add("onSelectedIndexChange", "JScript:set_height();")
            ' Client-side guard: a password shorter than 3 characters shows an alert, and
            ' returning false cancels the postback.
            btnSet.Attributes.Add("onclick", "if(" & tbInitpass.ClientID & ".value.length < 3) {alert('初始密码长度必须介于3到50位之间!');return false;}")
            Me.setSetting()
            ' When Vars("reged") is false, the registration panel stays visible and shows the
            ' machine code from DB.makeMachineCode in tbMcode.
            If ClientSide.Vars("reged") Then
                pnlReg.Visible = False
            Else
                lblMsg.Visible = False
                Me.tbMcode.Text = DB.makeMachineCode()
            End If
            dplAssignMode.Attributes.Add("onchange", "setOption('spanAssign',this);")
            dplBrowseMode.Attributes.Add("onchange", "setOption('spanBrowse',this);")

            btnDelLog.Attributes.Add("onclick", "return confirm('确定删除短信日志记录吗？');")
            ' TrimEnd("\") keeps the joined path from getting a doubled backslash. The error-log
            ' button appears only when ErrorLog.txt exists at the application root.
            btnErrLog.Visible = System.IO.File.Exists(Me.Request.PhysicalApplicationPath.TrimEnd("\") & "\ErrorLog.txt")
            If btnErrLog.Visible Then
                btnErrLog.Attributes.Add("onclick", "window.open('ErrorLog.txt');")
            End If
            cbEnSms.Attributes.Add("onclick", "toggleSmsArea(this);")
            cbNeedAuth.Attributes.Add("onclick", "setAuthArea();")
        End If

        For Each ip In System.Net.Dns.GetHostEntry(Server.MachineName).AddressList
            sip = ip.ToString
            If sip = "127.0.0.1" Then Continue For
            If sip.Length > 15 Or sip.Length < 7 Then Continue For
            urlPrefix = Request.Url.AbsoluteUri.Replace(Request.Url.Host, ip.ToString)
            urlPrefix = urlPrefix.Substring(0, urlPrefix.LastIndexOf("/")) & "/login.aspx"
            urlul.Controls.Add(New LiteralControl("<li><a href='" & Server.HtmlEncode(urlPrefix) & "' target='_blank'>" & Server.HtmlEncode(urlPrefix) & "</a></li>"))
            listed += 1
            ' listed reaches 3 after the third link, so at most three links are shown.
            If listed > 2 Then Exit For
        Next
        ' With no usable address, the whole parent of the list is cleared and replaced by a single
        ' notice.
        If listed = 0 Then
            With urlul.Parent
                .Controls.Clear()
                .Controls.Add(New LiteralControl("<img src='images/info.gif' align='absmiddle' />程序无法读取到服务器有效的IP地址！"))
            End With
        End If

    End Sub

    ''' <summary>
    ''' Saves the general settings. Required fields are checked before any database work. All rows
    ''' are then updated in one transaction, and Vars is changed only after Commit. Any exception,
    ''' including the ones thrown for empty task or info types, rolls back every update made by this
    ''' click and shows the exception's message.
    ''' </summary>
    Private Sub btnSet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSet.Click
        Dim tran As OleDbTransaction
        Dim cmd As OleDbCommand
        Dim comAbbName As String = tbname.Text.Trim
        Dim comFullName As String = tbFullname.Text.Trim
        Dim initpass, links, enDelReply As String
        Dim sysname As String = tbSysName.Text.Trim
        initpass = tbInitpass.Text
        enDelReply = ""
        Dim item As System.Web.UI.WebControls.ListItem
        ' Selected values are joined with no separator. setSetting restores each item by searching
        ' for its value anywhere in this string.
        For Each item In cbEnDelReply.Items
            If item.Selected Then
                enDelReply &= item.Value
            End If
        Next

        ' The short company name and the initial password are checked before the connection is
        ' opened, so these failures touch nothing.
        If comAbbName = "" Then
            Me.DisplayAlert("必须输入公司简称!")
            Exit Sub
        End If
        If initpass = "" Then
            DisplayAlert("初始密码不能为空!")
            Exit Sub
        End If
        ' Builds "url|text;url|text", adding only rows whose URL passes IsUrl; the text part may
        ' be empty. If rows 1 and 3 are valid, this gives "u1|t1;u3|t3", and TrimEnd removes the
        ' last ';'. setSetting reads entries back in order, so row 3 then reappears in slot 2.
        links = ""
        If IsUrl(tbUrl1.Text.Trim) Then
            links &= tbUrl1.Text.Trim & "|" & tbTxt1.Text.Trim & ";"
        End If
        If IsUrl(tbUrl2.Text.Trim) Then
            links &= tbUrl2.Text.Trim & "|" & tbTxt2.Text.Trim & ";"
        End If
        If IsUrl(tbUrl3.Text.Trim) Then
            links &= tbUrl3.Text.Trim & "|" & tbTxt3.Text.Trim & ";"
        End If
        links = links.TrimEnd(";")

        ' Free-text values have each single quote doubled so the value stays one SQL string
        ' literal.
        cmd = New OleDbCommand("update setting set val='" & comAbbName.Replace("'", "''") & "' where keyword='comAbbName'")
        cmd.Connection = DB.Conn
        cmd.Connection.Open()
        ' The transaction is begun on the same open connection, and the one reused command carries
        ' it for every update below. The Finally block closes the connection on both paths.
        tran = cmd.Connection.BeginTransaction()
        cmd.Transaction = tran
        Try
            cmd.ExecuteNonQuery()
            cmd.CommandText = "update setting set val='" & comFullName.Replace("'", "''") & "' where keyword='comFullName'"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "update setting set val='" & sysname.Replace("'", "''") & "' where keyword='sysName'"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "update setting set val='" & initpass.Replace("'", "''") & "' where keyword='initPass'"
            cmd.ExecuteNonQuery()
            ' This row is written again below in "mode|flag" form inside the same transaction, so
            ' the committed value is that later one.
            cmd.CommandText = "update setting set val='" & dplAssignMode.SelectedValue & "' where keyword='assignMode'"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "update setting set val='" & dplLoginMode.SelectedValue & "' where keyword='loginMode'"
            cmd.ExecuteNonQuery()
            ' Concatenating a Boolean stores "True" or "False"; setSetting converts it back when
            ' assigning to Checked.
            cmd.CommandText = "update setting set val='" & cbEnReMark.Checked & "' where keyword='enReMark'"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "update setting set val='" & enDelReply & "' where keyword='enDelReply'"
            cmd.ExecuteNonQuery()

            ' The stored form is "mode|flag", for example "2|1" for mode 2 with the same-grade box
            ' checked. setSetting splits on "|" and treats a missing flag as unchecked.
            Dim assignMode As String = dplAssignMode.SelectedValue & "|" & IIf(cbSameGrade1.Checked, "1", "0")
            cmd.CommandText = "update setting set val='" & assignMode & "' where keyword='assignMode'"
            cmd.ExecuteNonQuery()

            Dim browseMode As String = dplBrowseMode.SelectedValue & "|" & IIf(cbSameGrade2.Checked, "1", "0")
            cmd.CommandText = "update setting set val='" & browseMode & "' where keyword='browseMode'"
            cmd.ExecuteNonQuery()
            ' Trimming spaces and semicolons removes leading and trailing separators, for example
            ' " ;a;b; " becomes "a;b". Quotes are removed rather than doubled. An empty result
            ' throws, which rolls back everything written so far.
            Dim sTaskType As String = tbTaskType.Text.Trim(New Char() {" "c, ";"c}).Replace("'", "")
            If sTaskType = "" Then
                Throw New Exception("必须至少填写一个任务类型！")
            End If
            cmd.CommandText = "update setting set val='" & sTaskType & "' where keyword='taskType'"
            cmd.ExecuteNonQuery()
            Dim sInfoType As String = tbInfoType.Text.Trim(New Char() {" "c, ";"c}).Replace("'", "")
            If sInfoType = "" Then
                Throw New Exception("必须至少填写一个信息类别！")
            End If
            cmd.CommandText = "update setting set val='" & sInfoType & "' where keyword='infoType'"
            cmd.ExecuteNonQuery()
            cmd.CommandText = "update setting set val='" & links.Replace("'", "''") & "' where keyword='links'"
            cmd.ExecuteNonQuery()

            ' Commit happens before Vars changes, so a failed save leaves the in-memory settings
            ' matching the table.
            tran.Commit()

            ' Compares against the old Vars values, so this must run before those values are
            ' overwritten below. RefreshCache is called only when either mode string actually
            ' changed.
            If ClientSide.Vars("assignMode") <> assignMode Or ClientSide.Vars("browseMode") <> browseMode Then
                Me.RefreshCache()
            End If

            ClientSide.Vars("initPass") = initpass
            ClientSide.Vars("comFullName") = comFullName
            ClientSide.Vars("comAbbName") = comAbbName
            ClientSide.Vars("sysName") = sysname
            ClientSide.Vars("assignMode") = assignMode
            ClientSide.Vars("browseMode") = browseMode
            ClientSide.Vars("loginMode") = dplLoginMode.SelectedValue
            ClientSide.Vars("enReMark") = cbEnReMark.Checked
            ClientSide.Vars("enDelReply") = enDelReply
            ClientSide.Vars("taskType") = sTaskType
            ClientSide.Vars("infoType") = sInfoType
            ClientSide.Vars("links") = links
            DisplayAlert("保存成功！")
        Catch ex As Exception
            ' Discards every update from this click, including the rows written before the failing
            ' statement.
            tran.Rollback()
            DisplayAlert("保存失败!原因是：\n" & ex.Message)
        Finally
            cmd.Connection.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Fills every settings control from Vars; Page_Load calls it only on the first GET. Assigning
    ''' SelectedValue with a value that is not in the list raises an exception, so stored mode,
    ''' login and platform values must match the list items.
    ''' </summary>
    Public Sub setSetting()
        Me.tbInitpass.Text = ClientSide.Vars("initPass")
        Me.tbFullname.Text = ClientSide.Vars("comFullName")
        Me.tbSysName.Text = ClientSide.Vars("sysName")
        Me.tbname.Text = ClientSide.Vars("comAbbName")

        Dim sAssignMode As String = ClientSide.Vars("assignMode")
        ' Splits the "mode|flag" form written by btnSet_Click. "2|1" selects mode 2 and checks the
        ' box, while a bare "2" leaves it unchecked.
        Dim tmp() As String = sAssignMode.Split("|")
        Me.dplAssignMode.SelectedValue = tmp(0)
        Me.cbSameGrade1.Checked = False
        If tmp.Length > 1 Then
            If tmp(1) = "1" Then Me.cbSameGrade1.Checked = True
        End If

        Dim sBrowseMode As String = ClientSide.Vars("browseMode")
        tmp = sBrowseMode.Split("|")
        Me.dplBrowseMode.SelectedValue = tmp(0)
        Me.cbSameGrade2.Checked = False
        If tmp.Length > 1 Then
            If tmp(1) = "1" Then Me.cbSameGrade2.Checked = True
        End If

        Me.dplLoginMode.SelectedValue = ClientSide.Vars("loginMode")
        Me.cbEnReMark.Checked = ClientSide.Vars("enReMark")
        Dim sEnDelReply As String = ClientSide.Vars("enDelReply")
        Dim item As System.Web.UI.WebControls.ListItem
        ' Selection is by substring: an item is selected when its value occurs anywhere in the
        ' joined string. For example, a stored "13" selects the items valued "1" and "3".
        For Each item In cbEnDelReply.Items
            item.Selected = (sEnDelReply.IndexOf(item.Value) > -1)
        Next
        Me.tbTaskType.Text = ClientSide.Vars("taskType")
        Me.tbInfoType.Text = ClientSide.Vars("infoType")
        Me.cbEnSms.Checked = ClientSide.Vars("enSms")
        Me.dplSmsType.SelectedValue = ClientSide.Vars("smsPlatform")
        Me.tbUserID.Text = ClientSide.Vars("smsUserID")
        Me.tbPass.Text = ClientSide.Vars("smsPwd")
        ' A password-mode box does not render its Text back, so the value attribute is also set to
        ' keep the stored password in the field.
        Me.tbPass.Attributes.Add("value", ClientSide.Vars("smsPwd"))
        Me.cbTaskNotify.Checked = ClientSide.Vars("smsTaskNotify")
        Me.cbFinish.Checked = ClientSide.Vars("smsFinishNotify")
        Me.cbEdit.Checked = ClientSide.Vars("smsEditNotify")
        Dim sLinks As String = ClientSide.Vars("links")
        ' Splits on ';' and then '|' with empty entries removed, filling at most three link rows.
        ' An entry such as "url|" yields one element, so only the URL box is filled.
        If Not String.IsNullOrEmpty(sLinks) Then
            Dim links() As String = sLinks.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim sUrl As String = links(0)
            Dim arr() As String = sUrl.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            Me.tbUrl1.Text = arr(0)
            If arr.Length > 1 Then Me.tbTxt1.Text = arr(1)
            If links.Length > 1 Then
                sUrl = links(1)
                arr = sUrl.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                Me.tbUrl2.Text = arr(0)
                If arr.Length > 1 Then Me.tbTxt2.Text = arr(1)
            End If
            If links.Length > 2 Then
                sUrl = links(2)
                arr = sUrl.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                Me.tbUrl3.Text = arr(0)
                If arr.Length > 1 Then Me.tbTxt3.Text = arr(1)
            End If
        End If
        ' The mail settings are held in Vars as a MailSetting object, not as text, so they are
        ' cast rather than parsed.
        If ClientSide.Vars("mailSetting") IsNot Nothing Then
            Dim ms As MailSetting = CType(ClientSide.Vars("mailSetting"), MailSetting)
            tbFromEamil.Text = ms.Email
            tbDisplayName.Text = ms.DisplayName
            tbSmtpHost.Text = ms.SmtpHost
            tbSmtpPort.Text = ms.SmtpPort
            cbSSL.Checked = ms.EnableSSL
            cbNeedAuth.Checked = ms.NeedAuthentication
            tbUserName.Text = ms.UserName
            tbPassWord.Text = ms.PassWord
            tbPassWord.Attributes.Item("value") = ms.PassWord
            mailTaskNotify.Checked = ms.TaskNotify
            mailFinishNotify.Checked = ms.TaskFinishNotify
            mailEditNotify.Checked = ms.TaskEditNotify
        End If
    End Sub

    ''' <summary>
    ''' The code is written to the regCode row only after DB.ValidateRegcode accepts it.
    ''' Vars("reged") and the panel change only when that write reports success.
    ''' </summary>
    Private Sub btnReg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReg.Click
        Dim regcode As String = Me.tbRegcode.Text
        If DB.ValidateRegcode(regcode) Then
            If DB.ExecuteNonQuery("update setting set val = '" & regcode.Replace("'", "''") & "' where keyword = 'regCode'") Then
                ClientSide.Vars("reged") = True
                pnlReg.Visible = False
                lblMsg.Visible = True
                DisplayAlert("注册成功!")
            Else
                DisplayAlert("注册码正确，但在保存时遇到问题，请重新登录后再注册。")
            End If
        Else
            DisplayAlert("注册码不正确!\n注册方法详见：http://vendor.example")
        End If
    End Sub

    ''' <summary>
    ''' The enabled flag is saved and copied into Vars first. This happens even if the account
    ''' fields are then rejected, so turning SMS off needs no account data.
    ''' </summary>
    Private Sub btnSmsSet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSmsSet.Click
        Dim enSms As Boolean = cbEnSms.Checked
        ' Boolean.ToString stores "True" or "False", matching the format that btnSet_Click uses.
        If Not DB.ExecuteNonQuery("update setting set val = '" & enSms.ToString & "' where keyword = 'enSms'") Then
            DisplayAlert("保存设置失败！") : Exit Sub
        End If
        ClientSide.Vars("enSms") = enSms
        If enSms Then

            Dim smsType As String = Me.dplSmsType.SelectedValue
            Dim userID As String = Me.tbUserID.Text.Trim
            Dim pass As String = Me.tbPass.Text.Trim
            ' Re-setting the value attribute keeps the typed password visible after this postback.
            Me.tbPass.Attributes.Item("value") = Me.tbPass.Text
            If userID = "" Or pass = "" Then
                DisplayAlert("必须输入账户名和密码！") : Exit Sub
            End If
            ' These rows are written one by one with no transaction. Only the user ID and password
            ' results decide whether Vars is updated.
            Dim success1 As Boolean = DB.ExecuteNonQuery("update setting set val = '" & smsType.Replace("'", "''") & "' where keyword = 'smsPlatform'")
            Dim success2 As Boolean = DB.ExecuteNonQuery("update setting set val = '" & userID.Replace("'", "''") & "' where keyword = 'smsUserID'")
            Dim success3 As Boolean = DB.ExecuteNonQuery("update setting set val = '" & pass.Replace("'", "''") & "' where keyword = 'smsPwd'")
            DB.ExecuteNonQuery("update setting set val = '" & cbTaskNotify.Checked.ToString & "' where keyword = 'smsTaskNotify'")
            DB.ExecuteNonQuery("update setting set val = '" & cbFinish.Checked.ToString & "' where keyword = 'smsFinishNotify'")
            DB.ExecuteNonQuery("update setting set val = '" & cbEdit.Checked.ToString & "' where keyword = 'smsEditNotify'")

            ' On failure, Vars keeps the previous account, even though some of the other rows may
            ' already have been written.
            If Not success2 Or Not success3 Then
                DisplayAlert("短信账户名或密码保存失败！") : Exit Sub
            End If
            ClientSide.Vars("smsPlatform") = smsType
            ClientSide.Vars("smsUserID") = userID
            ClientSide.Vars("smsPwd") = pass
            ClientSide.Vars("smsTaskNotify") = cbTaskNotify.Checked
            ClientSide.Vars("smsFinishNotify") = cbFinish.Checked
            ClientSide.Vars("smsEditNotify") = cbEdit.Checked
        End If
        DisplayAlert("短信设置已保存！")
    End Sub

    ''' <summary>
    ''' Streams smslog.csv as a download. The response is cleared so that only the file bytes are
    ''' sent, and buffering is turned off so the file is written straight out. The file name's UTF-8
    ''' bytes are URL-encoded so the non-ASCII name survives in the header.
    ''' </summary>
    Private Sub btnDownloadLog_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDownloadLog.Click
        Dim appPath As String = Me.Request.PhysicalApplicationPath.TrimEnd("\") & "\App_Data\smslog.csv"
        If System.IO.File.Exists(appPath) Then
            Try
                Dim fileinfo As New System.IO.FileInfo(appPath)
                Response.Clear()
                Response.ClearHeaders()
                Response.ClearContent()
                Response.Buffer = False
                Dim encodedFilename As String = System.Web.HttpUtility.UrlEncode(System.Text.Encoding.UTF8.GetBytes("短信发送日志.csv"))
                Response.AddHeader("Content-Type", "text/csv")
                Response.AddHeader("Content-Disposition", "attachment; filename=" & encodedFilename)
                ' Content-Length comes from FileInfo, so the browser knows the full size before
                ' the body arrives.
                Response.AddHeader("Content-Length", fileinfo.Length.ToString())
                Response.WriteFile(appPath)
                Response.Flush()
                Response.End()
            Catch ex As Exception
                DisplayAlert(ex.Message)
            End Try
        Else
            DisplayAlert("暂时没有短信发送日志！")
        End If
    End Sub

    ''' <summary>
    ''' File.Delete raises no error when the file is already missing. Both log buttons are hidden
    ''' afterwards.
    ''' </summary>
    Private Sub btnDelLog_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnDelLog.Click
        Dim appPath As String = Me.Request.PhysicalApplicationPath.TrimEnd("\") & "\App_Data\smslog.csv"
        System.IO.File.Delete(appPath)
        Me.btnDownloadLog.Visible = False
        Me.btnDelLog.Visible = False
    End Sub

    ''' <summary>
    ''' Sends a test message built from the form's current, unsaved values. The message goes from
    ''' the sender address to that same address, so nothing needs saving before the test.
    ''' </summary>
    Protected Sub smtpTest_Click(ByVal sender As Object, ByVal e As EventArgs) Handles smtpTest.Click
        Dim ms As MailSetting
        Try
            ms = Me.BuildMailSetting()
        Catch ex As Exception
            DisplayAlert(ex.Message)
            Exit Sub
        End Try
        ' Code page 936 is used for the sender's display name, the subject and the body.
        Dim charEncoder As System.Text.Encoding = System.Text.Encoding.GetEncoding(936)
        Dim fromMail As New System.Net.Mail.MailAddress(ms.Email, ms.DisplayName, charEncoder)

        Using message As New System.Net.Mail.MailMessage(fromMail, fromMail)
            message.Subject = ClientSide.Vars("comAbbName") & ClientSide.Vars("sysName") & "测试邮件"
            message.IsBodyHtml = True
            message.BodyEncoding = charEncoder
            message.SubjectEncoding = charEncoder
            message.Body = "恭喜！您在" & ClientSide.Vars("comAbbName") & ClientSide.Vars("sysName") & "中已正确设置了邮件发送选项。"

            Dim mailClient As New System.Net.Mail.SmtpClient
            mailClient.Host = ms.SmtpHost
            ' The port is set only when it is positive and not 25; otherwise SmtpClient keeps its
            ' default. For example, 465 is applied, while 0 or 25 leaves the default.
            If ms.SmtpPort > 0 And ms.SmtpPort <> 25 Then mailClient.Port = ms.SmtpPort
            ' Explicit credentials replace the default ones only when authentication is ticked.
            If ms.NeedAuthentication Then
                mailClient.UseDefaultCredentials = False
                mailClient.Credentials = New System.Net.NetworkCredential(ms.UserName, ms.PassWord)
            End If
            mailClient.EnableSsl = ms.EnableSSL
            Try
                mailClient.Send(message)
                DisplayAlert("邮件发送测试成功！")
            Catch ex As Exception
                DisplayAlert("邮件发送测试失败：" & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Serializes the built MailSetting to XML and stores it as one row. Vars receives the object
    ''' only when the database write succeeds.
    ''' </summary>
    Protected Sub btnSaveMailSetting_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveMailSetting.Click
        Dim ms As MailSetting
        Try
            ms = Me.BuildMailSetting()
        Catch ex As Exception
            DisplayAlert(ex.Message)
            Exit Sub
        End Try

        Dim sXml As String = XmlSerialize(ms)
        ' A single quote in the XML rejects the whole save instead of being doubled like the other
        ' text fields.
        If sXml.IndexOf("'") > -1 Then
            DisplayAlert("设置信息中不允许包含单引号等特殊字符！")
            Exit Sub
        End If
        If DB.ExecuteNonQuery("update setting set val = '" & sXml & "' where keyword = 'mailSetting'") Then
            ClientSide.Vars("mailSetting") = ms
            DisplayAlert("邮件设置已保存！")
        Else
            DisplayAlert("保存设置失败！")
        End If
    End Sub

    ''' <summary>
    ''' Reads the mail form into a new MailSetting. Each invalid input becomes an exception carrying
    ''' a user-facing message, which both callers show as ex.Message.
    ''' </summary>
    Private Function BuildMailSetting() As MailSetting
        Dim ms As New MailSetting
        ' Any exception from the Email setter is replaced with the invalid-address message.
        Try
            ms.Email = Me.tbFromEamil.Text.Trim
        Catch ex As Exception
            Throw New Exception("设置错误：发件邮箱地址输入无效！")
        End Try
        ms.DisplayName = Me.tbDisplayName.Text
        ms.SmtpHost = Me.tbSmtpHost.Text.Trim
        Try
            ' Integer.Parse throws on empty or non-numeric text, which becomes the port message.
            ms.SmtpPort = Integer.Parse(Me.tbSmtpPort.Text)
        Catch ex As Exception
            Throw New Exception("设置错误：SMTP端口号输入无效！")
        End Try
        ms.NeedAuthentication = Me.cbNeedAuth.Checked
        ms.UserName = Me.tbUserName.Text.Trim
        ms.PassWord = Me.tbPassWord.Text.Trim
        ' Re-setting the value attribute keeps the password in the box after this postback.
        Me.tbPassWord.Attributes.Item("value") = Me.tbPassWord.Text.Trim
        ms.EnableSSL = Me.cbSSL.Checked
        ' IsValid is checked before the notification flags are set, so those flags play no part in
        ' validation.
        If Not ms.IsValid Then
            Throw New Exception("邮件发送信息设置无效！必须填写SMTP服务器地址，且如果勾选了""SMTP服务器需要身份验证""，则至少还需要填写认证帐号。")
        End If
        ms.TaskNotify = Me.mailTaskNotify.Checked
        ms.TaskFinishNotify = Me.mailFinishNotify.Checked
        ms.TaskEditNotify = Me.mailEditNotify.Checked
        Return ms
    End Function

    ''' <summary>
    ''' Control fields bound to the page's server controls; WithEvents lets the Handles clauses
    ''' above attach to their events.
    ''' </summary>
    Protected WithEvents mytab As Microsoft.Web.UI.WebControls.TabStrip
    Protected WithEvents tbFullname As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbname As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbSysName As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbInitpass As System.Web.UI.WebControls.TextBox
    Protected WithEvents dplAssignMode As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cbSameGrade1 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents dplBrowseMode As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cbSameGrade2 As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbEnReMark As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbEnDelReply As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents tbTaskType As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbInfoType As System.Web.UI.WebControls.TextBox
    Protected WithEvents dplLoginMode As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tbUrl1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbTxt1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbUrl2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbTxt2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbUrl3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbTxt3 As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnSet As System.Web.UI.WebControls.Button
    Protected WithEvents cbEnSms As System.Web.UI.WebControls.CheckBox
    Protected WithEvents dplSmsType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tbUserID As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbPass As System.Web.UI.WebControls.TextBox
    Protected WithEvents dl As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents cbTaskNotify As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbEdit As System.Web.UI.WebControls.CheckBox
    Protected WithEvents cbFinish As System.Web.UI.WebControls.CheckBox
    Protected WithEvents btnDownloadLog As System.Web.UI.WebControls.Button
    Protected WithEvents btnDelLog As System.Web.UI.WebControls.Button
    Protected WithEvents btnErrLog As System.Web.UI.WebControls.Button
    Protected WithEvents btnSmsSet As System.Web.UI.WebControls.Button
    Protected WithEvents tbFromEamil As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbDisplayName As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbSmtpHost As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbSmtpPort As System.Web.UI.WebControls.TextBox
    Protected WithEvents cbNeedAuth As System.Web.UI.WebControls.CheckBox
    Protected WithEvents tbUserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbPassWord As System.Web.UI.WebControls.TextBox
    Protected WithEvents cbSSL As System.Web.UI.WebControls.CheckBox
    Protected WithEvents mailTaskNotify As System.Web.UI.WebControls.CheckBox
    Protected WithEvents mailEditNotify As System.Web.UI.WebControls.CheckBox
    Protected WithEvents mailFinishNotify As System.Web.UI.WebControls.CheckBox
    Protected WithEvents smtpTest As System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveMailSetting As System.Web.UI.WebControls.Button
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents tbMcode As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbRegcode As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnReg As System.Web.UI.WebControls.Button
    Protected WithEvents pnlReg As System.Web.UI.WebControls.Panel
    Protected WithEvents theMP As Microsoft.Web.UI.WebControls.MultiPage
    Protected WithEvents urlul As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents prom As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents tbAdditem As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnUpload As System.Web.UI.WebControls.Button
    Protected WithEvents btnDelitem As System.Web.UI.WebControls.Button
    Protected WithEvents btnAdditem As System.Web.UI.WebControls.Button
    Protected WithEvents UploadFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents detail As System.Web.UI.HtmlControls.HtmlGenericControl
End Class
