Imports System.Net
Imports System.Net.Mail

Namespace bc

    ''' <summary>
    ''' One mail sent through SMTP with the saved mail settings (Vars("mailSetting")), set up as
    ''' admin.aspx's test mail is.
    ''' </summary>
    Public Class MailTask

        Private ReadOnly _to As New List(Of String)
        Private ReadOnly _invalid As New List(Of String)
        Private ReadOnly _body, _subject, _senderName, _replyTo As String

        Public Shared Function IsMail(ByVal s As String) As Boolean
            Return s IsNot Nothing AndAlso Regex.IsMatch(s.Trim, "^[A-Za-z0-9._%+-]+@[A-Za-z0-9-]+(\.[A-Za-z0-9-]+)+$")
        End Function

        ''' <param name="addrs">Recipients, separated by commas, semicolons or spaces.</param>
        ''' <param name="senderName">Shown as the sender; the settings' display name when empty.</param>
        ''' <param name="attachments">Not used: every caller passes Nothing.</param>
        ''' <param name="replyTo">Address that replies go to, or Nothing.</param>
        Public Sub New(ByVal addrs As String, ByVal body As String, ByVal subject As String, ByVal senderName As String,
                       ByVal attachments As String(), ByVal replyTo As String)
            For Each a As String In Regex.Split(If(addrs, ""), "[\s,;，；]+")
                If a = "" Then Continue For
                If Not IsMail(a) Then
                    _invalid.Add(a)
                ElseIf Not _to.Contains(a) Then
                    _to.Add(a)
                End If
            Next
            If _to.Count = 0 Then Throw New Exception("没有有效的收件人地址！")
            _body = body : _subject = subject : _senderName = senderName : _replyTo = replyTo
        End Sub

        ''' <summary>Sends the mail and returns the result as HTML; throws when it cannot be sent.</summary>
        Public Function SendMail() As String
            Dim ms As MailSetting = ClientSide.Vars("mailSetting")
            If ms Is Nothing OrElse Not ms.IsValid Then Throw New Exception("系统中尚未设置有效的邮件发送选项！")
            Dim charEncoder As Encoding = Encoding.GetEncoding(936)
            Using message As New MailMessage()
                message.From = New MailAddress(ms.Email, If(String.IsNullOrEmpty(_senderName), ms.DisplayName, _senderName), charEncoder)
                For Each a As String In _to
                    message.To.Add(a)
                Next
                If IsMail(_replyTo) Then message.ReplyToList.Add(_replyTo.Trim)
                message.Subject = _subject
                message.IsBodyHtml = True
                message.BodyEncoding = charEncoder
                message.SubjectEncoding = charEncoder
                message.Body = _body

                Dim mailClient As New SmtpClient(ms.SmtpHost)
                If ms.SmtpPort > 0 And ms.SmtpPort <> 25 Then mailClient.Port = ms.SmtpPort
                If ms.NeedAuthentication Then
                    mailClient.UseDefaultCredentials = False
                    mailClient.Credentials = New NetworkCredential(ms.UserName, ms.PassWord)
                End If
                mailClient.EnableSsl = ms.EnableSSL
                Try
                    mailClient.Send(message)
                Catch ex As Exception
                    Throw New Exception("邮件发送失败：" & ex.Message, ex)
                End Try
            End Using
            Dim result As String = "<img src='images/over.gif' align='absmiddle' /> 邮件已成功发送给 " & _to.Count & " 个收件人！"
            If _invalid.Count > 0 Then
                result &= "<br />以下地址无效，未发送：" & HttpUtility.HtmlEncode(String.Join("，", _invalid.ToArray))
            End If
            Return result
        End Function

    End Class

End Namespace
