Imports bc.MySub

Partial Public Class PwdReset
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    ''' <summary>
    ''' Hashes the old password with MD5, compares it with the stored hash for the session's user,
    ''' and only on a match stores the MD5 hash of the new password.
    ''' </summary>
    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        If Me.Page.IsValid = True Then
            ' Stays empty when the lookup throws, because the exception is swallowed.
            Dim pass As String = ""
            Try
                ' Needs Session("userInfo") to hold a record with an ID.
                pass = objToStr(DB.ScalarToObj("select pass from users where ID=" & Session("userInfo")("ID")), "")
            Catch ex As Exception
            End Try
            If pass = EncryptPass(tbOldpass.Text, "MD5") Then
                ' 修改密码
                If DB.ExecuteNonQuery("update users set pass = '" & EncryptPass(tbNewpass.Text, "MD5") & "' where ID=" & Session("userInfo")("ID")) Then
                    ToShowMsg("密码修改成功!", "succ")
                Else
                    ToShowMsg("数据库操作失败!请重新登录后再试。", "err")
                End If
            Else
                ' A mismatched old password leaves the stored hash unchanged.
                DisplayAlert("密码错误！只有在输入了正确的原始密码之后才能修改密码！")
            End If
        End If
    End Sub
End Class
