Imports System.Text.RegularExpressions

' Contacts: contactList.aspx (list, filters, column settings, delete), makeContact.aspx (new and edited
' contacts, photo, contact classes) and contactdetail.aspx.
<Collection("site")>
Public Class ContactsTests
    Implements IDisposable
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' Held per instance, and xUnit makes one instance per test, so each test that calls User gets
    ''' its own newly added user.
    ''' </summary>
    Private userName, userId As String

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ' A plain user (initial password 123456, no upload right), added through the organisation endpoint.
    Private Function User() As Browser
        ' Created on the first call only; later calls sign in again with a new browser, which lets
        ' a test check that settings outlast the session.
        If userName Is Nothing Then
            userName = "ct" & Uniq()
            userId = site.AddUser(userName)
        End If
        Return site.SignedIn(userName, "123456")
    End Function

    ' The unregistered copy allows few users, so the test's user goes again.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test; tests that never called User leave userId Nothing and drop nobody.
        If userId IsNot Nothing Then site.DropUser(userId)
    End Sub

    ' A contact row as makeContact writes it; returns its ID.
    Private Function AddContact(owner As String, name As String, firstChar As String, Optional pub As Boolean = False,
                                Optional cls As String = "", Optional email As String = "", Optional tel As String = "") As String
        ' Inserts straight into the table rather than through makeContact.aspx, so the filter
        ' tests set firstChar, pub and class exactly. max(ID) picks the newest row with that name;
        ' names carry a Uniq suffix, so there is normally one.
        site.Sql("insert into contact (UserID, name, firstChar, pub, class, email, tel) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
            owner, name, firstChar, pub, cls, email, tel)
        Return CStr(site.Sql("select max(ID) from contact where name = @p0", name))
    End Function

    ' Names the contact grid lists.
    Private Shared Function Listed(b As Browser) As List(Of String)
        ' Names are the text of links whose onclick opens contactdetail.aspx and ends in return
        ' false.
        Return Regex.Matches(b.Html, "contactdetail\.aspx\?id=\d+'\);return false;"">([^<]*)<").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
    End Function

    Private Shared Sub Letter(b As Browser, text As String)
        ' The trailing < ties the match to the end of the link text, so A does not pick up All.
        b.PostBack(LinkTarget(b.Html, text & "<"), "")
    End Sub

    ' Picks a class in the drop-down that the grid's pager holds.
    Private Shared Sub ClassFilter(b As Browser, value As String)
        ' The drop-down sits inside the grid's pager, so its generated name carries a prefix and
        ' is found by its suffix.
        Dim name As String = Regex.Match(b.Html, "<select name=""([^""]*dplClassFilter)""").Groups(1).Value
        b.PostBack(name, "", name, value)
    End Sub

    Private Shared Sub Search(b As Browser, key As String)
        ' ibFind is an image button, so its click arrives as .x and .y coordinates.
        b.PostBack("", "", "tbKeyWord", key, "ibFind.x", "3", "ibFind.y", "3")
    End Sub

    ''' <summary>
    ''' Covers the blank-name refusal, save-and-new redirecting with a list reload, the
    ''' duplicate-name refusal, and editing an existing contact.
    ''' </summary>
    <Fact>
    Public Sub MakeContactSavesNewAndEditedContactsWithTheirFirstLetter()
        Dim a As Browser = site.SignedIn("admin", "admin"), u As String = Uniq()
        a.GetPage("makeContact.aspx")
        Assert.Contains("<h3>新建联系人</h3>", a.Html)
        a.PostBack("", "", "tbName", " ", "btnSubmit2", "保存")
        Assert.Equal("必须输入名称！", Alerts(a))
        a.PostBack("", "", "tbName", "王" & u, "tbTel", "021-1234", "tbBirthday", "1980-05-06", "comment", "<b>好</b>", "btnSubmit2", "保存")
        Assert.Contains("联系人已保存！", a.Html)
        ' Save and new: back to an empty form, with the list told to reload.
        a.GetPage("makeContact.aspx")
        ' dplBelong true makes the contact public, which is why both names later appear on tab 1.
        a.PostBack("", "", "tbName", "Li" & u, "dplBelong", "true", "btnSubmit1", "保存并新建")
        Assert.EndsWith("makeContact.aspx?refresh=true", a.Url)
        Assert.Contains("parent.listframe.dg_reload()", a.Html)
        a.PostBack("", "", "tbName", "王" & u, "btnSubmit2", "保存")
        Assert.Equal("该联系人已存在！", Alerts(a))

        Dim id As String = CStr(site.Sql("select ID from contact where name = @p0", "王" & u))
        a.GetPage("makeContact.aspx?id=" & id)
        Assert.Contains("<h3>编辑联系人：王" & u & "</h3>", a.Html)
        Assert.Equal("021-1234", a.FormFields().First(Function(f) f.Key = "tbTel").Value)
        a.PostBack("", "", "dplBelong", "true", "tbOrg", "单位" & u, "btnSubmit2", "保存")
        Assert.Contains("联系人已保存！", a.Html)

        ' Both are public now, each under its first letter (a Chinese name under its pinyin initial).
        a.GetPage("contactList.aspx")
        Tab(a, 1)
        Letter(a, "W")
        Assert.Contains("王" & u, Listed(a))
        Assert.DoesNotContain("Li" & u, Listed(a))
        Letter(a, "L")
        Assert.Contains("Li" & u, Listed(a))
        ' GetPage returns the HTML, and the next asserts read the same page again through a.Html.
        Assert.Contains("单位" & u, a.GetPage("contactdetail.aspx?id=" & id))
        Assert.Contains("1980", a.Html)
        Assert.Contains("<b>好</b>", a.Html)
    End Sub

    <Fact>
    Public Sub ContactListFiltersByTabLetterClassAndName()
        Dim b As Browser = User(), u As String = Uniq()
        b.GetPage("makeContact.aspx")
        ' Classes are saved as one pipe-separated string; the page turns it into options and hands
        ' it back to the EditOptions script.
        b.PostBack("btnSaveCls", "", "dplItems", "客户|朋友")
        Assert.Contains("<option value=""朋友"">朋友</option>", b.Html)
        Assert.Contains("EditOptions(&#39;Items&#39;,&#39;ItemSet&#39;,&#39;客户|朋友&#39;)", b.Html)
        ' Three private contacts with firstChar A or * and varied classes, plus one public
        ' contact, Ada.
        AddContact(userId, "Ann" & u, "A", cls:="客户")
        AddContact(userId, "Amy" & u, "A")
        AddContact(userId, "9号" & u, "*", cls:="朋友")
        AddContact(userId, "Ada" & u, "A", pub:=True)

        b.GetPage("contactList.aspx")
        ' The first tab lists only the user's non-public contacts, in name order, so Ada is absent
        ' and 9号 comes first.
        Assert.Equal({"9号" & u, "Amy" & u, "Ann" & u}, Listed(b))
        Letter(b, "A")
        Assert.Equal({"Amy" & u, "Ann" & u}, Listed(b))
        ' Other lists the contacts whose firstChar is *.
        Letter(b, "Other")
        Assert.Equal({"9号" & u}, Listed(b))
        Letter(b, "All")
        ClassFilter(b, "客户")
        Assert.Equal({"Ann" & u}, Listed(b))
        ' An empty class value selects contacts with no class rather than all of them, so only Amy
        ' remains.
        ClassFilter(b, "")
        Assert.Equal({"Amy" & u}, Listed(b))
        Search(b, "my" & u)
        Assert.Equal({"Amy" & u}, Listed(b))
        Search(b, " ")
        Assert.Equal("请输入要查找的联系人的名称关键字！", Alerts(b))
        ' The public tab has no class filter, and searching there finds only Ada.
        Tab(b, 1)
        Assert.DoesNotContain("dplClassFilter", b.Html)
        Search(b, u)
        Assert.Equal({"Ada" & u}, Listed(b))
    End Sub

    <Fact>
    Public Sub ContactListPagesAndADeleteOnTheLastPageFallsBack()
        Dim b As Browser = User(), u As String = Uniq()
        ' Eleven contacts named P00 to P10 give ten on page 1 and P10 alone on page 2.
        For i As Integer = 0 To 10
            AddContact(userId, "P" & i.ToString("00") & u, "P")
        Next
        b.GetPage("contactList.aspx")
        Assert.Equal(10, Listed(b).Count)
        b.PostBack(LinkTarget(b.Html, "2<"), "")
        Assert.Equal({"P10" & u}, Listed(b))
        Assert.Contains("return confirm(&#39;确定要删除该联系人吗？&#39;);", b.Html)
        ' Deleting the only row on the last page empties it, so the list falls back to page 1; the
        ' row is gone from the table too.
        b.PostBack(LinkTarget(b.Html, "<img src='images/delete.gif'"), "")
        Assert.Equal(Enumerable.Range(0, 10).Select(Function(i) "P" & i.ToString("00") & u), Listed(b))
        ' count(*) comes back as a Long, hence 0L.
        Assert.Equal(0L, site.Sql("select count(*) from contact where name = @p0", "P10" & u))
    End Sub

    ''' <summary>
    ''' The user sees admin's public contact with a lock and a disabled delete, may open it but not
    ''' the private one, and only admin can delete it.
    ''' </summary>
    <Fact>
    Public Sub OthersContactsAreLockedAndOnlyTheAdministratorDeletesThem()
        Dim b As Browser = User(), u As String = Uniq()
        Dim adminId As String = CStr(site.Sql("select ID from users where name = 'admin'"))
        Dim pubId As String = AddContact(adminId, "公" & u, "G", pub:=True)
        Dim privId As String = AddContact(adminId, "私" & u, "S")
        b.GetPage("contactList.aspx")
        Tab(b, 1)
        Search(b, u)
        Assert.Equal({"公" & u}, Listed(b))
        Assert.Contains("images/lock.gif", b.Html)
        Assert.Contains("<a class=""aspNetDisabled""><img src='images/del_gray.gif' /></a>", b.Html)
        ' The disabled link renders with no href, so LinkTarget could not find it and the control
        ' name is posted directly; the row must survive.
        b.PostBack("dgContact$ctl02$ctl00", "")   ' the locked delete link of the one row
        Assert.Equal({"公" & u}, Listed(b))
        Assert.Contains("公" & u, b.GetPage("contactdetail.aspx?id=" & pubId))
        Assert.Contains("你无权查看该联系人！", b.GetPage("contactdetail.aspx?id=" & privId))

        Dim a As Browser = site.SignedIn("admin", "admin")
        a.GetPage("contactList.aspx")
        Tab(a, 1)
        Search(a, u)
        a.PostBack(LinkTarget(a.Html, "<img src='images/delete.gif'"), "")
        Assert.Empty(Listed(a))
    End Sub

    ''' <summary>
    ''' Email and web fields become mailto and new-window links, a missing photo shows the
    ''' placeholder, and a non-numeric or unknown id each get their own message.
    ''' </summary>
    <Fact>
    Public Sub ContactDetailShowsLinksAndRefusesBadIds()
        Dim a As Browser = site.SignedIn("admin", "admin"), u As String = Uniq()
        a.GetPage("makeContact.aspx")
        a.PostBack("", "", "tbName", "详" & u, "tbEmail", "x" & u & "@example.com", "tbWeb", "http://w.example/" & u, "btnSubmit2", "保存")
        Dim id As String = CStr(site.Sql("select ID from contact where name = @p0", "详" & u))
        a.GetPage("contactdetail.aspx?id=" & id)
        Assert.Contains("<title>联系人：详" & u & "</title>", a.Html)
        Assert.Contains("<a href=""mailto:x" & u & "@example.com"">", a.Html)
        Assert.Contains("<a href=""http://w.example/" & u & """ target=""_blank"">", a.Html)
        Assert.Contains("src=""images/nopict.gif""", a.Html)
        Assert.Contains("参数错误！", a.GetPage("contactdetail.aspx?id=x"))
        Assert.Contains("该联系人不存在，可能已被删除！", a.GetPage("contactdetail.aspx?id=999999"))
    End Sub

    ''' <summary>
    ''' By default eight data columns plus edit and delete are shown; saving nine or none is
    ''' refused, and a saved pair of columns holds for a new session.
    ''' </summary>
    <Fact>
    Public Sub ColumnSettingsShowOneToEightColumnsForTheUser()
        Dim b As Browser = User()
        b.GetPage("contactList.aspx")
        Assert.Contains("<td>名称</td><td>单位</td><td>地址</td><td>电话</td><td>E-Mail</td><td>QQ</td><td>编辑</td><td>删除</td>", b.Html)
        Tab(b, 2)
        ' Each checkbox contributes its name and then its value, so the list alternates name,
        ' value.
        Dim boxes As List(Of String) = Regex.Matches(b.Html, "name=""(cblFileds\$\d+)"" value=""([^""]*)""").Cast(Of Match).
            SelectMany(Function(m) {m.Groups(1).Value, m.Groups(2).Value}).ToList()
        ' Take(18) is nine name-and-value pairs, one column more than allowed.
        b.PostBack("", "", boxes.Take(18).Concat({"btnSaveSetting", "x"}).ToArray())
        Assert.Equal("可显示的列数必须介于1～8之间！", Alerts(b))
        Uncheck(b)
        b.PostBack("", "", "btnSaveSetting", "x")
        Assert.Equal("可显示的列数必须介于1～8之间！", Alerts(b))
        Uncheck(b)
        ' With every box cleared, only the two named boxes are posted, selecting exactly those
        ' columns.
        b.PostBack("", "", "cblFileds$1", "职务", "cblFileds$12", "分类", "btnSaveSetting", "x")
        Assert.Contains("<td>职务</td><td>分类</td><td>编辑</td><td>删除</td>", b.Html)
        ' User() signs in anew, showing the setting is stored for the user and not the session.
        Assert.Contains("<td>职务</td><td>分类</td><td>编辑</td><td>删除</td>", User().GetPage("contactList.aspx"))
    End Sub

    ''' <summary>
    ''' Rejects a non-image file name, stores a GIF under images/photo with a numeric name, removes
    ''' the file when the photo is deleted, and refuses uploads from a user without the upload
    ''' right.
    ''' </summary>
    <Fact>
    Public Sub PhotoIsUploadedShownAndRemoved()
        Dim a As Browser = site.SignedIn("admin", "admin"), u As String = Uniq()
        Dim gif As Byte() = File.ReadAllBytes(Path.Combine(site.SiteDir, "images/info.gif"))
        a.GetPage("makeContact.aspx")
        a.Upload("me.txt", gif)
        Assert.Equal("文件格式不符合要求，请重新选择文件！", Alerts(a))
        a.Upload("me.gif", gif)
        ' The path inside img.aspx's src uses backslashes, escaped in the pattern as \\.
        Dim photo As String = Regex.Match(a.Html, "src=""img\.aspx\?rule=120&amp;src=images\\photo\\(\d+\.gif)""").Groups(1).Value
        Dim saved As String = Path.Combine(site.SiteDir, "images/photo", photo)
        Assert.True(File.Exists(saved))
        Assert.Contains("id=""ibDelPict""", a.Html)
        a.PostBack("", "", "tbName", "照" & u, "btnSubmit2", "保存")
        Dim id As String = CStr(site.Sql("select ID from contact where name = @p0", "照" & u))
        Assert.Contains("<a href=""images/photo/" & photo & """ target=""_blank""><img id=""imgPict""", a.GetPage("contactdetail.aspx?id=" & id))

        a.GetPage("makeContact.aspx?id=" & id)
        ' The file goes as soon as the picture is deleted, before the contact is saved; saving
        ' then sets the photo column to an empty string.
        a.PostBack("", "", "ibDelPict.x", "3", "ibDelPict.y", "3")
        Assert.False(File.Exists(saved))
        Assert.Contains("src=""images/nopict.gif""", a.Html)
        a.PostBack("", "", "btnSubmit2", "保存")
        Assert.Equal("", site.Sql("select photo from contact where ID = @p0", id))

        Dim b As Browser = User()
        b.GetPage("makeContact.aspx")
        b.Upload("me.gif", gif)
        Assert.Equal("你无权进行该操作！", Alerts(b))
    End Sub

    ''' <summary>
    ''' With mail settings saved and SMS enabled, the list's email and phone cells become sendmail
    ''' and sendsms links; with SMS off again the phone is plain text.
    ''' </summary>
    <Fact>
    Public Sub MailAndPhoneLinksFollowTheMailAndSmsSettings()
        Dim a As Browser = site.SignedIn("admin", "admin"), u As String = Uniq()
        Dim adminId As String = CStr(site.Sql("select ID from users where name = 'admin'"))
        AddContact(adminId, "链" & u, "L", email:="l" & u & "@example.com", tel:="13912345678")
        a.GetPage("admin.aspx")
        a.PostBack("", "", "btnSaveMailSetting", "x", "tbFromEamil", "oa@example.com", "tbSmtpHost", "127.0.0.1", "tbSmtpPort", CStr(site.Port + 2))
        a.GetPage("admin.aspx")
        Uncheck(a)
        a.PostBack("", "", "btnSmsSet", "x", "cbEnSms", "on", "dplSmsType", "C", "tbUserID", "testC", "tbPass", "passC")
        ' Finally turns SMS off even if an assertion fails, so other tests see it disabled.
        Try
            ' A new sign-in follows the settings change before the list is checked.
            a = site.SignedIn("admin", "admin")
            a.GetPage("contactList.aspx")
            Search(a, u)
            Assert.Contains("<a href='#' onclick='top.sendmail(""l" & u & "@example.com"");'>", a.Html)
            Assert.Contains("<a href='#' title='发送手机短信' onclick=""top.sendsms('13912345678');"">", a.Html)
        Finally
            a.GetPage("admin.aspx")
            Uncheck(a)
            ' Posting the button without cbEnSms sends the checkbox as unchecked, which disables
            ' SMS.
            a.PostBack("", "", "btnSmsSet", "x")
        End Try
        a = site.SignedIn("admin", "admin")
        a.GetPage("contactList.aspx")
        Search(a, u)
        Assert.DoesNotContain("top.sendsms", a.Html)
        Assert.Contains("<td>13912345678</td>", a.Html)
    End Sub
End Class
