Imports bc

''' <summary>
''' Code-behind for the contact list page. The tab strip picks what is shown: the user's own
''' non-public contacts, all public contacts, or a panel for choosing visible columns. Only one
''' filter condition is kept in ViewState("filter") at a time. A letter link, the class drop-down or
''' the keyword search each replace it rather than add to it.
''' </summary>
Public Class contactList
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents btnReloadDG As Global.System.Web.UI.HtmlControls.HtmlInputButton
    ''' <summary>
    ''' SelectedIndex is passed to BindDG: 0 is private contacts, 1 is public contacts, and 2 or
    ''' more shows the column-settings panel.
    ''' </summary>
    Protected WithEvents mytab As Global.Microsoft.Web.UI.WebControls.TabStrip
    Protected WithEvents phChars As Global.System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents dplClassFilter As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents tbKeyWord As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ibFind As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents filterTab As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents dgContact As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents cblFileds As Global.System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents btnSaveSetting As Global.System.Web.UI.WebControls.Button
    Protected WithEvents pnlSetting As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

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

    ''' <summary>
    ''' The letter links are rebuilt on every request, postbacks included. Dynamically created
    ''' LinkButtons must exist again on the postback for their Click events to reach charLinkClick.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' An empty filter makes BindDG's IIf leave the query without an extra condition.
            ViewState("filter") = ""
            BindDG(0)
            initView()
            tbKeyWord.ToolTip = "输入名称进行模糊查找"
            ibFind.ToolTip = "按名称查找"
            ' The script returns false when the keyword box is empty, which cancels the postback
            ' so ibFind_Click is not raised.
            ibFind.Attributes.Add("onclick", "if($f('" & tbKeyWord.ClientID & "').value!=''){return true;}else{alert('请输入关键字！');return false;}")
            tbKeyWord.Attributes.Add("onkeydown", "return chkEnterKey();")
            btnSaveSetting.Attributes.Add("onclick", "return chkSelected();")
        End If
        makeFilterLink()
    End Sub

    ''' <summary>
    ''' When idx is 2 or more, mode is False: the grid and filter bar are hidden, the settings panel
    ''' is shown, and no query runs.
    ''' </summary>
    Sub BindDG(ByVal idx As Integer)
        Dim mode As Boolean = idx < 2
        filterTab.Visible = mode
        dgContact.Visible = mode
        pnlSetting.Visible = Not mode

        If mode Then
            Dim sql As String = "", dt As DataTable
            Dim myID As String = Session("userInfo")("ID")
            Select Case idx
                Case 0
                    ' Tab 0 lists only the current user's non-public rows. Tab 1 lists every
                    ' public row, whoever owns it.
                    sql = "select * from contact where UserID = " & myID & " and pub = false"
                Case 1
                    sql = "select * from contact where pub = true"
            End Select
            ' For example, on tab 1 with filter firstChar='B' the query becomes "select * from
            ' contact where pub = true and firstChar='B' order by [name]".
            sql = IIf(ViewState("filter") = "", sql, sql & " and " & ViewState("filter")) & " order by [name]"
            ' Kept so dgContact_ItemCommand can reload exactly this query after a delete.
            ViewState("sql") = sql
            dt = DB.SelectToDT(sql)
            If dt Is Nothing Then
                ToShowMsg("读取数据库出错!", "err")
            End If
            ' The page count is clamped so the grid is never bound past its last page. For
            ' example, 45 rows with PageSize 20 gives Ceiling(2.25) = 3 pages, so an index of 5
            ' drops to 2. With 0 rows, total is 0 and Max gives index 0.
            Dim total As Integer = Math.Ceiling(dt.Rows.Count / dgContact.PageSize)
            If dgContact.CurrentPageIndex > total - 1 Then
                dgContact.CurrentPageIndex = Math.Max(0, total - 1)
            End If
            dgContact.DataSource = dt
            dgContact.DataBind()
            ' The class drop-down only applies to the private tab.
            dplClassFilter.Visible = (idx = 0)
        End If
    End Sub

    Sub initView()
        Dim cls() As String, li As ListItem, str As String, col As DataGridColumn

        ' The visible column names come from a pipe-separated list in the session. When it is
        ' empty, a default set of six columns is used.
        str = objToStr(Session("userInfo")("visibleFileds"), "") '显示字段放在Session("userInfo")中，使用Profile曾出现写不进去的问题
        If str = "" Then
            str = "名称|单位|地址|电话|E-Mail|QQ"
        End If
        ' Wrapping the list in pipes lets each name be matched as "|name|". For example, "名称|电话"
        ' becomes "|名称|电话|", so only whole names match, never a part of a longer one.
        str = "|" & str.Trim("|"c) & "|"
        '设置要显示的列
        For Each col In dgContact.Columns
            ' The last two columns are left untouched, so they stay visible whatever is saved. The
            ' last one holds the delete button that ItemDataBound looks for.
            If (dgContact.Columns.IndexOf(col) < (dgContact.Columns.Count - 2)) Then
                col.Visible = (str.IndexOf("|" & col.HeaderText & "|") > -1)
            End If
        Next
        For Each li In cblFileds.Items
            li.Selected = (str.IndexOf("|" & li.Text & "|") > -1)
        Next
        '读取联系人类别
        cls = CStr(Session("userInfo")("contactClass")).Trim("|"c).Split("|"c)
        dplClassFilter.DataSource = cls
        dplClassFilter.DataBind()
        li = New ListItem
        li.Text = "-全部-"
        li.Value = "All"
        dplClassFilter.Items.Insert(0, li)
        li = New ListItem
        li.Text = "-未分组-"
        li.Value = ""
        dplClassFilter.Items.Add(li)
    End Sub

    Sub makeFilterLink()
        Dim filter As LinkButton
        ' Chr(Asc("A") + i) gives "A" for i = 0 through "Z" for i = 25. Every link, including
        ' Other and All, shares one handler, which tells them apart by their text.
        For i As Integer = 0 To 25
            filter = New LinkButton
            filter.Text = Chr(Asc("A") + i)
            filter.CssClass = "charCss"
            AddHandler filter.Click, AddressOf charLinkClick
            phChars.Controls.Add(filter)
        Next
        filter = New LinkButton
        filter.Text = "Other"
        filter.ToolTip = "筛选出名称不是以字母或汉字开头的联系人"
        filter.CssClass = "charCss"
        AddHandler filter.Click, AddressOf charLinkClick
        phChars.Controls.Add(filter)
        filter = New LinkButton
        filter.Text = "All"
        filter.ToolTip = "列出全部"
        filter.CssClass = "charCss"
        AddHandler filter.Click, AddressOf charLinkClick
        phChars.Controls.Add(filter)
    End Sub

    Private Sub charLinkClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The text is upper-cased before matching, so "Other" and "All" arrive as "OTHER" and
        ' "ALL".
        Dim sql As String, ss As String = CType(sender, LinkButton).Text.ToUpper
        Select Case ss
            Case "OTHER"
                ' Rows whose firstChar column holds '*' are selected, which the tooltip describes
                ' as names not starting with a letter or Chinese character.
                sql = "firstChar='*'"
            Case "ALL"
                sql = ""
            Case Else
                sql = "firstChar='" & ss & "'"
        End Select
        ViewState("filter") = sql
        ' Going back to the first page keeps a smaller filtered result from being shown from a
        ' page that no longer exists.
        dgContact.CurrentPageIndex = 0
        BindDG(mytab.SelectedIndex)
        ' All links are reset first so that only the clicked link carries the curFilter class.
        resetCharLinkCss()
        CType(sender, LinkButton).CssClass = "charCss curFilter"
    End Sub

    Sub resetCharLinkCss()
        For Each ctrl As Control In phChars.Controls
            If TypeOf ctrl Is LinkButton Then
                CType(ctrl, LinkButton).CssClass = "charCss"
            End If
        Next
    End Sub

    Private Sub dgContact_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgContact.ItemDataBound
        Dim ctrl As Control, btn As LinkButton
        ' Header, footer and pager items have ItemIndex -1, so only data rows get the hover
        ' scripts.
        If Not (e.Item.ItemIndex = -1) Then
            e.Item.Attributes.Add("onMouseOver", "mon(this);")
            e.Item.Attributes.Add("onMouseOut", "mout(this);")
        End If
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                ' Exit For runs on the first pass whether or not the test matched, so only the
                ' first control of the last cell is checked.
                For Each ctrl In e.Item.Cells(e.Item.Cells.Count - 1).Controls
                    If ctrl.GetType.ToString = "System.Web.UI.WebControls.DataGridLinkButton" Then
                        btn = CType(ctrl, LinkButton)
                        ' The owner of the row or a system administrator gets a delete
                        ' confirmation. Anyone else gets a grey icon and a disabled button.
                        If e.Item.DataItem("UserID") = Session("userInfo")("ID") Or Session("userInfo")("sysAdm") Then
                            btn.Attributes.Add("onclick", "return confirm('确定要删除该联系人吗？');")
                        Else
                            btn.Text = "<img src='images/del_gray.gif' />"
                            btn.Enabled = False
                        End If
                    End If
                    Exit For
                Next
        End Select
    End Sub

    Private Sub dgContact_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgContact.ItemCreated
        ' Only pager items are changed.
        If Not (e.Item.ItemType = ListItemType.Pager) Then Exit Sub
        ' The existing pager content is wrapped in a left-floated div, and the class drop-down is
        ' then moved from its original parent to the end of the pager cell. If the grid has more
        ' than one pager row, the drop-down ends up in the last one created.
        e.Item.Controls(0).Controls.AddAt(0, New LiteralControl("<div style='float:left'>"))
        e.Item.Controls(0).Controls.Add(New LiteralControl("</div>"))
        dplClassFilter.Parent.Controls.Remove(dplClassFilter)
        e.Item.Controls(0).Controls.Add(dplClassFilter)
    End Sub

    Function parseBirthday(ByVal t) As String
        ' DBNull gives an empty string. Otherwise the date is formatted with the current culture's
        ' short date pattern ("d").
        If IsDBNull(t) Then
            Return ""
        Else
            Return CDate(t).ToString("d")
        End If
    End Function

    Function getHref(ByVal pictName) As String
        ' A missing or empty file name gives a javascript: URL that shows an alert instead of a
        ' path under images/photo/.
        If IsDBNull(pictName) Then
            Return "javascript:alert('该联系人暂无照片！');"
        Else
            If pictName = "" Then
                Return "javascript:alert('该联系人暂无照片！');"
            Else
                Return "images/photo/" & pictName
            End If
        End If
    End Function

    Private Sub dgContact_PageIndexChanged(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgContact.PageIndexChanged
        ' The DataGrid does not rebind itself, so the new index is set and BindDG reloads the
        ' data, clamping the index if needed.
        dgContact.CurrentPageIndex = e.NewPageIndex
        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub mytab_SelectedIndexChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles mytab.SelectedIndexChange
        ' The page, class choice and filter are all reset so a filter from one tab does not carry
        ' over to the other.
        dgContact.CurrentPageIndex = 0
        dplClassFilter.SelectedIndex = 0
        ViewState("filter") = ""
        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub btnReloadDG_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReloadDG.ServerClick
        ' Rebinds the current tab with the stored filter and page index.
        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub btnSaveSetting_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSetting.Click
        Dim cnt As Integer, str As String = ""
        For Each li As ListItem In cblFileds.Items
            If li.Selected Then
                ' For example, checking 名称 and 电话 gives "名称|电话|" with cnt = 2. Between 1 and 8
                ' columns are required.
                str &= li.Text & "|"
                cnt += 1
            End If
        Next
        If cnt > 0 And cnt < 9 Then
            If DB.ExecuteNonQuery("update users set visibleFileds = '" & str.TrimEnd("|"c) & "' where ID = " & Session("userInfo")("ID")) Then
                ' The session keeps the trailing pipe while the database gets the trimmed form.
                ' initView trims pipes, so both forms read the same.
                Session("userInfo")("visibleFileds") = str
                For Each col As DataGridColumn In dgContact.Columns
                    If (dgContact.Columns.IndexOf(col) < (dgContact.Columns.Count - 2)) Then
                        ' "|" & "名称|电话|" & "|" gives "|名称|电话||", and every name is still
                        ' surrounded by pipes for the match.
                        col.Visible = (("|" & str & "|").IndexOf("|" & col.HeaderText & "|") > -1)
                    End If
                Next
                ' Going back to tab 0 hides the settings panel and shows the grid with the new
                ' columns.
                mytab.SelectedIndex = 0
                BindDG(0)
            Else
                DisplayAlert("保存设置失败！")
            End If
        Else
            DisplayAlert("可显示的列数必须介于1～8之间！")
        End If
    End Sub

    Function makeLink(ByVal obj As Object, ByVal mode As String) As String
        Dim addr As String
        If Convert.IsDBNull(obj) Then
            Return ""
        Else
            ' The value is HTML-encoded before it goes into any markup. Modes that are not linked,
            ' or that fail their checks, fall through and return the encoded text.
            addr = Server.HtmlEncode(CStr(obj))
            If String.IsNullOrEmpty(addr) Then
                Return ""
            End If
            Select Case mode
                Case "email"
                    ' An email link appears only when mail is allowed and MailTask accepts the
                    ' address. Otherwise the plain text is returned.
                    If AllowMail() And MailTask.IsMail(addr) Then
                        Return "<a href='#' onclick='top.sendmail(" & Chr(34) & addr & Chr(34) & ");'>" & addr & "</a>"
                    End If
                Case "msn"
                    Return "<a href='msnim:chat?contact=" & addr & "' target='_blank'>" & addr & "</a>"
                Case "qq"
                    Return "<a href='tencent://message/?uin=" & addr & "' target='_blank'>" & addr & "</a>"
                Case "web"
                    If Not Text.RegularExpressions.Regex.IsMatch(addr, "^(\w{3,}://)") Then
                        addr = "http://" & addr
                    End If
                    Return "<a href='" & addr & "' target='_blank'>" & addr & "</a>"
                Case "tel"
                    ' A phone number becomes an SMS link only when Smsable() is true and SmsTask
                    ' accepts the number.
                    If Smsable() And SmsTask.IsPhone(addr) Then
                        Return "<a href='#' title='发送手机短信' onclick=" & Chr(34) & "top.sendsms('" & addr & "');" & Chr(34) & ">" & addr & "</a>"
                    End If
            End Select
            Return addr
        End If
    End Function

    Private Sub dplClassFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dplClassFilter.SelectedIndexChanged
        Dim sql As String
        Select Case dplClassFilter.SelectedValue
            Case ""
                ' The "-未分组-" item matches rows whose class is empty or null.
                sql = "(class='' or class is null)"
            Case "All"
                sql = ""
            Case Else
                ' Single quotes are doubled so the category name stays inside the SQL string
                ' literal.
                sql = "class='" & Replace(dplClassFilter.SelectedValue, "'", "''") & "'"
        End Select
        ViewState("filter") = sql
        BindDG(mytab.SelectedIndex)
        ' The letter highlight is cleared because this filter has replaced the letter filter.
        resetCharLinkCss()
    End Sub

    Private Sub ibFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibFind.Click
        ' When commFilter returns an empty string for the keyword, the user is alerted and the
        ' filter is left unchanged.
        Dim str As String = commFilter(tbKeyWord.Text)
        If str = "" Then
            DisplayAlert("请输入要查找的联系人的名称关键字！")
            Exit Sub
        End If
        ' For example, the keyword a'b becomes "[name] like '%a''b%'", a substring match on the
        ' name.
        ViewState("filter") = "[name] like '%" & Replace(str, "'", "''") & "%'"
        BindDG(mytab.SelectedIndex)
        resetCharLinkCss()
    End Sub

    Private Sub dgContact_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgContact.ItemCommand
        Dim dt As DataTable
        Select Case e.CommandName
            Case "Delete"
                ' The row ID is read from the first cell. Non-administrators get an added UserID
                ' condition, so they can delete only their own rows.
                DB.ExecuteNonQuery("delete from contact where ID = " & CLng(e.Item.Cells(0).Text) & IIf(Session("userInfo")("sysAdm"), "", " and UserID = " & Session("userInfo")("ID")))
                ' Rebinding with the saved ViewState("sql") keeps the same tab and filter.
                dt = DB.SelectToDT(ViewState("sql"))
                If dt Is Nothing Then
                    ToShowMsg("读取数据库出错!", "err")
                End If
                ' For example, 21 rows with PageSize 10 while on page index 2, after one delete,
                ' leaves 20 rows: Ceiling(2) - 1 = 1, so the grid moves to index 1.
                dgContact.CurrentPageIndex = Math.Min(dgContact.CurrentPageIndex, Math.Max(0, Math.Ceiling(dt.Rows.Count / dgContact.PageSize) - 1))
                dgContact.DataSource = dt
                dgContact.DataBind()
        End Select
    End Sub

    Function makeEditLink(ByVal drv As System.Data.DataRowView) As String
        ' Rows owned by someone else get a lock icon whose click shows its alt text. The owner
        ' gets an edit icon that calls parent.detail with makeContact.aspx and the row's ID.
        Return IIf(drv("UserID") <> Session("userInfo")("ID"), _
            "<img src='images/lock.gif' alt='不能编辑他人发布的联系人！' onclick='alert(this.alt);' />", _
            "<img src='images/edit.gif' alt='编辑联系人' onclick='parent.detail(""makeContact.aspx?id=" & drv("ID") & """);' />")
    End Function
End Class
