Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class InfoCenter
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

#Region " Web 窗体设计器生成的代码 "

    ''' <summary>
    ''' The selected tab index is passed to BindDG as its mode: 0 lists every document the user may
    ''' read, 1 lists only the user's own documents.
    ''' </summary>
    Protected WithEvents mytab As Microsoft.Web.UI.WebControls.TabStrip
    Protected WithEvents ddlInfoType As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Item values are used as column names in ibFind_Click, which accepts a posted value only if
    ''' it matches one of these items.
    ''' </summary>
    Protected WithEvents dplFileds As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tbKeyWord As System.Web.UI.WebControls.TextBox
    Protected WithEvents ibFind As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ibRestore As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents dgDocs As System.Web.UI.WebControls.DataGrid
    ''' <summary>
    ''' Item values are zero-based page indexes. ItemCreated moves this control into the grid's
    ''' pager row.
    ''' </summary>
    Protected WithEvents dplPager As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
#End Region

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    ''' <summary>
    ''' Runs only on the first request. After that, grid state and the search filter survive
    ''' postbacks through ViewState.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not Page.IsPostBack Then
            ' Splits on both the ASCII and the full-width semicolon, so either separator works in
            ' the setting. The blank-valued item inserted at 0 means every category, because
            ' BindDG adds no infoType condition when the selected value is "".
            ddlInfoType.DataSource = CStr(Vars("infoType")).Split(";"c, "；"c)
            ddlInfoType.DataBind()
            ddlInfoType.Items.Insert(0, New System.Web.UI.WebControls.ListItem("所有类别", ""))
            ddlInfoType.SelectedIndex = 0

            tbKeyWord.ToolTip = "输入关键字"
            tbKeyWord.Attributes.Add("onkeydown", "return chkEnterKey();")
            ibFind.ToolTip = "查找"
            ibRestore.ToolTip = "取消"
            ' An empty string means no keyword filter. BindDG's message and the cancel button's
            ' visibility both test for "".
            ViewState("filter") = ""

            If Request("type") IsNot Nothing Then
                bc.MySub.setSelected(ddlInfoType, Request("type"))
            End If

            ' Clears the cached opinion table so opinStat loads fresh counts for this visit.
            Session("opins") = Nothing

            BindDG(0)
        End If
    End Sub

    ''' <summary>
    ''' Builds the query from the tab mode, the saved filter and the category. It takes at most 500
    ''' rows, newest first, and binds the whole table so the DataGrid pages in memory. It then
    ''' rebuilds the page dropdown and toggles visibility. Callers set CurrentPageIndex before
    ''' calling.
    ''' </summary>
    Sub BindDG(ByVal idx As Integer)
        Dim sql As String = "", fields As String = "", notice As String = "", authorID As String = Session("userInfo")("ID")

        ' realName comes from the users table. getAuthName falls back to the document's own
        ' authorName when the lookup yields null.
        fields = "ID,title,buildTime,clickTimes,authorID,(select [name] from users where ID = maintab.authorID) as realName,authorName"
        Select Case idx
            Case 0 '所有信息
                ' A row is readable when it has no reader list and its secLev is in the session's
                ' power list, when the user is the author, or when the user's ID appears
                ' pipe-delimited in readers. For example, readers "|3|7|" matches user 7 through
                ' like '%|7|%'.
                notice = IIf(ddlInfoType.SelectedValue = "", "暂无信息！", "暂无此类信息！")
                '先判断是否阅读权限
                sql = "select top 500 " & fields & " from docs as maintab where ((readers is null or readers = '') and secLev in (" & Session("powerStr") & ") or authorID = " & authorID & " or readers like '%|" & authorID & "|%')"
            Case 1 '我发布的信息
                notice = "暂无此类信息！"
                sql = "select top 500 " & fields & " from docs as maintab where authorID = " & authorID
        End Select
        ' The filter is appended with "and", which fits after either mode's where clause.
        If ViewState("filter") IsNot Nothing And ViewState("filter") <> "" Then
            sql &= " and " & ViewState("filter")
        End If

        If ddlInfoType.SelectedValue <> "" Then
            sql &= " and infoType = '" & ddlInfoType.SelectedValue.Replace("'", "''") & "'"
        End If
        sql &= " order by id desc"
        Dim dt As DataTable = DB.SelectToDT(sql)
        If dt Is Nothing Then
            ToShowMsg("读取数据库出错!", "err")
        End If
        Dim isExists As Boolean = dt.Rows.Count > 0
        If isExists Then
            ' Example: 45 rows with PageSize 20 give Ceiling(2.25) = 3 pages, indexes 0 to 2. A
            ' stale index of 4, left after a delete or a narrower filter, is pulled back to 2,
            ' since the DataGrid rejects an out-of-range CurrentPageIndex on bind.
            Dim pageCount As Integer = System.Math.Ceiling(dt.Rows.Count / dgDocs.PageSize)
            If dgDocs.CurrentPageIndex > pageCount - 1 Then dgDocs.CurrentPageIndex = Math.Max(0, pageCount - 1)
            dgDocs.DataSource = dt
            dgDocs.DataBind()


            Dim li As System.Web.UI.WebControls.ListItem, i As Integer
            ' Rebuilt after DataBind so the items follow dgDocs.PageCount and each value equals
            ' its page index.
            dplPager.Items.Clear()
            For i = 0 To dgDocs.PageCount - 1
                li = New Web.UI.WebControls.ListItem
                li.Text = "第" & i + 1 & "页"
                li.Value = i
                dplPager.Items.Add(li)
            Next

            dplPager.SelectedIndex = dgDocs.CurrentPageIndex
        Else '没有符合条件的数据时
            ' Shows the search-specific message when a filter is active, otherwise the tab or
            ' category notice.
            lblMsg.Text = "<img src='images/info.gif' align='absMiddle' />" & IIf(ViewState("filter") = "", notice, "没有符合条件的信息！")
        End If
        lblMsg.Visible = Not isExists
        dgDocs.Visible = isExists
        dplPager.Visible = isExists
        ' The cancel button only appears while a filter is applied.
        ibRestore.Visible = ViewState("filter") <> ""
    End Sub
    ''' <summary>
    ''' Handles the grid's built-in numeric pager links. It rebinds with the current tab, then keeps
    ''' the dropdown in step.
    ''' </summary>
    Private Sub dgDocs_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgDocs.PageIndexChanged
        dgDocs.CurrentPageIndex = e.NewPageIndex
        Me.BindDG(mytab.SelectedIndex)
        dplPager.SelectedValue = dgDocs.CurrentPageIndex
    End Sub
    ''' <summary>
    ''' Only the pager row is changed. The numeric pager gets a first-page button and spacer in
    ''' front, both pushed right by the opening div inserted at 0. The last-page button, the closing
    ''' div and the page dropdown are appended. The buttons are disabled at the ends, and their
    ''' CommandNames are handled in ItemCommand.
    ''' </summary>
    Private Sub dgDocs_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDocs.ItemCreated
        '分页显示
        If e.Item.ItemType = ListItemType.Pager Then
            Dim pb As LinkButton = New LinkButton
            pb.Text = "&lt;&lt;首页"
            pb.Enabled = (dgDocs.CurrentPageIndex > 0)
            pb.CommandName = "FirstPage"
            e.Item.Controls(0).Controls.AddAt(0, pb) '加入到最前面
            e.Item.Controls(0).Controls.AddAt(1, New LiteralControl("&nbsp;&nbsp;"))
            e.Item.Controls(0).Controls.AddAt(0, New LiteralControl("<div class='pageswitch'>"))
            pb = New LinkButton
            pb.Text = "尾页&gt;&gt;"
            pb.Enabled = (dgDocs.CurrentPageIndex < dgDocs.PageCount - 1)
            pb.CommandName = "LastPage"
            pb.Style.Add("margin", "0 12px")
            e.Item.Controls(0).Controls.Add(pb) '加入到最后面
            e.Item.Controls(0).Controls.Add(New LiteralControl("</div>"))
            ' A control cannot sit under two parents, so it is detached before being added to the
            ' pager cell.
            dplPager.Parent.Controls.Remove(dplPager) '先移除，然后才能添加，否则报错
            e.Item.Controls(0).Controls.Add(dplPager) '加入到最后面
        End If
    End Sub

    ''' <summary>
    ''' Counts docOpinion rows for one document. All DocIDs are loaded once into Session and
    ''' filtered per row, so a page bind does not query once per row. It returns a fixed text when
    ''' the table could not be loaded.
    ''' </summary>
    Function opinStat(ByVal DocID As Integer) As String
        Dim opin As Integer
        If Session("opins") Is Nothing Then
            Session("opins") = DB.SelectToDT("select DocID from docOpinion")
        End If
        If Session("opins") Is Nothing Then
            Return "未知"
        End If
        Dim dv As DataView = New DataView(Session("opins"))
        dv.RowFilter = "DocID=" & DocID
        opin = dv.Count
        Return opin
    End Function
    ''' <summary>
    ''' FirstPage and LastPage come from the pager buttons added in ItemCreated. Delete comes from
    ''' the grid's delete column, with the document ID read from the first cell. Opinions are
    ''' deleted only after the document delete reports success.
    ''' </summary>
    Private Sub dgDocs_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgDocs.ItemCommand
        Select Case e.CommandName
            Case "FirstPage"
                dgDocs.CurrentPageIndex = 0
                Me.BindDG(mytab.SelectedIndex)
                dplPager.SelectedValue = dgDocs.CurrentPageIndex
            Case "LastPage"
                dgDocs.CurrentPageIndex = dgDocs.PageCount - 1
                Me.BindDG(mytab.SelectedIndex)
                dplPager.SelectedValue = dgDocs.CurrentPageIndex
            Case "Delete"
                If DB.ExecuteNonQuery("delete from docs where ID = " & e.Item.Cells(0).Text) Then
                    DB.ExecuteNonQuery("delete from docOpinion where DocID = " & e.Item.Cells(0).Text) '删除相应的意见
                    Me.BindDG(mytab.SelectedIndex)
                Else
                    DisplayAlert("删除失败！")
                End If
        End Select
    End Sub
    ''' <summary>
    ''' The selected value is the zero-based page index set in BindDG.
    ''' </summary>
    Private Sub dplPager_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dplPager.SelectedIndexChanged
        dgDocs.CurrentPageIndex = CInt(CType(sender, DropDownList).SelectedValue)
        BindDG(mytab.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Only the author gets the edit icon, which opens the edit page through the parent frame's
    ''' detail function. Everyone else gets a lock icon that alerts its text.
    ''' </summary>
    Function makeEditLink(ByVal drv As DataRowView) As String
        Return IIf(drv("authorID") <> Session("userInfo")("ID"), "<img src='images/lock.gif' alt='不能编辑他人发布的信息！' onclick='alert(this.alt);' />", "<img src='images/edit.gif' alt='编辑信息' onclick='parent.detail(""InfoEdit.aspx?id=" & drv("ID") & """);' />")
    End Function
    ''' <summary>
    ''' Switching tabs resets the page and the filter, because the page count and search from the
    ''' other mode may not apply. The category selection is kept.
    ''' </summary>
    Private Sub mytab_SelectedIndexChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles mytab.SelectedIndexChange
        dgDocs.CurrentPageIndex = 0
        ViewState("filter") = ""
        Me.BindDG(mytab.SelectedIndex)
    End Sub
    ''' <summary>
    ''' ItemIndex is -1 for header, footer and pager rows, so the hover script is only attached to
    ''' data rows.
    ''' </summary>
    Private Sub dgDocs_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDocs.ItemDataBound
        If e.Item.ItemIndex <> -1 Then
            e.Item.Attributes.Add("onMouseOver", "mon(this);")
            e.Item.Attributes.Add("onMouseOut", "mout(this);")
        End If
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.EditItem Then
            Dim lb As LinkButton = Nothing, ctl As Control
            ' The delete button is looked for in the last cell and matched by type name. The loop
            ' ends after the first control.
            For Each ctl In e.Item.Cells(e.Item.Cells.Count - 1).Controls()
                If ctl.GetType().ToString() = "System.Web.UI.WebControls.DataGridLinkButton" Then lb = ctl
                Exit For
            Next

            '只有信息的发布者，或者是系统管理员才能删除该信息
            If (e.Item.DataItem("authorID") = Session("userInfo")("ID")) Or (Session("userInfo")("sysAdm")) Then
                ' Authors and users whose sysAdm flag is set get a confirm prompt. Others get a
                ' disabled grey icon.
                lb.Attributes.Add("onclick", "return confirm('确定要删除该信息吗？');")
            Else
                lb.Text = "<img src='images/del_gray.gif' />"
                lb.Enabled = False '删除按钮不可用
                lb.ToolTip = "你无权删除该信息！"
            End If
        End If
    End Sub

    ''' <summary>
    ''' The field must be one of the dropdown's values. Any ] is doubled so the name stays inside
    ''' the brackets. An empty keyword finds rows where the field is empty or null. For authorName,
    ''' the search matches the users table name through a subquery rather than the stored column.
    ''' The page resets to 0 before rebinding.
    ''' </summary>
    Private Sub ibFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibFind.Click
        Dim filter As String, field As String = dplFileds.SelectedValue, keyw As String = bc.MySub.filterForLikeSQL(tbKeyWord.Text)
        If dplFileds.Items.FindByValue(field) Is Nothing Then Exit Sub
        field = field.Replace("]", "]]")

        If keyw = "" Then
            filter = "([" & field & "] = '' or [" & field & "] is null)"
        ElseIf field = "authorName" Then
            filter = "(select [name] from users where ID = maintab.authorID) like '%" & keyw & "%'"
        Else
            filter = "[" & field & "] like '%" & keyw & "%'"
        End If

        dgDocs.CurrentPageIndex = 0
        ViewState("filter") = filter
        BindDG(mytab.SelectedIndex)
    End Sub
    ''' <summary>
    ''' Drops the saved filter and returns to the first page of the unfiltered list.
    ''' </summary>
    Private Sub ibRestore_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibRestore.Click
        dgDocs.CurrentPageIndex = 0
        ViewState("filter") = ""
        BindDG(mytab.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Prefers the users-table name, else the stored authorName, with "" passed as the second
    ''' argument to objToStr.
    ''' </summary>
    Function getAuthName(ByVal drv As DataRowView) As String
        Return bc.MySub.objToStr(IIf(IsDBNull(drv("realName")), drv("authorName"), drv("realName")), "")
    End Function
    ''' <summary>
    ''' A new category can have fewer pages, so paging restarts at 0 before rebinding.
    ''' </summary>
    Protected Sub ddlInfoType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlInfoType.SelectedIndexChanged
        dgDocs.CurrentPageIndex = 0
        dplPager.SelectedValue = 0
        BindDG(mytab.SelectedIndex)
    End Sub
End Class
