Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.Page
Imports bc


''' <summary>
''' Shows one sent message to its sender and lets the sender remove it from their outbox. Page_Load
''' reads smsid from the query string on every request, and on the first load fillDetail reads the
''' sms row, checks that FromID matches the session user's ID, and fills the labels, the content
''' cell and the attachment links. On postback, btnDelSms_Click uses the same smsid and repeats the
''' existence and ownership checks. It then either deletes the row and its unshared attachment files
''' or only flags the row as deleted from the outbox.
''' </summary>
Public Class msgdetail_outbox
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents lblSubj As WebControls.Label
    Protected WithEvents lblNum As WebControls.Label
    Protected WithEvents lblTo As WebControls.Label
    Protected WithEvents lblSendTime As WebControls.Label
    Protected WithEvents FilesTd As HtmlControls.HtmlTableCell
    Protected WithEvents FilesTr As HtmlControls.HtmlTableRow
    Protected WithEvents conTd As HtmlControls.HtmlTableCell
    Protected WithEvents btnDelSms As WebControls.Button
    Protected WithEvents Form1 As HtmlControls.HtmlForm

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' These are reset from the query string on every request, postbacks included, so the delete
    ''' handler works on the same ID the page was opened with.
    ''' </summary>
    Dim smsid, yet As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        smsid = Request.QueryString("smsid")
        yet = Request.QueryString("yet")
        If Not IsNumeric(smsid) Then ToShowMsg("参数错误！", "err")
        ' Details are built only on the first request; on postback the delete button handler does
        ' the work instead.
        If Not IsPostBack Then fillDetail(smsid)

    End Sub

    Sub fillDetail(ByVal theId As String)
        Dim dt As DataTable = DB.SelectToDT("select * from sms where ID = " & theId)
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                ' Only the sender may view: FromID is compared with the ID held in
                ' Session("userInfo").
                If Not IsPostBack And dt.Rows(0)("FromID") <> Session("userInfo")("ID") Then
                    ToShowMsg("你无权查看该消息！", "err")
                End If
                lblNum.Text = theId
                lblSubj.Text = Server.HtmlEncode(MySub.objToStr(dt.Rows(0)("subject"), ""))
                conTd.Controls.Add(New LiteralControl(MySub.objToStr(dt.Rows(0)("content"), "")))

                Dim oriUsers As String = MySub.objToStr(dt.Rows(0)("oriUsers"), "")
                Dim names As String = ""
                ' oriUsers holds user IDs separated by "|", possibly with outer bars. For example,
                ' "|3|7|" trims to "3|7", giving two name lookups joined as "name3,name7" once the
                ' trailing comma is removed. Empty entries are skipped.
                Dim userIDs As String() = oriUsers.Trim("|").Split("|")
                Dim userid As String
                For Each userid In userIDs
                    If userid <> "" Then names += DB.getNameById(userid) & ","
                Next
                lblTo.Text = names.TrimEnd(",")
                lblSendTime.Text = MySub.DateToStr(dt.Rows(0)("SendTime"), "&nbsp;", "yyyy-MM-dd HH:mm")

                Dim strFiles As String = MySub.objToStr(dt.Rows(0)("Files"), "")
                If strFiles <> "" Then
                    ' Each Files entry is "stored#display", and entries are separated by "|". For
                    ' example, "a1.doc#Report.doc|" gives one link to UploadFiles/a1.doc with the
                    ' text Report.doc. Entries without "#" are skipped.
                    Dim fileArray As String() = strFiles.TrimEnd("|").Split("|")
                    Dim file, name As String
                    Dim fileAnchor As HtmlControls.HtmlAnchor
                    Dim i As Integer
                    For Each file In fileArray
                        If file.Split("#").Length > 1 Then
                            name = file.Split("#")(0)
                            fileAnchor = New HtmlControls.HtmlAnchor
                            fileAnchor.HRef = "UploadFiles/" & name
                            fileAnchor.InnerText = file.Split("#")(1)
                            fileAnchor.Style.Add("margin-right", "5px")
                            fileAnchor.Target = "_blank"
                            ' The icon comes from the text after the last dot of the stored name,
                            ' so "a1.doc" uses images/fileico/doc.gif, with unknown.gif as the
                            ' fallback. The counter i puts a <br> before every icon except the
                            ' first.
                            FilesTd.Controls.Add(New LiteralControl(IIf(i > 0, "<br>", "") & "<img align=absMiddle src='images/fileico/" & name.Substring(name.LastIndexOf(".") + 1) & ".gif' onerror=this.src='images/fileico/unknown.gif' style='margin-right:3px;margin-bottom:2px;'>"))
                            FilesTd.Controls.Add(fileAnchor)
                            i += 1
                        End If
                    Next
                Else
                    ' The attachment row is hidden when the message has no files.
                    FilesTr.Visible = False
                End If
            Else
                ToShowMsg("该信息不存在，可能已被删除！", "err")
            End If
        Else
            ToShowMsg("数据库读取错误！", "err")
        End If
    End Sub

    Private Sub btnDelSms_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelSms.Click

        If Not IsNumeric(smsid) Then
            ToShowMsg("参数错误！", "err")
            Exit Sub
        End If
        ' The checks are repeated here because the delete trusts only the query-string ID, not
        ' anything shown on the page.
        Dim fromId As Object = DB.ScalarToObj("select FromID from sms where ID = " & smsid)
        If fromId Is Nothing OrElse IsDBNull(fromId) Then
            ToShowMsg("该信息不存在，可能已被删除！", "err")
            Exit Sub
        End If
        If fromId <> Session("userInfo")("ID") Then
            ToShowMsg("你无权删除该消息！", "err")
            Exit Sub
        End If

        Dim oldFiles As String = MySub.objToStr(DB.ScalarToObj("select [Files] from sms where ID = " & smsid), "")
        ' The row is deleted only when Users is empty or null. A positive affected-row count means
        ' it was removed; otherwise the row is kept and only deletedFromOutBox is set.
        If DB.Execute("delete from sms where ID = " & smsid & " and (Users = '' or Users is null)") > 0 Then
            If oldFiles <> "" Then
                Dim fileArray As String() = oldFiles.TrimEnd("|").Split("|")
                Dim file, name As String
                For Each file In fileArray
                    If file <> "" Then
                        name = file.Split("#")(0)
                        Try
                            Dim delfile As New System.IO.FileInfo(Server.MapPath(".") & "\UploadFiles\" & name)
                            ' A file is removed only if it exists on disk and no remaining sms
                            ' row's Files contains its stored name. This row is already deleted,
                            ' so it does not count. Errors are swallowed so that a file problem
                            ' does not undo the reported success.
                            If delfile.Exists AndAlso DB.ScalarParams("select count(*) from sms where Files like ?", "%" & name & "%") = 0 Then delfile.Delete()
                        Catch
                        End Try
                    End If
                Next
            End If
        Else
            DB.ExecuteNonQuery("update sms set deletedFromOutBox = true where ID = " & smsid)
        End If
        ' The success message links back to the message board. Its script reloads the parent list
        ' frame, and the try block keeps the script from failing when that frame is absent.
        ToShowMsg("删除成功！<a href='board.aspx?listUrl=mymsg.aspx' target='_parent'>返回""我的消息""</a><script>try{parent.listframe.dg_reload();}catch(e){}</script>", _
        "succ")
    End Sub
End Class
