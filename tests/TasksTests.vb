Imports System.Text.RegularExpressions

' Tasks: taskList.aspx, maketask.aspx with the tree.aspx picker, taskDetail.aspx, talk.ascx,
' ListOthersTasks.aspx, othersTaskDetail.aspx and taskAdm.aspx.
<Collection("site")>
Public Class TasksTests
    ''' <summary>
    ''' The fixture shared by the "site" collection; every page load, sign-in, SQL query and mail
    ''' check in this class goes through it.
    ''' </summary>
    Private ReadOnly site As SiteFixture

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ' This area's two users in the company unit (initial password 123456, phone and mail saved in
    ' personal.aspx), added once through the organisation endpoint: the unregistered copy allows few users.
    Private Shared names As String(), phones As String()

    ''' <summary>
    ''' Adds the two users on first use only and caches them in the Shared fields, so every test in
    ''' the class works with the same pair. Names and phones are stored only after both users are
    ''' added and their personal data saved, so a failure midway leaves names Nothing and the next
    ''' call starts again with fresh names. The phones field is read directly by the notice test,
    ''' which relies on having called Users() first.
    ''' </summary>
    Private Function Users() As String()
        If names Is Nothing Then
            Dim n() As String = {"tk" & Uniq(), "tk" & Uniq()}, ph(1) As String
            For i As Integer = 0 To 1
                site.AddUser(n(i))
                Dim u As Browser = site.SignedIn(n(i), "123456")
                ' Random.Next excludes its upper bound, so the suffix always has 8 digits and each
                ' phone is 11 characters, e.g. "139" & 12345678 gives "13912345678".
                ph(i) = "139" & (New Random).Next(10000000, 99999999)
                u.Personal(ph(i), n(i) & "@example.com")
            Next
            names = n : phones = ph
        End If
        Return names
    End Function

    ''' <summary>
    ''' Uses max(ID), so if a subject appears on more than one row the newest task is returned.
    ''' Subjects carry Uniq(), so the match is normally a single row.
    ''' </summary>
    Private Function TaskId(subject As String) As Long
        Return CLng(site.Sql("select max(ID) from wf where subject = @p0", subject))
    End Function

    ''' <summary>
    ''' The users ID appears in the tree picker as "User_&lt;id&gt;" and in the wf.Users column
    ''' between bars, as the assertions below expect.
    ''' </summary>
    Private Function UserId(name As String) As Long
        Return CLng(site.Sql("select ID from users where name = @p0", name))
    End Function

    ''' <summary>
    ''' Minute precision, e.g. 2030-05-02 10:00, the form the task page's time boxes are filled with
    ''' here.
    ''' </summary>
    Private Shared Function Stamp(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm")
    End Function

    ' Fills and submits the task form the browser shows (maketask.aspx when it is on another page).
    Private Shared Sub Submit(b As Browser, ParamArray pairs() As String)
        ' When the browser already shows maketask.aspx, the current form is posted again and only
        ' the given pairs are overridden. That lets a test resubmit a refused form while changing
        ' one field. The submit button pair is always appended last.
        If Not b.Url.Contains("maketask.aspx") Then b.GetPage("maketask.aspx")
        b.PostBack("", "", pairs.Concat({"btnSubmit", "提交"}).ToArray())
    End Sub

    ''' <summary>
    ''' Always loads a fresh form, then submits the subject, users and content plus any extra field
    ''' pairs. The new task's ID is found by its subject, so the subject must be unique to the test.
    ''' </summary>
    Private Function MakeTask(b As Browser, subject As String, users As String, ParamArray more() As String) As Long
        b.GetPage("maketask.aspx")
        Submit(b, New String() {"tbSubject", subject, "tbUsers", users, "content", "内容" & subject}.Concat(more).ToArray())
        Return TaskId(subject)
    End Function

    ' The grid's links to task pages (parent.detail urls) with their subjects.
    Private Shared Function Listed(b As Browser) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' Group 1 is the HTML-encoded url passed to detail('…'), and group 2 is the text of the
        ' element that carries that handler. Keying by subject means a repeated subject keeps only
        ' its last url.
        For Each m As Match In Regex.Matches(b.Html, "detail\(&#39;(.*?)&#39;\);""[^>]*>([^<]*)<")
            d(HttpUtility.HtmlDecode(m.Groups(2).Value)) = HttpUtility.HtmlDecode(m.Groups(1).Value)
        Next
        Return d
    End Function

    ' The task's line in the new-activity list of taskList.aspx ("" when it has none).
    Private Shared Function Notice(b As Browser, id As Long) As String
        ' Loading taskList.aspx moves the browser away from its current page. The pattern task\w+
        ' matches both taskDetail and taskAdm links, and Groups(1).Value is "" when no line
        ' matches.
        b.GetPage("taskList.aspx")
        Return Regex.Match(b.Html, "<li><a href='task\w+\.aspx\?id=" & id & "'>([^<]*)</a>").Groups(1).Value
    End Function

    <Fact>
    Public Sub TaskForTypedNamesSavesWithoutEndDateAndReachesEachAssignee()
        ' The tree picker must offer the user by ID before the task is made.
        Dim p As String = Users()(0), a As Browser = site.SignedIn("admin", "admin"), subject As String = "新任务" & Uniq()
        a.GetPage("tree.aspx?from=maketask")
        Assert.Contains("value=""User_" & UserId(p) & """", a.Html)
        ' The assignee list mixes a full-width comma and an ASCII comma and includes a name that
        ' does not exist, which the page reports back.
        Dim id As Long = MakeTask(a, subject, "admin，" & p & ",nobody" & subject)
        Assert.Contains("任务已成功提交！但下列用户并不存在或者你无权安排：<br>nobody" & subject, a.Html)
        ' Admin and the user are stored as "|1|<id>|", and no end time was given, so endTime stays
        ' null.
        Assert.Equal("|1|" & UserId(p) & "|", site.Sql("select Users from wf where ID = @p0 and endTime is null", id))
        Dim b As Browser = site.SignedIn(p, "123456")
        b.GetPage("taskList.aspx")
        Assert.Equal("taskDetail.aspx?id=" & id, Listed(b)(subject))
        a.GetPage("taskList.aspx")
        ' On the maker's side, tab 5 lists the task with a link to taskAdm.aspx rather than
        ' taskDetail.aspx.
        Tab(a, 5)
        Assert.Equal("taskAdm.aspx?id=" & id, Listed(a)(subject))
        Assert.Contains("执行人：admin," & p, a.Html)
    End Sub

    <Fact>
    Public Sub TaskFormRefusesBadTimesAndKeepsPrivateTasksToTheMaker()
        Dim p As String = Users()(0), a As Browser = site.SignedIn("admin", "admin"), subject As String = "规则" & Uniq()
        ' The end date lies before the start time, which produces one alert.
        Submit(a, "tbSubject", subject, "tbUsers", p, "content", "x", "tbStartTime", "2030-05-02 10:00", "tbEndTime", "2030-05-01")
        Assert.Equal("计划完成时间不应早于开始时间!\n", Alerts(a))
        ' Only the end time changes, to "10:00"; the other fields come from the reposted form, so
        ' the date-part check and the order check both fail.
        Submit(a, "tbEndTime", "10:00")
        Assert.Equal("计划完成时间必须包含日期部份!\n计划完成时间不应早于开始时间!\n", Alerts(a))
        ' Clearing the subject and start time gives the two messages that concern missing input.
        Submit(a, "tbSubject", "", "tbStartTime", "", "tbEndTime", "")
        Assert.Equal("必须输入开始时间！\n必须输入主题、任务开始时间，以及任务内容!\n", Alerts(a))
        ' A date alone ends at 23:59; a private task goes to its maker only.
        Dim id As Long = MakeTask(a, subject & "私", p, "dplClass", "私事", "tbStartTime", "2030.05.02 10:00", "tbEndTime", "2030-05-03")
        Assert.Equal("|1|", site.Sql("select Users from wf where ID = @p0", id))
        ' "2030-05-03" without a time is stored as 23:59 that day. The start time, written with
        ' dots, is accepted.
        Assert.Equal(#5/3/2030 11:59:00 PM#, CDate(site.Sql("select endTime from wf where ID = @p0", id)))
    End Sub

    <Fact>
    Public Sub MakerEditsTaskAndAssigneeForwardsIt()
        Dim p As String = Users()(0), a As Browser = site.SignedIn("admin", "admin"), subject As String = "编辑" & Uniq()
        Dim id As Long = MakeTask(a, subject, p, "tbEndTime", Stamp(Now.AddDays(3)))
        a.GetPage("taskAdm.aspx?id=" & id)
        ' The edit link leads to maketask.aspx with the task's ID, checked by the URL below.
        a.PostBack("lbEditLink", "")
        Assert.EndsWith("maketask.aspx?id=" & id, a.Url)
        Assert.Contains("编辑任务：" & subject, a.Html)
        Submit(a, "tbSubject", subject & "改", "tbUsers", "admin," & p)
        Assert.Contains("任务已成功保存！", a.Html)
        Dim b As Browser = site.SignedIn(p, "123456")
        Assert.Contains("你无权编辑该任务！", b.GetPage("maketask.aspx?id=" & id))
        b.GetPage("taskDetail.aspx?id=" & id)
        Assert.Contains(subject & "改", b.Html)
        Assert.Contains("被编辑过", b.Html)
        ' Forwarding opens maketask.aspx in forward mode. Submitting it creates a new task for
        ' admin, with the subject prefixed "Fw:" and the assignee as maker. The original task's
        ' Users column is left as edited.
        b.PostBack("", "", "btnForward", "转发")
        Assert.EndsWith("maketask.aspx?id=" & id & "&mode=forward", b.Url)
        Submit(b, "tbUsers", "admin")
        Assert.Contains("任务已成功转发！", b.Html)
        Assert.Equal("|1|", site.Sql("select Users from wf where subject = @p0 and MakerID = @p1", "Fw:" & subject & "改", UserId(p)))
        Assert.Equal("|1|" & UserId(p) & "|", site.Sql("select Users from wf where ID = @p0", id))
    End Sub

    <Fact>
    Public Sub MyTasksTabsSearchDateFilterAndPaging()
        Dim p As String = Users()(0), a As Browser = site.SignedIn("admin", "admin"), key As String = "列表" & Uniq()
        ' The 12 numbered tasks plus one not yet started and one overdue. With 10 rows per page, a
        ' search over this key needs a second page.
        For i As Integer = 1 To 12
            MakeTask(a, key & " " & i, p)
        Next
        MakeTask(a, key & " 未开始", p, "tbStartTime", Stamp(Now.AddDays(2)))
        MakeTask(a, key & " 超期", p, "tbStartTime", Stamp(Now.AddDays(-3)), "tbEndTime", Stamp(Now.AddDays(-1)))
        Dim b As Browser = site.SignedIn(p, "123456")
        b.GetPage("taskDetail.aspx?id=" & TaskId(key & " 1"))
        ' Marking task " 1" completed removes it from the default list, so the two pages together
        ' hold tasks 2 to 12.
        b.PostBack("", "", "btnChgState", "标记为已完成")
        b.GetPage("taskList.aspx")
        Find(b, "subject", key)
        Dim seen As List(Of String) = Listed(b).Keys.ToList()
        Assert.Equal(10, seen.Count)
        ' Finds the pager link whose text is "2" and posts back its event target.
        b.PostBack(Regex.Match(b.Html, "__doPostBack\(&#39;(dgMytasks\$[^&]*)&#39;,&#39;&#39;\)"">2<").Groups(1).Value, "")
        seen.AddRange(Listed(b).Keys)
        Assert.Equal(Enumerable.Range(2, 11).Select(Function(i) key & " " & i).OrderBy(Function(x) x), seen.OrderBy(Function(x) x))
        ' Each string is "<tab> <suffix>". Tab 1 should list only the overdue task, tab 2 only the
        ' one not yet started, and tab 3 only task " 1", which was completed.
        For Each t As String In {"1 超期", "2 未开始", "3 1"}
            Tab(b, CInt(t.Substring(0, 1)))
            Assert.Equal({key & " " & t.Substring(2)}, Mine(b, key))
        Next
        ' Tab 4 with the same search fills a full page of 10.
        Tab(b, 4)
        Find(b, "subject", key)
        Assert.Equal(10, Listed(b).Count)
        Find(b, "subject", key & " 超期")
        Assert.Equal({key & " 超期"}, Listed(b).Keys.ToArray())
        Find(b, "MakerID", "nobody" & key)
        Assert.Contains("当前分类中没有符合查找条件的任务！", b.Html)
        ' Posting the restore image button clears the search, so the full first page returns.
        b.PostBack("", "", "ibRestore.x", "1", "ibRestore.y", "1")
        Assert.Equal(10, Listed(b).Count)
        ' A date range in 2001 holds none of these tasks. An empty start with today as the end
        ' shows a full page again. A start of "x" is refused with an alert.
        b.PostBack("btnFilter", "", "cbFilter", "on", "tbStart", "2001-01-01", "tbEnd", "2001-12-31")
        Assert.Contains("暂无此类任务！", b.Html)
        b.PostBack("btnFilter", "", "cbFilter", "on", "tbStart", "", "tbEnd", Now.ToString("yyyy-MM-dd"))
        Assert.Equal(10, Listed(b).Count)
        b.PostBack("btnFilter", "", "cbFilter", "on", "tbStart", "x")
        Assert.Equal("无效的时间字符!", Alerts(b))
    End Sub

    ' The listed subjects that begin with key.
    Private Shared Function Mine(b As Browser, key As String) As String()
        Return Listed(b).Keys.Where(Function(k) k.StartsWith(key)).ToArray()
    End Function

    <Fact>
    Public Sub AssigneeMarksStateAndMakerGetsNoticeUntilRead()
        Dim p As String = Users()(0), a As Browser = site.SignedIn("admin", "admin"), subject As String = "状态" & Uniq()
        Dim id As Long = MakeTask(a, subject, "admin," & p)
        Dim b As Browser = site.SignedIn(p, "123456")
        b.GetPage("taskDetail.aspx?id=" & id)
        Assert.Contains("未到期，未完成", State(b))
        b.PostBack("", "", "btnChgState", "标记为已完成")
        Assert.Contains("已完成", State(b))
        Assert.Equal("任务【" & subject & "】有1个执行人修改了任务完成状态!", Notice(a, id))
        Tab(a, 5)
        ' The maker's row for the task on tab 5 shows "1/2": one of its two assignees has changed
        ' state. The tempered pattern keeps the match inside a single row.
        Assert.Contains(">1/2<", Regex.Match(a.Html, "<tr[^>]*>(?:(?!</tr>).)*" & subject & ".*?</tr>", RegexOptions.Singleline).Value)
        ' Deleting the notice marks the task read.
        a.PostBack("btnDelMsg", CStr(id))
        ' After the notice is deleted, none is listed until the assignee changes state again.
        Assert.Equal("", Notice(a, id))
        Threading.Thread.Sleep(1100)   ' times are kept to the second
        b.PostBack("", "", "btnChgState", "标记为未完成")
        Assert.Contains("未到期，未完成", State(b))
        Assert.Equal("任务【" & subject & "】有1个执行人修改了任务完成状态!", Notice(a, id))
        a.GetPage("taskAdm.aspx?id=" & id)
        ' Opening taskAdm.aspx also marks the task read, which clears the notice.
        Assert.Equal("", Notice(a, id))
        b.GetPage("taskDetail.aspx?id=99999999")
        Assert.Contains("该任务不存在，可能已被删除！", b.Html)
        Assert.Contains("你无权查看该任务！", site.SignedIn(Users()(1), "123456").GetPage("taskDetail.aspx?id=" & id))
        ' Posting one's own task page back to a task one is not in changes and shows nothing.
        Dim q As Browser = site.SignedIn(Users()(1), "123456"), own As Long = MakeTask(q, subject & "他", Users()(1))
        q.GetPage("taskDetail.aspx?id=" & own)
        ' The page's own task url is swapped for the other task's, so the postback targets a task
        ' this user is not part of. No detail row may be written for it.
        q.Html = q.Html.Replace("taskDetail.aspx?id=" & own, "taskDetail.aspx?id=" & id)
        q.PostBack("", "", "btnChgState", "标记为已完成")
        Assert.Contains("你无权查看该任务！", q.Html)
        Assert.Equal(0L, CLng(site.Sql("select count(*) from detail where taskID = @p0 and UserID = @p1", id, UserId(Users()(1)))))
    End Sub

    Private Shared Function State(b As Browser) As String
        ' The rendered lblState span, or "" when the page has none.
        Return Regex.Match(b.Html, "id=""lblState"">.*?</span>").Value
    End Function

    <Fact>
    Public Sub NoticesGoBySmsAndMailWhenSettingsEnableThem()
        ' m makes the task and e is assigned. u is the ASCII part of the subject, looked for in
        ' mails because the mail subject is encoded. phones(1) belongs to e because Users()
        ' creates the users in that order.
        Dim m As String = Users()(0), e As String = Users()(1), u As String = Uniq(), subject As String = "通知" & u
        Dim a As Browser = site.SignedIn("admin", "admin")
        ' Turns on both SMS flags and both mail flags. The Finally block restores the seeded set
        ' whatever happens.
        SaveNotify(a, "cbTaskNotify", "on", "cbFinish", "on", "mailTaskNotify", "on", "mailFinishNotify", "on")
        Try
            Dim id As Long = MakeTask(site.SignedIn(m, "123456"), subject, e, "tbEndTime", Stamp(Now.AddDays(1)))
            Assert.True(Arrived(Function() Sms(phones(1), "给您发送了任务""" & subject)))
            Assert.True(Arrived(Function() Mailed(e, u)))
            Dim b As Browser = site.SignedIn(e, "123456")
            b.GetPage("taskDetail.aspx?id=" & id)
            b.PostBack("", "", "btnChgState", "标记为已完成")
            Assert.True(Arrived(Function() Sms(phones(0), "您安排的任务""" & subject & """，" & e)))
            Assert.True(Arrived(Function() Mailed(m, u)))
        Finally
            ' The seeded notice flags.
            SaveNotify(a, "cbFinish", "on", "mailTaskNotify", "on")
        End Try
    End Sub

    ' Saves SMS (platform B, seeded account) and mail (local SMTP server) settings with the given boxes checked.
    Private Sub SaveNotify(a As Browser, ParamArray boxes() As String)
        ' Two posts from admin.aspx, SMS settings first and then mail settings. Each is preceded
        ' by Uncheck(a) and sends the same boxes. Mail goes to an SMTP server at site.Port + 2.
        a.GetPage("admin.aspx")
        Uncheck(a)
        a.PostBack("", "", New String() {"btnSmsSet", "x", "cbEnSms", "on", "dplSmsType", "B", "tbUserID", "testB", "tbPass", "passB"}.Concat(boxes).ToArray())
        Uncheck(a)
        a.PostBack("", "", New String() {"btnSaveMailSetting", "x", "tbFromEamil", "oa@example.com", "tbDisplayName", "办公室",
                                         "tbSmtpHost", "127.0.0.1", "tbSmtpPort", CStr(site.Port + 2)}.Concat(boxes).ToArray())
    End Sub

    Private Function Sms(number As String, text As String) As Boolean
        ' Reads the platform log in App_Data and looks for a line starting "message" that holds
        ' both the number and the text.
        Return File.ReadAllLines(Path.Combine(site.SiteDir, "App_Data/sms-platforms.txt")).Any(Function(l) l.StartsWith("message") AndAlso l.Contains(number) AndAlso l.Contains(text))
    End Function

    ' A mail to the user whose (encoded) subject holds the ASCII text.
    Private Function Mailed(name As String, text As String) As Boolean
        Return site.Mails().Any(Function(x) x.Contains("To: " & name & "@example.com") AndAlso x.Contains(text))
    End Function

    ' Notices are sent on a worker thread.
    Private Shared Function Arrived(check As Func(Of Boolean)) As Boolean
        ' Polls 40 times, 250 ms apart, so it waits about ten seconds before giving up.
        For i As Integer = 1 To 40
            If check() Then Return True
            Threading.Thread.Sleep(250)
        Next
        Return False
    End Function

    <Fact>
    Public Sub DiscussionRepliesHiddenFromOthersAndDeletedByRule()
        Dim p As String = Users()(0), q As String = Users()(1), a As Browser = site.SignedIn("admin", "admin"), subject As String = "讨论" & Uniq()
        Dim id As Long = MakeTask(a, subject, p & "," & q)
        Dim b As Browser = site.SignedIn(p, "123456")
        b.GetPage("taskDetail.aspx?id=" & id)
        b.PostBack("", "", "Talk1$content", "公开" & subject, "Talk1$btnReply", "回复")
        ' The second reply is marked for the maker only. Together with the first, the maker's
        ' notice counts 2 replies.
        b.PostBack("", "", "Talk1$content", "私下" & subject, "Talk1$cbOnlyForMaker", "on", "Talk1$btnReply", "回复")
        Assert.Equal("任务【" & subject & "】新增了2条回复!", Notice(a, id))
        a.GetPage("taskAdm.aspx?id=" & id)
        Assert.Contains("私下" & subject, a.Html)
        ' Admin sees both replies, and a delete button on each.
        Assert.Equal(2, Regex.Matches(a.Html, "name=""[^""]*ibDelReply""").Count)
        Assert.Equal("", Notice(a, id))
        ' enDelReply "13": own replies and, for system administrators, all.
        Dim c As Browser = site.SignedIn(q, "123456")
        c.GetPage("taskDetail.aspx?id=" & id)
        Assert.Contains("公开" & subject, c.Html)
        Assert.DoesNotContain("私下" & subject, c.Html)
        ' A fellow assignee sees only the public reply and has no delete buttons.
        Assert.DoesNotContain("ibDelReply", c.Html)
        b.GetPage("taskDetail.aspx?id=" & id)
        ' Posts the image button of repeater item ctl01 with click coordinates. The assertions
        ' expect this to delete the private reply, leaving one row.
        b.PostBack("", "", "Talk1$rptReplys$ctl01$ibDelReply.x", "3", "Talk1$rptReplys$ctl01$ibDelReply.y", "3")
        Assert.DoesNotContain("私下" & subject, b.Html)
        Assert.Equal(1L, CLng(site.Sql("select count(*) from talkAboutTask where TaskID = @p0", id)))
    End Sub

    <Fact>
    Public Sub BrowsingUserSeesOthersTasksOthersDoNot()
        Dim p As String = Users()(0), subject As String = "他人" & Uniq()
        Dim b As Browser = site.SignedIn(p, "123456")
        Dim id As Long = MakeTask(b, subject, p)
        MakeTask(b, subject & "私", p, "dplClass", "私事")
        b.GetPage("taskList.aspx")
        ' An ordinary user gets no button to view others' tasks and no one to browse, and cannot
        ' open othersTaskDetail.
        Assert.DoesNotContain("btnVOT", b.Html)
        Assert.Contains("没有其他用户可供查看!", b.GetPage("ListOthersTasks.aspx"))
        Assert.Contains("你无权查看该任务！", b.GetPage("othersTaskDetail.aspx?id=" & id & "&masterID=1"))
        Dim a As Browser = site.SignedIn("admin", "admin")
        a.GetPage("taskList.aspx")
        a.PostBack("", "", "btnVOT", "查看他人任务")
        Assert.Contains("我的所有下属的任务", a.Html)
        ' The user dropdown's control name is taken from the page, then posted as both event
        ' target and value to pick the user.
        Dim pick As String = Regex.Match(a.Html, "<select name=""([^""]*dplUsers)""").Groups(1).Value
        a.PostBack(pick, "", pick, CStr(UserId(p)))
        Assert.Contains(p & "的任务", a.Html)
        Find(a, "subject", subject)
        Assert.Equal({subject}, Listed(a).Keys.ToArray())
        a.GetPage(Listed(a)(subject))
        Assert.Contains(p & "的任务：" & subject, a.Html)
        Assert.Contains("未到期，未完成", a.Html)
        a.GetPage("ListOthersTasks.aspx")
        ' Month 13 makes the start date invalid, so the search is refused with an alert.
        a.PostBack("", "", "cbFilter", "on", "tbStart", "2030-13-45", "dplFileds", "subject", "tbKeyWord", subject, "ibFind.x", "3", "ibFind.y", "3")
        Assert.Equal("无效的时间字符!", Alerts(a))
    End Sub

    <Fact>
    Public Sub MakerSeesEachStateResetsOneAndDeletesTaskWithItsRows()
        Dim p As String = Users()(0), q As String = Users()(1), a As Browser = site.SignedIn("admin", "admin"), subject As String = "管理" & Uniq()
        Dim id As Long = MakeTask(a, subject, p & "," & q)
        Dim b As Browser = site.SignedIn(p, "123456")
        b.GetPage("taskDetail.aspx?id=" & id)
        b.PostBack("", "", "btnChgState", "标记为已完成")
        b.PostBack("", "", "Talk1$content", "回复" & subject, "Talk1$btnReply", "回复")
        ' Opening the maker's page as an assignee is refused.
        Assert.Contains("你不是该任务的创建者，无权编辑该任务！", b.GetPage("taskAdm.aspx?id=" & id))
        a.GetPage("taskAdm.aspx?id=" & id)
        Assert.Contains("已完成", Row(a, p))
        Assert.Contains("未到期，未完成", Row(a, q))
        ' The postback link inside the user's row resets that user's state to not completed.
        a.PostBack(Regex.Match(Row(a, p), "__doPostBack\(&#39;(\w+)&#39;").Groups(1).Value, "")
        Assert.Contains("未到期，未完成", Row(a, p))
        Assert.Equal(0L, CLng(site.Sql("select count(*) from detail where taskID = @p0 and complete", id)))
        ' Each entry completes "select count(*) from <table> where <column> = @p0". ReadLog has
        ' rows because the task pages were viewed.
        Dim tables() As String = {"wf where ID", "detail where taskID", "talkAboutTask where TaskID", "ReadLog where TaskID"}
        Assert.All(tables, Sub(t) Assert.NotEqual(0L, CLng(site.Sql("select count(*) from " & t & " = @p0", id))))
        a.PostBack("lbDel", "")
        Assert.Contains("编号为" & id & "的任务已被成功删除！", a.Html)
        ' Deleting the task removes its rows from all four tables.
        Assert.All(tables, Sub(t) Assert.Equal(0L, CLng(site.Sql("select count(*) from " & t & " = @p0", id))))
    End Sub

    Private Shared Function Row(b As Browser, name As String) As String
        ' Matches from the user's detailKey cell to the end of that row across line breaks, or ""
        ' if the user is not listed.
        Return Regex.Match(b.Html, "<td class=""detailKey"">" & name & "</td>.*?</tr>", RegexOptions.Singleline).Value
    End Function
End Class
