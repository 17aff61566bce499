Imports System.Diagnostics
Imports System.Net
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

''' <summary>Starts the site as start.sh does, on its own port, from a copy of web/ with a fresh database.</summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' The site's HTTP port. Port + 2 is used by the tests for the SMTP server.
    ''' </summary>
    Public ReadOnly Port As Integer
    Public ReadOnly SiteDir As String
    Private ReadOnly proc As Process

    Public Sub New()
        ' Climbs from the test binaries' folder through parent folders until it finds the one
        ' holding start.sh.
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(root, "start.sh"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        ' The OS picks a free loopback port, which is mapped into 20000..39999; for example, 54321
        ' gives 20000 + 14321 = 34321.
        l.Start() : Port = 20000 + (CType(l.LocalEndpoint, IPEndPoint).Port Mod 20000) : l.Stop()
        SiteDir = Path.Combine(Path.GetTempPath(), "oa-test-" & Port)
        ' One folder per port, and a leftover from an earlier run is deleted first.
        If Directory.Exists(SiteDir) Then Directory.Delete(SiteDir, True)
        ' The copy leaves out .mdb files and maildir folders at every level, so the database and
        ' mail store that Sql and Mails read under App_Data are the ones created for this run.
        CopyDir(Path.Combine(root, "web"), SiteDir)
        ' Runs start.sh under bash with the root, the port and the site folder; the paths are
        ' quoted for spaces.
        proc = Process.Start(New ProcessStartInfo("bash", String.Format("""{0}/start.sh"" {1} ""{2}""", root, Port, SiteDir)) With {.UseShellExecute = False})
        Dim b As New Browser(Me)
        ' Polls the login page up to 120 times, one second apart. Connection errors without a
        ' response are ignored while the site starts, and the constructor returns after the last
        ' try either way.
        For i As Integer = 1 To 120
            Try
                b.GetPage("login.aspx")
                If b.Status = 200 Then Exit For
            Catch ex As WebException
            End Try
            Threading.Thread.Sleep(1000)
        Next
    End Sub

    Private Shared Sub CopyDir(src As String, dst As String)
        Directory.CreateDirectory(dst)
        For Each f As String In Directory.GetFiles(src)
            If Not f.EndsWith(".mdb") Then File.Copy(f, Path.Combine(dst, Path.GetFileName(f)))
        Next
        For Each d As String In Directory.GetDirectories(src)
            If Path.GetFileName(d) <> "maildir" Then CopyDir(d, Path.Combine(dst, Path.GetFileName(d)))
        Next
    End Sub

    Public ReadOnly Property Url As String
        Get
            ' The trailing slash lets GetPage resolve relative paths against the site root.
            Return "http://127.0.0.1:" & Port & "/"
        End Get
    End Property

    ''' <summary>Mails the local SMTP server has received, newest last.</summary>
    Public Function Mails() As String()
        Dim d As String = Path.Combine(SiteDir, "App_Data/maildir/new")
        If Not Directory.Exists(d) Then Return New String() {}
        ' Sorted by last write time so the newest mail comes last; with no maildir yet, the result
        ' is empty.
        Return Directory.GetFiles(d).OrderBy(Function(f) File.GetLastWriteTime(f)).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>Adds a user to the top unit through the organisation endpoint, as admin; returns the ID.</summary>
    Public Function AddUser(name As String) As String
        ' The reply carries the new ID after its first underscore; for example, "u_42" gives "42".
        Return SignedIn("admin", "admin").GetPage("editorg.aspx?action=adduser&pid=0&name=" & name).Split("_"c)(1)
    End Function

    Public Sub DropUser(id As String)
        SignedIn("admin", "admin").GetPage("editorg.aspx?action=delitem&IsUnit=false&itemid=" & id)
    End Sub

    Public Function SignedIn(name As String, pass As String) As Browser
        Dim b As New Browser(Me)
        ' The login page is loaded first so Login has a form to post.
        b.GetPage("login.aspx")
        b.Login(name, pass)
        Return b
    End Function

    ''' <summary>Runs SQL (values as @p0, @p1...) on the site's database; returns the first value.</summary>
    Public Function Sql(text As String, ParamArray args() As Object) As Object
        ' Each call opens its own connection to the site's database file, and Default Timeout is
        ' the command timeout in seconds.
        Using c As New SqliteConnection("Data Source=" & Path.Combine(SiteDir, "App_Data/oa.mdb") & ";Default Timeout=10")
            c.Open()
            Using cmd As New SqliteCommand(text, c)
                For i As Integer = 0 To args.Length - 1
                    ' Arguments bind by position, so args(0) is @p0, args(1) is @p1, and so on.
                    cmd.Parameters.AddWithValue("@p" & i, args(i))
                Next
                ' The first column of the first row; callers running updates or inserts ignore it.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Sends TERM to the bash process and waits for kill to finish, then gives the site up to
        ' 10 seconds to exit.
        Process.Start("kill", "-TERM " & proc.Id).WaitForExit()
        proc.WaitForExit(10000)
    End Sub
End Class

''' <summary>
''' xUnit creates one SiteFixture for every class marked Collection("site"), runs those classes one
''' after another and disposes the fixture at the end.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>A small browser: GET pages, post WebForms forms back, keep cookies, follow redirects.</summary>
Public Class Browser
    Private ReadOnly site As SiteFixture
    ''' <summary>
    ''' One cookie store per Browser, so each instance keeps its own session across requests.
    ''' </summary>
    Private ReadOnly cookies As New CookieContainer
    ''' <summary>
    ''' The state of the last response: PostBack reads the form from Html and resolves its action
    ''' against Url.
    ''' </summary>
    Public Html As String = ""
    Public Url As String = ""
    Public Status As Integer

    Public Sub New(site As SiteFixture)
        Me.site = site
    End Sub

    Public Function GetPage(path As String) As String
        ' The path is resolved against the site root, so a path starting with "/" and a bare name
        ' behave alike.
        Return Send(New Uri(New Uri(site.Url), path).ToString(), Nothing, Nothing)
    End Function

    ''' <summary>Posts the current page's form back with its own fields, changed by pairs of name and value;
    ''' target and argument fill __EVENTTARGET/__EVENTARGUMENT (link buttons, tabs, grid commands).</summary>
    Public Function PostBack(target As String, argument As String, ParamArray pairs() As String) As String
        Dim fields As List(Of KeyValuePair(Of String, String)) = FormFields()
        ' The event target and argument go first, so the caller's pairs can still override them.
        pairs = New String() {"__EVENTTARGET", target, "__EVENTARGUMENT", argument}.Concat(pairs).ToArray()
        For i As Integer = 0 To pairs.Length - 2 Step 2
            Dim name As String = pairs(i)
            ' Removes every field of that name before adding the pair, so the last pair for a name
            ' wins and a name posts only one value.
            fields.RemoveAll(Function(f) f.Key = name)
            fields.Add(New KeyValuePair(Of String, String)(name, pairs(i + 1)))
        Next
        ' The first form's action, HTML-decoded because the markup encodes & as &amp; and resolved
        ' against the current page; an empty action posts to the current URL.
        Dim action As String = Regex.Match(Html, "<form[^>]*action=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value
        Dim body As String = String.Join("&", fields.Select(Function(f) Uri.EscapeDataString(f.Key) & "=" & Uri.EscapeDataString(f.Value)))
        Return Send(New Uri(New Uri(Url), HttpUtility.HtmlDecode(action)).ToString(), Text.Encoding.UTF8.GetBytes(body), "application/x-www-form-urlencoded")
    End Function

    ''' <summary>The fields a browser would post: inputs (checked boxes only, no buttons), selects, textareas.</summary>
    Public Function FormFields() As List(Of KeyValuePair(Of String, String))
        Dim list As New List(Of KeyValuePair(Of String, String))
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim name As String = Attr(m.Value, "name"), type As String = Attr(m.Value, "type").ToLower()
            ' Nameless inputs and buttons of any kind are skipped; image and submit buttons are
            ' posted only when a caller names them.
            If name = "" OrElse type = "submit" OrElse type = "image" OrElse type = "button" OrElse type = "file" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            Dim value As String = Attr(m.Value, "value")
            ' A checked box without a value posts "on", as browsers do.
            If type = "checkbox" AndAlso value = "" Then value = "on"
            list.Add(New KeyValuePair(Of String, String)(name, value))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b([^>]*)>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim opts As MatchCollection = Regex.Matches(m.Groups(2).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            If opts.Count = 0 Then Continue For
            ' The option marked selected, or the first option when none is; a select without
            ' options adds nothing.
            Dim chosen As Match = opts.Cast(Of Match).FirstOrDefault(Function(o) Regex.IsMatch(o.Value, "\bselected\b", RegexOptions.IgnoreCase))
            list.Add(New KeyValuePair(Of String, String)(Attr("<" & m.Groups(1).Value & ">", "name"), Attr(If(chosen, opts(0)).Value, "value")))
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            ' The leading line break that browsers drop from a textarea is removed before the
            ' content is decoded.
            list.Add(New KeyValuePair(Of String, String)(Attr("<" & m.Groups(1).Value & ">", "name"), HttpUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ControlChars.Lf, ControlChars.Cr))))
        Next
        Return list
    End Function

    Public Shared Function Attr(tag As String, name As String) As String
        ' The whitespace before the name keeps "value" from matching inside "data-value". Both
        ' double and single quotes are accepted, and an unquoted or missing attribute gives "".
        Dim m As Match = Regex.Match(tag, "\s" & name & "\s*=\s*(""([^""]*)""|'([^']*)')", RegexOptions.IgnoreCase)
        Return HttpUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value)
    End Function

    ''' <summary>GETs address, or POSTs body (of type contentType) when there is one.</summary>
    Private Function Send(address As String, body As Byte(), contentType As String) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(address), HttpWebRequest)
        req.CookieContainer = cookies
        ' No proxy and a five-minute timeout.
        req.Proxy = Nothing
        req.Timeout = 300000
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = contentType
            Using s As Stream = req.GetRequestStream() : s.Write(body, 0, body.Length) : End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        ' Decoded as UTF-8 whatever charset the response declares.
        Using r As New StreamReader(resp.GetResponseStream(), Text.Encoding.UTF8)
            Status = CInt(resp.StatusCode)
            ' ResponseUri is the address after redirects, which the tests check with EndsWith.
            Url = resp.ResponseUri.ToString()
            Html = r.ReadToEnd()
        End Using
        Return Html
    End Function

    ''' <summary>Saves the user's own phone and mail (personal.aspx).</summary>
    Public Sub Personal(phone As String, mail As String)
        ' Loads the page first so the postback has its form and view state.
        GetPage("personal.aspx")
        PostBack("", "", "btnSave", "x", "tbPhone", phone, "tbMail", mail)
    End Sub

    ''' <summary>Posts the login form the browser shows.</summary>
    Public Function Login(name As String, pass As String) As String
        Return PostBack("", "", "tbName", name, "tbPass", pass, "btnSubmit.x", "5", "btnSubmit.y", "5")
    End Function

    ''' <summary>Posts the current form as a browser does when btnUpload is clicked with a file chosen.</summary>
    Public Sub Upload(fileName As String, data As Byte())
        Dim boundary As String = "----" & Uniq(), sb As New Text.StringBuilder
        Dim fields As List(Of KeyValuePair(Of String, String)) = FormFields()
        fields.Add(New KeyValuePair(Of String, String)("btnUpload.x", "3"))
        fields.Add(New KeyValuePair(Of String, String)("btnUpload.y", "3"))
        For Each f As KeyValuePair(Of String, String) In fields
            ' Each form field becomes a text part, including the image-button coordinates added
            ' above.
            sb.AppendFormat("--{0}" & vbCrLf & "Content-Disposition: form-data; name=""{1}""" & vbCrLf & vbCrLf & "{2}" & vbCrLf, boundary, f.Key, f.Value)
        Next
        ' The file part is named UploadFile, and its bytes follow the header as they are.
        sb.AppendFormat("--{0}" & vbCrLf & "Content-Disposition: form-data; name=""UploadFile""; filename=""{1}""" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf, boundary, fileName)
        Dim body As New List(Of Byte)(Text.Encoding.UTF8.GetBytes(sb.ToString()))
        body.AddRange(data)
        ' The closing boundary ends with "--". The body goes to the current Url, not the form's
        ' action.
        body.AddRange(Text.Encoding.UTF8.GetBytes(vbCrLf & "--" & boundary & "--" & vbCrLf))
        Send(Url, body.ToArray(), "multipart/form-data; boundary=" & boundary)
    End Sub
End Class

''' <summary>Helpers the test classes share.</summary>
Public Module Helpers
    Public Function Uniq() As String
        ' The first 8 hexadecimal digits of a new GUID.
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Public Function Alerts(b As Browser) As String
        ' Every alert("...") text in the page, joined by "|"; an empty string when there is none,
        ' and alerts with single quotes are not matched.
        Return String.Join("|", Regex.Matches(b.Html, "alert\(""([^""]*)""\)").Cast(Of Match).Select(Function(m) m.Groups(1).Value))
    End Function

    ' The postback target of the link whose markup starts with text (end it with "<" for the whole text).
    Public Function LinkTarget(html As String, text As String) As String
        ' Matches a postback with an empty argument, in plain or HTML-encoded quotes, that is
        ' followed directly by the link's markup, and returns its target.
        Return Regex.Match(html, "__doPostBack\((?:'|&#39;)([^'&]*)(?:'|&#39;),(?:'|&#39;){2}\)"">" & text).Groups(1).Value
    End Function

    Public Sub Tab(b As Browser, index As Integer)
        ' A tab is chosen by posting mytab as the event target, with the index as the value of its
        ' field.
        b.PostBack("mytab", "", "mytab", CStr(index))
    End Sub

    ' Clears every check box, so that a postback sends only those it names.
    Public Sub Uncheck(b As Browser)
        ' Only the exact form checked="checked" is removed from the stored Html, so FormFields
        ' then sees those boxes as unchecked.
        b.Html = Regex.Replace(b.Html, "\schecked=""checked""", "")
    End Sub

    ' Searches the list the browser shows for key in the given field.
    Public Sub Find(b As Browser, field As String, key As String)
        ' The image button's coordinates make the post count as a click on ibFind.
        b.PostBack("", "", "dplFileds", field, "tbKeyWord", key, "ibFind.x", "1", "ibFind.y", "1")
    End Sub
End Module
