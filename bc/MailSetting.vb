Namespace bc

    ''' <summary>
    ''' Mail sending options. admin.aspx builds them and stores them as XML (setting 'mailSetting');
    ''' ClientSide.Vars("mailSetting") hands them back.
    ''' </summary>
    Public Class MailSetting

        Private _email As String = ""

        ''' <summary>The sender address; an invalid one is refused.</summary>
        Public Property Email() As String
            Get
                Return _email
            End Get
            Set(ByVal value As String)
                If Not MailTask.IsMail(value) Then Throw New ArgumentException("Invalid mail address.", "Email")
                _email = value.Trim
            End Set
        End Property

        Public Property DisplayName As String = ""
        Public Property SmtpHost As String = ""
        Public Property SmtpPort As Integer = 25
        Public Property NeedAuthentication As Boolean
        Public Property UserName As String = ""
        Public Property PassWord As String = ""
        Public Property EnableSSL As Boolean
        Public Property TaskNotify As Boolean
        Public Property TaskFinishNotify As Boolean
        Public Property TaskEditNotify As Boolean

        ''' <summary>A sender and an SMTP host, and an account when the server needs authentication.</summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _email <> "" AndAlso Not String.IsNullOrEmpty(SmtpHost) AndAlso
                    (Not NeedAuthentication OrElse Not String.IsNullOrEmpty(UserName))
            End Get
        End Property

    End Class

End Namespace
