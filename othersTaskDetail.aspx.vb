Imports System.Web.UI
Imports bc

''' <summary>
''' Read-only page showing another user's task: the task and its owner come from the query string,
''' the owner is checked against the session's browsable users, and the detail labels and the talk
''' control are filled from the task row.
''' </summary>
Public Class othersTaskDetail
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState
    ''' <summary>
    ''' Raw "id" query-string value, read again on every request including postbacks.
    ''' </summary>
    Private taskid As String
    ''' <summary>
    ''' Raw "masterID" query-string value naming whose task is shown; it also selects that user's
    ''' detail row.
    ''' </summary>
    Private masterID As String

   
    Protected WithEvents lblSubj As System.Web.UI.WebControls.Label
    Protected WithEvents lblNum As System.Web.UI.WebControls.Label
    Protected WithEvents lblStart As System.Web.UI.WebControls.Label
    Protected WithEvents lblEnd As System.Web.UI.WebControls.Label
    Protected WithEvents lblMaker As System.Web.UI.WebControls.Label
    Protected WithEvents lblMakeTime As System.Web.UI.WebControls.Label
    Protected WithEvents lblLev As System.Web.UI.WebControls.Label
    Protected WithEvents lblState As System.Web.UI.WebControls.Label
    Protected WithEvents tdCont As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Talk1 As talk
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '请不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        taskid = Request.QueryString("id")
        masterID = Request.QueryString("masterID")
        If Not IsPostBack Then   '第一次打开窗体
            ' Both values are checked for being numeric before later steps parse them or put them
            ' into SQL text.
            If Not IsNumeric(taskid) Or Not IsNumeric(masterID) Then
                ToShowMsg("参数错误！", "err")
            End If

            Me.Talk1.TaskID = Integer.Parse(taskid)

            ' Counts rows in the session's browseUsers table whose ID equals masterID; a count
            ' below 1 means the current user may not browse that user's tasks.
            If Session("browseUsers").Compute("count(ID)", "ID=" + masterID) < 1 Then
                ToShowMsg("你无权查看该任务！", "err")
            End If
            fillDetail(taskid)
        End If
        ' Runs on postbacks too, not only on first load, using the task id from the query string.
        Me.SetRead(taskid)
    End Sub

    Sub fillDetail(ByVal theId As String)
        Dim dt, detailDt As DataTable, tempstr As String, _
            enComplete As Boolean
        ' The inner select adds the maker's name from users as the MakerName column, so one query
        ' fills both the task fields and the maker label.
        dt = DB.SelectToDT("select *, (select [name] from users where ID = maintab.MakerID) as MakerName from wf as maintab where ID = " & theId)
        If dt Is Nothing Then ToShowMsg("数据库读取错误！", "err")
        If dt.Rows.Count = 0 Then ToShowMsg("该任务不存在，可能已被删除！", "err")
        lblNum.Text = theId
        Dim subj As String = dt.Rows(0)("subject")
        lblSubj.Text = subj
        ' The page title combines the owner's name looked up from masterID with the task subject.
        Me.ViewState("Title") = DB.getNameById(masterID) & "的任务：" & dt.Rows(0)("subject")
        tdCont.InnerHtml = dt.Rows(0)("taskCont")
        lblStart.Text = MySub.DateToStr(dt.Rows(0)("startTime"), "&nbsp;", "yyyy-MM-dd HH:mm")
        lblEnd.Text = MySub.DateToStr(dt.Rows(0)("endTime"), "&nbsp;", "yyyy-MM-dd HH:mm")
        lblMakeTime.Text = MySub.DateToStr(dt.Rows(0)("buildTime"), "&nbsp;", "yyyy-MM-dd HH:mm")
        lblMaker.Text = dt.Rows(0)("MakerName") & MakeImIcons(dt.Rows(0)("MakerID"), "关于任务：" & subj)
        Dim enLev As String
        enLev = MySub.objToStr(dt.Rows(0)("importLev"), "")
        ' An empty importance level becomes a non-breaking space rather than an empty label.
        lblLev.Text = IIf(enLev = "", "&nbsp;", enLev)

        ' Reads masterID's own progress row for this task, not the current user's.
        detailDt = DB.SelectToDT("select timeMark,complete from detail where taskID = " & theId & " and UserID = " & masterID)
        If detailDt Is Nothing Then ToShowMsg("数据库读取错误！", "err")
        If detailDt.Rows.Count > 0 Then
            ' With no detail row, enComplete keeps its default False, so the task shows as not
            ' complete.
            enComplete = detailDt.Rows(0)("complete")
        End If

        If enComplete Then
            lblState.Text = "<img src='images/over.gif' align='absMiddle' />已完成<font color='gray'>(" & MySub.DateToStr(detailDt.Rows(0)("timeMark"), "", "yyyy-MM-dd HH:mm") & ")</font>"
        Else  '未完成状态
            Dim enEndDate
            enEndDate = dt.Rows(0)("endTime")
            ' A task not yet past its start time shows "not started". Once started, a null end
            ' time or an end time still ahead shows "not due", and an end time already past shows
            ' "overdue". Example: start yesterday, end an hour ago gives "overdue".
            If dt.Rows(0)("startTime") < Now Then   '已开始
                If IsDBNull(enEndDate) Then
                    tempstr = "<img src='images/ing.gif' align='absMiddle' /> 未到期，未完成"
                Else
                    tempstr = IIf(enEndDate >= Now, "<img src='images/ing.gif' align='absMiddle' /> 未到期，未完成", _
                        "<img src='images/note.gif' align='absMiddle' /> 已超期，未完成")
                End If
            Else '尚未开始
                tempstr = "<img src='images/notstart.gif' align='absMiddle' /> 尚未开始"
            End If
            lblState.Text = tempstr
        End If


        ''---------------状态指示----------------------

        If dt.Rows(0)("edited") Then
            tdCont.InnerHtml &= "<div class='edited'><img src='images/info.gif' align=absMiddle />该任务于" & MySub.DateToStr(dt.Rows(0)("lastModify"), "&nbsp;", "yyyy-MM-dd HH:mm") & "被编辑过。</div>"
        End If
        ' The talk control is shown when the task allows others to join or the current user is its
        ' maker.
        Talk1.Visible = dt.Rows(0)("enOtherJoin") Or dt.Rows(0)("MakerID") = Session("UserInfo")("ID")
        Talk1.IsMaker = (dt.Rows(0)("MakerID") = Session("UserInfo")("ID"))

    End Sub

    ''' <summary>
    ''' Shadows the inherited Profile with the current context's profile.
    ''' </summary>
    protected shadows ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return Context.Profile
        End Get
    End Property

    protected shadows ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return Context.ApplicationInstance
        End Get
    End Property
End Class
