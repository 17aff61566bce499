' Lets a user enter a registration code: the first load shows either the entry form or a refusal
' message, depending on DB.IsOutOfLimit. A button click then validates the code, stores it in the
' setting table and sends the browser to the login page.
Imports System

Public Class rereg
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents prompt As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents tbRegcode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnReg As Global.System.Web.UI.WebControls.Button

    Private designerPlaceholderDeclaration As System.Object

    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Runs only on the first load, so postbacks from the button skip this check.
        If Not IsPostBack Then
            If DB.IsOutOfLimit(False) Then
                tbRegcode.Attributes.Add("title", "输入软件注册码")
            Else
                prompt.InnerText = "不允许直接访问该页面！"
            End If
        End If

    End Sub

    Private Sub btnReg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReg.Click

        Dim regcode As String = tbRegcode.Text

        If DB.ValidateRegcode(regcode) Then
            ' Doubling single quotes keeps the code inside one SQL string literal, so ab'c is
            ' stored as ab'c.
            If (DB.ExecuteNonQuery("update setting set val = '" & regcode.Replace("'", "''") & "' where keyword = 'regCode'")) Then
                ' Reached only when the update reports success, so this page sets the flag only
                ' after a code is stored.
                bc.ClientSide.Vars("reged") = True
                ' A fresh GUID key keeps each registered script block distinct.
                ClientScript.RegisterClientScriptBlock(Me.GetType, Guid.NewGuid.ToString, "<script language=""JavaScript"">alert('注册成功！将转到登录页面…');location='login.aspx';</script>")
            Else
                DisplayAlert("写入数据库失败！")
            End If
        Else
            DisplayAlert("注册码不正确!\n注册方法详见：http://vendor.example")
        End If


    End Sub
End Class
