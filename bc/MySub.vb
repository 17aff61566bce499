Imports System.IO
Imports System.Threading

Namespace bc

    ''' <summary>
    ''' Shared helpers; the pages call them as MySub.x or unqualified.
    ''' </summary>
    Public Module MySub

        Private ReadOnly errLogLock As New Object

        ''' <summary>The value as text, or defaultStr for Nothing and DBNull. ByRef: the compiled callers pass it so.</summary>
        Public Function objToStr(ByRef obj As Object, Optional ByVal defaultStr As String = "") As String
            If obj Is Nothing OrElse IsDBNull(obj) Then Return defaultStr
            Return obj.ToString()
        End Function

        ''' <summary>The value as text of at most maxLen characters, ending in "…" when cut.</summary>
        Public Function trimStr(ByRef obj As Object, ByVal maxLen As Integer) As String
            Dim s As String = objToStr(obj, "")
            If s.Length <= maxLen Then Return s
            Return s.Substring(0, Math.Max(maxLen - 1, 0)) & "…"
        End Function

        ''' <summary>A date value in the given format, or nullStr when it holds no date.</summary>
        Public Function DateToStr(ByVal obj As Object, ByVal nullStr As String, ByVal fmt As String) As String
            If obj Is Nothing OrElse IsDBNull(obj) OrElse Not IsDate(obj) Then Return nullStr
            Return CDate(obj).ToString(fmt)
        End Function

        ''' <summary>Selects the item whose value (else text) equals the given value.</summary>
        Public Sub setSelected(ByVal list As ListControl, ByVal value As Object)
            Dim s As String = objToStr(value, "")
            Dim item As ListItem = list.Items.FindByValue(s)
            If item Is Nothing Then item = list.Items.FindByText(s)
            If item Is Nothing Then Return
            list.ClearSelection()
            item.Selected = True
        End Sub

        ''' <summary>
        ''' A one-line input made safe for SQL literals and HTML: quotes and angle brackets become
        ''' their full-width forms, as the pages do for script strings.
        ''' </summary>
        Public Function commFilter(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Return s.Trim.Replace("'", "＇").Replace("""", "〃").Replace("<", "＜").Replace(">", "＞")
        End Function

        ''' <summary>A user or unit name: commFilter, less the separators of name lists.</summary>
        Public Function nameFilter(ByVal s As String) As String
            Return Regex.Replace(commFilter(s), "[|,，;；]", "").Trim
        End Function

        ''' <summary>A keyword for like '%...%': quotes doubled, Jet wildcards bracketed.</summary>
        Public Function filterForLikeSQL(ByVal s As String) As String
            If s Is Nothing Then Return ""
            Return s.Trim.Replace("'", "''").Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
        End Function

        Public Function EncryptPass(ByVal pass As String, ByVal fmt As String) As String
            Return FormsAuthentication.HashPasswordForStoringInConfigFile(pass, fmt)
        End Function

        ''' <summary>Sends an SMS on a worker thread; the SMS log records it.</summary>
        Public Sub AsynSendSms(ByVal numbers As String, ByVal content As String, ByVal label As String)
            Dim sender As String = UserField("name")
            StartTask(label, Function() (New SmsTask(numbers, content, sender, label)).SendSms())
        End Sub

        Public Sub AsynSendMail(ByVal addrs As StringCollection, ByVal body As String, ByVal subject As String, ByVal label As String)
            Dim arr(addrs.Count - 1) As String
            addrs.CopyTo(arr, 0)
            AsynSendMail(String.Join(",", arr), body, subject, label)
        End Sub

        ''' <summary>Sends a mail on a worker thread, from the signed-in user, replies to his address.</summary>
        Public Sub AsynSendMail(ByVal addrs As String, ByVal body As String, ByVal subject As String, ByVal label As String)
            Dim sender As String = UserField("name"), replyTo As String = UserField("Mail")
            StartTask(label, Function() (New MailTask(addrs, body, subject, sender, Nothing, replyTo)).SendMail())
        End Sub

        Private Function UserField(ByVal field As String) As String
            Dim ctx As HttpContext = HttpContext.Current
            If ctx Is Nothing OrElse ctx.Session Is Nothing OrElse ctx.Session("userInfo") Is Nothing Then Return ""
            Dim v As Object = ctx.Session("userInfo")(field)
            Return objToStr(v, "")
        End Function

        ''' <summary>Runs job on a background thread; a failure goes to ErrorLog.txt, which admin.aspx opens.</summary>
        Private Sub StartTask(ByVal label As String, ByVal job As Func(Of String))
            Dim t As New Thread(Sub()
                                    Try
                                        job()
                                    Catch ex As Exception
                                        SyncLock errLogLock
                                            File.AppendAllText(Path.Combine(HttpRuntime.AppDomainAppPath, "ErrorLog.txt"),
                                                Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & label & "：" & ex.Message & vbCrLf, Encoding.UTF8)
                                        End SyncLock
                                    End Try
                                End Sub)
            t.IsBackground = True
            t.Start()
        End Sub

    End Module

End Namespace
