Option Explicit On
Imports System.Text
Imports bc.MySub

Public Class taskDetail
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents lblSubj As System.Web.UI.WebControls.Label
    Protected WithEvents lblNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblStart As System.Web.UI.WebControls.Label
    Protected WithEvents lblEnd As System.Web.UI.WebControls.Label
    Protected WithEvents lblMakeTime As System.Web.UI.WebControls.Label
    Protected WithEvents lblMaker As System.Web.UI.WebControls.Label
    Protected WithEvents lblLev As System.Web.UI.WebControls.Label
    Protected WithEvents lblState As System.Web.UI.WebControls.Label
    Protected WithEvents tdCont As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents ulOthers As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents others As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnChgState As System.Web.UI.WebControls.Button
    Protected WithEvents btnAdm As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnForward As System.Web.UI.WebControls.Button
    Protected WithEvents divFooter As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Talk1 As Global.talk
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Set from the query string on every request in Page_Load, so fillDetail's admin link and
    ''' joiner query, and the postback handler btnChgState_Click, all act on the id in the current
    ''' URL.
    ''' </summary>
    Dim taskid As String

    ''' <summary>
    ''' Returns the request's profile cast to DefaultProfile, so the page can read it with a typed
    ''' result.
    ''' </summary>
    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs on every request: it checks the id, rebuilds the detail view only when needed, and then
    ''' calls SetRead for the id.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        taskid = Request.QueryString("id")
        If Not IsNumeric(taskid) Then ToShowMsg("参数错误！", "err")
        ' lblNum keeps the id shown by the last fillDetail across postbacks, so a postback
        ' carrying a different id in the URL still reloads the page. A postback on the same id
        ' keeps the rendered state.
        If Not IsPostBack Or taskid <> lblNum.Text Then
            fillDetail(taskid)
            ' The talk control gets its task id only on the same reloads as the detail view.
            Talk1.TaskID = Integer.Parse(taskid)
        End If
        SetRead(taskid)
    End Sub

    ''' <summary>
    ''' Loads the task row and the current user's detail row. It then fills the labels, the state
    ''' text and the list of other joiners' progress, and sets which controls are shown to the
    ''' maker.
    ''' </summary>
    Sub fillDetail(ByVal theId As String)
        Dim myID As Integer = Session("userInfo")("ID")

        Dim t_dt As DataTable = DB.SelectToDT("select *, (select [name] from users where ID = maintab.MakerID) as MakerName from wf as maintab where ID = " & theId)
        If t_dt Is Nothing Then ToShowMsg("数据库读取错误！", "err")
        If t_dt.Rows.Count = 0 Then ToShowMsg("该任务不存在，可能已被删除！", "err")

        ' Users is a pipe-wrapped id list. Searching for "|7|" in "|3|7|12|" matches, while the
        ' pipes stop id 1 from matching inside "|12|".
        If objToStr(t_dt.Rows(0)("Users"), "").IndexOf("|" & myID & "|") < 0 Then ToShowMsg("你无权查看该任务！", "err")

        lblNum.Text = theId
        Dim subj As String = t_dt.Rows(0)("subject") : lblSubj.Text = Server.HtmlEncode(subj)
        tdCont.InnerHtml = t_dt.Rows(0)("taskCont")
        lblStart.Text = DateToStr(t_dt.Rows(0)("startTime"), "&nbsp;", "yyyy-MM-dd HH:mm")
        lblEnd.Text = DateToStr(t_dt.Rows(0)("endTime"), "&nbsp;", "yyyy-MM-dd HH:mm")
        lblMakeTime.Text = DateToStr(t_dt.Rows(0)("buildTime"), "&nbsp;", "yyyy-MM-dd HH:mm")
        ' The maker's name is followed by the markup from MakeImIcons, built with a "about task"
        ' note naming the subject.
        lblMaker.Text = t_dt.Rows(0)("MakerName") & MakeImIcons(t_dt.Rows(0)("MakerID"), "关于任务：" & subj)
        ' CssClass is reused to carry MakerID through view state. btnChgState_Click reads the
        ' maker back from it after a postback.
        lblMaker.CssClass = t_dt.Rows(0)("MakerID")

        Dim lev As String = objToStr(t_dt.Rows(0)("importLev"), "")
        lblLev.Text = IIf(lev = "", "&nbsp;", lev)

        ' No detail row for this user counts as not completed. Only the first row's complete flag
        ' is read.
        Dim ut_dt As DataTable = DB.SelectToDT("select timeMark,complete from detail where taskID = " & theId & " and UserID = " & myID)
        If ut_dt Is Nothing Then ToShowMsg("数据库读取错误！", "err")

        Dim completed As Boolean
        If ut_dt.Rows.Count = 0 Then
            completed = False
        Else
            completed = ut_dt.Rows(0)("complete")
        End If

        Dim planEnd
        planEnd = t_dt.Rows(0)("endTime")
        ' A missing end time becomes Date.MaxValue, so any completion time compares as on time,
        ' both here and in the joiner list.
        If IsDBNull(planEnd) Then planEnd = Date.MaxValue

        If completed Then
            Dim tim As DateTime = ut_dt.Rows(0)("timeMark")
            If tim > CDate(planEnd) Then
                'over red 
                lblState.Text = "<img src='images/over_red.gif' align='absMiddle' />超期完成<font color='gray'>(" & DateToStr(tim, "", "yyyy-MM-dd HH:mm") & ")</font>"
            Else
                'over-ok
                lblState.Text = "<img src='images/over.gif' align='absMiddle' />已完成<font color='gray'>(" & DateToStr(tim, "", "yyyy-MM-dd HH:mm") & ")</font>"
            End If

            btnChgState.Text = "标记为未完成"

            ' For a completed task, the footer stays visible only when the enReMark setting is on.
            If Not Vars("enReMark") Then divFooter.Visible = False
        Else
            ' A start time that is not yet past gives the not-started state, whatever the end time
            ' is.
            If t_dt.Rows(0)("startTime") < Now Then
                If IsDBNull(planEnd) Then
                    lblState.Text = "<img src='images/ing.gif' align='absMiddle' />未到期，未完成"
                Else
                    ' An end time at or after Now counts as not yet due.
                    lblState.Text = IIf(planEnd >= Now, "<img src='images/ing.gif' align='absMiddle' />未到期，未完成", _
                    "<img src='images/note.gif' align='absMiddle' />已超期，未完成")
                End If
            Else
                lblState.Text = "<img src='images/notstart.gif' align='absMiddle' />尚未开始"
            End If

            ' fillDetail sets this caption, and btnChgState_Click reads it back to decide the
            ' direction of the change.
            btnChgState.Text = "标记为已完成"
            divFooter.Visible = True
        End If

        ' An edited task gets a note with lastModify appended after its content.
        If t_dt.Rows(0)("edited") Then
            'ok edited
            tdCont.InnerHtml = tdCont.InnerHtml & "<div class='edited'><img src='images/info.gif' align=absMiddle />该任务于" & DateToStr(t_dt.Rows(0)("lastModify"), "&nbsp;", "yyyy-MM-dd HH:mm") & "被编辑过。</div>"
        End If

        ' Tasks of class "私事" hide the talk control, which also turns off the completion notices
        ' in btnChgState_Click.
        Talk1.Visible = (t_dt.Rows(0)("class") <> "私事")

        Dim isMe As Boolean = (t_dt.Rows(0)("MakerID") = myID)
        Talk1.IsMaker = isMe
        btnAdm.Visible = isMe
        ' Only the maker sees the admin button, which links to taskAdm.aspx for this task id.
        If isMe Then btnAdm.Attributes("onclick") = "location='taskAdm.aspx?id=" & taskid & "';"

        Dim joinuser As String
        joinuser = objToStr(t_dt.Rows(0)("Users"), "")

        ' Trimming the outer pipes before splitting turns "|3|7|" into {"3","7"}.
        Dim joinerIds() As String = joinuser.Trim("|").Split("|")

        Dim others As New StringBuilder 'not including self
        ' A length over 2 rules out an empty or bare "||" list. "|5|" has length 3, so it passes.
        If joinuser.Length > 2 Then
            ' Rows come back sorted by timeMark, so after filtering, view(0) is a joiner's
            ' earliest completed row.
            Dim ot_dt As DataTable = DB.SelectToDT("select * from detail where taskID = " & taskid & " and UserID in (" & joinuser.Trim("|").Replace("|", ",") & ") order by timeMark")
            If ot_dt Is Nothing Then ToShowMsg("数据读取错误！", "err")
            Dim view As New DataView(ot_dt)
            For Each joinerId As String In joinerIds
                ' Skips empty entries and the current user, who is shown in lblState instead.
                If joinerId <> "" And joinerId <> Session("userInfo")("ID") Then
                    others.Append("<li>")
                    view.RowFilter = "UserID=" & joinerId & " and complete = true"

                    ' A joiner whose name lookup returns empty is shown as a deleted user.
                    Dim userName As String = DB.getNameById(joinerId)
                    others.Append(IIf(userName = "", "[已删除的用户]", userName))
                    others.Append(MakeImIcons(joinerId, "关于任务：" & subj))
                    others.Append("： ")

                    If view.Count > 0 Then
                        Dim tim As DateTime = view(0)("timeMark")
                        If tim > CDate(planEnd) Then
                            'over red 
                            others.Append("<img src='images/over_red.gif' alt='超期完成' /><font color='gray'>(" & DateToStr(tim, "", "yyyy-MM-dd HH:mm") & ")</font>")
                        Else
                            'over-ok
                            others.Append("<img src='images/over.gif' alt='已完成' /><font color='gray'>(" & DateToStr(tim, "", "yyyy-MM-dd HH:mm") & ")</font>")
                        End If
                    Else
                        Dim startTime As Object, endTime As Object, stat As String
                        Try
                            startTime = t_dt.Rows(0)("startTime") : endTime = t_dt.Rows(0)("endTime")
                        Catch ex As Exception
                            ' Wraps a failed column read in a new exception whose message prefixes
                            ' a read-error text to the original message.
                            Throw New Exception("数据读取错误：" & ex.Message)
                        End Try

                        ' The checks run in order: a future start means not started; otherwise no
                        ' end time or a future end means not yet due; otherwise overdue.
                        If CDate(startTime) > Now Then
                            stat = "<img src='images/notstart.gif' class='stat' />尚未开始"
                        ElseIf IsDBNull(endTime) Then
                            stat = "<img src='images/ing.gif' class='stat' />未到期，未完成"
                        ElseIf CDate(endTime) > Now Then
                            stat = "<img src='images/ing.gif' class='stat' />未到期，未完成"
                        Else
                            stat = "<img src='images/note.gif' class='stat' />已超期，未完成"
                        End If

                        others.Append(stat)
                    End If

                    others.Append("</li>")
                End If
            Next
        End If

        ' The local StringBuilder named others hides the field here, so Me.others is needed to
        ' reach the list control. The list shows only when at least one other joiner was written.
        Me.others.Visible = (others.Length > 0)
        If Me.others.Visible Then
            Me.ulOthers.InnerHtml = others.ToString
        End If
    End Sub

    ''' <summary>
    ''' Toggles the current user's completion. It creates the detail row on first completion, or
    ''' otherwise updates complete and timeMark, then redraws the page and may notify the maker.
    ''' </summary>
    Private Sub btnChgState_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChgState.Click
        Dim markedDone As Boolean = False

        Dim sql As String
        If sender.text = "标记为已完成" Then
            Dim detailID As Object = DB.ScalarToObj("select ID from detail where taskID = " & taskid & " and UserID = " & Session("userInfo")("ID"))
            ' A null or empty scalar means the user has no detail row yet, so one is inserted
            ' instead of updated.
            If IsDBNull(detailID) Or objToStr(detailID, "") = "" Then
                sql = "insert into detail (taskID,UserID,complete) values (" & taskid & "," & Session("userInfo")("ID") & ",true)"
            Else
                sql = "update detail set complete = true,timeMark = Now where taskID = " & taskid & " and UserID = " & Session("userInfo")("ID")
            End If
            markedDone = True
        Else
            ' Unmarking only updates. With no existing row, nothing changes in the table.
            sql = "update detail set complete = false,timeMark = Now where taskID = " & taskid & " and UserID = " & Session("userInfo")("ID")
        End If
        If DB.ExecuteNonQuery(sql) Then
            ' The page is rebuilt before the notices, so the caption, lblMaker.CssClass and
            ' Talk1's flags match the new state.
            fillDetail(taskid)
            ' The call to the parent frame's list reload sits in a JavaScript try, so the page
            ' still works when it has no such frame.
            Response.Write("<script>try{parent.listframe.dg_reload();}catch(e){}</script>")

            ' Notices go out only when marking done, on a task whose talk control is visible, by
            ' someone other than the maker.
            If markedDone And Talk1.Visible AndAlso Not Talk1.IsMaker Then
                Dim maker As String = lblMaker.CssClass

                ' SMS needs both the enSms and smsFinishNotify settings. A phone number shorter
                ' than 11 characters is skipped.
                If CBool(Vars("enSms") And Vars("smsFinishNotify")) Then
                    Dim tel As String = DB.getTelById(maker)
                    If tel.Length >= 11 Then
                        ' lblSubj holds the HTML-encoded subject, so it is decoded before trimStr
                        ' shortens it to 24 for the message.
                        AsynSendSms(tel, "您安排的任务""" & trimStr(Server.HtmlDecode(lblSubj.Text), 24) & """，" & Session("userInfo")("name") & "已于" & DateTime.Now.ToString("g") & "执行完毕！", "任务完成通知")
                    End If
                End If

                Dim ms As MailSetting = Vars("mailSetting")
                Dim able As Boolean = Mailable()
                ' Mail is sent only when Mailable() is true and the mail settings enable
                ' task-finish notices, and only if the maker has an address.
                If able Then able = ms.TaskFinishNotify

                If able Then
                    Dim mail As String = DB.getMailById(maker)
                    If Not String.IsNullOrEmpty(mail) Then
                        Dim subj As String = Session("userInfo")("name") & "已完成任务""" & Server.HtmlDecode(lblSubj.Text) & """"
                        Dim body As String = "您安排的任务""" & trimStr(Server.HtmlDecode(lblSubj.Text), 37) & """，" & Session("userInfo")("name") & "已于" & DateTime.Now.ToString("g") & "执行完毕！"
                        AsynSendMail(mail, body.ToString, subj, "任务完成通知")
                    End If
                End If

            End If
        Else
            ' Shown when ExecuteNonQuery reports failure. The page is not rebuilt in that case.
            DisplayAlert("操作失败!")
        End If
    End Sub

    Private Sub btnForward_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnForward.Click
        ' Forwarding hands the same task id to maketask.aspx in forward mode.
        Response.Redirect("maketask.aspx?id=" & Request.QueryString("id") & "&mode=forward")
    End Sub
End Class
