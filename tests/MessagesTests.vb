Imports System.Text.RegularExpressions

' Internal messages: mymsg.aspx (lists), msg.aspx (compose), msgdetail.aspx, msgdetail_outbox.aspx.
<Collection("site")>
Public Class MessagesTests
    Implements IDisposable
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' Instance fields: the test framework builds a new instance per test, so each test that calls
    ''' Peer gets its own user, and Dispose removes it.
    ''' </summary>
    Private peerName, peerId As String

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    ' A user besides admin (initial password 123456), added through the organisation endpoint.
    Private Function Peer() As Browser
        ' Peer may be called several times in one test; the user is added only on the first call.
        If peerName Is Nothing Then
            peerName = "msg" & Uniq()
            peerId = site.AddUser(peerName)
        End If
        Return site.SignedIn(peerName, "123456")
    End Function

    ' The unregistered copy allows few users, so the test's user goes again.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Nothing to drop when the test never called Peer.
        If peerId IsNot Nothing Then site.DropUser(peerId)
    End Sub

    ' Fills and submits the compose form: a new one, or (onPage) the one the browser shows.
    Private Shared Sub Send(b As Browser, users As String, subject As String, Optional body As String = "正文", Optional onPage As Boolean = False)
        ' With onPage the form already on screen is posted, so uploaded attachments and forwarded
        ' content go with the submission.
        If Not onPage Then b.GetPage("msg.aspx")
        b.PostBack("", "", "tbUsers", users, "tbSubject", subject, "content", body, "btnSubmit", "发送")
    End Sub

    ' Posts the compose form as a browser does when btnUpload is clicked with a file chosen.
    ' Saved names differ only by the second here (Rnd starts afresh on each request thread).
    Private Shared Sub Upload(b As Browser, fileName As String, data As String)
        ' Waits a little over a second before each upload so no two uploads fall in the same
        ' second.
        Threading.Thread.Sleep(1100)
        b.Upload(fileName, Text.Encoding.UTF8.GetBytes(data))
    End Sub

    ' Detail links of the listed messages whose subject starts with key.
    Private Shared Function Listed(b As Browser, key As String) As List(Of String)
        ' hrefs are HTML-encoded in the markup (&amp;), so they are decoded before being passed to
        ' GetPage; key must follow the anchor's ">" directly, so it only matches at the start of
        ' the subject.
        Return Regex.Matches(b.Html, "href=""([^""]*smsid=\d+[^""]*)""[^>]*>" & Regex.Escape(key)).Cast(Of Match).Select(Function(m) HttpUtility.HtmlDecode(m.Groups(1).Value)).ToList()
    End Function

    ' The postback target of the link with the given text in the first grid row that holds key.
    Private Shared Function LinkIn(b As Browser, key As String, text As String) As String
        ' The link text is matched with a trailing "<", so "2" does not also match "20"; "" comes
        ' back when no row holds key.
        For Each row As Match In Regex.Matches(b.Html, "<tr[^>]*>.*?</tr>", RegexOptions.Singleline)
            If row.Value.Contains(key) Then Return LinkTarget(row.Value, text & "<")
        Next
        Return ""
    End Function

    <Fact>
    Public Sub SentMessageReachesEveryRecipientsInboxAndNewMessagesBox()
        Dim p As Browser = Peer(), subject As String = "到达" & Uniq()
        Dim a As Browser = site.SignedIn("admin", "admin")
        ' Recipients mix the full-width comma and an ASCII comma and include an unknown name,
        ' which the confirmation page echoes back.
        Send(a, peerName & "，admin,nobody" & subject, subject)
        Assert.Contains("消息已成功发送", a.Html)
        Assert.Contains("nobody" & subject, a.Html)
        ' The new message shows on the home page before it is read.
        p.GetPage("index.aspx")
        Assert.Contains(subject, p.Html)
        p.GetPage("mymsg.aspx")
        Assert.Single(Listed(p, subject))
        a.GetPage("mymsg.aspx")
        ' Admin is also a recipient and gets exactly one copy.
        Assert.Single(Listed(a, subject))
        ' A subject is shown as the text it is.
        Send(a, peerName, "<" & subject & ">")
        p.GetPage("mymsg.aspx")
        ' The list shows the subject encoded, so the lookup key is encoded the same way.
        p.GetPage(Listed(p, "&lt;" & subject & "&gt;")(0))
        Assert.Contains("&lt;" & subject & "&gt;", p.Html)
    End Sub

    <Fact>
    Public Sub ListsSearchPageTabsAndDelete()
        Dim a As Browser = site.SignedIn("admin", "admin"), key As String = "列表" & Uniq()
        For i As Integer = 1 To 11
            ' Eleven messages to self: one more than a list page holds.
            Send(a, "admin", key & " " & i)
        Next
        a.GetPage("mymsg.aspx")
        Find(a, "subject", key)
        Assert.Equal(10, Listed(a, key).Count)
        ' The pager link "2" sits in a row containing ">2</a>", and LinkIn returns its postback
        ' target.
        a.PostBack(LinkIn(a, ">2</a>", "2"), "")
        Assert.Single(Listed(a, key))
        ' The single subject on page 2, kept so its absence can be checked after deleting it.
        Dim last As String = Regex.Match(a.Html, ">(" & key & " \d+)<").Groups(1).Value
        a.PostBack(LinkIn(a, key, "删除"), "")
        ' After the delete the list again shows a full page of 10.
        Assert.Equal(10, Listed(a, key).Count)
        Assert.DoesNotContain(">" & last & "<", a.Html)
        ' Searching the sender field for an unknown name gives the empty message, and ibRestore
        ' then brings the list back.
        Find(a, "FromID", "nobody" & key)
        Assert.Contains("没有符合条件的消息", a.Html)
        a.PostBack("", "", "ibRestore.x", "1", "ibRestore.y", "1")
        Assert.NotEmpty(Listed(a, key))
        Tab(a, 2)
        ' Tab 2 lists sent messages, whose links lead to the outbox detail page.
        Assert.Contains("msgdetail_outbox.aspx", Listed(a, key)(0))
        Tab(a, 1)
        ' Tab 1 holds read messages, and none of these was opened.
        Assert.Empty(Listed(a, key))
    End Sub

    <Fact>
    Public Sub ReadMessageIsMarkedReadAndCanBeRepliedForwardedDeleted()
        Dim p As Browser = Peer(), a As Browser = site.SignedIn("admin", "admin"), subject As String = "阅读" & Uniq()
        Send(a, peerName, subject, "<b>内容" & subject & "</b>")
        Send(a, "admin", subject & "自", "私" & subject)
        ' The peer opens the forward page for admin's message to self, and that message's body
        ' must not appear; site.Sql looks up its ID by subject.
        Assert.DoesNotContain("私" & subject, p.GetPage("msg.aspx?fwid=" & CStr(site.Sql("select max(ID) from sms where subject = @p0", subject & "自"))))
        p.GetPage("mymsg.aspx")
        Dim url As String = Listed(p, subject)(0)
        p.GetPage(url)
        Assert.Contains("内容" & subject, p.Html)
        ' Reply prefills the recipient with the sender and the subject with "Re：" (full-width
        ' colon).
        p.PostBack("", "", "btnReply", "回复")
        Assert.Equal("admin", Browser.Attr(Regex.Match(p.Html, "<input[^>]*name=""tbUsers""[^>]*>").Value, "value"))
        Assert.Equal("Re：" & subject, Browser.Attr(Regex.Match(p.Html, "<input[^>]*name=""tbSubject""[^>]*>").Value, "value"))
        p.GetPage("mymsg.aspx")
        ' Once read, the message leaves the default list of unread ones and appears under tab 1
        ' with yet=true in its link.
        Assert.Empty(Listed(p, subject))
        Tab(p, 1)
        url = Listed(p, subject)(0)
        Assert.Contains("yet=true", url)
        p.GetPage(url)
        p.PostBack("", "", "btnFw", "转发")
        Assert.Contains("内容" & subject, p.Html)
        ' Forward fills the compose form; its content field is posted back unchanged under a "Fw："
        ' subject.
        Send(p, "admin", "Fw：" & subject, p.FormFields().First(Function(f) f.Key = "content").Value, True)
        Assert.Contains("消息已成功发送", p.Html)
        p.GetPage(url)
        p.PostBack("", "", "btnDelSms", "删除")
        Assert.Contains("删除成功", p.Html)
        p.GetPage("mymsg.aspx")
        Tab(p, 1)
        ' After btnDelSms the message is gone from the read list too.
        Assert.Empty(Listed(p, subject))
    End Sub

    <Fact>
    Public Sub MailReplyShowsWhenMailIsSetUpAndTheSenderHasAnAddress()
        Dim p As Browser = Peer(), a As Browser = site.SignedIn("admin", "admin"), subject As String = "邮件" & Uniq()
        a.GetPage("admin.aspx")
        ' Mail settings: sender address, display name, and an SMTP host on the local machine at
        ' site.Port + 2.
        a.PostBack("", "", "btnSaveMailSetting", "x", "tbFromEamil", "oa@example.com", "tbDisplayName", "办公室", "tbSmtpHost", "127.0.0.1", "tbSmtpPort", CStr(site.Port + 2))
        p.GetPage("personal.aspx")
        ' The peer stores a mail address with an empty phone, so the sender of the next message
        ' has an address.
        p.PostBack("", "", "btnSave", "x", "tbPhone", "", "tbMail", peerName & "@example.com")
        Send(p, "admin", subject)
        a.GetPage("mymsg.aspx")
        a.GetPage(Listed(a, subject)(0))
        ' The reply script sits in an encoded attribute, hence HtmlDecode; with mail set up the
        ' in-site reply button is not shown.
        Assert.Contains("top.sendmail('" & peerName & "@example.com','Re：" & subject & "');", HttpUtility.HtmlDecode(a.Html))
        Assert.DoesNotContain("btnSmsReply", a.Html)
    End Sub

    <Fact>
    Public Sub AttachmentsAreUploadedListedRemovedSentAndDownloaded()
        Dim p As Browser = Peer(), a As Browser = site.SignedIn("admin", "admin"), subject As String = "附件" & Uniq()
        a.GetPage("msg.aspx")
        Upload(a, "first.txt", "one " & subject)
        Upload(a, "second.txt", "two")
        Assert.Contains(">first<", a.Html)
        Assert.Contains(">second<", a.Html)
        ' cblFiles$1 is the second checkbox of the list (counted from 0), i.e. second.txt; its
        ' value is copied from the page and btnDelFiles is posted by coordinates.
        a.PostBack("", "", "cblFiles$1", Browser.Attr(Regex.Match(a.Html, "<input[^>]*name=""cblFiles\$1""[^>]*>").Value, "value"), "btnDelFiles.x", "1", "btnDelFiles.y", "1")
        Assert.DoesNotContain(">second<", a.Html)
        ' Posted on the same page so the remaining attachment goes with the message.
        Send(a, peerName, subject, onPage:=True)
        Assert.Contains("消息已成功发送", a.Html)
        p.GetPage("mymsg.aspx")
        p.GetPage(Listed(p, subject)(0))
        ' The attachment link points under UploadFiles and shows the name without its extension.
        Dim link As Match = Regex.Match(p.Html, "href=""(UploadFiles/[^""]+)""[^>]*>([^<]*)<")
        Assert.Equal("first", link.Groups(2).Value)
        Assert.DoesNotContain(">second<", p.Html)
        p.GetPage(link.Groups(1).Value)
        ' The download returns the uploaded text unchanged.
        Assert.Equal("one " & subject, p.Html)
    End Sub

    <Fact>
    Public Sub UploadRefusesOtherFileTypesAndAFourthFile()
        Dim a As Browser = site.SignedIn("admin", "admin")
        a.GetPage("msg.aspx")
        Upload(a, "tool.exe", "x")
        ' A disallowed extension is refused and does not count toward the limit, since f1 to f3
        ' still go through after it.
        Assert.Contains("不允许的文件类型", a.Html)
        For i As Integer = 1 To 4
            Upload(a, "f" & i & ".txt", "x")
        Next
        ' Three attachments at most: the fourth upload gives the limit message and f4 is not
        ' listed.
        Assert.Contains("最多允许粘贴三个附件", a.Html)
        Assert.Contains(">f3<", a.Html)
        Assert.DoesNotContain(">f4<", a.Html)
    End Sub

    <Fact>
    Public Sub DeletingKeepsAnAttachmentAForwardedCopyUses()
        Dim p As Browser = Peer(), a As Browser = site.SignedIn("admin", "admin"), subject As String = "发件" & Uniq()
        a.GetPage("msg.aspx")
        Upload(a, "shared.txt", "kept " & subject)
        Send(a, peerName, subject, onPage:=True)
        p.GetPage("mymsg.aspx")
        p.GetPage(Listed(p, subject)(0))
        ' The stored file path, fetched at the end to show it outlived both deletions.
        Dim file As String = Regex.Match(p.Html, "href=""(UploadFiles/[^""]+)""").Groups(1).Value
        p.PostBack("", "", "btnFw", "转发")
        ' The peer forwards the message, with the same attachment, back to admin.
        Send(p, "admin", "Fw：" & subject, "转发", True)
        ' The recipient deletes the original, then the sender deletes it in its detail page: the row goes.
        p.GetPage("mymsg.aspx")
        Tab(p, 1)
        ' ">" & subject matches the original's row but not the "Fw：" copy, whose link text starts
        ' differently.
        p.PostBack(LinkIn(p, ">" & subject, "删除"), "")
        a.GetPage("mymsg.aspx")
        Tab(a, 2)
        a.GetPage(Listed(a, subject)(0))
        a.PostBack("", "", "btnDelSms", "删除")
        Assert.Contains("删除成功", a.Html)
        a.GetPage("mymsg.aspx")
        Tab(a, 2)
        ' The original is gone from admin's outbox.
        Assert.Empty(Listed(a, subject))
        ' The forwarded copy, forwarded again, then deleted by both from the lists: the row goes.
        a.GetPage("mymsg.aspx")
        a.GetPage(Listed(a, "Fw：" & subject)(0))
        a.PostBack("", "", "btnFw", "转发")
        ' A second forward leaves the attachment referenced by one more row.
        Send(a, peerName, "Fw：Fw：" & subject, "转发", True)
        a.GetPage("mymsg.aspx")
        Tab(a, 1)
        ' Admin deletes the received copy from its read list, then the peer deletes the sent one
        ' from its outbox.
        a.PostBack(LinkIn(a, ">Fw：" & subject, "删除"), "")
        p.GetPage("mymsg.aspx")
        Tab(p, 2)
        p.PostBack(LinkIn(p, ">Fw：" & subject, "删除"), "")
        Assert.Empty(Listed(p, "Fw：" & subject))
        a.GetPage(file)
        ' The file is still served even though the original and the first forwarded copy were
        ' deleted.
        Assert.Equal("kept " & subject, a.Html)
    End Sub
End Class
