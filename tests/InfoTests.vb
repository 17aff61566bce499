Imports System.Text.RegularExpressions

' Information centre: InfoCenter.aspx (list), InfoEdit.aspx (publish and edit), InfoDetail.aspx (read and comment).
<Collection("site")>
Public Class InfoTests
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' Shared, so the two users are created once for the whole test run and reused by every test
    ''' instance; Reader and Other fill them lazily.
    ''' </summary>
    Private Shared readerName As String, otherName As String

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ' Two users of this area (security level 低, not administrators, initial password 123456), added once.
    Private Function Reader() As Browser
        ' readerName is the guard, so it is set last: if either AddUser call fails, the next call
        ' starts again with a fresh suffix instead of reusing a half-made pair.
        If readerName Is Nothing Then
            Dim u As String = Uniq()
            site.AddUser("ir" & u)
            site.AddUser("io" & u)
            otherName = "io" & u
            readerName = "ir" & u
        End If
        Return site.SignedIn(readerName, "123456")
    End Function

    Private Function Other() As Browser
        ' Called only so that both users exist; the browser it returns is dropped.
        Reader()
        Return site.SignedIn(otherName, "123456")
    End Function

    Private Shared Sub Publish(b As Browser, title As String, Optional readers As String = "", Optional secLev As String = "低", Optional type As String = "通知")
        b.GetPage("InfoEdit.aspx")
        ' Submits through the form's button with its exact caption; readers is a name list (comma
        ' separated in these tests), and with an empty list and level 低 both test users can list
        ' the item, as the visibility test shows.
        b.PostBack("", "", "tbSubject", title, "content", "<p>正文" & title & "</p>", "ddlInfoType", type, "dplSecLev", secLev, "tbUsers", readers, "btnSubmit", "发 布")
        Assert.Contains("信息已发布", b.Html)
    End Sub

    ' Opens the list and searches the given field for key.
    Private Shared Sub Find(b As Browser, key As String, Optional field As String = "title")
        b.GetPage("InfoCenter.aspx")
        ' ibFind is an image button, so the click is posted as its .x and .y coordinates rather
        ' than as a value; "dplFileds" is the selector's name as the page has it.
        b.PostBack("", "", "dplFileds", field, "tbKeyWord", key, "ibFind.x", "1", "ibFind.y", "1")
    End Sub

    ' Listed titles that contain key, and their IDs.
    Private Shared Function Titles(b As Browser, key As String) As List(Of String)
        ' Captures the link text after the detail link's closing "')\">", so only titles without a
        ' "<" match, in page order, which these tests show as newest first.
        Return Regex.Matches(b.Html, "InfoDetail\.aspx\?id=\d+'\)"">([^<]*" & Regex.Escape(key) & "[^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Private Shared Function IdOf(b As Browser, title As String) As String
        Find(b, title)
        ' Find narrows the list first so the row is on the shown page; the title must be the whole
        ' link text, and a missing row gives "" rather than an error.
        Return Regex.Match(b.Html, "InfoDetail\.aspx\?id=(\d+)'\)"">" & Regex.Escape(title) & "<").Groups(1).Value
    End Function

    ' The cells of the list row whose title is title: title, author, time, clicks, comments, edit, delete.
    Private Shared Function Cells(b As Browser, title As String) As List(Of String)
        ' First throws if no row holds the exact title; only attribute-less <td> cells are
        ' collected, so the indices follow the order above (5 edit, 6 delete).
        Dim row As Match = Regex.Matches(b.Html, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline).Cast(Of Match).First(Function(r) r.Value.Contains(">" & title & "<"))
        Return Regex.Matches(row.Value, "<td>(.*?)</td>", RegexOptions.Singleline).Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Private Shared Function Target(html As String) As String
        ' The target is HTML-encoded in the markup (&#39; quotes); a cell without a postback link
        ' yields "", which the delete test uses to spot a disabled button.
        Return Regex.Match(html, "__doPostBack\(&#39;([^&]*)&#39;").Groups(1).Value
    End Function

    Private Shared Sub Comment(b As Browser, id As String, text As String)
        ' The detail page is loaded first so the postback carries that page's current form state.
        b.GetPage("InfoDetail.aspx?id=" & id)
        b.PostBack("", "", "content", text, "btnSubmit", "发 表")
    End Sub

    <Fact>
    Public Sub ListPagesFiltersByTypeSearchesAndRestores()
        Dim a As Browser = site.SignedIn("admin", "admin"), key As String = "页" & Uniq()
        For i As Integer = 1 To 16
            ' Sixteen items, only the last of type 公告: one more than the 15 rows a list page
            ' shows.
            Publish(a, key & "-" & i, type:=If(i = 16, "公告", "新闻"))
        Next
        Find(a, key)
        ' Sixteen matches over a 15-row page: the first page holds -16 down to -2.
        Assert.Equal(15, Titles(a, key).Count)
        Dim pager As String = Regex.Match(a.Html, "name=""([^""]*\$dplPager)""").Groups(1).Value
        ' Pager value "1" selects the second page, which holds only the oldest item, -1.
        a.PostBack(pager, "", pager, "1")
        Assert.Equal({key & "-1"}, Titles(a, key))
        ' Follows the 首页 link's postback target back to the first page, where the newest item
        ' leads.
        a.PostBack(Target(Regex.Match(a.Html, "<a [^>]*>&lt;&lt;首页").Value), "")
        Assert.Equal(key & "-16", Titles(a, key)(0))
        a.PostBack("", "", "ddlInfoType", "公告")
        Assert.Equal({key & "-16"}, Titles(a, key))
        ' The restore button appears only while a filter is applied, and clicking it clears the
        ' type filter.
        Assert.Contains("ibRestore", a.Html)
        a.PostBack("", "", "ibRestore.x", "1", "ibRestore.y", "1")
        Assert.DoesNotContain("ibRestore", a.Html)
        Assert.Contains(key & "-16", Titles(a, key))
        ' A keyword no title contains gives the empty-list message instead of rows.
        a.PostBack("", "", "dplFileds", "title", "tbKeyWord", "无" & key, "ibFind.x", "1", "ibFind.y", "1")
        Assert.Contains("没有符合条件的信息", a.Html)
    End Sub

    <Fact>
    Public Sub AuthorOrAdministratorDeletesAnItemAndMyTabListsMine()
        Dim a As Browser = site.SignedIn("admin", "admin"), o As Browser = Other(), key As String = "删" & Uniq()
        Publish(a, key & "a")
        Publish(o, key & "o")
        Publish(o, key & "p")
        Find(o, key)
        ' For another user's item the delete cell shows a grey icon with no postback target, and
        ' the edit cell shows a lock.
        Assert.Contains("del_gray.gif", Cells(o, key & "a")(6))
        Assert.Equal("", Target(Cells(o, key & "a")(6)))
        Assert.Contains("lock.gif", Cells(o, key & "a")(5))
        o.PostBack(Target(Cells(o, key & "o")(6)), "")
        ' The author removed their own "o"; newest-first order leaves p before a.
        Assert.Equal({key & "p", key & "a"}, Titles(o, key))
        Find(a, key)
        ' An administrator can delete an item published by someone else.
        a.PostBack(Target(Cells(a, key & "p")(6)), "")
        Assert.Equal({key & "a"}, Titles(a, key))
        Publish(o, key & "q")
        o.GetPage("InfoCenter.aspx")
        ' mytab value "1" lists only the signed-in user's items: o and p are gone and a is
        ' admin's, leaving q.
        o.PostBack("mytab", "", "mytab", "1")
        Assert.Equal({key & "q"}, Titles(o, key))
    End Sub

    <Fact>
    Public Sub AuthorPublishesAndEditsAnItemOthersCannotEditIt()
        Dim a As Browser = site.SignedIn("admin", "admin"), r As Browser = Reader(), title As String = "编" & Uniq()
        ' Level 中 and an explicit reader list, so the edit form can be checked for every stored
        ' value.
        Publish(a, title, readerName & ",admin", "中", "公告")
        Dim id As String = IdOf(a, title)
        Assert.Contains("edit.gif", Cells(a, title)(5))
        a.GetPage("InfoEdit.aspx?id=" & id)
        Dim fields As Dictionary(Of String, String) = a.FormFields().ToDictionary(Function(f) f.Key, Function(f) f.Value)
        Assert.Equal(title, fields("tbSubject"))
        Assert.Equal(readerName & ",admin", fields("tbUsers"))
        Assert.Equal("中", fields("dplSecLev"))
        Assert.Equal("公告", fields("ddlInfoType"))
        ' The save caption 保 存 differs from the publish caption used for a new item.
        a.PostBack("", "", "tbSubject", title & "改", "content", "<p>新正文</p>", "btnSubmit", "保 存")
        Assert.Contains("保存成功", a.Html)
        ' The reader sees the item despite level 中 because they are on its reader list.
        r.GetPage("InfoDetail.aspx?id=" & id)
        Assert.Contains(title & "改", r.Html)
        Assert.Contains("<p>新正文</p>", r.Html)
        r.GetPage("InfoEdit.aspx?id=" & id)
        ' A reader who is not the author gets a refusal instead of the edit form.
        Assert.Contains("不是你自己发布的信息", r.Html)
        a.GetPage("InfoEdit.aspx")
        ' An empty title with a body is refused with the validation message.
        a.PostBack("", "", "tbSubject", "", "content", "x", "btnSubmit", "发 布")
        Assert.Contains("必须输入标题和正文", a.Html)
    End Sub

    <Fact>
    Public Sub OnlyChosenReadersOrReadersOfEnoughSecurityLevelSeeAnItem()
        Dim a As Browser = site.SignedIn("admin", "admin"), r As Browser = Reader(), o As Browser = Other(), key As String = "读" & Uniq()
        Publish(a, key & "r", readerName)
        Publish(a, key & "m", secLev:="中")
        ' Four items: r names the reader, m has level 中, l has the defaults, n names only a user
        ' who does not exist.
        Publish(a, key & "l")
        Publish(a, key & "n", "nobody" & key)
        Dim id As String = IdOf(a, key & "r")
        Find(a, key)
        Assert.Equal(4, Titles(a, key).Count)
        Find(r, key)
        ' The reader at level 低 sees the default item and the one naming them, not m or n;
        ' publishing order r, m, l, n shown newest first puts l before r.
        Assert.Equal({key & "l", key & "r"}, Titles(r, key))
        Find(o, key)
        ' Other is on no list and lacks level 中, so only the default item shows.
        Assert.Equal({key & "l"}, Titles(o, key))
        o.GetPage("InfoDetail.aspx?id=" & id)
        ' Opening a hidden item by its ID gives the not-found-or-too-secret message rather than
        ' the content.
        Assert.Contains("该信息不存在，或者保密级别高于你的浏览权限", o.Html)
    End Sub

    <Fact>
    Public Sub ReadingCountsAClickAndCommentsAreCountedAndDeletedByAnAdministrator()
        Dim a As Browser = site.SignedIn("admin", "admin"), o As Browser = Other(), title As String = "评" & Uniq()
        Publish(a, title)
        Dim id As String = IdOf(a, title)
        o.GetPage("InfoDetail.aspx?id=" & id)
        Assert.Contains("<p>正文" & title & "</p>", o.Html)
        Comment(o, id, "意见" & title)
        Assert.Contains("意见" & title, o.Html)
        ' Comment delete buttons (rptOpition$…) are not rendered for a user who is not an
        ' administrator.
        Assert.DoesNotContain("rptOpition$", o.Html)
        a.GetPage("InfoCenter.aspx")
        ' Clicks then comments: o's two detail-page loads (one before Comment, one inside it) make
        ' the 2, so the comment postback is not counted as a click.
        Assert.Equal({"2", "1"}, Cells(a, title).Skip(3).Take(2))
        a.GetPage("InfoDetail.aspx?id=" & id)
        Dim button As String = Regex.Match(a.Html, "name=""(rptOpition\$[^""]*)""").Groups(1).Value
        ' The delete control is an image button, posted by coordinates under the name found in the
        ' page.
        a.PostBack("", "", button & ".x", "2", button & ".y", "2")
        Assert.DoesNotContain("意见" & title, a.Html)
        Find(a, title)
        ' Deleting the comment brings the list's comment count back to 0.
        Assert.Equal("0", Cells(a, title)(4))
    End Sub

    <Fact>
    Public Sub ThreeOwnCommentsInARowAmongFiveStopFurtherCommentsUntilSomeoneElseComments()
        Dim a As Browser = site.SignedIn("admin", "admin"), o As Browser = Other(), title As String = "限" & Uniq()
        Publish(a, title)
        Dim id As String = IdOf(a, title)
        ' Four comments in a row by the same user still leave the form in place.
        For i As Integer = 1 To 4
            Comment(a, id, "第" & i)
        Next
        Assert.Contains("btnSubmit", a.Html)
        ' The fifth consecutive own comment is accepted, but the form is then replaced by the
        ' disOpin notice.
        Comment(a, id, "第5")
        Assert.Contains("第5", a.Html)
        Assert.DoesNotContain("btnSubmit", a.Html)
        Assert.Contains("disOpin", a.Html)
        ' Another user's comment lifts the block, visible on admin's next load of the page.
        Comment(o, id, "他人")
        a.GetPage("InfoDetail.aspx?id=" & id)
        Assert.Contains("btnSubmit", a.Html)
    End Sub
End Class
