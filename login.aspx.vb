Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Security

''' <summary>
''' Serves the login page: on first load it fills the user dropdown, sends the visitor to rereg.aspx
''' when DB.IsOutOfLimit reports true, and shows either the dropdown or a name text box depending on
''' Vars!loginMode. Client-side attributes handle focus, text selection, the button image rollover
''' and an empty-password check. On submit the user row is looked up by name and its stored password
''' is compared with bc.MySub.EncryptPass of the typed one. A match on an active user sets a
''' forms-authentication cookie, fills the userInfo and powerStr session entries, calls RefreshCache
''' and redirects to index.aspx.
''' </summary>
Public Class Login
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    '''<summary>
    '''company control.
    '''</summary>
    Protected WithEvents company As Global.System.Web.UI.WebControls.Label

    '''<summary>
    '''dplName control.
    '''</summary>
    Protected WithEvents dplName As Global.System.Web.UI.WebControls.DropDownList

    '''<summary>
    '''tbName control.
    '''</summary>
    Protected WithEvents tbName As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''tbPass control.
    '''</summary>
    Protected WithEvents tbPass As Global.System.Web.UI.WebControls.TextBox

    '''<summary>
    '''btnSubmit control.
    '''</summary>
    Protected WithEvents btnSubmit As Global.System.Web.UI.WebControls.ImageButton

    '''<summary>
    '''Profile property.
    '''</summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance property.
    '''</summary>
    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Panel1
    ''' </summary>
    Protected WithEvents Panel1 As Global.System.Web.UI.WebControls.Panel

    '''<summary>
    '''theLink control.
    '''</summary>
    Protected WithEvents theLink As Global.System.Web.UI.WebControls.HyperLink

    '''<summary>
    '''ImageButton1 control.
    '''</summary>
    Protected WithEvents ImageButton1 As Global.System.Web.UI.WebControls.ImageButton


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This is outside the IsPostBack check, so the hidden field holding the submit button's
        ' client ID is registered on every request.
        ClientScript.RegisterHiddenField("__EVENTTARGET", Me.btnSubmit.ClientID)

        If Not IsPostBack Then
            BindUserList()
            ' Response.Redirect(url) ends the response, so none of the setup below runs once the
            ' limit is hit.
            If DB.IsOutOfLimit(False) Then
                Response.Redirect("rereg.aspx")
            End If
            ' Only the exact value "selectName" gives the dropdown layout; any other value,
            ' including an empty one, gives the typed-name layout.
            If Vars!loginMode = "selectName" Then '显示下拉列表式用户登陆画面
                dplName.Attributes.Add("onchange", _
                    tbPass.ClientID & ".focus();")
                GiveFocus(tbPass)

                dplName.Visible = True
                tbName.Visible = False
            Else '显示输入用户名式登陆画面
                GiveFocus(tbName)

                dplName.Visible = False
                tbName.Visible = True
                tbName.Attributes.Add("onmouseover", "this.focus();")
                tbName.Attributes.Add("onfocus", "this.select();")
            End If

            tbPass.Attributes.Add("onmouseover", "this.focus();")
            tbPass.Attributes.Add("onfocus", "this.select();")
            btnSubmit.Attributes.Add("onmouseover", "this.src='images/login_over.jpg'")
            btnSubmit.Attributes.Add("onmouseout", "this.src='images/login_out.jpg'")
            ' Returning false cancels the postback, so an empty password never reaches
            ' btnSubmit_Click.
            btnSubmit.Attributes.Add("onclick", "if(document.getElementById('tbPass').value==''){alert('请输入密码！');return false;}else{return true;}")
        End If

        ' The full company name is used when present; when it is null or empty the abbreviated
        ' name is used, and sysName is appended in both cases.
        If String.IsNullOrEmpty(CStr(Vars!comFullName)) Then
            company.Text = Vars!comAbbName & Vars!sysName
        Else
            company.Text = Vars!comFullName & Vars!sysName
        End If
        dplName.Attributes.Add("onchange", _
            tbPass.ClientID & ".focus();")
    End Sub

    Public Sub BindUserList()
        ' Users with unitid 0 get Lev 0 and unitSortNum 0. Every other user takes the parentID and
        ' sortNum of its unit. Rows whose Lev is null are dropped, and the rest are ordered by
        ' Lev, then unit order, then user order.
        Dim sql As String = "select [name] from (select [name],sortNum,0 as unitSortNum,0 as Lev from users where unitid = 0 and active = true union select [name],sortNum,(select sortNum from units where ID = a.unitid) as unitSortNum,(select parentID from units where ID = a.unitid) as Lev from users a where unitid <> 0 and active = true) where not Lev is null order by Lev,unitSortNum,sortNum"
        Dim da As OleDbDataAdapter = New OleDbDataAdapter(sql, DB.Conn)
        Dim ds As DataSet = New DataSet
        Try
            da.Fill(ds, "users")
        Catch ex As Exception
            ' On a read failure the application domain is unloaded before the message is shown.
            HttpRuntime.UnloadAppDomain()
            ToShowMsg("<p>数据库读取测试失败! 原因是：</p><p>" & ex.Message & "</p><p>请联系<a href='http://vendor.example'>本系统开发商</a>客服人员协助解决该问题。</p>", "err")
        End Try
        dplName.DataSource = ds.Tables("users")
        dplName.DataTextField = "name"
        dplName.DataBind()
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSubmit.Click
        ' IIf evaluates both arguments, so the dropdown's SelectedItem and the filtered text box
        ' value are both computed whichever mode is active.
        Dim user As String = IIf(Vars!loginMode = "selectName", dplName.SelectedItem.Text, bc.MySub.commFilter(tbName.Text))

        ' Doubling single quotes keeps a name such as O'Neil inside the SQL string literal.
        Dim dt As DataTable = DB.SelectToDT("select * from users where [name]='" & Replace(user, "'", "''") & "'")
        ' A Nothing result is treated as a database error, unlike an empty table, which means the
        ' name is unknown.
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0) '将符合搜索条件的第一行数据赋予DataRow
                ' The password is checked before the active flag, so a disabled user with a wrong
                ' password is told the password is wrong.
                If dr!pass = bc.MySub.EncryptPass(tbPass.Text, "MD5") Then
                    If Not dr!active Then
                        DisplayAlert("该用户已被禁用!")
                        Exit Sub
                    End If
                    ' The False argument makes the authentication cookie non-persistent, so it
                    ' only lasts for the browser session.
                    FormsAuthentication.SetAuthCookie(user, False)
                    Session("userInfo") = dr
                    Session("powerStr") = Me.makeSqlStr(bc.MySub.objToStr(dr!powerLev, "")) '获取用户的子ID列表

                    ' Session("assignUsers") is checked right after this call, and an error
                    ' message is shown if it is still empty.
                    RefreshCache()
                    If Session("assignUsers") Is Nothing Then
                        ToShowMsg("<p>数据读取错误！</p>", "err")
                    End If

                    Me.Response.Redirect("index.aspx")
                Else
                    DisplayAlert("密码错误！")
                    Exit Sub
                End If
            Else
                DisplayAlert("该用户不存在!")
                Exit Sub
            End If
        Else
            DisplayAlert("数据库读取错误! 请重试。")
        End If
    End Sub

End Class
