' Stands in for the three outside SMS platforms the site talks to: A (www.smsbird.cn:8000), B
' (211.147.244.114:9801) and C (api.52ao.com). agent.aspx asks them for the account state and
' bc.SmsTask sends through them. The site reaches this program as its HTTP proxy (start.sh sets
' http_proxy), so a request line holds the absolute URL and its host picks the platform.
' State: a plain text file, one tab-separated line per account or sent message:
'   account <plat> <user> <password> <balance> <opened>
'   message <plat> <user> <time> <numbers, comma-joined> <content>
' A balance counts 1/10000 yuan on A (0.1 yuan a message) and messages on B and C; each number a
' message goes to costs one message. A missing file gets one test account per platform.
'   mono SmsPlatforms.exe <port> <state file>
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Threading

Module SmsPlatforms

    Private Const PriceA As Long = 1000
    Private stateFile As String
    Private ReadOnly stateLock As New Object

    Private Class Account
        Public Plat, User, Opened As String
        Public Balance As Long
        Public Sent As Integer          ' messages sent, from the message lines
        Public LastSent As String = ""
    End Class

    Sub Main(ByVal args As String())
        stateFile = args(1)
        If Not File.Exists(stateFile) Then
            Dim opened As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
            File.WriteAllLines(stateFile, {
                Join({"account", "A", "testA", "passA", CStr(100 * 10000), opened}, vbTab),
                Join({"account", "B", "testB", "passB", "1000", opened}, vbTab),
                Join({"account", "C", "testC", "passC", "1000", opened}, vbTab)})
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(0)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(Sub() Serve(client))
        Loop
    End Sub

    ' One request (GET, no body), one reply; the connection is closed after it.
    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                Dim target As String = reader.ReadLine().Split(" "c)(1)
                Dim host As String = ""
                Dim line As String = reader.ReadLine()
                Do While Not String.IsNullOrEmpty(line)
                    If line.StartsWith("Host:", StringComparison.OrdinalIgnoreCase) Then host = line.Substring(5).Trim
                    line = reader.ReadLine()
                Loop
                Dim url As New Uri(If(target.StartsWith("http://"), target, "http://" & host & target))
                Dim status As String = "200 OK", type As String = "text/plain", body As Byte()
                SyncLock stateLock
                    body = Answer(url, type)
                End SyncLock
                If body Is Nothing Then
                    status = "404 Not Found"
                    body = Encoding.ASCII.GetBytes("no such platform page")
                End If
                Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 " & status & vbCrLf & "Content-Type: " & type & vbCrLf &
                    "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            Catch ex As Exception
                Console.Error.WriteLine("SmsPlatforms: " & ex.Message)
            End Try
        End Using
    End Sub

    ' The platform's reply to url, or Nothing for a page no platform has.
    Private Function Answer(ByVal url As Uri, ByRef type As String) As Byte()
        Dim path As String = url.AbsolutePath
        Select Case url.Host.ToLowerInvariant()
            Case "www.smsbird.cn"
                ' Key=Value lines, in the code page the site's machine reads them with.
                Dim q = Web.HttpUtility.ParseQueryString(url.Query, Encoding.UTF8)
                Dim acc As Account = Find("A", q("UserName"), q("Password"), False)
                Dim reply As String
                If acc Is Nothing Then
                    reply = "ResultCode=1" & vbCrLf & "ResultStr=用户名或密码错误"
                ElseIf path = "/UserInterface/GetUserInfo.asp" Then
                    reply = "ResultCode=0" & vbCrLf & "RegDatetime=" & acc.Opened & vbCrLf & "Balance=" & acc.Balance & vbCrLf &
                        "BalanceUsed=" & acc.Sent * PriceA & vbCrLf & "SmsSent=" & acc.Sent &
                        If(acc.LastSent = "", "", vbCrLf & "LastDeliverTime=" & acc.LastSent)
                ElseIf path = "/UserInterface/SendSms.asp" Then
                    Select Case Send(acc, q("Mobile"), q("Content"), PriceA)
                        Case 0 : reply = "ResultCode=0"
                        Case 1 : reply = "ResultCode=2" & vbCrLf & "ResultStr=账户余额不足"
                        Case Else : reply = "ResultCode=3" & vbCrLf & "ResultStr=手机号码或短信内容为空"
                    End Select
                Else
                    Return Nothing
                End If
                Return Encoding.Default.GetBytes(reply)
            Case "211.147.244.114"
                ' An XML root element whose return attribute is 0 on success.
                Dim q = Web.HttpUtility.ParseQueryString(url.Query, Encoding.UTF8)
                Dim acc As Account = Find("B", q("userid"), q("password"), False)
                Dim reply As String
                If acc Is Nothing Then
                    reply = "<root return=""-1"" info=""用户名或密码错误"" />"
                ElseIf path = "/CASServer/SmsAPI/QueryUserInfo.jsp" Then
                    reply = "<root return=""0"">" & El("NAME", acc.User) & El("SIGN", "") &
                        El("RICHES", acc.Balance) & El("TOTALIN", acc.Balance + acc.Sent) & El("TOTALSEND", acc.Sent) &
                        El("maxchars_yd", 70) & El("maxchars_lt", 70) & El("maxchars_xlt", 60) & "</root>"
                ElseIf path = "/CASServer/SmsAPI/SendMessage.jsp" Then
                    Select Case Send(acc, q("destnumbers"), q("msg"), 1)
                        Case 0 : reply = "<root return=""0"" />"
                        Case 1 : reply = "<root return=""-2"" info=""短信余额不足"" />"
                        Case Else : reply = "<root return=""-3"" info=""号码或内容为空"" />"
                    End Select
                Else
                    Return Nothing
                End If
                type = "text/xml"
                Return Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & reply)
            Case "api.52ao.com"
                ' A code, 200 done or 101 wrong user or password, and for the account query the balance.
                Dim q = Web.HttpUtility.ParseQueryString(url.Query, Encoding.GetEncoding("GBK"))     ' the callers send encode=GBK
                Dim acc As Account = Find("C", q("user"), q("pass"), True)
                Dim reply As String
                If acc Is Nothing Then
                    reply = "101"
                ElseIf path = "/m/" Then
                    reply = "200," & acc.Balance
                ElseIf path = "/m/send/" Then
                    Select Case Send(acc, q("mobile"), q("content"), 1)
                        Case 0 : reply = "200"
                        Case 1 : reply = "102"
                        Case Else : reply = "103"
                    End Select
                Else
                    Return Nothing
                End If
                Return Encoding.Default.GetBytes(reply)
        End Select
        Return Nothing
    End Function

    Private Function El(ByVal name As String, ByVal value As Object) As String
        Return "<" & name & ">" & System.Security.SecurityElement.Escape(CStr(value)) & "</" & name & ">"
    End Function

    ' The account of plat with this user and password (C sends the upper-case MD5 hex of it), with
    ' its sent count and last sending time; Nothing when there is none.
    Private Function Find(ByVal plat As String, ByVal user As String, ByVal pwd As String, ByVal hashed As Boolean) As Account
        Dim found As Account = Nothing
        For Each f As String() In ReadState()
            If f(0) = "account" AndAlso f(1) = plat AndAlso f(2) = user Then
                Dim expected As String = f(3)
                If hashed Then
                    Using h As MD5 = MD5.Create()
                        expected = BitConverter.ToString(h.ComputeHash(Encoding.UTF8.GetBytes(f(3)))).Replace("-", "")
                    End Using
                End If
                If pwd <> expected Then Return Nothing
                found = New Account With {.Plat = plat, .User = user, .Balance = Long.Parse(f(4)), .Opened = f(5)}
            ElseIf found IsNot Nothing AndAlso f(0) = "message" AndAlso f(1) = plat AndAlso f(2) = user Then
                found.Sent += f(4).Split(","c).Length
                found.LastSent = f(3)
            End If
        Next
        Return found
    End Function

    ' Takes a message to the numbers: 0 sent, 1 balance too low, 2 no number or no text.
    Private Function Send(ByVal acc As Account, ByVal numbers As String, ByVal content As String, ByVal price As Long) As Integer
        Dim nums As String() = If(numbers, "").Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        If nums.Length = 0 OrElse String.IsNullOrEmpty(content) Then Return 2
        If acc.Balance < nums.Length * price Then Return 1
        acc.Balance -= nums.Length * price
        Dim lines As New List(Of String)
        For Each f As String() In ReadState()
            If f(0) = "account" AndAlso f(1) = acc.Plat AndAlso f(2) = acc.User Then f(4) = CStr(acc.Balance)
            lines.Add(Join(Array.ConvertAll(f, AddressOf Escape), vbTab))
        Next
        lines.Add(Join(Array.ConvertAll({"message", acc.Plat, acc.User, Date.Now.ToString("yyyy-MM-dd HH:mm:ss"), Join(nums, ","), content},
                                        AddressOf Escape), vbTab))
        File.WriteAllLines(stateFile, lines)
        Return 0
    End Function

    ' Backslash, tab and line breaks inside a field are written as \\, \t, \r and \n.
    Private Function Escape(ByVal s As String) As String
        Return s.Replace("\", "\\").Replace(vbTab, "\t").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function

    Private Function ReadState() As List(Of String())
        Dim rows As New List(Of String())
        For Each line As String In File.ReadAllLines(stateFile)
            If line.Trim = "" Then Continue For
            Dim f As String() = line.Split(ControlChars.Tab)
            For i As Integer = 0 To f.Length - 1
                f(i) = Text.RegularExpressions.Regex.Replace(f(i), "\\(.)",
                    Function(m) If(m.Value = "\t", vbTab, If(m.Value = "\r", vbCr, If(m.Value = "\n", vbLf, m.Groups(1).Value))))
            Next
            If f.Length >= 6 Then rows.Add(f)
        Next
        Return rows
    End Function

End Module
