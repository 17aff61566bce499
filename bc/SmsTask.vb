Imports System.IO
Imports System.Net
Imports System.Xml

Namespace bc

    ''' <summary>
    ''' One SMS sent through the platform of the settings (Vars smsPlatform, smsUserID, smsPwd), with
    ''' the hosts agent.aspx queries. Every send is logged to App_Data/smslog.csv (admin.aspx).
    ''' </summary>
    Public Class SmsTask

        ''' <summary>
        ''' Shared by every instance, so concurrent sends in this application domain append to the
        ''' one CSV file one at a time and the header check below stays consistent.
        ''' </summary>
        Private Shared ReadOnly logLock As New Object
        ''' <summary>
        ''' Distinct valid numbers in input order, joined with commas for the platform URLs and with
        ''' spaces for the log.
        ''' </summary>
        Private ReadOnly _numbers As New List(Of String)
        ''' <summary>
        ''' Rejected tokens, repeats included; only the success message lists them.
        ''' </summary>
        Private ReadOnly _invalid As New List(Of String)
        Private ReadOnly _content, _sender, _label As String

        ''' <summary>A mobile number: 11 or 12 digits, as usersadm accepts.</summary>
        Public Shared Function IsPhone(ByVal s As String) As Boolean
            ' Trims first, so a token with surrounding spaces passes; a 10-digit token fails,
            ' while an 11- or 12-digit one passes.
            Return s IsNot Nothing AndAlso Regex.IsMatch(s.Trim, "^\d{11,12}$")
        End Function

        ''' <summary>A platform A reply: one Key=Value pair a line.</summary>
        Public Shared Function GetResult(ByVal html As String) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            ' Splitting on CR and LF separately, with empty entries removed, accepts CRLF, bare LF
            ' and blank lines alike; a Nothing reply gives an empty dictionary.
            For Each line As String In If(html, "").Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                Dim i As Integer = line.IndexOf("="c)
                ' Only the first '=' splits, so "ResultStr=a=b" gives the value "a=b"; a line with
                ' no '=' or a leading '=' is skipped, and a repeated key keeps its last value.
                If i > 0 Then result(line.Substring(0, i).Trim) = line.Substring(i + 1).Trim
            Next
            Return result
        End Function

        ''' <param name="numbers">Mobile numbers, separated by spaces, commas or semicolons.</param>
        ''' <param name="sender">Who sends it, for the log.</param>
        ''' <param name="label">What kind of message it is, for the log; Nothing for a typed one.</param>
        Public Sub New(ByVal numbers As String, ByVal content As String, ByVal sender As String, ByVal label As String)
            ' Besides whitespace, ASCII commas and semicolons, the pattern also splits on the
            ' full-width comma, the full-width semicolon and the ideographic enumeration comma;
            ' "123, 123;45" yields one valid number kept once and nothing invalid only if both
            ' tokens have 11–12 digits, otherwise each short token lands in _invalid.
            For Each n As String In Regex.Split(If(numbers, ""), "[\s,;，；、]+")
                ' Leading or trailing separators make empty tokens, which are neither numbers nor
                ' invalid entries.
                If n = "" Then Continue For
                If Not IsPhone(n) Then
                    _invalid.Add(n)
                ElseIf Not _numbers.Contains(n) Then
                    _numbers.Add(n)
                End If
            Next
            ' Throws when no valid number remains, before the content is checked.
            If _numbers.Count = 0 Then Throw New Exception("没有有效的手机号码！")
            _content = If(content, "").Trim
            ' Content that is only whitespace is rejected like empty content.
            If _content = "" Then Throw New Exception("短信内容不能为空！")
            _sender = sender : _label = label
        End Sub

        ''' <summary>Sends the message and returns the result as HTML.</summary>
        Public Function SendSms() As String
            Dim plat As String = CStr(ClientSide.Vars("smsPlatform"))
            Dim uid As String = CStr(ClientSide.Vars("smsUserID"))
            Dim pwd As String = CStr(ClientSide.Vars("smsPwd"))
            ' Numbers go into the URLs unencoded; IsPhone limits them to digits.
            Dim nums As String = String.Join(",", _numbers.ToArray)
            Dim err As String = Nothing         ' Nothing when the platform took the message
            ' Any exception from any platform branch (network, parsing, encoding) becomes err, so
            ' a failed send still reaches the log and returns HTML instead of throwing.
            Try
                Select Case plat
                    Case "A"
                        Dim result As Dictionary(Of String, String) = GetResult(HttpGet(
                            "http://www.smsbird.cn:8000/UserInterface/SendSms.asp?UserName=" & HttpUtility.UrlEncode(uid, Encoding.UTF8) &
                            "&Password=" & HttpUtility.UrlEncode(pwd, Encoding.UTF8) & "&Mobile=" & nums &
                            "&Content=" & HttpUtility.UrlEncode(_content, Encoding.UTF8)))
                        ' Success only when ResultCode is exactly "0"; a missing ResultStr falls
                        ' back to a generic message.
                        If Not (result.ContainsKey("ResultCode") AndAlso result("ResultCode") = "0") Then
                            err = If(result.ContainsKey("ResultStr"), result("ResultStr"), "平台未返回有效结果！")
                        End If
                    Case "B"
                        Dim req As WebRequest = WebRequest.Create(
                            "http://211.147.244.114:9801/CASServer/SmsAPI/SendMessage.jsp?userid=" & HttpUtility.UrlEncode(uid, Encoding.UTF8) &
                            "&password=" & HttpUtility.UrlEncode(pwd, Encoding.UTF8) & "&destnumbers=" & nums &
                            "&msg=" & HttpUtility.UrlEncode(_content, Encoding.UTF8))
                        Dim xmls As New XmlDocument
                        ' With no resolver, the parser fetches no external DTDs or entities named
                        ' in the reply.
                        xmls.XmlResolver = Nothing
                        Using wr As WebResponse = req.GetResponse()
                            xmls.Load(wr.GetResponseStream())
                        End Using
                        ' The node list indexer gives Nothing when no root element exists, which
                        ' the next check catches.
                        Dim root As XmlElement = CType(xmls.GetElementsByTagName("root")(0), XmlElement)
                        If root Is Nothing Then
                            err = "平台未返回有效结果！"
                        ElseIf root.GetAttribute("return") <> "0" Then
                            err = root.GetAttribute("info")
                        End If
                    Case "C"
                        Dim gbk As Encoding = Encoding.GetEncoding("GBK")
                        ' The password is sent as the MD5 hash from
                        ' HashPasswordForStoringInConfigFile, which is uppercase hex, and every
                        ' value is URL-encoded as GBK to match encode=GBK.
                        Dim html As String = HttpGet("http://api.52ao.com/m/send/?user=" & HttpUtility.UrlEncode(uid, gbk) &
                            "&pass=" & HttpUtility.UrlEncode(FormsAuthentication.HashPasswordForStoringInConfigFile(pwd, "MD5"), gbk) &
                            "&mobile=" & nums & "&content=" & HttpUtility.UrlEncode(_content, gbk) & "&encode=GBK").Trim
                        ' Only the text before the first comma is the code: "200,..." is success,
                        ' while an empty reply falls to the error branch.
                        Select Case html.Split(","c)(0)
                            Case "200"
                            Case "101" : err = "用户名或密码错误！"
                            Case Else : err = "错误代码：" & html
                        End Select
                    Case "Z"
                        err = "定制开发的短信接口未安装！"
                    Case Else
                        err = "无效的短信平台！"
                End Select
            Catch ex As Exception
                err = ex.Message
            End Try
            ' Each call writes exactly one log row. WriteLog runs outside the Try, so an error
            ' writing the log reaches the caller even after the platform took the message.
            WriteLog(plat, If(err Is Nothing, "成功", "失败：" & err))

            ' err may come from the platform reply or an exception message, so it is HTML-encoded.
            If err IsNot Nothing Then Return "<img src='images/info.gif' align='absmiddle' /> 短信发送失败：" & HttpUtility.HtmlEncode(err)
            Dim msg As String = "<img src='images/over.gif' align='absmiddle' /> 短信已成功提交，共 " & _numbers.Count & " 个号码！"
            ' Invalid numbers are reported only on success.
            If _invalid.Count > 0 Then
                msg &= "<br />以下号码无效，未发送：" & HttpUtility.HtmlEncode(String.Join("，", _invalid.ToArray))
            End If
            Return msg
        End Function

        ''' <summary>GETs url through the default proxy; the reply is read as agent.aspx reads it.</summary>
        Private Shared Function HttpGet(ByVal url As String) As String
            Using wr As WebResponse = WebRequest.Create(url).GetResponse()
                ' The reply is decoded with Encoding.Default, whatever charset the response
                ' declares.
                Using sr As New StreamReader(wr.GetResponseStream(), Encoding.Default)
                    Return sr.ReadToEnd
                End Using
            End Using
        End Function

        Private Sub WriteLog(ByVal plat As String, ByVal result As String)
            ' The column order must match the header written below; a Nothing label or sender
            ' becomes an empty field.
            Dim fields As String() = {Now.ToString("yyyy-MM-dd HH:mm:ss"), _sender, _label, plat,
                                      String.Join(" ", _numbers.ToArray), _content, result}
            For i As Integer = 0 To fields.Length - 1
                ' Every field is quoted and inner quotes are doubled, so commas and line breaks in
                ' the content stay within one CSV field.
                fields(i) = """" & If(fields(i), "").Replace("""", """""") & """"
            Next
            Dim logPath As String = Path.Combine(Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data"), "smslog.csv")
            SyncLock logLock
                ' The existence check sits inside the lock, so only the first writer adds the
                ' header.
                Dim isNew As Boolean = Not File.Exists(logPath)
                ' Opens in append mode with code page 936.
                Using w As New StreamWriter(logPath, True, Encoding.GetEncoding(936))
                    If isNew Then w.WriteLine("发送时间,发送人,类别,平台,手机号码,短信内容,发送结果")
                    w.WriteLine(String.Join(",", fields))
                End Using
            End SyncLock
        End Sub

    End Class

End Namespace
