Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports bc.MySub
Imports bc.PageSub

Partial Class msgdetail
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Message ID from the query string, read again on every request including postbacks, so the
    ''' delete handler works on the same ID; a non-numeric value is replaced by "0".
    ''' </summary>
    Dim smsid As String
    ''' <summary>
    ''' When this query value is "true", fillDetail does not record the current user as a reader.
    ''' </summary>
    Dim yet As String
    ''' <summary>
    ''' Details are filled only on the first load; on postbacks the button handlers rely on the
    ''' labels, which keep their values from that first render.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        smsid = Request.QueryString("smsid")
        yet = Request.QueryString("yet")
        If Not IsNumeric(smsid) Then
            ToShowMsg("参数错误！", "err")
            smsid = "0"
        End If
        If Not IsPostBack Then
            fillDetail(smsid)
        End If
    End Sub
    ''' <summary>
    ''' Loads one sms row by ID, fills the labels, the reply and mail buttons and the attachment
    ''' list, then marks the message as read by the current user.
    ''' </summary>
    Sub fillDetail(ByVal theId As String)
        Dim dt As DataTable
        dt = DB.SelectToDT("select * from sms where ID = " & theId)
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                Dim _files, _subj, _fromId As String
                ' A user may view the message if their ID appears pipe-wrapped in Users (user 7
                ' matches "|3|7|" through "|7|") or if they are the sender.
                If Not IsPostBack And _
                objToStr(dt.Rows(0)("Users"), "").IndexOf("|" & Session("userInfo")("ID") & "|") < 0 And _
                 dt.Rows(0)("FromID") <> Session("userInfo")("ID") Then
                    ToShowMsg("你无权查看该消息！", "err")
                End If
                lblNum.Text = theId
                ' The sender ID is kept in lblFrom.CssClass so that btnReply_Click can read it
                ' back after a postback without querying again.
                _fromId = objToStr(dt.Rows(0)("FromID"), "")
                _subj = objToStr(dt.Rows(0)("subject"), "")
                lblSubj.Text = Server.HtmlEncode(_subj)
                ' The content is added as a literal without encoding, so stored markup renders as
                ' HTML, unlike the subject.
                conTd.Controls.Add(New LiteralControl((objToStr(dt.Rows(0)("content"), ""))))
                lblFrom.Text = DB.getNameById(_fromId)
                lblFrom.CssClass = _fromId
                lblSendTime.Text = MySub.DateToStr(dt.Rows(0)("SendTime"), "&nbsp;", "yyyy-MM-dd HH:mm")
                ' The SMS reply button stays visible only if Smsable allows it and the sender's
                ' number passes IsPhone; the number is passed to top.sendsms.
                btnSmsReply.Visible = Smsable()
                If btnSmsReply.Visible Then
                    Dim _ReplyNum As String
                    _ReplyNum = DB.getTelById(_fromId)
                    btnSmsReply.Visible = bc.SmsTask.IsPhone(_ReplyNum)
                    btnSmsReply.Attributes.Add("onclick", "return top.sendsms('" & _ReplyNum & "');")
                End If
                btnMail.Visible = AllowMail()
                If btnMail.Visible Then
                    Dim _mail As String
                    _mail = DB.getMailById(_fromId)
                    btnMail.Visible = bc.MailTask.IsMail(_mail)
                    ' Single and double quotes in the subject become full-width lookalikes so they
                    ' cannot end the JavaScript string literal.
                    btnMail.Attributes.Add("onclick", "return top.sendmail('" & _mail & "','Re：" & _subj.Replace("'", "＇").Replace("""", "〃") & "');")
                End If
                ' Files holds entries separated by "|", each "serverName#displayName", for example
                ' "a1.pdf#Report.pdf|". The trailing pipe is trimmed, and entries without "#" are
                ' skipped.
                _files = objToStr(dt.Rows(0)("Files"), "")
                If _files <> "" Then
                    Dim arr As String()
                    arr = _files.TrimEnd("|").Split("|")
                    Dim msgFile As String
                    Dim i As Integer = 0
                    For Each msgFile In arr
                        If msgFile.Split("#").Length > 1 Then
                            Dim serverFileName As String
                            serverFileName = msgFile.Split("#")(0)
                            Dim fileLink As New HtmlControls.HtmlAnchor
                            fileLink.HRef = "UploadFiles/" & serverFileName
                            fileLink.InnerText = msgFile.Split("#")(1)
                            fileLink.Style.Add("margin-right", "5px")
                            fileLink.Target = "_blank"
                            ' The icon is picked by the text after the last dot ("a1.pdf" gives
                            ' fileico/pdf.gif), with unknown.gif as the fallback; every icon after
                            ' the first starts on a new line.
                            FilesTd.Controls.Add(New LiteralControl(IIf(i > 0, "<br>", "") & "<img align=absMiddle src='images/fileico/" & serverFileName.Substring(serverFileName.LastIndexOf(".") + 1) & ".gif' onerror=this.src='images/fileico/unknown.gif' style='margin-right:3px;margin-bottom:2px;'>"))
                            FilesTd.Controls.Add(fileLink)
                            i += 1
                        End If
                    Next

                Else
                    FilesTr.Visible = False
                End If
                ' readYet is reread and the user ID is appended in pipe-wrapped form: "" becomes
                ' "|7|" and "|3|" becomes "|3|7|". The parent list frame is then reloaded to show
                ' the change.
                If yet <> "true" Then
                    Dim _yet As String
                    _yet = objToStr(DB.ScalarToObj("select readYet from sms where ID = " & smsid), "")
                    If _yet.IndexOf("|" & Session("userInfo")("ID") & "|") = -1 Then
                        _yet = _yet & IIf(_yet = "", "|", "") & Session("userInfo")("ID") & "|"
                        DB.ExecuteNonQuery("update sms set readYet = '" & _yet.Replace("'", "''") & "' where ID = " & smsid)
                        Response.Write("<script>try{parent.listframe.dg_reload();}catch(e){}</script>")
                    End If
                End If
            Else
                ToShowMsg("该信息不存在，可能已被删除！", "err")
            End If
        Else
            ToShowMsg("数据库读取错误！", "err")
        End If
    End Sub


    Private Sub btnReply_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReply.Click
        ' The subject is HTML-decoded back from the label, trimmed to 45 with trimStr, and
        ' prefixed "Re：" for the compose page.
        Response.Redirect("msg.aspx?replyid=" & lblFrom.CssClass & "&subject=" & _
                         Server.UrlEncode("Re：" & trimStr(Server.HtmlDecode(lblSubj.Text), 45)))
    End Sub

    Protected Sub btnFw_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFw.Click
        ' Reads smsid straight from the request rather than from the smsid field.
        Response.Redirect("msg.aspx?fwid=" & Request("smsid") & "&subject=" & _
                        Server.UrlEncode("Fw：" & trimStr(Server.HtmlDecode(lblSubj.Text), 45)))
    End Sub

    ''' <summary>
    ''' Removes only the current user from Users; the row itself is deleted only once the sender has
    ''' deleted it from the outbox and no recipients remain.
    ''' </summary>
    Private Sub btnDelSms_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelSms.Click
        Dim dt As DataTable
        dt = DB.SelectToDT("select [Users],[Files] from sms where ID = " & smsid)
        If dt Is Nothing Then ToShowMsg("数据读取错误！", "err")
        If dt.Rows.Count < 1 Then
            ToShowMsg("当前消息可能已被删除！", "err")
        End If
        Dim userIDs() As String
        Dim remainingIDs, _files As String
        Dim i As Integer
        userIDs = objToStr(dt.Rows(0)("Users"), "").Split("|")
        remainingIDs = ""
        ' Rebuilds the list without the current user: for user 7, "|3|7|" splits into "", "3",
        ' "7", "" and becomes "|3|"; if user 7 was the only recipient, the result is "".
        For i = 0 To userIDs.GetUpperBound(0)
            If (userIDs(i) <> "") And userIDs(i) <> CStr(Session("userInfo")("ID")) Then
                remainingIDs = remainingIDs & "|" & userIDs(i) & ""
            End If
        Next
        If remainingIDs <> "" Then
            remainingIDs = remainingIDs & "|"
        End If
        DB.ExecuteNonQuery("update sms set Users = '" & remainingIDs.Replace("'", "''") & "' where  ID= " & smsid)
        _files = objToStr(dt.Rows(0)("Files"), "")
        ' Execute returns the number of affected rows, so attachments are cleaned up only when the
        ' row was actually deleted.
        If DB.Execute("delete from sms where ID = " & smsid & " and deletedFromOutBox = true and (Users = '' or Users is null)") > 0 Then
            If _files <> "" Then
                Dim arr As String()
                arr = _files.TrimEnd("|").Split("|")
                Dim msgFile As String
                For Each msgFile In arr
                    If msgFile <> "" Then
                        Dim serverFileName As String
                        serverFileName = msgFile.Split("#")(0)
                        Try
                            Dim fileInfo As New System.IO.FileInfo(Server.MapPath(".") & "\UploadFiles\" & serverFileName)
                            If fileInfo.Exists Then
                                ' This no-op update counts the remaining rows whose Files contain
                                ' the server name as a substring; the file is deleted from disk
                                ' only when that count is 0. Any error during the check or the
                                ' deletion is ignored.
                                If DB.Execute("update sms set sendTime = sendTime where Files like '%" & serverFileName.Replace("'", "''") & "%'") = 0 Then
                                    fileInfo.Delete()
                                End If
                            End If
                        Catch

                        End Try
                    End If
                Next
            End If
        End If
        ' Shows the success message with a link back to the message board and reloads the list
        ' frame.
        ToShowMsg("删除成功！<a href='board.aspx?listUrl=mymsg.aspx' target='_parent'>返回""我的消息""</a><script>try{parent.listframe.dg_reload();}catch(e){}</script>", "succ")
    End Sub
End Class
