Imports System.Text.RegularExpressions

' Calendar: myCalendar.aspx, makecalendar.aspx, rcdetail.aspx, ListOthersRcs.aspx.
<Collection("site")>
Public Class CalendarTests
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' Shared, so it outlives the per-test instances xUnit creates and the sign-in-or-create check
    ''' runs once per test run.
    ''' </summary>
    Private Shared userMade As Boolean

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ' The one user of this area (initial password 123456), in admin's unit so admin may browse his calendar.
    Private Function CalUser() As Browser
        ' A first sign-in that does not land on index.aspx means cal_user does not exist yet, so
        ' it is added and a fresh browser is signed in below.
        If Not userMade Then
            Dim b As Browser = site.SignedIn("cal_user", "123456")
            If Not b.Url.Contains("index.aspx") Then site.AddUser("cal_user")
            userMade = True
        End If
        Return site.SignedIn("cal_user", "123456")
    End Function

    ''' <summary>
    ''' Fetches the form first so the following PostBack has a page to post back to; after the two
    ''' empty arguments come field names and values, with btnSubmit naming the button pressed.
    ''' </summary>
    Private Shared Sub Save(b As Browser, subject As String, time As String, Optional cls As String = "日常工作", Optional body As String = "内容")
        b.GetPage("makecalendar.aspx")
        b.PostBack("", "", "tbSubject", subject, "dplClass", cls, "tbStartTime", time, "content", body, "btnSubmit", "保存")
    End Sub

    ' Subjects of the listed entries that contain key, by their detail links.
    Private Shared Function Listed(b As Browser, key As String) As List(Of String)
        ' Each match is a detail link, with or without mode=1, whose text contains key; the key is
        ' escaped so subjects holding regex characters such as [x] match literally. With key "k",
        ' the HTML rcdetail.aspx?id=12">k 3< yields "k 3".
        Return Regex.Matches(b.Html, "rcdetail\.aspx\?(?:mode=1&amp;)?id=\d+""[^>]*>([^<]*" & Regex.Escape(key) & "[^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    ' The ID of the first listed entry whose subject contains key.
    Private Shared Function IdOf(b As Browser, key As String) As String
        ' Same link shape as Listed but capturing the number; an empty string comes back when no
        ' link matches.
        Return Regex.Match(b.Html, "rcdetail\.aspx\?(?:mode=1&amp;)?id=(\d+)""[^>]*>[^<]*" & Regex.Escape(key)).Groups(1).Value
    End Function

    ' The postback target of the n-th grid link (0 status, 1 delete) in the row that holds key.
    Private Shared Function LinkIn(b As Browser, key As String, n As Integer) As String
        ' Singleline lets a row span lines and the lazy .*? stops at that row's own </tr>; the
        ' target is read between the encoded quotes &#39;. The first row containing key is used,
        ' and an index the row lacks throws.
        For Each row As Match In Regex.Matches(b.Html, "<tr[^>]*>.*?</tr>", RegexOptions.Singleline)
            If row.Value.Contains(key) Then Return Regex.Matches(row.Value, "__doPostBack\(&#39;([^&]*)&#39;")(n).Groups(1).Value
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The subject is left empty so the page must derive it from the content.
    ''' </summary>
    <Fact>
    Public Sub NewEntryTakesItsSubjectFromTheContentAndCanBeEdited()
        Dim a As Browser = site.SignedIn("admin", "admin"), key As String = "新建" & Uniq()
        Save(a, "", "2032-01-05 08:30", "会议", "<p>" & key & "<br>第二行很长很长很长很长</p>")
        Assert.Contains("日程记录已成功保存", a.Html)
        a.GetPage("myCalendar.aspx")
        Find(a, "subject", key)
        ' The expected subject assumes <br> becomes a space, tags are dropped and the text is cut
        ' to 19 characters followed by …; Substring throws if the joined text were shorter than
        ' 19.
        Dim subject As String = (key & " 第二行很长很长很长很长").Substring(0, 19) & "…"
        Assert.Equal({subject}, Listed(a, key))
        Dim id As String = IdOf(a, key)
        a.GetPage("makecalendar.aspx?id=" & id)
        Assert.Contains("编辑日程：" & subject, a.Html)
        Assert.Contains("value=""2032-01-05 08:30""", a.Html)
        Assert.Contains("<option selected=""selected"" value=""会议"">", a.Html)
        a.PostBack("", "", "tbSubject", "改" & key, "dplClass", "出差", "btnSubmit", "保存")
        Assert.Contains("保存成功", a.Html)
        a.GetPage("rcdetail.aspx?id=" & id)
        Assert.Contains("改" & key, a.Html)
        Assert.Contains("出差", a.Html)
        Assert.Contains(key & "<br>", a.Html)
    End Sub

    <Fact>
    Public Sub KeywordsMatchWildcardCharactersLiterally()
        Dim a As Browser = site.SignedIn("admin", "admin"), key As String = "通配" & Uniq()
        ' Each subject holding a LIKE wildcard is paired with one that wildcard would also match,
        ' 100% with 1000 and a_b with axb, while [x] checks that brackets match as themselves.
        For Each s As String In {"100%", "1000", "a_b", "axb", "[x]"}
            Save(a, key & s, "2032-01-07 08:00")
        Next
        a.GetPage("myCalendar.aspx")
        Find(a, "subject", key & "100%")
        Assert.Equal({key & "100%"}, Listed(a, key))
        Find(a, "subject", key & "a_b")
        Assert.Equal({key & "a_b"}, Listed(a, key))
        Find(a, "subject", key & "[x]")
        Assert.Equal({key & "[x]"}, Listed(a, key))
    End Sub

    <Fact>
    Public Sub EntryWithoutContentOrWithABadTimeIsRefused()
        Dim a As Browser = site.SignedIn("admin", "admin"), key As String = "拒绝" & Uniq()
        ' The empty body is refused first; then an impossible date and a time without a date part
        ' each get their own alert.
        Save(a, key, "2032-01-06 08:00", body:="")
        Assert.Equal("必须输入日程内容！", Alerts(a))
        a.PostBack("", "", "content", "x", "tbStartTime", "2032-13-45", "btnSubmit", "保存")
        Assert.Equal("日程时间输入错误！", Alerts(a))
        a.PostBack("", "", "tbStartTime", "09:30", "btnSubmit", "保存")
        Assert.Equal("日程时间必须包含日期部份！", Alerts(a))
        a.GetPage("myCalendar.aspx")
        Find(a, "subject", key)
        ' None of the three refused saves may leave an entry behind.
        Assert.Empty(Listed(a, key))
        ' An entry with no time is saved at the time of saving.
        Save(a, key & "无时间", "")
        Assert.Contains("日程记录已成功保存", a.Html)
        ' Only the date part is compared, since the stored time is whenever the save ran.
        Assert.Equal(Now.Date, CDate(site.Sql("select startTime from calendar where subject = @p0", key & "无时间")).Date)
    End Sub

    <Fact>
    Public Sub MyCalendarSearchesPagesAndFiltersByDate()
        Dim a As Browser = site.SignedIn("admin", "admin"), key As String = "查找" & Uniq()
        ' Eleven entries on consecutive days give one full page of ten and a second page holding
        ' only the latest.
        For i As Integer = 1 To 11
            Save(a, key & " " & i, String.Format("2033-05-{0:00} 09:00", i))
        Next
        a.GetPage("myCalendar.aspx")
        Find(a, "subject", key)
        Assert.Equal(10, Listed(a, key).Count)
        ' The pager's page-2 link is found by its visible text 2, and its __doPostBack target is
        ' posted.
        a.PostBack(Regex.Match(a.Html, "__doPostBack\(&#39;([^&]*)&#39;,&#39;&#39;\)"">2<").Groups(1).Value, "")
        Assert.Equal({key & " 11"}, Listed(a, key))
        ' Both bounds are inclusive and a blank bound is open: 03 to 04 gives entries 3 and 4, an
        ' end of 05-01 still includes that day's 09:00 entry, and a start of 05-11 gives only 11.
        a.PostBack("btnFilter", "", "cbFilter", "on", "tbStart", "2033-05-03", "tbEnd", "2033-05-04")
        Assert.Equal({key & " 3", key & " 4"}, Listed(a, key))
        a.PostBack("btnFilter", "", "cbFilter", "on", "tbStart", "", "tbEnd", "2033-05-01")
        Assert.Equal({key & " 1"}, Listed(a, key))
        a.PostBack("btnFilter", "", "cbFilter", "on", "tbStart", "2033-05-11", "tbEnd", "")
        Assert.Equal({key & " 11"}, Listed(a, key))
        a.PostBack("btnFilter", "", "cbFilter", "on", "tbStart", "abc", "tbEnd", "")
        Assert.Equal("无效的时间字符!", Alerts(a))
        a.PostBack("btnFilter", "", "cbFilter", "on", "tbStart", "", "tbEnd", "")
        Find(a, "content", "无此内容" & key)
        Assert.Contains("没有符合条件的日程记录！", a.Html)
        ' An image button posts its click as name.x and name.y coordinates; once restored, the
        ' restore button is no longer rendered.
        a.PostBack("", "", "ibRestore.x", "1", "ibRestore.y", "1")
        Assert.NotEmpty(Listed(a, key))
        Assert.DoesNotContain("ibRestore", a.Html)
    End Sub

    <Fact>
    Public Sub MyCalendarMarksEntriesDoneAndBackAndDeletes()
        Dim a As Browser = site.SignedIn("admin", "admin"), key As String = "标记" & Uniq()
        Save(a, key & " a", "2034-06-01 09:00")
        Save(a, key & " b", "2034-06-02 09:00")
        a.GetPage("myCalendar.aspx")
        Find(a, "subject", key)
        ' Both entries lie in the future, so they show the not-started icon.
        Assert.Contains("images/notstart.gif", a.Html)
        ' Link 0 toggles done: entry a leaves the undone tab, appears on tab 1 where done entries
        ' can't be edited, and returns when toggled there; link 1 then deletes b.
        a.PostBack(LinkIn(a, key & " a", 0), "")
        Assert.Equal({key & " b"}, Listed(a, key))
        a.PostBack("mytab", "", "mytab", "1")
        Find(a, "subject", key)
        Assert.Equal({key & " a"}, Listed(a, key))
        Assert.Contains("已完成的事项不允许编辑", a.Html)
        a.PostBack(LinkIn(a, key & " a", 0), "")
        Assert.Empty(Listed(a, key))
        a.PostBack("mytab", "", "mytab", "0")
        Find(a, "subject", key)
        a.PostBack(LinkIn(a, key & " b", 1), "")
        Assert.Equal({key & " a"}, Listed(a, key))
    End Sub

    ''' <summary>
    ''' Takes one entry through rcdetail.aspx: mark done, jump to edit, delete, then the
    ''' missing-record message.
    ''' </summary>
    <Fact>
    Public Sub DetailChangesStateGoesToEditAndDeletes()
        Dim a As Browser = site.SignedIn("admin", "admin"), key As String = "详情" & Uniq()
        Save(a, key, "2035-07-01 10:00")
        a.GetPage("myCalendar.aspx")
        Find(a, "subject", key)
        Dim id As String = IdOf(a, key)
        a.GetPage("rcdetail.aspx?id=" & id)
        Assert.Contains("未到期，未完成", a.Html)
        a.PostBack("", "", "btnChgState", "标记为已完成")
        Assert.Contains(">已完成<", a.Html)
        Assert.Contains("value=""标记为未完成""", a.Html)
        a.PostBack("", "", "btnEdit", "编辑")
        Assert.EndsWith("makecalendar.aspx?id=" & id, a.Url)
        a.GetPage("rcdetail.aspx?id=" & id)
        a.PostBack("", "", "btnDel", "删除")
        Assert.Contains("删除成功", a.Html)
        a.GetPage("rcdetail.aspx?id=" & id)
        Assert.Contains("该日程记录不存在", a.Html)
    End Sub

    ''' <summary>
    ''' cal_user saves a 会议, a 私事 and an 出差 entry; admin, browsing subordinates, sees only the two
    ''' that are not 私事. cal_user has no subordinates, so gets no browse button and an empty-list
    ''' message.
    ''' </summary>
    <Fact>
    Public Sub OthersCalendarsShowSubordinatesPublicEntriesByUserAndDate()
        Dim u As Browser = CalUser(), key As String = "他人" & Uniq()
        Save(u, key & " 会", "2036-03-01 10:00", "会议")
        Save(u, key & " 私", "2036-03-02 10:00", "私事")
        Save(u, key & " 差", "2036-04-01 10:00", "出差")
        u.GetPage("myCalendar.aspx")
        Dim mine As String = IdOf(u, key & " 会")
        Assert.DoesNotContain("btnVOT", u.Html)
        u.GetPage("ListOthersRcs.aspx")
        Assert.Contains("没有下属用户可供查看!", u.Html)

        Dim a As Browser = site.SignedIn("admin", "admin")
        a.GetPage("myCalendar.aspx")
        a.PostBack("", "", "btnVOT", "查看他人日程")
        Assert.Equal({key & " 会", key & " 差"}, Listed(a, key))
        ' ASP.NET prefixes the drop-down's name with its container, so it is matched by suffix;
        ' posting it as the event target with a user id acts as the auto-postback selection.
        Dim sel As String = Regex.Match(a.Html, "<select name=""([^""]*dplUsers)""").Groups(1).Value
        Dim uid As String = Regex.Match(a.Html, "<option value=""(\d+)"">cal_user<").Groups(1).Value
        a.PostBack(sel, "", sel, uid)
        Assert.Contains("<h3>cal_user的日程</h3>", a.Html)
        Assert.Equal({key & " 会", key & " 差"}, Listed(a, key))
        ' A start of 03-15 leaves only the April entry.
        a.PostBack("btnFilter", "", "cbFilter", "on", "tbStart", "2036-03-15", "tbEnd", "")
        Assert.Equal({key & " 差"}, Listed(a, key))

        ' mine came from cal_user's own list; admin opens it in mode 1, which names the owner and
        ' offers no delete.
        a.GetPage("rcdetail.aspx?mode=1&id=" & mine)
        Assert.Contains("cal_user&nbsp;", a.Html)
        Assert.DoesNotContain("btnDel", a.Html)

        Save(a, key & " 管", "2036-05-01 10:00")
        a.GetPage("myCalendar.aspx")
        Find(a, "subject", key)
        Dim adminsId As String = IdOf(a, key)
        ' Access is one-way: cal_user is refused admin's entry both with and without mode=1.
        u.GetPage("rcdetail.aspx?mode=1&id=" & adminsId)
        Assert.Contains("你无权查看该日程内容！", u.Html)
        u.GetPage("rcdetail.aspx?id=" & adminsId)
        Assert.Contains("你无权查看该日程内容！", u.Html)
    End Sub
End Class
