Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI    '使用Page  
Imports System.Web.UI.WebControls   '使用dataGrid

''' <summary>
''' Shows the signed-in user's calendar entries in a paged grid, with the tab control mytab choosing
''' pending entries (index 0) or completed ones (index 1). The handlers that change what is shown
''' first adjust the grid page index and/or the "filter" ViewState value, then call BindDG with
''' mytab's selected index. BindDG rebuilds the query, binds the grid and switches between the grid
''' and the message label. The keyword filter persists in ViewState across postbacks, while the date
''' range is reread from tbStart and tbEnd on each bind while cbFilter is checked. Row commands
''' toggle completion or delete an entry by the ID held in the row's first cell, then rebind.
''' </summary>
Public Class myCalendar
    Inherits bc.ClientSide

#Region " Web Form 设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Running counter behind serial(); it starts at zero on each new page instance, so numbering
    ''' restarts on every request.
    ''' </summary>
    Private serinum As Int32

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        If Not Me.IsPostBack Then

            Me.tbKeyWord.ToolTip = "输入关键字"
            Me.tbKeyWord.Attributes.Add("onkeydown", "return chkEnterKey();")
            Me.cbFilter.Attributes.Add("onclick", "preFilter();")
            Me.ibFind.ToolTip = "在当前分类中查找"
            Me.ibRestore.ToolTip = "取消"
            ' An empty string means no keyword filter; BindDG and ibRestore's visibility both test
            ' for it.
            Me.ViewState("filter") = ""

            BindDG(0)

            With bc.ClientSide.Vars
                ' Only the first character of browseMode is used; any value other than 0 to 3
                ' leaves btnVOT as declared in markup.
                Select Case CStr(.Item("browseMode")).Substring(0, 1)
                    Case "0" : btnVOT.Visible = False
                    Case "1", "2", "3"
                        btnVOT.Visible = (Me.Session.Item("browseUsers").Rows.Count > 0)
                        btnVOT.Text = "查看他人日程"
                End Select
            End With
        End If
    End Sub

    ''' <summary>
    ''' idx 0 lists pending entries and idx 1 completed ones; any other idx shows an alert and binds
    ''' nothing. The SQL is built as base query, then keyword filter, then date range, then
    ''' ordering.
    ''' </summary>
    Public Sub BindDG(ByVal idx As Integer)
        Dim uid, sql, notice As String
        Dim dt As DataTable
        Dim hasRows As Boolean

        uid = CStr(Me.Session("userInfo")("ID")) '从Session中取得用户代码
        Select Case idx
            Case 0
                notice = "暂无待办事项！"
                sql = "select ID,subject,startTime,complete from calendar where UserID = " & uid & " and complete = false"
            Case 1
                notice = "没有已完成的事项！"
                sql = "select * from calendar where UserID = " & uid & " and complete = true"
            Case Else : DisplayAlert("程序出现意外错误!") : Exit Sub
        End Select

        ' The ViewState value is a complete SQL condition built by ibFind_Click.
        If Me.ViewState("filter") <> "" Then
            sql &= " and " & Me.ViewState("filter")
        End If

        ' The date range applies only when the box is checked and at least one date is entered; an
        ' empty side leaves that end open.
        If Me.cbFilter.Checked And Not (Me.tbStart.Text = "" And Me.tbEnd.Text = "") Then
            Dim startT, endT As Date

            If Me.tbStart.Text <> "" Then
                Try : startT = Date.Parse(Me.tbStart.Text)
                Catch : DisplayAlert("无效的时间字符!") : Exit Sub
                End Try
            Else : startT = New Date(100, 1, 1) ' Jet's earliest date
            End If

            If Me.tbEnd.Text <> "" Then
                Try
                    endT = Date.Parse(Me.tbEnd.Text)
                    ' Extends the end date to the last second of that day, so a given day D
                    ' becomes D 23:59:59 and entries later on D still match.
                    With New Date(endT.Year, endT.Month, endT.Day).AddDays(1)
                        endT = .AddSeconds(-1)
                    End With
                Catch : DisplayAlert("无效的时间字符!") : Exit Sub
                End Try
            Else : endT = Date.MaxValue
            End If

            ' Jet date literals use # delimiters, and the dates are written with Date.ToString in
            ' the current culture's format.
            sql &= " and startTime between #" & startT.ToString & "# and #" & endT.ToString & "#"
        End If

        ' Completed entries are listed newest first, pending ones oldest first.
        sql &= " order by startTime" & IIf(idx = 1, " desc", "")

        dt = DB.SelectToDT(sql)
        ' When the read fails, the grid and label keep whatever they showed before.
        If dt Is Nothing Then ToShowMsg("读取数据库出错!", "err") : Exit Sub

        hasRows = (dt.Rows.Count > 0)
        If hasRows Then
            Dim pageCount As Integer

            ' For example, 23 rows with PageSize 10 give 3 pages; a current index of 5, left over
            ' after a delete or a narrower filter, is clamped to 2 so the grid is never bound past
            ' its last page.
            pageCount = Math.Ceiling(dt.Rows.Count / Me.dgMyCalendar.PageSize)
            If Me.dgMyCalendar.CurrentPageIndex > pageCount - 1 Then Me.dgMyCalendar.CurrentPageIndex = Math.Max(0, pageCount - 1)

            Me.dgMyCalendar.DataSource = dt
            Me.dgMyCalendar.DataBind()
        End If

        ' Any active keyword filter shows the generic no-match text; a date range alone still
        ' shows the tab's own notice.
        Me.lblMsg.Text = "<img src='images/info.gif' align='absMiddle' />" & IIf(Me.ViewState("filter") = "", notice, "没有符合条件的日程记录！")
        Me.lblMsg.Visible = Not hasRows
        Me.dgMyCalendar.Visible = hasRows

        Me.ibRestore.Visible = (Me.ViewState("filter") <> "")
    End Sub

    ''' <summary>
    ''' Each call increments and returns the counter, so successive calls during binding yield 1, 2,
    ''' 3 and so on.
    ''' </summary>
    Public Function serial() As String
        '序号
        Me.serinum += 1
        Return Me.serinum
    End Function

    Private Sub dgMyCalendar_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgMyCalendar.ItemDataBound
        ' Header, footer and pager items have ItemIndex -1 and get no hover script or status icon.
        If e.Item.ItemIndex <> -1 Then
            e.Item.Attributes.Add("onMouseOver", "mon(this);")
            e.Item.Attributes.Add("onMouseOut", "mout(this);")

            Dim chgL As LinkButton = Nothing

            ' Only the first control of the third-from-last cell is examined; if it is not a
            ' DataGridLinkButton, no icon is set.
            For Each contl As Control In e.Item.Cells(e.Item.Cells.Count - 3).Controls
                If contl.GetType().ToString = "System.Web.UI.WebControls.DataGridLinkButton" Then
                    chgL = contl
                End If

                Exit For '限第一个控件
            Next

            If Not chgL Is Nothing Then
                ' A completed entry gets the finished icon; otherwise a future start gets "not
                ' started" and a past one "overdue". An unreadable startTime leaves the link text
                ' unchanged.
                If e.Item.DataItem("complete") Then
                    chgL.Text = "<img src='images/over.gif' alt='已完成。点击可标记为未完成。' />"
                Else
                    Try
                        Dim st As Date = e.Item.DataItem("startTime")
                        chgL.Text = IIf(st > Now, "<img src='images/notstart.gif' alt='未到时，未完成。点击可标记为已完成。' />", "<img src='images/note.gif' alt='已超期，未完成。点击可标记为已完成。' />")
                    Catch ex As Exception '不作处理
                    End Try
                End If
            End If

        End If

        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                '添加一条客户端的确认信息
                For Each contl As Control In e.Item.Cells(e.Item.Cells.Count - 1).Controls
                    If contl.GetType().ToString = "System.Web.UI.WebControls.DataGridLinkButton" Then
                        Dim btnDel As LinkButton = contl
                        btnDel.Attributes.Add("onclick", "return confirm('确定要删除吗？');")
                    End If

                    Exit For
                Next

        End Select
    End Sub

    Private Sub dgMyCalendar_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgMyCalendar.ItemCreated

    End Sub

    Private Sub dgMyCalendar_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgMyCalendar.PageIndexChanged
        Me.dgMyCalendar.CurrentPageIndex = e.NewPageIndex
        BindDG(Me.mytab.SelectedIndex)
    End Sub

    Private Sub mytab_SelectedIndexChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles mytab.SelectedIndexChange
        Me.dgMyCalendar.CurrentPageIndex = 0
        ' Switching tabs drops the keyword filter and returns to the first page.
        Me.ViewState("filter") = ""
        BindDG(Me.mytab.SelectedIndex)
    End Sub

    Private Sub btnVOT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnVOT.Click
        Response.Redirect("ListOthersRcs.aspx")
    End Sub

    Private Sub btnReloadDG_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReloadDG.ServerClick
        BindDG(Me.mytab.SelectedIndex)
    End Sub

    Private Sub dgMyCalendar_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgMyCalendar.ItemCommand
        Select Case e.CommandName
            Case "chgMark"
                ' Flipping complete moves the row to the other tab on rebind.
                DB.ExecuteNonQuery("update calendar set complete = not complete where ID = " & e.Item.Cells(0).Text)
                BindDG(Me.mytab.SelectedIndex)
            Case "Delete"
                DB.ExecuteNonQuery("delete from calendar where ID = " & e.Item.Cells(0).Text)
                BindDG(Me.mytab.SelectedIndex)
        End Select
    End Sub

    ''' <summary>
    ''' Completed entries get a lock image that only alerts; others open makecalendar.aspx for this
    ''' ID through the parent frame's detail function.
    ''' </summary>
    Public Function makeEditLink(ByVal drv As DataRowView) As String
        Return IIf(drv.Item("complete"), _
               "<img src='images/lock.gif' alt='已完成的事项不允许编辑！' onclick='alert(this.alt);' />", _
               "<img src='images/edit.gif' alt='编辑事项' onclick='parent.detail(""makecalendar.aspx?id=" & drv.Item("ID") & """);' />")
    End Function

    Private Sub ibFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibFind.Click
        Dim fld, kwd, filter As String

        fld = Me.dplFileds.SelectedValue
        kwd = bc.MySub.filterForLikeSQL(Me.tbKeyWord.Text)

        ' An empty keyword matches entries whose chosen field is blank or null; otherwise it
        ' matches any field containing the keyword.
        If kwd = "" Then filter = "([" & fld & "] = '' or [" & fld & "] is null)" Else filter = "[" & fld & "] like '%" & kwd & "%'"

        Me.dgMyCalendar.CurrentPageIndex = 0
        Me.ViewState("filter") = filter
        BindDG(Me.mytab.SelectedIndex)
    End Sub

    Private Sub ibRestore_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibRestore.Click
        Me.dgMyCalendar.CurrentPageIndex = 0
        Me.ViewState("filter") = ""
        BindDG(Me.mytab.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Keeps the keyword filter and rereads only the date range.
    ''' </summary>
    Private Sub btnFilter_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilter.ServerClick
        Me.dgMyCalendar.CurrentPageIndex = 0
        BindDG(Me.mytab.SelectedIndex)
    End Sub

End Class
