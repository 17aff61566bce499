Imports System.Text.RegularExpressions
Imports bc
Imports bc.MySub
Imports bc.ClientSide
Imports System.Web.SessionState
Imports System.Web.UI.WebControls

Partial Class usersAdm
    Inherits ClientSide
    Implements IRequiresSessionState

    ''' <summary>
    ''' Lists users for system administrators, either all users of one unit or a single user, chosen
    ''' by the query string, and lets them be edited in place. On the first request Page_Load clears
    ''' two session caches: "_usersdt", the grid's user table, and "_unitsdt", a table of units that
    ''' share one parent. It then binds the grid. Edit and Cancel rebind from the cached user table.
    ''' The password-reset and active-toggle buttons get their user name from ItemDataBound.
    ''' ItemDataBound also loads the unit cache for the edit row, and the update step later uses
    ''' that cache to turn unit names into pipe-delimited IDs for manageUnit.
    ''' </summary>
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Three level labels, indexed 0 to 2.
    ''' </summary>
    Public ReadOnly SecLevel() As String = {"低", "中", "高"}

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Both caches are dropped only on the first request, so data from an earlier visit isn't
    ''' reused while postbacks keep working from session.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not Session("userInfo")("sysAdm") Then
            ToShowMsg("该页面要求具有系统管理权限!", "err")
        End If

        If Not IsPostBack Then
            Session.Remove("_unitsdt")
            Session.Remove("_usersdt")
            dgUsersBind()
        End If
    End Sub

    ''' <summary>
    ''' With IsUnit true the query selects every user whose unitid equals id, so
    ''' IsUnit=True&amp;id=5 becomes "unitid = 5". Otherwise it selects the single user whose ID
    ''' equals id. Rows are ordered by sortNum.
    ''' </summary>
    Public Sub dgUsersBind()
        Dim isUnit As Boolean
        Dim id As Integer
        Dim dt As DataTable
        Dim strsql As String
        Try
            ' These are implicit conversions. A missing or malformed value throws, the message is
            ' shown, and the defaults False and 0 are used, giving "ID = 0".
            isUnit = Request.QueryString("IsUnit")
            id = Request.QueryString("id")
        Catch excp As Exception
            ToShowMsg("参数错误！", "err")
        End Try
        strsql = "select ID,name,IsRector,active,manageUnit,sysAdm,enUpload,powerLev,sortNum,unitid,mobilePhone,Mail,allowSendSms,(select unitname from units b where b.ID=a.unitid) as unitname from users a where " & IIf(isUnit, "unitid = ", "ID = ") & id & " order by a.sortNum"
        dt = DB.SelectToDT(strsql)
        If Not dt Is Nothing Then
            If dt.Rows.Count > 0 Then
                Dim dr As DataRow
                For Each dr In dt.Rows
                    ' A unitid of 0 marks a user attached directly to the company. Such a user
                    ' shows the configured abbreviation, or a generic label when it is empty.
                    If dr.Item("unitid") = 0 Then
                        dr.Item("unitname") = IIf(ClientSide.Vars.Item("comAbbName") = "", "公司", ClientSide.Vars.Item("comAbbName"))
                    End If
                Next
                ' The table is cached so that Edit, Cancel and ItemDataBound work on the same rows
                ' and row order without running the query again.
                Session("_usersdt") = dt
                dgUsers.DataSource = dt
                dgUsers.DataBind()
                ' The title comes from the first row: the unit name in unit mode or the user name
                ' in single-user mode.
                ViewState("title") = "用户管理：" & IIf(isUnit, dt.Rows(0)("unitname"), dt.Rows(0)("name"))
            Else
                ToShowMsg(IIf(isUnit, "该机构目前还没有用户！", "该用户不存在！"), "info")
            End If
        Else
            ToShowMsg("读取用户列表出错!", "err")
        End If
    End Sub

#Region " DataGrid Code "

    ''' <summary>
    ''' Rebinding from the cached table keeps the item index aligned with the row. ItemDataBound
    ''' then fills the edit controls.
    ''' </summary>
    Private Sub dgUsers_EditCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgUsers.EditCommand


        Me.dgUsers.EditItemIndex = e.Item.ItemIndex


        Me.dgUsers.DataSource = Session("_usersdt")
        Me.dgUsers.DataBind()
    End Sub

    Private Sub dgUsers_CancelCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgUsers.CancelCommand

        ' An index of -1 leaves edit mode.
        Me.dgUsers.EditItemIndex = -1

        Me.dgUsers.DataSource = Session("_usersdt")
        Me.dgUsers.DataBind()
    End Sub

    ''' <summary>
    ''' The user name comes from CommandArgument, which ItemDataBound sets. The password column
    ''' receives EncryptPass(initPass, "MD5"), and single quotes in the name are doubled for the SQL
    ''' literal. The alert shows the plain initial password.
    ''' </summary>
    Protected Sub PwdReset(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim ib As ImageButton = CType(sender, ImageButton)
        Dim strName As String = ib.CommandArgument
        Dim initPass As String = ClientSide.Vars.Item("initPass")
        Dim strSql As String = "update users set pass = '" & EncryptPass(initPass, "MD5") & "' where [name] = '" & strName.Replace("'", "''") & "'"
        If DB.ExecuteNonQuery(strSql) Then

            DisplayAlert("已将用户""" & strName & """的密码重置为初始密码""" & initPass & """！")
        Else
            DisplayAlert("操作失败！")
        End If
    End Sub

    Protected Sub SwitchStatus(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        Dim ib As ImageButton = CType(sender, ImageButton)
        Dim strName As String = ib.CommandArgument
        ' The SQL negates the stored flag. The grid is rebound afterwards so the switch icon and
        ' tooltip match the new state.
        Dim strSql As String = "update users set [active] = not active where [name] = '" & strName.Replace("'", "''") & "'"
        DB.ExecuteNonQuery(strSql)
        Me.dgUsersBind()
        RefreshCache()
    End Sub

    ''' <summary>
    ''' Cell 0 holds the user ID, which is compared with the logged-in user's ID so an administrator
    ''' can't remove their own system rights. An invalid phone or mail exits before any SQL runs and
    ''' leaves the row in edit mode.
    ''' </summary>
    Private Sub dgUsers_UpdateCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgUsers.UpdateCommand
        Dim newIsRector As Boolean = CType(e.Item.FindControl("Checkbox2"), CheckBox).Checked
        Dim newSysAdm As Boolean = CType(e.Item.FindControl("Checkbox3"), CheckBox).Checked
        If Not newSysAdm And e.Item.Cells(0).Text = Me.Session("userInfo")("ID") Then
            DisplayAlert("禁止取消当前用户的系统管理权限！")
        Else
            Dim enUpload As Boolean = CType(e.Item.FindControl("Checkbox4"), CheckBox).Checked
            Dim allowSMS As Boolean = CType(e.Item.FindControl("Checkbox5"), CheckBox).Checked
            Dim powerlev As String = CType(e.Item.FindControl("Dropdownlist5"), DropDownList).SelectedItem.Text

            ' The text box holds unit names separated by commas. They are resolved against the
            ' unit cache that ItemDataBound loaded when the row entered edit mode.
            Dim strUnitNames As String = commFilter(CType(e.Item.FindControl("Textbox1"), TextBox).Text.Trim)
            Dim newmanageUnit As String = getUnitIdsByNames(strUnitNames)


            Dim mobile As String = CType(e.Item.FindControl("tb2"), TextBox).Text.Trim
            If mobile <> "" Then
                ' An empty phone number is allowed; otherwise it must be exactly 11 or 12 digits.
                Dim myMobileReg As New Regex("^\d{11,12}$")
                If Not myMobileReg.IsMatch(mobile) Then
                    DisplayAlert("手机号码输入无效！")
                    Exit Sub
                End If
            End If
            Dim mail As String = CType(e.Item.FindControl("tb3"), TextBox).Text.Trim
            If mail <> "" Then
                If Not Regex.IsMatch(mail, "^[a-zA-Z0-9_\-\.]+@\w+([-.]\w+)*\.\w+([-.]\w+)*$") Then
                    DisplayAlert("邮箱地址输入无效！")
                    Exit Sub
                End If
            End If

            ' Booleans are concatenated as their string forms True or False. The row is targeted
            ' by the ID in cell 0.
            Dim strSqlUpdate = "update users set IsRector=" & newIsRector & ",manageUnit='" & newmanageUnit & "',sysAdm=" & newSysAdm & ",enUpload=" & enUpload & ",allowSendSms=" & allowSMS & ",powerLev='" & powerlev & "',mobilePhone='" & mobile & "',Mail='" & mail & "' where ID = " & e.Item.Cells(0).Text


            If DB.ExecuteNonQuery(strSqlUpdate) Then

                DB.RefreshUsers()
                ' The script calls a reload function in the parent frame's tree. The JavaScript
                ' try/catch ignores a missing frame.
                Me.Response.Write("<script>try{parent.parent.lframe.tv_reload();}catch(e){}</script>")
            Else
                DisplayAlert("操作失败!")
            End If

            ' Edit mode is cleared even when the update failed, and the grid is then rebound from
            ' a fresh query.
            Me.dgUsers.EditItemIndex = -1

            Me.dgUsersBind()
            RefreshCache()

            ' When the edited row is the current user, userInfo is replaced with the new row so
            ' changed rights take effect on the next request.
            If e.Item.Cells(0).Text = Me.Session("userInfo")("ID") Then
                Dim dt As DataTable = DB.SelectToDT("select * from users where ID = " & Me.Session("userInfo")("ID"))
                If dt.Rows.Count > 0 Then
                    Me.Session("userInfo") = dt.Rows(0)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Full-width commas are turned into ASCII commas first. Names that are not found yield "" and
    ''' are skipped. For example, "A，B" with IDs 3 and 7 returns "|3|7|", and no matches returns "".
    ''' </summary>
    Public Function getUnitIdsByNames(ByVal strNames As String) As String
        If strNames = "" Then
            Return ""
        Else
            Dim returnIDs As String = ""
            strNames = strNames.Replace("，", ",")
            Dim strChar() As Char = {","}
            Dim names() As String = strNames.Split(strChar)
            Dim tempID As String
            For Each tempName In names
                If tempName <> "" Then
                    tempID = getUnitIDByNameInSameLev(tempName)
                    If IsNumeric(tempID) Then
                        returnIDs &= "|" & tempID
                    End If
                End If
            Next
            Return IIf(returnIDs = "", "", returnIDs & "|")
        End If
    End Function

    ''' <summary>
    ''' ItemIndex is -1 for header and footer items, so only data rows get hover handlers and button
    ''' arguments.
    ''' </summary>
    Private Sub dgUsers_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgUsers.ItemDataBound
        If e.Item.ItemIndex <> -1 Then
            e.Item.Attributes.Add("onMouseOver", "mon(this);")
            e.Item.Attributes.Add("onMouseOut", "mout(this);")
            Dim ib As ImageButton = CType(e.Item.FindControl("ibPwdReset"), ImageButton)
            If Not ib Is Nothing Then
                ib.CommandArgument = e.Item.DataItem("name")
            End If
            Dim imgSwitch As ImageButton = CType(e.Item.FindControl("ibSwitch"), ImageButton)
            If Not imgSwitch Is Nothing Then
                imgSwitch.CommandArgument = e.Item.DataItem("name")
                ' The icon shows the action that is available: active users get the disable image
                ' and inactive users get the enable image.
                If e.Item.DataItem("active") Then
                    imgSwitch.ImageUrl = "images/disable.gif"
                    imgSwitch.ToolTip = "点击禁用该用户（禁止登录）"
                Else
                    imgSwitch.ImageUrl = "images/enable.gif"
                    imgSwitch.ToolTip = "该用户已被禁用（禁止登录），点击启用"
                End If
            End If
        End If

        ' Only the row being edited gets its level preselected and a unit list built from its own
        ' unitid as the parent.
        If Me.dgUsers.EditItemIndex = e.Item.ItemIndex And e.Item.ItemIndex <> -1 Then
            Dim lev As DropDownList = CType(e.Item.FindControl("Dropdownlist5"), DropDownList)

            setSelected(lev, e.Item.DataItem("powerLev"))

            Dim depsel As DropDownList = CType(e.Item.FindControl("Dropdownlist1"), DropDownList)
            '读取同级的部门
            Call BindUnitInSameLev(depsel, e.Item.DataItem("unitid"))

            '设置部门选择
            depsel.Attributes.Add("onchange", "return setUnits('" & e.Item.FindControl("Textbox1").ClientID & "');")

        End If
    End Sub
    ''' <summary>
    ''' Reverses getUnitIdsByNames. "|3|7|" splits into "", "3", "7", ""; the empty parts fail
    ''' IsNumeric, so the names join to "A,B" after the trailing comma is trimmed. DBNull returns
    ''' "".
    ''' </summary>
    Public Function getUnitNames(ByVal drv As System.Data.DataRowView) As String
        If IsDBNull(drv("manageUnit")) Then
            Return ""
        Else
            Dim strIDs As String = objToStr(drv("manageUnit"), "")
            Dim retStr As String = ""
            Dim unitname As String
            Dim separators() As Char = {"|"}
            Dim strID() As String = strIDs.Split(separators)
            Dim i As String
            For Each i In strID
                If IsNumeric(i) Then
                    ' The unit cache is loaded with the first row's unitid as the parent. Later
                    ' rows reuse that table even when their unitid differs.
                    unitname = getUnitNameByIdInSameLev(i, drv("unitid"))
                    If unitname <> "" Then
                        retStr &= unitname & ","
                    End If
                End If
            Next
            separators = {","}
            Return retStr.TrimEnd(separators)

        End If
    End Function

    ''' <summary>
    ''' The query selects units whose parentID is pid. Nothing means the query failed.
    ''' </summary>
    Public Sub ReadUnitInSameLev(ByVal pid As String)
        Session("_unitsdt") = DB.SelectToDT("select ID,unitname from units where parentID = " & pid)
        If Session("_unitsdt") Is Nothing Then
            ToShowMsg("数据读取错误！请重新登录后再试。", "err")
        End If
    End Sub
    Public Function getUnitNameByIdInSameLev(ByVal strID As String, ByVal pid As String) As String
        If Session("_unitsdt") Is Nothing Then
            ReadUnitInSameLev(pid)
        End If
        ' Compute over the ID filter returns that unit's name, or DBNull when no row matches,
        ' which objToStr turns into "".
        Return objToStr(Session("_unitsdt").Compute("max(unitname)", "ID=" & strID), "")
    End Function

    Public Function getUnitIDByNameInSameLev(ByVal strName As String) As String
        ' This lookup assumes "_unitsdt" is already cached and does not load it.
        Return objToStr(Session("_unitsdt").Compute("max(ID)", "unitname='" & strName & "'"), "")
    End Function
    Public Sub BindUnitInSameLev(ByVal dpl As DropDownList, ByVal pid As String)
        If Session("_unitsdt") Is Nothing Then
            ReadUnitInSameLev(pid)
        End If

        dpl.DataSource = Session("_unitsdt")
        dpl.DataTextField = "unitname"
        dpl.DataValueField = "ID"
        dpl.DataBind()
        Dim li As New ListItem
        li.Value = 0
        li.Text = "-选择-"
        ' A "-select-" item with value 0 is inserted at the top after binding, so it sits ahead of
        ' the real units.
        dpl.Items.Insert(0, li)
    End Sub
#End Region


End Class
