Imports System.Web.UI.WebControls
Imports bc

''' <summary>
''' Creates, edits or forwards a task row in the wf table. On the first request, Page_Load fills the
''' form and FillEditArea loads an existing task. On postback, btnSubmit_Click validates the input,
''' turns the typed user names into a pipe-delimited ID string, inserts or updates the row, and then
''' sends SMS and mail notices. ViewState("taskid") carries the task ID from the first load to the
''' postback.
''' </summary>
Public Class maketask
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents tbSubject As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbStartTime As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbEndTime As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents dplClass As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents dplImport As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents tbUsers As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents dplUsers As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents content As Global.FredCK.FCKeditorV2.FCKeditor
    Protected WithEvents enOtherJoin As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents prompt As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnSubmit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents dgtasks As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' These four importance levels are bound to dplImport as both text and value. The chosen text
    ''' itself is stored in importLev, and FillEditArea reselects the item by that stored text.
    ''' </summary>
    Private arrLev As String() = {"很重要", "重要", "一般", "不重要"}

    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        If Not IsPostBack Then
            ' The focus script shows a date picker in yyyy-MM-dd HH:mm format, the same format
            ' FillEditArea writes when loading a task.
            tbStartTime.Attributes.Add("onfocus", "WdatePicker({dateFmt:'yyyy-MM-dd HH:mm'});")
            tbStartTime.ToolTip = "双击选择时间"
            tbEndTime.Attributes.Add("onfocus", "WdatePicker({dateFmt:'yyyy-MM-dd HH:mm'});")
            tbEndTime.ToolTip = "双击选择时间"
            ' The default start time uses the current culture's short "g" format, and
            ' btnSubmit_Click accepts it because it only checks the value with IsDate.
            tbStartTime.Text = Now.ToString("g")
            ' A new task defaults to the current user as the only recipient until the names in
            ' tbUsers are changed.
            tbUsers.Text = Me.Session("userInfo")("name")
            tbUsers.ToolTip = "输入以逗号分隔的用户名（不存在的或无权安排的用户将被忽略！）"
            dplClass.Attributes.Add("onchange", "setUserSltControl();")
            ' Session("assignUsers") must hold a table with name and ID columns listing the users
            ' this person may assign; each row becomes a recipient option.
            Dim dt As DataTable = Me.Session("assignUsers")
            For Each dr As DataRow In dt.Rows
                dplUsers.Items.Add(New ListItem(dr("name"), dr("ID")))
            Next
            ' Each command item is inserted at index 0, so the final order is reversed: "-选择-"
            ' (0), select all (-1), clear (-2), tree select (-3), then the users. The client-side
            ' setUsers script acts on these values.
            Dim lit As ListItem = New ListItem("　→ 树形选择", "-3")
            lit.Attributes("class") = "func"
            dplUsers.Items.Insert(0, lit)
            lit = New ListItem()
            lit.Value = -2
            lit.Text = "　○  清除"
            lit.Attributes("class") = "func"
            dplUsers.Items.Insert(0, lit)
            lit = New ListItem()
            lit.Value = -1
            lit.Text = "　●  全选"
            lit.Attributes("class") = "func"
            dplUsers.Items.Insert(0, lit)
            lit = New ListItem()
            lit.Value = 0
            lit.Text = "-选择-"
            dplUsers.Items.Insert(0, lit)
            dplUsers.Attributes.Add("onchange", "setUsers()")
            ' After binding arrLev, a blank-valued prompt item goes on top, so leaving the level
            ' unchosen saves an empty string.
            dplImport.DataSource = arrLev
            dplImport.DataBind()
            lit = New ListItem()
            lit.Value = ""
            lit.Text = "-选择-"
            dplImport.Items.Insert(0, lit)
            ' Task classes come from the taskType setting, split on either an ASCII or a
            ' full-width semicolon, so "A;B；C" gives three items.
            dplClass.DataSource = CType(bc.ClientSide.Vars("taskType"), String).Split(";"c, "；"c)
            dplClass.DataBind()
            ' Users without the upload right get a restricted editor configuration, and the prompt
            ' is hidden.
            If Not Me.Session("userInfo")("enUpload") Then
                content.CustomConfigurationsPath = Me.Request.ApplicationPath.TrimEnd("/") & "/Fckeditor/disall.js"
                prompt.Visible = False
            End If
            btnSubmit.Attributes.Add("onclick", "return formVal()")
            ' The click handler runs on a later postback, so the query-string id is kept in
            ' ViewState. An absent or non-numeric id means a new task.
            ViewState("taskid") = Request.QueryString("id")


            If IsNumeric(ViewState("taskid")) Then
                ' In mode=forward, the existing task is loaded as a starting copy rather than for
                ' editing.
                If Request("mode") = "forward" Then
                    FillEditArea(ViewState("taskid"), True)
                Else
                    FillEditArea(ViewState("taskid"), False)
                End If
            Else
                ViewState("title") = "新建任务"
            End If

        End If
    End Sub

    Sub FillEditArea(ByVal taskid As String, ByVal isForward As Boolean)
        Dim dt As DataTable = DB.SelectToDT("select * from wf where ID = " & taskid)
        If dt Is Nothing Then ToShowMsg("数据读取错误！", "err")
        If dt.Rows.Count = 0 Then
            ToShowMsg("ID为" & taskid & "的任务已不存在，可能已被删除！", "info")
        End If
        ' Only the maker may edit the task. When forwarding, anyone whose ID appears pipe-wrapped
        ' in Users may also open it: with Users "|3|7|", user 7 matches "|7|".
        If dt.Rows(0)("MakerID") <> Session("userInfo")("ID") And Not (isForward And objToStr(dt.Rows(0)("Users"), "").IndexOf("|" & Session("userInfo")("ID") & "|") > -1) Then ToShowMsg("你无权编辑该任务！", "err")

        '内容区显示
        tbStartTime.Text = MySub.DateToStr(dt.Rows(0)("startTime"), "", "yyyy-MM-dd HH:mm")
        ' A forwarded copy gets an "Fw:" prefix and an empty recipient box, so the forwarder
        ' chooses new users. An edit shows the stored IDs resolved back to names by getNames.
        tbSubject.Text = IIf(isForward, "Fw:", "") & dt.Rows(0)("subject")
        tbUsers.Text = IIf(isForward, "", getNames(dt.Rows(0)("Users")))
        tbEndTime.Text = MySub.DateToStr(dt.Rows(0)("endTime"), "", "yyyy-MM-dd HH:mm")
        MySub.setSelected(dplImport, dt.Rows(0)("importLev"))
        MySub.setSelected(dplClass, dt.Rows(0)("class"))
        content.Value = dt.Rows(0)("taskCont")
        ' CType to Boolean expects a non-null enOtherJoin column.
        enOtherJoin.Checked = CType(dt.Rows(0)("enOtherJoin"), Boolean)
        ViewState("title") = IIf(isForward, "转发任务：", "编辑任务：") & dt.Rows(0)("subject")
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        '校验必要数据是否为空
        Dim subject As String, taskCont As String, startTime As String, endTime As String, alertMsg As String
        Dim Users As String()
        Dim enforward As Boolean, isForward As Boolean, isEdit As Boolean
        Dim impLev As String            '重要程度
        subject = MySub.commFilter(tbSubject.Text.Trim)
        ' Single quotes become the HTML entity &#39;, which renders the same in the editor content
        ' and cannot end the quoted SQL literal.
        taskCont = content.Value.Replace("'", "&#39;")
        ' Dots become dashes, so a date typed as yyyy.MM.dd is read the same way as yyyy-MM-dd.
        startTime = tbStartTime.Text.Replace(".", "-")
        endTime = tbEndTime.Text.Replace(".", "-")
        alertMsg = "" : Dim msgSms As String = "" : Dim msgInvalidUsers As String = ""
        If startTime = "" Then alertMsg &= "必须输入开始时间！" & "\n"
        ' In VB, And binds tighter than Or, so this reads as (start given and invalid) Or (end
        ' given and invalid).
        If startTime <> "" And Not IsDate(startTime) Or endTime <> "" And Not IsDate(endTime) Then
            alertMsg &= "时间值输入错误!" & "\n"
        End If
        ' An end value with no space, counting a full-width space as a space, has only one part.
        ' If that part contains a colon it is a time without a date, which is rejected; otherwise
        ' it is a date, and 23:59:00 is appended so it means the end of that day.
        If IsDate(endTime) And endTime.Replace("　", " ").IndexOf(" ") = -1 Then
            If endTime.IndexOf(":") > -1 Then
                alertMsg &= "计划完成时间必须包含日期部份!" & "\n"
            Else
                endTime &= " 23:59:00"
            End If
        End If
        ' The order matters: comparing after the 23:59:00 append lets a same-day start pass when
        ' the end is given as a date only.
        If IsDate(startTime) And IsDate(endTime) Then
            If Convert.ToDateTime(startTime) > Convert.ToDateTime(endTime) Then
                alertMsg &= "计划完成时间不应早于开始时间!" & "\n"
            End If
        End If
        If subject = "" Or taskCont = "" Or tbStartTime.Text = "" Then
            alertMsg &= "必须输入主题、任务开始时间，以及任务内容!" & "\n"
        End If
        ' All messages are collected first and shown in a single alert; the "\n" separators are
        ' literal escape text for the client-side alert.
        If alertMsg <> "" Then
            DisplayAlert(alertMsg) : Exit Sub
        End If
        ' Full-width commas are converted first, so names may be separated by either comma.
        Users = tbUsers.Text.Replace("，", ",").Split(",")
        Dim userString As String = Nothing, userID As String, tomail As String, telNo As String, invalid As String

        ' For the class "私事", nobody else is assigned and no notices are sent; the task goes to
        ' the creator alone.
        enforward = dplClass.SelectedValue <> "私事"
        ' SMS needs SMS to be enabled plus at least one of the two notify settings. Which setting
        ' applies, new or edit, is checked only after saving.
        Dim enableSMS As Boolean = enforward And bc.ClientSide.Vars("enSms") And
                                    (bc.ClientSide.Vars("smsTaskNotify") Or bc.ClientSide.Vars("smsEditNotify"))
        Dim mailSetting As bc.MailSetting = bc.ClientSide.Vars("mailSetting")
        Dim mailNotify As Boolean = enforward And Mailable() AndAlso
            (mailSetting.TaskNotify Or mailSetting.TaskEditNotify)    '任务到达时是否发送邮件通知
        Dim ls As Collections.Specialized.StringCollection = New Collections.Specialized.StringCollection
        If Not enforward Then
            userString = "|" & Me.Session("userInfo")("ID") & "|"
        Else
            invalid = ""
            ' Empty entries, such as one from a trailing comma, are skipped. The user's own name
            ' resolves from the session without a lookup and never triggers an SMS or mail. An
            ' empty ID from the lookup marks the name as invalid. A name listed twice is added
            ' twice.
            For Each user As String In Users
                If user = "" Then Continue For
                If user = Session("userInfo")("name") Then
                    userID = Session("userInfo")("ID")
                Else
                    userID = DB.getIdByName(user)
                End If

                If userID <> "" Then
                    userString &= "|" & userID
                    If enableSMS And user <> Session("userInfo")("name") Then
                        telNo = DB.getTelById(userID)
                        If telNo <> "" Then msgSms &= telNo & " "
                    End If
                    If mailNotify And user <> Session("userInfo")("name") Then
                        tomail = DB.getMailById(userID)
                        If tomail <> "" Then ls.Add(tomail)
                    End If
                Else
                    invalid &= user & "、"
                End If
            Next
            ' The closing pipe completes the format: names resolving to 3 and 7 give "|3|7|". If
            ' no name resolved, the value stays empty and is saved as ''.
            If userString <> "" Then userString &= "|"
            ' Invalid names are joined with "、", the trailing separator is trimmed, and the result
            ' is appended to the success message.
            msgInvalidUsers = IIf(invalid = "", "", "但下列用户并不存在或者你无权安排：<br>" & invalid.TrimEnd("、"))
        End If
        impLev = dplImport.SelectedValue
        isForward = Request("mode") = "forward"
        isEdit = False
        '转存时直接新建，功能不大可能误删，代码也变得简洁一些
        Dim sql As String
        ' A forward always inserts a new row owned by the current user and leaves the source task
        ' unchanged. An empty end time is stored as null, and dates go in as #-delimited literals
        ' built by SqlDate.
        If Not IsNumeric(ViewState("taskid")) Or isForward Then
            sql = "insert into wf (MakerID,Users,class,subject,taskCont,startTime,endTime,importLev,enOtherJoin) values (" &
                    Me.Session("userInfo")("ID") & ",'" & userString & "','" & SqlText(dplClass.SelectedValue) & "','" &
                    subject & "','" & taskCont & "'," & SqlDate(startTime) & "," & _
                    If(endTime = "", "null", SqlDate(endTime)) & ",'" & SqlText(impLev) & "'," & enOtherJoin.Checked.ToString() & ")"
        Else
            isEdit = True
            sql = "update wf set Users = '" & userString & "',subject = '" & subject _
                & "',taskCont = '" & taskCont & "',startTime = " & SqlDate(startTime) & ",endTime = " & _
                If(endTime = "", "null", SqlDate(endTime)) & _
                ",lastModify = Now,edited = true,importLev = '" & SqlText(impLev) & "',class = '" &
                SqlText(dplClass.SelectedValue) & "',enOtherJoin = " & enOtherJoin.Checked.ToString() & " where ID = " & ViewState("taskid")
        End If
        ' If the save fails, the handler stops before any SMS or mail is sent.
        If Not DB.ExecuteNonQuery(sql) Then DisplayAlert("保存任务时出错!") : Exit Sub
        '开始发短信通知
        msgSms = msgSms.Trim
        ' A forward has isEdit False, so it uses the new-task SMS setting.
        If enableSMS And msgSms <> "" AndAlso (Not isEdit And bc.ClientSide.Vars("smsTaskNotify") _
            Or isEdit And bc.ClientSide.Vars("smsEditNotify")) Then
            ' The subject is cut with trimStr(…, 37). The end date is added only while the text is
            ' still 40 characters or fewer, which keeps the message short.
            Dim smsCont As String = Session("userInfo")("name") & IIf(isEdit, "修改了任务""", "给您发送了任务""") & MySub.trimStr(subject, 37) & """"
            If endTime <> "" And smsCont.Length <= 40 Then
                smsCont &= "，计划完成时间为" & DateTime.Parse(endTime).ToString("M月d日")
            End If
            smsCont &= "，请登录查看！"
            bc.MySub.AsynSendSms(msgSms, smsCont, IIf(isEdit, "任务修改通知", "任务到达通知"))
        End If
        '发mail
        If mailNotify And ls.Count > 0 AndAlso (Not isEdit And mailSetting.TaskNotify _
            Or isEdit And mailSetting.TaskEditNotify) Then
            Dim msg As New Text.StringBuilder("您好！<br />" & ChrW(12288) & ChrW(12288))
            msg.AppendLine(Session("userInfo")("name") & " 于 " & DateTime.Now.ToString("yyyy年M月d日") & _
                           IIf(isEdit, "修改了以下任务", "给您发送了一个新任务") & "，以下是任务详情：<br />")
            msg.AppendLine("<div style='padding-left:2em;line-height:1.4'>")
            msg.AppendLine("■ 任务主题：" & subject & "<br />")
            msg.AppendLine("■ 重要程度：" & impLev & "<br />")
            ' The recipient list shows the names as typed, including invalid ones, with commas
            ' made full-width.
            msg.AppendLine("■ 执行人员：" & tbUsers.Text.Replace(",", "，") & "<br />")
            If endTime <> "" Then
                msg.AppendLine("■ 计划完成时间：" & DateTime.Parse(endTime).ToString("g") & "<br />")
            End If
            msg.AppendLine("<div style='background:#F9FFF9;border:#ddd 1px solid;padding:3px'>" & taskCont & "</div></div>")
            msg.AppendLine("<div style='text-align:right;padding:2em'>" & bc.ClientSide.Vars("comAbbName") & bc.ClientSide.Vars("sysName") &
                           "<br />" & DateTime.Now.ToString("g") & "</div>")
            MySub.AsynSendMail(ls, msg.ToString, "任务通知：" & subject, "任务通知")
        End If
        ' With a task ID (an edit or a forward), the message also tries to reload the parent list
        ' frame; a new task only gets the link back.
        If IsNumeric(ViewState("taskid")) Then
            ToShowMsg(IIf(isForward, "任务已成功转发！", "任务已成功保存！") & msgInvalidUsers & " <a href='board.aspx?listUrl=taskList.aspx' target='_parent'>返回""我的任务""</a><script>try{parent.listframe.dg_reload();}catch(e){}</script>", "succ")
        Else
            ToShowMsg("任务已成功提交！" & msgInvalidUsers & " <a href='board.aspx?listUrl=taskList.aspx' target='_parent'>返回""我的任务""</a>", "succ")
        End If
    End Sub

    ''' <summary>
    ''' Doubles single quotes for use inside a quoted SQL literal, so O'Neil becomes O''Neil;
    ''' Nothing gives an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' CDate parses the value with the current culture and throws on bad input, so callers pass
    ''' only values that passed IsDate. The output is always written in invariant yyyy-MM-dd
    ''' HH:mm:ss form between # marks.
    ''' </summary>
    Private Shared Function SqlDate(ByVal value As String) As String
        Return "#" & CDate(value).ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "#"
    End Function

    ''' <summary>
    ''' Splits the pipe-delimited IDs and drops empty parts ("|3|7|" gives 3 and 7), looks up each
    ''' name, skips IDs with no name, and joins the names with commas. DBNull returns "".
    ''' </summary>
    Function getNames(ByVal obj) As String
        If IsDBNull(obj) Then
            Return ""
        End If
        Dim sName As String, tname As String = "", uname As String
        sName = obj
        Dim userIDs As String() = sName.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
        For Each user As String In userIDs
            uname = DB.getNameById(user)
            If uname <> "" Then tname &= uname & ","
        Next
        getNames = tname.TrimEnd(",")
    End Function
End Class
