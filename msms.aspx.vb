' Builds an SMS sending page from the current session and the shared settings in
' bc.ClientSide.Vars. On first load it fills a user dropdown and a contact dropdown with phone
' numbers, prepares the send box through InitSmsBox and picks the client download link from the
' platform code. The send button has two states, told apart only by its text. In "发送" mode it
' hands the numbers and message to bc.SmsTask and shows the result. In "继续" mode it brings the
' form back.
Imports System.Web.UI.WebControls

Partial Class SmsPage
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Private designerPlaceholderDeclaration As System.Object

    Private replyID As String

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            ''初始化用户下拉列表框
            For Each row As DataRow In users.Rows
                ' objToStr falls back to "" for the phone value, so users without a mobile number
                ' never get a list entry.
                Dim phone = bc.MySub.objToStr(row("mobilePhone"), "")
                If Not phone = "" Then
                    dplUsers.Items.Add(New System.Web.UI.WebControls.ListItem(row("name"), row("mobilePhone")))
                End If
            Next
            If dplUsers.Items.Count > 0 Then
                ' Each insert goes at index 0, so the final order is "0" placeholder, "-1"
                ' select-all, "-2" clear, then the users. The client-side setNumbers handler
                ' receives these values.
                dplUsers.Items.Insert(0, New ListItem("[清除]", "-2"))
                dplUsers.Items.Insert(0, New ListItem("[全选]", "-1"))
                dplUsers.Items.Insert(0, New ListItem("-选择用户-", "0"))
                dplUsers.Attributes.Add("onchange", "setNumbers()")

            Else
                ' The dropdown is hidden when no user has a phone number.
                dplUsers.Visible = False
            End If

            ''初始化联系人下拉列表框
            Dim uid As String = Session("userInfo")("ID")
            ' Val followed by CLng turns a non-numeric ID into 0. The query returns the user's own
            ' private contacts plus every public one, keeping only 11-character numbers that start
            ' with '1', with public contacts listed first.
            Dim dtContact = DB.SelectToDT("select [name],tel from contact where ((UserID = " & CLng(Val(uid)) & _
            " and pub = false) or pub = true) and len(tel) = 11 and mid(tel,1,1) = '1' order by pub desc,[name]")
            For Each row As DataRow In dtContact.Rows
                ' Names are cut to 15 characters by trimStr, while the value keeps the full
                ' number.
                dplContact.Items.Add(New ListItem(bc.MySub.trimStr(row("name"), 15), row("tel")))
            Next
            If dplContact.Items.Count > 0 Then
                dplContact.Items.Insert(0, New ListItem("[清除]", "-2"))
                dplContact.Items.Insert(0, New ListItem("[全选]", "-1"))
                dplContact.Items.Insert(0, New ListItem("-选择联系人-", "0"))
                dplContact.Attributes.Add("onchange", "setNumbers()")
            Else
                dplContact.Visible = False
            End If

            ''加载发送文本框
            InitSmsBox()

            ''设置下载连接
            Select Case CStr(bc.ClientSide.Vars("smsPlatform"))
                ' A code that matches none of these cases leaves the link as the markup declares
                ' it.
                Case "A"
                    DownloadLink.HRef = "http://sms.example/download.aspx?file=smsclient.exe"
                Case "B"
                    DownloadLink.HRef = "http://sms.example/download.aspx?file=smsclient.rar"
                Case "C"
                    DownloadLink.HRef = "http://sms.example/download.aspx?file=smsclient_c.rar"
                Case "Z"
                    DownloadLink.Visible = False
            End Select

        End If
    End Sub

    ''' <summary>初始化发送文本框</summary>
    Public Sub InitSmsBox()
        btnSend.Attributes("onclick") = "return sending();"
        Dim msg As String = ""
        ' The checks run in order, and only the first failing one sets the notice.
        If Not bc.ClientSide.Vars("enSms") Then
            msg = "管理员禁止了短信功能！"
        ElseIf Not Session("userInfo")("allowSendSms") Then
            msg = "您没有发送短信的权限！"
        ElseIf bc.ClientSide.Vars("smsUserID") = "" Or bc.ClientSide.Vars("smsPwd") = "" Then
            msg = "由于未设置短信账号，暂不能发送短信！"
        End If

        ' A notice replaces the form and hides the button, so nothing can be sent.
        If Not msg = "" Then
            divMsg.InnerHtml = "<div style='color:#e40;margin:10em auto 400px'><img src='images/prom.gif' align='absmiddle' /> " & msg & "</div>"
            divMsg.Attributes("class") = "msgArea"
            sendBox.Attributes("class") = "hide"
            btnSend.Visible = False
        Else
            divMsg.Attributes("class") = "hide"
            sendBox.Attributes("class") = ""
            btnSend.Visible = True

            smsBody.Attributes("onpropertychange") = "setCount();"
            nums.Attributes("onpropertychange") = "setBox(this);"
            ' The "to" query value prefills the numbers only on a first load, so it never
            ' overwrites what the user typed before a postback.
            If Not Page.IsPostBack And Not Request.QueryString("to") = "" Then
                nums.Text = Request.QueryString("to")
            End If
        End If

    End Sub

    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend.Click
        ' The button text is the only state that tells the two modes apart.
        If btnSend.Text = "继续" Then
            divMsg.Attributes("class") = "hide"
            sendBox.Attributes("class") = ""
            btnSend.Text = "发送"
            btnSend.Attributes("onclick") = "return sending();"
            ' The GUID key makes each registration unique. This re-runs setBox and setCount so the
            ' restored form shows its counts.
            Page.ClientScript.RegisterStartupScript(Me.GetType, Guid.NewGuid.ToString, "<script language=""JavaScript"">setBox($f('nums'));setCount();</script>")
        Else
            Dim returns As String
            Try
                Dim numbers = nums.Text.Trim
                Dim msg = smsBody.Text.Trim
                Dim smsTask As New bc.SmsTask(numbers, msg, Session("userInfo")("Name"), Nothing)
                returns = smsTask.SendSms()
            Catch ex As Exception
                ' Any exception's message is shown in place of the send result.
                returns = ex.Message
            End Try
            divMsg.InnerHtml = returns
            divMsg.Attributes("class") = "msgArea"
            sendBox.Attributes("class") = "hide"
            btnSend.Text = "继续"
            ' The onclick is cleared so that the "继续" click posts back without the sending()
            ' check.
            btnSend.Attributes("onclick") = ""
        End If
    End Sub

End Class
