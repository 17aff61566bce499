Imports System.IO
Imports System.Xml.Serialization

Namespace bc

    ''' <summary>
    ''' Base page of the site: the page's DataCls, the settings cache (Vars), the cached users and
    ''' units tables, and the helpers the pages call unqualified.
    ''' </summary>
    Public Class ClientSide
        Inherits System.Web.UI.Page

        Public DB As New DataCls

        Private Shared _vars As Hashtable
        Friend Shared _users As DataTable
        Friend Shared _units As DataTable
        Private Shared ReadOnly lockObj As New Object

        ' Security levels, lowest first (the values of users.powerLev and docs.secLev).
        Private Shared ReadOnly Levels() As String = {"低", "中", "高"}

        ''' <summary>Settings from the setting table; Nothing for a missing key.</summary>
        Public Shared ReadOnly Property Vars() As Hashtable
            Get
                If _vars Is Nothing Then LoadVars()
                ' A failed read is not cached, so the next access tries again.
                If _vars Is Nothing Then Return New Hashtable
                Return _vars
            End Get
        End Property

        ''' <summary>All users, by unit and sortNum.</summary>
        Public Shared ReadOnly Property users() As DataTable
            Get
                If _users Is Nothing Then Call (New DataCls).RefreshUsers()
                Return _users
            End Get
        End Property

        ''' <summary>All units, by sortNum.</summary>
        Public Shared ReadOnly Property units() As DataTable
            Get
                If _units Is Nothing Then Call (New DataCls).RefreshUsers()
                Return _units
            End Get
        End Property

        ''' <summary>
        ''' Reads the setting table: 'True'/'False' become Boolean, mailSetting a MailSetting, and
        ''' reged tells whether the stored regCode is valid.
        ''' </summary>
        Private Shared Sub LoadVars()
            SyncLock lockObj
                Dim dc As New DataCls
                Dim dt As DataTable = dc.SelectToDT("select keyword,val from setting")
                If dt Is Nothing Then Return
                Dim h As Hashtable = Hashtable.Synchronized(New Hashtable)
                For Each dr As DataRow In dt.Rows
                    Dim k As String = CStr(dr("keyword"))
                    Dim v As String = IIf(IsDBNull(dr("val")), "", dr("val"))
                    If k = "mailSetting" Then
                        ' Left out (Nothing) when unset or unreadable.
                        Try
                            If v <> "" Then h(k) = New XmlSerializer(GetType(MailSetting)).Deserialize(New StringReader(v))
                        Catch ex As Exception
                        End Try
                    ElseIf v = "True" OrElse v = "False" Then
                        h(k) = Boolean.Parse(v)
                    Else
                        h(k) = v
                    End If
                Next
                h("reged") = dc.ValidateRegcode(CStr(h("regCode")))
                _vars = h
            End SyncLock
        End Sub

        ''' <summary>
        ''' Notes the site's URL for Application_End and sends a visitor with no signed-in user to
        ''' login.aspx (login.aspx and rereg.aspx are used before signing in).
        ''' </summary>
        Protected Overrides Sub OnPreInit(ByVal e As EventArgs)
            If Application("AppUrl") Is Nothing Then
                Application("AppUrl") = Request.Url.GetLeftPart(UriPartial.Authority) & AppRoot() & "login.aspx"
            End If
            Dim page As String = Path.GetFileName(Request.FilePath).ToLowerInvariant()
            If page <> "login.aspx" AndAlso page <> "rereg.aspx" AndAlso Context.Session IsNot Nothing _
                AndAlso Session("userInfo") Is Nothing Then
                Response.Redirect(AppRoot() & "login.aspx", True)
            End If
            MyBase.OnPreInit(e)
        End Sub

        Private Function AppRoot() As String
            Return Request.ApplicationPath.TrimEnd("/"c) & "/"
        End Function

        ''' <summary>Shows msg (HTML) as the whole page and ends the request.</summary>
        Public Sub ToShowMsg(ByVal msg As String, ByVal kind As String)
            Dim img As String
            Select Case kind
                Case "err" : img = "prom.gif"
                Case "succ" : img = "over.gif"
                Case Else : img = "info.gif"
            End Select
            Response.Clear()
            Response.ContentType = "text/html"
            Response.Write("<html><head><meta http-equiv='Content-Type' content='text/html; charset=utf-8' /><title>" &
                           IIf(kind = "err", "错误", "提示") & "</title></head><body>" &
                           "<div class='msg_" & kind & "' style='margin:6em auto;width:80%;padding:1em;border:1px solid #ccc;line-height:1.8'>" &
                           "<img src='images/" & img & "' align='absmiddle' /> " & msg & "</div></body></html>")
            Response.End()
        End Sub

        ''' <summary>Shows a client alert; "\n" in msg is a line break.</summary>
        Public Sub DisplayAlert(ByVal msg As String)
            Dim s As String = Regex.Replace(IIf(msg Is Nothing, "", msg), "\\(?!n)", "\\")
            s = s.Replace("""", "\""").Replace(vbCr, "").Replace(vbLf, "\n").Replace("</", "<\/")
            ClientScript.RegisterStartupScript(GetType(ClientSide), Guid.NewGuid.ToString,
                "<script type=""text/javascript"">alert(""" & s & """);</script>")
        End Sub

        Public Sub GiveFocus(ByVal ctrl As System.Web.UI.Control)
            ClientScript.RegisterStartupScript(GetType(ClientSide), "focus",
                "<script type=""text/javascript"">try{document.getElementById('" & ctrl.ClientID & "').focus();}catch(e){}</script>")
        End Sub

        ''' <summary>The SQL list of the security levels a user of powerLev may read, e.g. '低','中'.</summary>
        Public Function makeSqlStr(ByVal powerLev As String) As String
            ' An unset or unknown level reads the lowest only.
            Dim top As Integer = Math.Max(0, Array.IndexOf(Levels, powerLev))
            Dim s As String = ""
            For i As Integer = 0 To top
                s &= IIf(i = 0, "", ",") & "'" & Levels(i) & "'"
            Next
            Return s
        End Function

        ''' <summary>
        ''' Reloads the settings and the users and units tables, then fills Session("assignUsers")
        ''' (users the signed-in user may give tasks to) and Session("browseUsers") (users whose tasks
        ''' and calendar he may view) from assignMode and browseMode; both are Nothing on a read error.
        ''' </summary>
        Public Sub RefreshCache()
            LoadVars()
            DB.RefreshUsers()
            Session("assignUsers") = Nothing
            Session("browseUsers") = Nothing
            Dim ui As DataRow = Session("userInfo")
            If ui Is Nothing OrElse _users Is Nothing OrElse _units Is Nothing OrElse _vars Is Nothing Then Exit Sub
            Session("assignUsers") = PickUsers(CStr(_vars("assignMode")), ui, True)
            Session("browseUsers") = PickUsers(CStr(_vars("browseMode")), ui, False)
        End Sub

        ''' <summary>
        ''' Active users by mode "m|p": m 0 = none, 1 = direct subordinates, 2 = all subordinates,
        ''' 3 = everyone; p = "1" adds the same-grade users. A user leads his own unit when he is its
        ''' rector (IsRector), and the units listed in his manageUnit. Direct subordinates are the
        ''' members of the led units and the rectors of their child units; all subordinates are the
        ''' members of the led units and of every unit below them. Same grade: for a rector, the
        ''' rectors of the units beside his own; otherwise the other members of his unit.
        ''' </summary>
        Private Shared Function PickUsers(ByVal setting As String, ByVal ui As DataRow, ByVal withSelf As Boolean) As DataTable
            Dim parts() As String = IIf(String.IsNullOrEmpty(setting), "0", setting).Split("|"c)
            Dim mode As String = parts(0)
            Dim peers As Boolean = parts.Length > 1 AndAlso parts(1) = "1"
            Dim myId As String = CStr(ui("ID"))
            Dim found() As DataRow = _users.Select("ID=" & myId)
            Dim mine As DataRow = If(found.Length > 0, found(0), ui)
            Dim myUnit As String = CStr(mine("unitid"))
            Dim rector As Boolean = IsTrue(mine("IsRector"))

            Dim manage As String = IIf(IsDBNull(mine("manageUnit")), "", mine("manageUnit"))
            Dim led As New List(Of String)
            If rector Then led.Add(myUnit)
            For Each s As String In manage.Split("|"c)
                If IsNumeric(s) AndAlso Not led.Contains(s) Then led.Add(s)
            Next
            Dim below As List(Of String) = ChildUnits(led)
            If mode = "2" Then
                Dim level As List(Of String) = below
                Do While level.Count > 0
                    level = ChildUnits(level)
                    level.RemoveAll(Function(x) below.Contains(x))
                    below.AddRange(level)
                Loop
            End If
            ' Units beside my own: those with the same parent (unit 0 is the company itself).
            Dim beside As New List(Of String)
            beside.Add(myUnit)
            For Each u As DataRow In _units.Select("ID=" & myUnit)
                For Each sib As DataRow In _units.Select("parentID=" & CStr(u("parentID")))
                    beside.Add(CStr(sib("ID")))
                Next
            Next

            Dim dt As DataTable = _users.Clone()
            For Each u As DataRow In _users.Rows
                If Not IsTrue(u("active")) Then Continue For
                Dim uid As String = CStr(u("ID"))
                Dim unit As String = CStr(u("unitid"))
                Dim isRector As Boolean = IsTrue(u("IsRector"))
                Dim take As Boolean
                If uid = myId Then
                    take = withSelf
                Else
                    Select Case mode
                        Case "3"
                            take = True
                        Case "1"
                            take = led.Contains(unit) And Not (unit = myUnit And isRector) Or below.Contains(unit) And isRector
                        Case "2"
                            take = led.Contains(unit) And Not (unit = myUnit And isRector) Or below.Contains(unit)
                        Case Else
                            take = False
                    End Select
                    If Not take And peers Then
                        take = IIf(rector, isRector And beside.Contains(unit), Not isRector And unit = myUnit)
                    End If
                End If
                If take Then dt.ImportRow(u)
            Next
            Return dt
        End Function

        Private Shared Function ChildUnits(ByVal parents As List(Of String)) As List(Of String)
            Dim l As New List(Of String)
            For Each u As DataRow In _units.Rows
                If parents.Contains(CStr(u("parentID"))) AndAlso Not l.Contains(CStr(u("ID"))) Then l.Add(CStr(u("ID")))
            Next
            Return l
        End Function

        Private Shared Function IsTrue(ByVal o As Object) As Boolean
            If o Is Nothing OrElse IsDBNull(o) Then Return False
            Return CBool(o)
        End Function

        ''' <summary>Notes that the signed-in user has read the task now (ReadLog).</summary>
        Public Sub SetRead(ByVal taskId As String)
            Dim tid As Integer
            If Not Integer.TryParse(taskId, tid) Then Exit Sub
            Dim uid As Integer = Session("userInfo")("ID")
            If DB.ExecuteParams("update ReadLog set ReadTime = Now where TaskID = ? and UserID = ?", tid, uid) = 0 Then
                DB.ExecuteParams("insert into ReadLog (TaskID,UserID,ReadTime) values (?,?,Now)", tid, uid)
            End If
        End Sub

        ''' <summary>Links to write to the user (message, and SMS or mail where they can be sent).</summary>
        Public Function MakeImIcons(ByVal userId As Object, ByVal subject As String) As String
            If userId Is Nothing OrElse IsDBNull(userId) Then Return ""
            Dim uid As String = CStr(userId)
            If Not IsNumeric(uid) OrElse uid = CStr(Session("userInfo")("ID")) Then Return ""
            Dim subj As String = subject.Replace("'", "＇").Replace("""", "〃")
            Dim sb As New StringBuilder
            sb.Append("<a href='msg.aspx?replyid=" & uid & "&subject=" & Server.UrlEncode(subject) & "' title='发送消息'><img src='images/im_msg.gif' border='0' align='absmiddle' /></a>")
            If Smsable() Then
                Dim tel As String = DB.getTelById(uid)
                If SmsTask.IsPhone(tel) Then
                    sb.Append("<a href='javascript:void(0);' title='发送手机短信' onclick='return top.sendsms(""" & tel & """);'><img src='images/im_sms.gif' border='0' align='absmiddle' /></a>")
                End If
            End If
            If AllowMail() Then
                Dim mail As String = DB.getMailById(uid)
                If MailTask.IsMail(mail) Then
                    sb.Append("<a href='javascript:void(0);' title='发送邮件' onclick='return top.sendmail(""" & mail & """,""" & subj & """);'><img src='images/im_mail.gif' border='0' align='absmiddle' /></a>")
                End If
            End If
            Return sb.ToString
        End Function

        ''' <summary>SMS is on and the signed-in user may send it.</summary>
        Public Function Smsable() As Boolean
            Return IsTrue(Vars("enSms")) AndAlso IsTrue(Session("userInfo")("allowSendSms"))
        End Function

        ''' <summary>The signed-in user may write mail (valid mail settings).</summary>
        Public Function AllowMail() As Boolean
            Return Mailable()
        End Function

        ''' <summary>The saved mail settings are valid.</summary>
        Public Function Mailable() As Boolean
            Dim ms As MailSetting = TryCast(Vars("mailSetting"), MailSetting)
            Return ms IsNot Nothing AndAlso ms.IsValid
        End Function

        Public Shared Function IsUrl(ByVal s As String) As Boolean
            Return s IsNot Nothing AndAlso Regex.IsMatch(s, "^(https?|ftp)://[\w\-]+(\.[\w\-]+)*(:\d+)?(/[^\s'""<>|;]*)?$", RegexOptions.IgnoreCase)
        End Function

        Public Shared Function XmlSerialize(ByVal obj As Object) As String
            Using sw As New StringWriter
                Dim xs As New XmlSerializer(obj.GetType)
                xs.Serialize(sw, obj)
                Return sw.ToString
            End Using
        End Function

    End Class

End Namespace
