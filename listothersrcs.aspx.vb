Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Lists the calendar entries of the users in Session("browseUsers") in a paged DataGrid, with tab
''' 0 showing incomplete entries and tab 1 completed ones. On the first request, Page_Load fills the
''' user dropdown and binds the grid. After that, each event handler adjusts the page index or the
''' keyword filter and then calls BindDG. BindDG rebuilds the SQL from the selected user, the
''' optional date range, the tab and ViewState("filter"), binds the rows and sets ViewState("title")
''' from Vars("browseMode"). Handlers must set CurrentPageIndex before calling BindDG, because
''' BindDG only clamps an index that is too large.
''' </summary>
Public Class ListOthersRcs
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents mytab As Global.Microsoft.Web.UI.WebControls.TabStrip
    Protected WithEvents dplFileds As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents tbKeyWord As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ibFind As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents ibRestore As Global.System.Web.UI.WebControls.ImageButton
    Protected WithEvents dgMyCalendar As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents cbFilter As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents tbStart As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents tbEnd As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents btnFilter As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents dplUsers As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents pnlDpl As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private serinum As Integer


#Region "Page Load"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Setup runs only on the first request; on postbacks the dropdown items and the filter
        ' come back from ViewState.
        If IsPostBack Then
        Else
            Dim litem As ListItem

            tbKeyWord.ToolTip = "输入关键字"
            tbKeyWord.Attributes.Add("onkeydown", "return chkEnterKey();")
            cbFilter.Attributes.Add("onclick", "preFilter();")
            ibFind.ToolTip = "在当前分类中查找"
            ibRestore.ToolTip = "取消"


            ' When there are no users to browse, a message is shown, the blank "all" item is never
            ' added, and the grid is still bound.
            If Session("browseUsers").Rows.Count > 0 Then
                For Each dr As DataRow In Session("browseUsers").Rows
                    dplUsers.Items.Add(New ListItem(dr("name"), dr("ID")))
                Next
                litem = New ListItem
                litem.Value = ""
                ' A browseMode starting with "3" labels the blank item as everyone; any other mode
                ' labels it as all subordinates.
                litem.Text = IIf(Vars("browseMode").StartsWith("3"), "所有人", "全部下属")
                ' The blank item goes at index 0, so by default nothing specific is selected and
                ' BindDG queries every listed user.
                dplUsers.Items.Insert(0, litem)
            Else
                ToShowMsg(IIf(Vars("browseMode").StartsWith("3"), "没有其他用户可供查看!", "没有下属用户可供查看!"), "info")
            End If

            BindDG(mytab.SelectedIndex)
        End If
    End Sub
#End Region

#Region "数据库绑定"
    ''' <summary>
    ''' Builds and runs the query for tab idx, binds it, clamps the page index and refreshes the
    ''' title and the visibility of the restore button. Any idx other than 0 or 1 raises an alert
    ''' and binds nothing.
    ''' </summary>
    Public Sub BindDG(ByVal idx As Integer)
        Dim sql As String
        Dim fields As String = "ID,subject,startTime,complete,UserID,(select [name] from users where ID = maintab.UserID) as username"
        Dim condition As String
        Dim userID As String
        Dim dt As DataTable
        Dim pageCount As Integer


        userID = dplUsers.SelectedValue
        ' With no specific user selected, every ID from the session table is joined into an IN
        ' list, so IDs 4 and 7 give "UserID in (4,7)".
        If userID <> "" Then
            condition = "UserID = " & userID
        Else
            Dim ids As String = ""
            For Each dr As DataRow In Session("browseUsers").Rows
                ids = ids & dr("ID") & ","
            Next
            condition = "UserID in (" & ids.TrimEnd(",") & ")"
        End If
        ' The date range applies only when the checkbox is ticked and at least one box is filled;
        ' a missing bound is left open.
        If Me.cbFilter.Checked And (Me.tbStart.Text <> "" Or Me.tbEnd.Text <> "") Then
            Dim stime As Date
            Dim etime As Date
            If Me.tbStart.Text <> "" Then
                Try
                    stime = Date.Parse(Me.tbStart.Text)
                Catch ex As Exception
                    DisplayAlert("无效的时间字符!")
                    Return
                End Try
            Else
                stime = New Date(100, 1, 1) ' Jet's earliest date
            End If
            If Me.tbEnd.Text <> "" Then
                Try
                    etime = Date.Parse(Me.tbEnd.Text)
                    ' The end date is moved to the last second of its day, so a value of day D at
                    ' 10:00 becomes D 23:59:59 and the whole day is included.
                    etime = New Date(etime.Year, etime.Month, etime.Day).AddDays(1).AddSeconds(-1)
                Catch ex As Exception
                    DisplayAlert("无效的时间字符!")
                    Return
                End Try
            Else
                etime = Date.MaxValue
            End If
            ' Jet date literals are wrapped in # signs, and ToString formats the dates with the
            ' current culture.
            condition = condition & " and startTime between #" & stime.ToString & "# and #" & etime.ToString & "#"
        End If

        Select Case idx
            ' Incomplete entries are sorted oldest first; completed ones (Case 1) are sorted
            ' newest first. Both exclude one fixed class value and append any keyword filter.
            Case 0
                sql = "select " & fields & " from calendar maintab where " & condition & " and class <> '私事' and complete = false" & IIf(ViewState("filter") <> "", " and " & ViewState("filter"), "") & " order by startTime"
            Case 1
                sql = "select " & fields & " from calendar maintab where " & condition & " and class <> '私事' and complete = true" & IIf(ViewState("filter") <> "", " and " & ViewState("filter"), "") & " order by startTime desc"
            Case Else
                DisplayAlert("程序出现意外错误!")
                Return
        End Select
        dt = DB.SelectToDT(sql)
        If dt Is Nothing Then ToShowMsg("读取数据库出错!", "err")


        ' With 23 rows and a PageSize of 10, Ceiling(2.3) gives 3 pages, so an index of 5 is
        ' reduced to 2. Zero rows give 0 pages and the index becomes 0.
        pageCount = Math.Ceiling(dt.Rows.Count / dgMyCalendar.PageSize)
        If dgMyCalendar.CurrentPageIndex > pageCount - 1 Then
            dgMyCalendar.CurrentPageIndex = Math.Max(0, pageCount - 1)
        End If
        dgMyCalendar.DataSource = dt
        dgMyCalendar.DataBind()
        ' browseMode is read as "mode|peers", where a second part of "1" adds the peers wording to
        ' the title.
        Dim varr() As String = Vars("browseMode").Split("|")
        Dim withPeers As String = IIf(varr.Length > 1 AndAlso varr(1) = "1", "及同级", "")
        Select Case varr(0)
            ' Mode 0 ignores the dropdown selection; modes 1 to 3 use the selected user's name
            ' when one is chosen.
            Case "0"
                ViewState("title") = "我的下属" & withPeers & "的日程"
            Case "1"
                ViewState("title") = IIf(dplUsers.SelectedValue = "", "我的直接下属" & withPeers & "的日程", dplUsers.SelectedItem.Text & "的日程")
            Case "2"
                ViewState("title") = IIf(dplUsers.SelectedValue = "", "我的所有下属" & withPeers & "的日程", dplUsers.SelectedItem.Text & "的日程")
            Case "3"
                ViewState("title") = IIf(dplUsers.SelectedValue = "", "其他所有人的日程", dplUsers.SelectedItem.Text & "的日程")
        End Select
        ibRestore.Visible = (ViewState("filter") <> "")
    End Sub

    Private Sub dgMyCalendar_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgMyCalendar.ItemDataBound
        ' Header, footer and pager items have an ItemIndex of -1, so only data rows get the hover
        ' handlers.
        If e.Item.ItemIndex <> -1 Then
            e.Item.Attributes.Add("onMouseOver", "mon(this);")
            e.Item.Attributes.Add("onMouseOut", "mout(this);")
        End If
    End Sub

    Private Sub dgMyCalendar_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgMyCalendar.ItemCreated
        ' Wraps the generated pager links in a left-floated div and moves pnlDpl into the same
        ' pager cell, so the user dropdown sits beside the page links.
        If e.Item.ItemType = ListItemType.Pager Then
            e.Item.Controls(0).Controls.AddAt(0, New LiteralControl("<div style='float:left'>"))
            e.Item.Controls(0).Controls.Add(New LiteralControl("</div>"))
            pnlDpl.Parent.Controls.Remove(pnlDpl)
            e.Item.Controls(0).Controls.Add(pnlDpl)
        End If
    End Sub

    ''' <summary>
    ''' Returns the user name as a link that calls top.sendsms with the phone number. This happens
    ''' only when SMS is enabled, the current user may send SMS and the number has at least 11
    ''' characters; otherwise it returns the plain name.
    ''' </summary>
    Public Function makeName(ByVal dr As DataRowView) As String
        Dim user_id As String = dr("UserID")
        Dim user_name As String = dr("username")
        Dim tel As String

        If Vars("enSms") And Session("userInfo")("allowSendSms") Then
            tel = DB.getTelById(user_id)
            If tel.Length >= 11 Then
                Return "<a href='javascript:void(0);' title='给他/她发送手机短信' onclick='return top.sendsms(""" & tel & """);'>" & user_name & "</a>"
            Else
                Return user_name
            End If
        Else
            Return user_name
        End If
    End Function

    Private Sub dgMyCalendar_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgMyCalendar.PageIndexChanged
        ' The new index must be set before rebinding, because BindDG reads CurrentPageIndex.
        dgMyCalendar.CurrentPageIndex = e.NewPageIndex
        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub mytab_SelectedIndexChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles mytab.SelectedIndexChange
        ' Switching tabs starts again at page 0 and drops the keyword filter.
        dgMyCalendar.CurrentPageIndex = 0
        ViewState("filter") = ""
        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub ibFind_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibFind.Click
        ' The filter targets the column chosen in dplFileds and is stored in ViewState, so paging
        ' and the date filter keep applying it.
        Dim fld As String = dplFileds.SelectedValue
        Dim kWord As String = bc.MySub.filterForLikeSQL(tbKeyWord.Text)
        Dim filter As String
        ' An empty keyword matches rows whose column is empty or null; otherwise the keyword is
        ' matched as a substring with LIKE '%...%' after filterForLikeSQL processes it.
        If kWord = "" Then
            filter = "([" & fld & "] = '' or [" & fld & "] is null)"
        Else
            filter = "[" & fld & "] like '%" & kWord & "%'"
        End If

        dgMyCalendar.CurrentPageIndex = 0
        ViewState("filter") = filter
        Me.BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub ibRestore_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibRestore.Click
        ' Clears the keyword filter, which hides ibRestore again on the next bind.
        dgMyCalendar.CurrentPageIndex = 0
        ViewState("filter") = ""
        BindDG(mytab.SelectedIndex)
    End Sub
#End Region

#Region "Click & Drop"
    Private Sub dplUsers_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dplUsers.SelectedIndexChanged
        ' Choosing another user resets the page and clears the keyword filter before requerying.
        dgMyCalendar.CurrentPageIndex = 0
        ViewState("filter") = ""
        BindDG(mytab.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Picks the status icon for a row: a completed entry gets the done icon, an incomplete one
    ''' whose start is still in the future gets the not-started icon, and any other gets the overdue
    ''' icon.
    ''' </summary>
    Public Function getState(ByVal drv As DataRowView) As String
        If drv("complete") Then
            Return "<img src='images/over.gif' alt='已完成。' />"
        Else
            If CDate(drv("startTime")) > Now() Then
                Return "<img src='images/notstart.gif' alt='未到时，未完成。' />"
            Else
                Return "<img src='images/note.gif' alt='已超期，未完成。' />"
            End If
        End If
    End Function

    Private Sub btnFilter_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFilter.ServerClick
        ' Applies the date range while keeping the current keyword filter, starting again at page
        ' 0.
        dgMyCalendar.CurrentPageIndex = 0
        BindDG(mytab.SelectedIndex)
    End Sub
#End Region

End Class
