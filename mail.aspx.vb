' Lets a signed-in user compose and send a mail from this page. The first load fills two recipient
' pickers, one from user rows that have a mail value and one from contacts the current user may
' see, then checks whether mail can be sent and shows either the form or a notice. The send
' button's own text serves as page state: after a send it reads "继续", so the next click restores
' the form instead of sending again. Sender name and mail account come from the session's
' "userInfo" entry.
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Data

Partial Public Class mail
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Private replyID As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            Dim userID As String
            ' When the session's upload flag is false, the editor loads an alternate configuration
            ' file and the prompt is hidden.
            If Not Session("userInfo")("enUpload") Then
                content.CustomConfigurationsPath = Request.ApplicationPath.TrimEnd("/") & "/Fckeditor/disall.js"
                prompt.Visible = False
            End If

            For Each drUser As DataRow In users.Rows
                ' Rows whose mail is empty or null fall into the empty case and are skipped.
                Select Case bc.MySub.objToStr(drUser("mail"), "")
                    Case ""
                    Case Else
                        dplUsers.Items.Add(New WebControls.ListItem(drUser("name"), drUser("mail")))
                End Select
            Next
            If dplUsers.Items.Count > 0 Then
                ' Each insert goes to index 0, so the three items end up ordered 0, -1, -2 from
                ' the top, ahead of the real addresses.
                dplUsers.Items.Insert(0, New WebControls.ListItem("[清除]", "-2"))
                dplUsers.Items.Insert(0, New WebControls.ListItem("[全选]", "-1"))
                dplUsers.Items.Insert(0, New WebControls.ListItem("-选择用户-", "0"))
                dplUsers.Attributes.Add("onchange", "setAddrs()")
            Else
                dplUsers.Visible = False
            End If

            userID = Session("userInfo")("ID")
            Dim idValue As Long
            ' Only a number reaches the query text; a non-numeric ID such as "abc" becomes 0.
            If Not Long.TryParse(userID, idValue) Then userID = "0"
            ' Private contacts of this user plus all public ones, public first, where the email is
            ' longer than six characters and has "@" after its first character.
            Dim dt As DataTable = DB.SelectToDT("select [name],email from contact where ((UserID = " & userID & " and pub = false) or pub = true) and len(email) > 6 and instr(email,'@') > 1 order by pub desc,[name]")
            For Each dr As DataRow In dt.Rows
                dplContact.Items.Add(New WebControls.ListItem(bc.MySub.trimStr(dr("name"), 15), dr("email")))
            Next
            If dplContact.Items.Count > 0 Then
                dplContact.Items.Insert(0, New WebControls.ListItem("[清除]", "-2"))
                dplContact.Items.Insert(0, New WebControls.ListItem("[全选]", "-1"))
                dplContact.Items.Insert(0, New WebControls.ListItem("-选择联系人-", "0"))
                dplContact.Attributes.Add("onchange", "setAddrs()")
            Else
                dplContact.Visible = False
            End If

            InitMailBox()
        End If
    End Sub


    Public Sub InitMailBox()
        btnSend.Attributes("onclick") = "return sending();"
        Dim pm As String = ""
        ' With no usable send settings, the form and button are hidden and only the notice shows.
        If Not Mailable() Then pm = "系统中尚未设置有效的邮件发送选项！"
        If pm <> "" Then
            divMsg.InnerHtml = "<div style='color:#e40;margin:10em auto 400px'><img src='images/prom.gif' align='absmiddle' /> " & pm & "</div>"
            divMsg.Attributes("class") = "msgArea"
            sendBox.Attributes("class") = "hide"
            btnSend.Visible = False
        Else
            divMsg.Attributes("class") = "hide"
            sendBox.Attributes("class") = ""
            btnSend.Visible = True
            addrs.Attributes("onpropertychange") = "setBox(this);"
            ' The "to" and "subject" query values prefill the form.
            If Request.QueryString("to") <> "" Then addrs.Text = Request.QueryString("to")
            If Request.QueryString("subject") <> "" Then tbSubject.Text = Request.QueryString("subject")
        End If
    End Sub

    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend.Click
        If btnSend.Text = "继续" Then
            divMsg.Attributes("class") = "hide"
            sendBox.Attributes("class") = ""
            prompt.Attributes("class") = ""
            btnSend.Text = "发送"
            btnSend.Attributes("onclick") = "return sending();"
            ' Re-runs setBox on the address box once the restored form renders.
            Page.ClientScript.RegisterStartupScript(Me.GetType, System.Guid.NewGuid.ToString, _
            "<script language=""JavaScript"">setBox($f('addrs'));</script>")
        Else
            Dim msg As String
            Dim mailAccount As String

            Try
                Dim subject As String = tbSubject.Text.Trim
                ' An empty subject is replaced by a placeholder.
                If subject = "" Then subject = "[无主题]"
                mailAccount = bc.MySub.objToStr(Session("userInfo")("Mail"), "")
                Dim mailTask As New bc.MailTask(addrs.Text.Trim, content.Value, subject, Session("userInfo")("Name"), Nothing, mailAccount)
                msg = mailTask.SendMail

            Catch ex As Exception
                ' A failure's message is shown in the same area a success message would use.
                msg = ex.Message
            End Try
            divMsg.InnerHtml = msg
            divMsg.Attributes("class") = "msgArea"
            sendBox.Attributes("class") = "hide"
            prompt.Attributes("class") = "hide"
            btnSend.Text = "继续"
            ' Clearing the handler lets the "继续" click post back without the client-side sending()
            ' check.
            btnSend.Attributes("onclick") = ""

        End If
    End Sub
End Class
