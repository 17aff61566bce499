Imports System.Net
Imports System.Text.RegularExpressions

' Sign-in and the shell: login.aspx, index.aspx, board.aspx, home.aspx, callback.aspx, PwdReset.aspx,
' personal.aspx, rereg.aspx, OA_help.aspx, notify.aspx, download.aspx, img.aspx.
<Collection("site")>
Public Class ShellTests
    ''' <summary>
    ''' The fixture shared through the "site" collection.
    ''' </summary>
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' Shared because xUnit makes a new instance of the class for each test, so one user serves the
    ''' whole class for the run.
    ''' </summary>
    Private Shared userName As String, userId As String

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ' The one user of this area (not a system administrator, initial password 123456), added once.
    Private Function User() As Browser
        ' userId is set before userName, so a non-Nothing userName always has its ID.
        If userName Is Nothing Then
            Dim name As String = "sh" & Uniq()
            userId = site.AddUser(name)
            userName = name
        End If
        ' Every call signs in anew; the tests that change the password set it back to 123456 for
        ' this reason.
        Return site.SignedIn(userName, "123456")
    End Function

    <Fact>
    Public Sub SignInOpensTheShellAndSignOutEndsIt()
        Dim b As Browser = site.SignedIn("admin", "admin")
        Assert.EndsWith("/index.aspx", b.Url)
        Assert.Contains("<img src='images/user.jpg' style='margin-right:2px' />admin</span>", b.Html)
        Assert.Contains("src=""board.aspx?listUrl=home.aspx""", b.Html)
        ' Finds the first toolbar postback argument in the HTML-encoded __doPostBack('tbar','n')
        ' markup and posts it to sign out.
        b.PostBack("tbar", Regex.Match(b.Html, "__doPostBack\(&#39;tbar&#39;,&#39;(\d+)&#39;\)").Groups(1).Value)
        Assert.EndsWith("/Login.aspx", b.Url)
        b.GetPage("index.aspx")
        ' Once signed out, index.aspx redirects to the login page.
        Assert.EndsWith("/login.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub WrongPasswordUnknownAndDisabledUsersAreRefused()
        User()
        Dim b As New Browser(site)
        b.GetPage("login.aspx")
        ' A failed login shows the login page again, so the next Login posts that page's form.
        b.Login(userName, "bad")
        Assert.Equal("密码错误！", Alerts(b))
        b.Login("nobody" & Uniq(), "123456")
        Assert.Equal("该用户不存在!", Alerts(b))
        ' The user is disabled directly in the database and enabled again in Finally, so later
        ' tests can still sign in.
        site.Sql("update users set active = 0 where ID = @p0", userId)
        Try
            b.Login(userName, "123456")
            Assert.Equal("该用户已被禁用!", Alerts(b))
            Assert.EndsWith("/login.aspx", b.Url)
        Finally
            site.Sql("update users set active = 1 where ID = @p0", userId)
        End Try
    End Sub

    <Fact>
    Public Sub SelectNameModeSignsInTheChosenUser()
        User()
        site.Sql("update setting set val = 'selectName' where keyword = 'loginMode'")
        Try
            ' The sign-in reloads the cached settings, so the login page built next uses the name
            ' list.
            site.SignedIn("admin", "admin") ' a sign-in reloads the settings
            Dim b As New Browser(site)
            b.GetPage("login.aspx")
            Assert.DoesNotContain("name=""tbName""", b.Html)
            Assert.Contains(">" & userName & "</option>", b.Html)
            ' Posts the x and y coordinates that a browser sends for an image button.
            b.PostBack("", "", "dplName", userName, "tbPass", "123456", "btnSubmit.x", "5", "btnSubmit.y", "5")
            Assert.Contains("/>" & userName & "</span>", b.Html)
        Finally
            ' The page loaded here still has the name list from the cached mode, so the post uses
            ' dplName. That sign-in reloads the settings and brings back name input.
            site.Sql("update setting set val = 'inputName' where keyword = 'loginMode'")
            Dim b As New Browser(site)
            b.GetPage("login.aspx")
            b.PostBack("", "", "dplName", "admin", "tbPass", "admin", "btnSubmit.x", "5", "btnSubmit.y", "5")
        End Try
        Assert.Contains("name=""tbName""", New Browser(site).GetPage("login.aspx"))
    End Sub

    <Fact>
    Public Sub PastTheUserLimitLoginGoesToRegistrationWhichRefusesAWrongCode()
        Dim b As New Browser(site)
        b.GetPage("rereg.aspx")
        Assert.Contains("不允许直接访问该页面！", b.Html)
        Dim added As New List(Of String)
        Try
            ' Adds placeholder users until there are more than 10; for example, 7 existing users
            ' lead to 4 being added, for 11.
            Do While CInt(site.Sql("select count(*) from users")) <= 10
                Dim name As String = "lim" & Uniq()
                site.Sql("insert into users (name, pass) values (@p0, 'x')", name)
                added.Add(name)
            Loop
            b.GetPage("login.aspx")
            ' Past the limit, login.aspx redirects to registration, and on that route the page no
            ' longer refuses the visit.
            Assert.EndsWith("/rereg.aspx", b.Url)
            Assert.DoesNotContain("不允许直接访问该页面！", b.Html)
            b.PostBack("", "", "tbRegcode", "ABCD-1234", "btnReg", "注册")
            ' StartsWith is used because the refusal message goes on after this text.
            Assert.StartsWith("注册码不正确!", Alerts(b))
        Finally
            For Each n As String In added
                ' Removing the added users brings the count back, so the login page is served
                ' again below.
                site.Sql("delete from users where name = @p0", n)
            Next
        End Try
        b.GetPage("login.aspx")
        Assert.EndsWith("/login.aspx", b.Url)
    End Sub

    <Fact>
    Public Sub ShellBoxesShowTheUsersTasksMessagesAndCalendar()
        User()
        Dim key As String = Uniq()
        ' Users is the user's ID between pipes. The task ended a day ago, and the shell shows it
        ' in the #CC3333 colour.
        site.Sql("insert into wf (MakerID, Users, subject, startTime, endTime) values (1, @p0, @p1, datetime('now','localtime','-2 days'), datetime('now','localtime','-1 days'))", "|" & userId & "|", "任务" & key)
        site.Sql("insert into sms (FromID, Users, subject, content) values (1, @p0, @p1, 'x')", "|" & userId & "|", "消息" & key)
        site.Sql("insert into calendar (UserID, subject, startTime) values (@p0, @p1, datetime('now','localtime','+2 days'))", userId, "日程" & key)
        ' The rows are inserted before signing in again so the shell is built with them.
        Dim b As Browser = User()
        Assert.Matches("color:#CC3333"">任务" & key & "<", b.Html)
        Assert.Matches("msgdetail.aspx\?smsid=\d+&yet=false'\)"">【admin】消息" & key & "<", b.Html)
        Assert.Matches("color:blue"">日程" & key & "<", b.Html)
        ' The link to the full task list is rendered but hidden.
        Assert.Contains("style=""visibility:hidden;""><a href=""board.aspx?listUrl=taskList.aspx""", b.Html)
        site.Sql("insert into sms (FromID, Users, subject, content) values (1, @p0, @p1, 'x')", "|" & userId & "|", "回调" & key)
        ' callback.aspx rebuilds the message box, which must show both the new message and the
        ' earlier one.
        b.GetPage("callback.aspx")
        Assert.Contains("】回调" & key & "<", b.Html)
        Assert.Contains("】消息" & key & "<", b.Html)
    End Sub

    <Fact>
    Public Sub AdminSectionsAreHiddenFromOtherUsers()
        Dim admin As String = site.SignedIn("admin", "admin").Html, other As String = User().Html
        ' has looks for a postback argument 'btnN' in HTML-encoded quotes; seps counts the section
        ' separators.
        Dim has As Func(Of String, String, Boolean) = Function(h, id) h.Contains("&#39;" & id & "&#39;)")
        Dim seps As Func(Of String, Integer) = Function(h) Regex.Matches(h, "class=""sep""").Count
        Assert.True(has(admin, "btn6") And has(admin, "btn7") And seps(admin) = 3)
        Assert.False(has(other, "btn6") Or has(other, "btn7"))
        ' The other user still gets btn5 and btn8, with one separator where admin has three.
        Assert.True(has(other, "btn5") And has(other, "btn8") And seps(other) = 1)
    End Sub

    <Fact>
    Public Sub BtnidxPicksTheStartingSectionAndBoardShowsIt()
        Dim b As Browser = site.SignedIn("admin", "admin")
        ' Index 2 opens the task list, and the out-of-range index 9 falls back to home.aspx.
        b.GetPage("index.aspx?btnidx=2")
        Assert.Contains("src=""board.aspx?listUrl=taskList.aspx""", b.Html)
        b.GetPage("index.aspx?btnidx=9")
        Assert.Contains("src=""board.aspx?listUrl=home.aspx""", b.Html)
        ' listUrl is escaped so its own & and % survive, and board.aspx writes it back with &
        ' encoded as &amp;.
        b.GetPage("board.aspx?listUrl=" & Uri.EscapeDataString("unit.aspx?id=0&NodeTxt=%E5%85%AC"))
        Assert.Contains("<frame name=""listframe"" src=""unit.aspx?id=0&amp;NodeTxt=%E5%85%AC"" />", b.Html)
        Assert.Contains("function detail(url) { frames['detailframe'].location = url; }", b.Html)
    End Sub

    <Fact>
    Public Sub QuickLinksComeFromTheLinksSetting()
        ' The value holds an empty entry, an entry without text and four URLs; the markup expected
        ' at the end has only the first three, and b.example uses its URL as the text.
        site.Sql("update setting set val = 'http://a.example/|甲;;http://b.example/;http://c.example/|丙;http://d.example/' where keyword = 'links'")
        Dim html As String
        Try
            ' The page is captured inside Try so the setting is restored before the assert can
            ' fail.
            html = site.SignedIn("admin", "admin").Html
        Finally
            site.Sql("update setting set val = '' where keyword = 'links'")
            ' Signing in again reloads the emptied links setting for later tests.
            site.SignedIn("admin", "admin")
        End Try
        Assert.Contains("<div id=""links"">·<a href='http://a.example/' target='_blank'>甲</a><br />·<a href='http://b.example/' target='_blank'>http://b.example/</a><br />·<a href='http://c.example/' target='_blank'>丙</a></div>", html)
    End Sub

    <Fact>
    Public Sub HomeShowsTheNewestReadableInfoPerType()
        User()
        Dim key As String = Uniq()
        ' Three notices: an open one, one marked '高', and one whose readers list names only ID 1,
        ' the author ID given here for admin. Only the first should show for the test user.
        site.Sql("insert into docs (title, authorID, authorName, secLev, infoType, readers) values (@p0, 1, 'admin', '低', '公告', '')", "公开" & key)
        site.Sql("insert into docs (title, authorID, authorName, secLev, infoType, readers) values (@p0, 1, 'admin', '高', '公告', '')", "机密" & key)
        site.Sql("insert into docs (title, authorID, authorName, secLev, infoType, readers) values (@p0, 1, 'admin', '低', '公告', '|1|')", "指定" & key)
        Dim html As String = User().GetPage("home.aspx")
        Assert.Contains("<span class='dot'>☉</span>公告</td>", html)
        ' The notice appears under its type with its author in brackets and a detail link.
        Assert.Matches("【admin】<a href=""javascript:parent.detail\('InfoDetail.aspx\?id=\d+'\)"">公开" & key & "</a> \(0/0\)", html)
        Assert.DoesNotContain("机密" & key, html)
        Assert.DoesNotContain("指定" & key, html)
        html = site.SignedIn("admin", "admin").GetPage("home.aspx")
        Assert.Contains("机密" & key, html)
        Assert.Contains("指定" & key, html)
    End Sub

    <Fact>
    Public Sub PasswordChangesOnlyWithTheRightOldPassword()
        Dim b As Browser = User()
        b.GetPage("PwdReset.aspx")
        b.PostBack("", "", "tbOldpass", "bad", "tbNewpass", "654321", "tbRetype", "654321", "btnSubmit", "修改密码")
        Assert.Equal("密码错误！只有在输入了正确的原始密码之后才能修改密码！", Alerts(b))
        ' The password is changed and then changed back at the end, because User() always signs in
        ' with 123456.
        b.PostBack("", "", "tbOldpass", "123456", "tbNewpass", "654321", "tbRetype", "654321", "btnSubmit", "修改密码")
        Assert.Contains("密码修改成功!", b.Html)
        b = site.SignedIn(userName, "654321")
        Assert.EndsWith("/index.aspx", b.Url)
        b.GetPage("PwdReset.aspx")
        b.PostBack("", "", "tbOldpass", "654321", "tbNewpass", "123456", "tbRetype", "123456", "btnSubmit", "修改密码")
        Assert.Contains("密码修改成功!", b.Html)
    End Sub

    <Fact>
    Public Sub PersonalSavesPhoneAndMailAndRefusesBadOnes()
        Dim b As Browser = User()
        b.GetPage("personal.aspx")
        Assert.Contains(userName, b.Html)
        ' A phone number that is too short is refused, and a mail without a dotted domain is
        ' refused next.
        b.PostBack("", "", "tbPhone", "1380013", "btnSave", "保存")
        Assert.Equal("手机号码输入无效！", Alerts(b))
        b.PostBack("", "", "tbPhone", "13800138000", "tbMail", "a@b", "btnSave", "保存")
        Assert.Equal("邮箱地址输入无效！", Alerts(b))
        b.PostBack("", "", "tbPhone", "13800138000", "tbMail", "sh@example.com", "btnSave", "保存")
        ' On success the page closes its colorbox dialog in the parent instead of raising an
        ' alert.
        Assert.Contains("parent.$.fn.colorbox.close()", b.Html)
        ' SQLite's || joins both columns, so one scalar checks both values.
        Assert.Equal("13800138000|sh@example.com", CStr(site.Sql("select mobilePhone || '|' || Mail from users where ID = @p0", userId)))
        b.GetPage("personal.aspx")
        Assert.Contains("value=""sh@example.com""", b.Html)
    End Sub

    <Fact>
    Public Sub HelpShowsTheSubjectsPanel()
        ' A browser that has not signed in, since help needs no session.
        Dim b As New Browser(site)
        b.GetPage("OA_help.aspx?subject=tasklist")
        Assert.Contains("<span id=""subject_txt""> - 查看和管理我的任务</span>", b.Html)
        Assert.Contains("我发布的", b.Html)
        Assert.DoesNotContain("组织机构树", b.Html)
        b.GetPage("OA_help.aspx?subject=nothing")
        Assert.Contains("没有对应的帮助文档!", b.Html)
        b.GetPage("OA_help.aspx")
        Assert.Contains("调用帮助时缺少参数!", b.Html)
    End Sub

    <Fact>
    Public Sub NotifyNamesWhatIsNew()
        Dim b As New Browser(site)
        Assert.Contains(">您有新消息和任务，请注意查收！<", b.GetPage("notify.aspx?task=1&sms=1"))
        Assert.Contains(">您有新任务，请注意查收！<", b.GetPage("notify.aspx?task=1"))
        Assert.Contains(">您有新消息，请注意查收！<", b.GetPage("notify.aspx?sms=1"))
        ' With no flags the message names both kinds.
        Assert.Contains(">您有新消息或任务，请注意查收！<", b.GetPage("notify.aspx"))
    End Sub

    <Fact>
    Public Sub DownloadGivesAShortcutToLogin()
        ' A plain WebClient without cookies, so the shortcut is served to a visitor who has not
        ' signed in.
        Using c As New WebClient()
            Dim body As String = Text.Encoding.UTF8.GetString(c.DownloadData(site.Url & "download.aspx"))
            Assert.Contains("URL=" & site.Url & "login.aspx", body)
            ' The file name in the header is URL-encoded.
            Assert.Equal("attachment; filename=" & HttpUtility.UrlEncode("示例公司内部办公系统.url"), c.ResponseHeaders("Content-Disposition"))
        End Using
    End Sub

    <Fact>
    Public Sub ImgSendsAThumbnailOrTheNoPictureImage()
        ' A 200x100 PNG.
        File.WriteAllBytes(Path.Combine(site.SiteDir, "images/photo/sh.png"), Convert.FromBase64String(
            "iVBORw0KGgoAAAANSUhEUgAAAMgAAABkCAIAAABM5OhcAAAAyUlEQVR42u3SMQ0AAAzDsEIf85XEjh2WjCBKdgLnJMBYGAtjgbEwFsYCY2EsjAXGwlgYC4yFsTAWGAtjYSwwFsbCWGAsjIWxwFgYC2OBsTAWxgJjYSyMBcbCWBgLjIWxMBYYC2NhLDAWxsJYYCyMhbHAWBgLY4GxMBbGAmNhLIwFxsJYGAuMhbEwFhgLY2EsMBbGwlhgLIyFscBYGAtjgbEwFsYCY2EsjAXGwlgYC4yFsTAWxlIBY2EsjAXGwlgYC4yFsTAWGIvnCq+46K3FvNGBAAAAAElFTkSuQmCC"))
        Using c As New WebClient()
            ' The source path uses backslashes encoded as %5C. rule=50 should scale the 200x100
            ' picture to 50 wide and 25 high.
            Dim jpg As Byte() = c.DownloadData(site.Url & "img.aspx?rule=50&src=images%5Cphoto%5Csh.png")
            Assert.Equal("image/jpeg", c.ResponseHeaders("Content-Type"))
            ' Height and width from the JPEG frame header (SOF0).
            Dim i As Integer = Enumerable.Range(0, jpg.Length - 9).First(Function(k) jpg(k) = &HFF AndAlso jpg(k + 1) = &HC0)
            Assert.Equal({25, 50}, {jpg(i + 5) * 256 + jpg(i + 6), jpg(i + 7) * 256 + jpg(i + 8)})
            ' A picture that does not exist gets the GIF placeholder instead of an error.
            Dim gif As Byte() = c.DownloadData(site.Url & "img.aspx?rule=50&src=images/photo/none.jpg")
            Assert.Equal("image/gif", c.ResponseHeaders("Content-Type"))
            Assert.Equal("GIF", Text.Encoding.ASCII.GetString(gif, 0, 3))
        End Using
    End Sub
End Class
