Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Public Class taskAdm
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

#Region " Web 窗体设计器生成的代码 "

    Protected WithEvents lblSubj As Label
    Protected WithEvents lblNum As Label
    Protected WithEvents lblStart As Label
    Protected WithEvents lblEnd As Label
    Protected WithEvents lblMakeTime As Label
    Protected WithEvents lblLev As Label
    Protected WithEvents taskCont As HtmlTableCell
    Protected WithEvents tabDetail As HtmlTable
    Protected WithEvents lbEditLink As LinkButton
    Protected WithEvents lbDel As LinkButton
    Protected WithEvents Talk1 As talk
    Protected WithEvents Form1 As HtmlForm

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Raw id from the query string, set at the start of every request by Page_Load and read later
    ''' in the same request by FillView, SetNotComplete and lbDel_Click, which all splice it into
    ''' SQL text.
    ''' </summary>
    Dim taskid As String

    ''' <summary>
    ''' Typed wrappers over the request context; each CType throws if the object is not of the named
    ''' type.
    ''' </summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' FillView runs on every request, postbacks included, because the per-user rows and their
    ''' dynamically created LinkButtons are not kept in view state. They must exist again before
    ''' postback events are raised after Load, or a click on a reset link would never reach
    ''' SetNotComplete.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        taskid = Request.QueryString("id")
        If Not IsNumeric(taskid) Then ToShowMsg("参数错误！", "err")
        FillView(taskid)
        ' Set only on first load; the confirm text lives in the LinkButton's Attributes, which
        ' ASP.NET keeps in view state across postbacks.
        If Not IsPostBack Then
            Talk1.TaskID = Integer.Parse(taskid)
            Talk1.IsMaker = True
            lbDel.Attributes.Add("onclick", "return confirm('确定要删除此任务吗？');")
        End If
        SetRead(taskid)
    End Sub

    ''' <summary>
    ''' Builds the page from one wf row: labels first, then one three-cell row per assigned user
    ''' appended to tabDetail. Users is stored pipe-delimited, so for "|3|7|" the Trim gives "3|7",
    ''' Split gives {"3","7"} for the loop, and Replace gives "3,7" for the IN list. A second call
    ''' adds the rows again, which is why SetNotComplete clears tabDetail before calling it.
    ''' </summary>
    Sub FillView(ByVal theId As String)
        Dim dtTask As DataTable = DB.SelectToDT("select * from wf where ID = " & theId)
        Dim subject As String, sDateEnd As Object, Lev As String
        Dim dv As DataView, tr As HtmlTableRow, td As HtmlTableCell
        If dtTask Is Nothing Then ToShowMsg("数据读取错误！", "err")
        If dtTask.Rows.Count = 0 Then ToShowMsg("该任务不存在，可能已被删除！", "info")

        '只有创建者可以编辑
        Dim makerid As String = MySub.objToStr(dtTask.Rows(0).Item("MakerID"), "")
        '首次加载 且 创建者不是当前用户
        If (Not IsPostBack) And (makerid <> Me.Session("userInfo")("ID")) Then ToShowMsg("你不是该任务的创建者，无权编辑该任务！", "err")

        lblNum.Text = theId

        subject = dtTask.Rows(0).Item("subject")
        lblSubj.Text = subject

        ' Stored task content is written as raw HTML, so its markup renders in the cell rather
        ' than showing as text.
        taskCont.InnerHtml = dtTask.Rows(0).Item("taskCont")

        lblStart.Text = MySub.DateToStr(dtTask.Rows(0).Item("startTime"), "&nbsp;", "yyyy-MM-dd HH:mm")
        ' Kept as Object, not Date, so a DBNull end time can be told apart from a real one in the
        ' loop below.
        sDateEnd = dtTask.Rows(0).Item("endTime")
        lblEnd.Text = MySub.DateToStr(sDateEnd, "&nbsp;", "yyyy-MM-dd HH:mm")
        lblMakeTime.Text = MySub.DateToStr(dtTask.Rows(0).Item("buildTime"), "&nbsp;", "yyyy-MM-dd HH:mm")

        Dim strUserID() As String
        Dim nCurUser As String
        Lev = MySub.objToStr(dtTask.Rows(0).Item("importLev"), "")
        lblLev.Text = IIf(Lev = "", "&nbsp;", Lev)

        Dim strUsers As String = MySub.objToStr(dtTask.Rows(0).Item("Users"), "")
        strUserID = strUsers.Trim("|"c).Split("|"c)

        '显示回复情况表
        If strUsers.Length > 2 Then
            ' Ordering by timeMark means that once the view is filtered to one user's completed
            ' rows, dv(0) is that user's earliest completion.
            Dim dt As DataTable = DB.SelectToDT("select * from detail where taskID = " & taskid & " and UserID in (" & strUsers.Trim("|"c).Replace("|", ",") & ") order by timeMark")
            If dt Is Nothing Then ToShowMsg("数据读取错误！", "err")
            dv = New DataView(dt)
            ' Quotes are swapped for full-width lookalikes only in this copy, which goes to
            ' MakeImIcons; lblSubj already holds the unchanged subject.
            subject = "关于任务：" & subject.Replace("'", "＇").Replace("""", "〃")
            For Each nCurUser In strUserID
                If nCurUser = "" Then Continue For  '跳过空
                ' One view is refiltered per user instead of querying again; dv.Count > 0 is the
                ' single test for completed, used both for the status cell and for the reset link.
                dv.RowFilter = "UserID=" & nCurUser & " and complete = true"
                tr = New HtmlTableRow
                td = New HtmlTableCell
                Dim sNameByID As String = DB.getNameById(nCurUser)
                ' An id in Users for which getNameById gives no name still gets a row, labelled as
                ' deleted.
                td.Controls.Add(New LiteralControl(IIf(sNameByID = "", "[已被删除]", sNameByID)))
                td.Attributes("class") = "detailKey"
                tr.Cells.Add(td)

                td = New HtmlTableCell
                If dv.Count > 0 Then
                    Dim curComplTime As Date = CDate(dv(0).Item("timeMark"))
                    ' Date.MaxValue means no deadline, so no completion can count as overdue; the
                    ' replacement stays for later users, with the same meaning. Example: with an
                    ' end of 18:00, a completion at 18:05 gets the red overdue icon and one at
                    ' 17:55 the normal one.
                    If IsDBNull(sDateEnd) Then sDateEnd = Date.MaxValue '空表示不限时间，设为最大值
                    If curComplTime > CDate(sDateEnd) Then     '已经超期
                        td.Controls.Add(New LiteralControl("<img src='images/over_red.gif' alt='超期完成' /><font color='gray'>(" & MySub.DateToStr(curComplTime, "", "yyyy-MM-dd HH:mm") & ")</font>"))
                    Else
                        td.Controls.Add(New LiteralControl("<img src='images/over.gif' alt='已完成' /><font color='gray'>(" & MySub.DateToStr(curComplTime, "", "yyyy-MM-dd HH:mm") & ")</font>"))
                    End If
                Else
                    '查状态
                    Dim sStartTime, sEndTime As Object
                    Try
                        sStartTime = dtTask.Rows(0).Item("startTime")
                        sEndTime = dtTask.Rows(0).Item("endTime")
                    Catch ex As Exception
                        Throw New Exception("数据读取错误：" & ex.Message)
                    End Try
                    Dim sStatus As String
                    ' Checked in order: a start still in the future wins over everything, a
                    ' missing end time then counts as still running, and only an end time at or
                    ' before Now marks it overdue.
                    If CDate(sStartTime) > Now Then '时间未到
                        sStatus = "<img src='images/notstart.gif' />尚未开始"
                    ElseIf IsDBNull(sEndTime) Then '不限时间
                        sStatus = "<img src='images/ing.gif' />未到期，未完成"
                    ElseIf CDate(sEndTime) > Now Then '未到期
                        sStatus = "<img src='images/ing.gif' />未到期，未完成"
                    Else
                        sStatus = "<img src='images/note.gif' />已超期，未完成"
                    End If
                    td.Controls.Add(New LiteralControl(sStatus))
                End If
                tr.Cells.Add(td)

                td = New HtmlTableCell
                td.Align = "center"
                '带回复标记链接
                td.Controls.Add(New LiteralControl(MakeImIcons(nCurUser, subject)))

                '加“未完成”链接
                If dv.Count > 0 Then
                    ' Rebuilt with its row on every request; CommandArgument carries the user id
                    ' to SetNotComplete, and the Click handler is attached afresh each time
                    ' because dynamically added handlers are not persisted.
                    Dim link As New LinkButton
                    link.Text = "标记为未完成"
                    link.Attributes.Add("onclick", "return confirm('确定要将该用户的当前任务设为未完成状态吗？');")
                    link.CommandArgument = nCurUser
                    AddHandler link.Click, AddressOf SetNotComplete
                    td.Controls.Add(New LiteralControl("&nbsp;&nbsp;"))
                    td.Controls.Add(link)
                End If
                tr.Cells.Add(td)

                tabDetail.Rows.Add(tr)
            Next
        End If

        ' Hidden for tasks whose class is 私事; the comparison is late-bound because Item returns
        ' Object.
        Talk1.Visible = dtTask.Rows(0).Item("class") <> "私事"
    End Sub

    ''' <summary>
    ''' Resets one user's completion for this task and stamps timeMark with the database's Now. The
    ''' subquery on wf limits the update to tasks whose MakerID is the signed-in user. FillView
    ''' already ran in Page_Load with the old data, so the generated rows are removed and it is
    ''' called again to show the change.
    ''' </summary>
    Sub SetNotComplete(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim nUserid As String = CType(sender, LinkButton).CommandArgument
        DB.ExecuteNonQuery("update detail set complete = false,timeMark = Now where taskID = " & taskid & " and UserID = " & nUserid & " and taskID in (select ID from wf where ID = " & taskid & " and MakerID = " & Session("userInfo")("ID") & ")")
        While tabDetail.Rows.Count > 1  '删除所有行，除了表头
            tabDetail.Rows.Remove(tabDetail.Rows(tabDetail.Rows.Count - 1))
        End While
        FillView(taskid)
    End Sub

    ''' <summary>
    ''' Deletes the task and, only when the wf delete hit a row, its detail, talkAboutTask and
    ''' ReadLog rows, all in one transaction so a failure in any statement rolls back all four. The
    ''' MakerID condition means a request from anyone but the maker deletes no wf row and therefore
    ''' no child rows.
    ''' </summary>
    Private Sub lbDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbDel.Click
        Dim cmd As New OleDbCommand("delete from wf where ID = " & taskid & " and MakerID = " & Session("userInfo")("ID"), DB.Conn)
        ' OleDbConnection.BeginTransaction needs an open connection, so Open comes first.
        cmd.Connection.Open()
        Dim tran As OleDbTransaction = DB.Conn.BeginTransaction()
        ' OleDb refuses to run a command on a connection with a pending transaction unless the
        ' command carries it; this one command object is reused for all four statements.
        cmd.Transaction = tran
        Dim Success As Boolean
        Try
            If cmd.ExecuteNonQuery() > 0 Then
                cmd.CommandText = "delete from detail where taskID = " & taskid
                cmd.ExecuteNonQuery()
                cmd.CommandText = "delete from talkAboutTask where TaskID = " & taskid
                cmd.ExecuteNonQuery()
                cmd.CommandText = "delete from ReadLog where TaskID = " & taskid
                cmd.ExecuteNonQuery()
            End If
            tran.Commit()
            Success = True
        Catch ex As Exception
            tran.Rollback()
            Success = False
        Finally
            ' Closing in Finally releases DB.Conn whether the transaction committed or rolled
            ' back.
            cmd.Connection.Close()
        End Try
        If Success Then
            ' The embedded script asks the parent frame's list to reload and ignores the error
            ' when no such frame exists.
            ToShowMsg("编号为" & taskid & "的任务已被成功删除！ <a href='board.aspx?listUrl=taskList.aspx' target='_parent'>返回""我的任务""</a><script>try{parent.listframe.dg_reload();}catch(e){}</script>", "succ")
        Else
            DisplayAlert("删除失败!")
        End If
    End Sub

    Private Sub lbEditLink_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbEditLink.Click
        Response.Redirect("maketask.aspx?id=" & taskid)
    End Sub

End Class
