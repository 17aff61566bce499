Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class ListOthersTasks
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

#Region "Web 窗体设计器生成的代码"
    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Runs only on the first request. It wires client-side handlers, starts with an empty keyword
    ''' filter and fills the user list from the session table "browseUsers". It then binds the grid
    ''' for the tab selected at that point. Later postbacks depend on view state to keep the list
    ''' items.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        If Not (IsPostBack) Then
            Me.tbKeyWord.ToolTip = "输入关键字"
            Me.tbKeyWord.Attributes.Add("onkeydown", "return chkEnterKey();")
            Me.cbFilter.Attributes.Add("onclick", "preFilter();")

            Me.ibFind.ToolTip = "在当前分类中查找"
            Me.ibRestore.ToolTip = "取消"

            ' An empty string means no keyword filter is active; makeSql and the restore button's
            ' visibility both test for "".
            Me.ViewState("filter") = ""

            If Me.Session("browseUsers").Rows.Count > 0 Then
                Dim dr As DataRow
                For Each dr In Me.Session("browseUsers").Rows
                    dplUsers.Items.Add(New WebControls.ListItem(dr("name"), dr("ID")))
                Next
                ' The item with an empty value goes at index 0, so it is selected by default and
                ' the first bind shows the tasks of every listed user together.
                Dim li As New WebControls.ListItem
                li.Value = ""
                li.Text = "全部"
                dplUsers.Items.Insert(0, li)
            Else
                Me.ToShowMsg("没有其他用户可供查看!", "info")
            End If
            Me.BindDG(Me.mytab.SelectedIndex)
        End If
    End Sub

    ''' <summary>
    ''' With a single user selected, one query is run. With the empty "all" value, makeSql runs once
    ''' per row of browseUsers and each result is merged into the first table. Every row keeps the
    ''' masterID and username of the user it was queried for.
    ''' </summary>
    Sub BindDG(ByVal idx As Integer)
        Dim sql As String = ""
        Dim uid As String
        Dim dt As DataTable = Nothing
        Dim dt2 As DataTable

        uid = Me.dplUsers.SelectedValue
        If uid <> "" Then
            sql = Me.makeSql(idx, uid)
            ' An empty string from makeSql (non-numeric ID, unknown tab or bad date) stops
            ' binding, so the grid keeps whatever it was bound to before.
            If sql = "" Then Exit Sub
            dt = DB.SelectToDT(sql)
        Else
            Dim i As Integer
            For i = 0 To CInt(Me.Session("browseUsers").Rows.Count - 1)
                sql = Me.makeSql(idx, Me.Session("browseUsers").Rows(i)("ID"))
                If sql = "" Then Exit Sub
                ' The first user's table is the accumulator. Rows are appended user by user, so
                ' the merged list is sorted by buildTime only within each user's block.
                If i = 0 Then
                    dt = DB.SelectToDT(sql)
                Else
                    dt2 = DB.SelectToDT(sql)
                    If dt Is Nothing Or dt2 Is Nothing Then Me.ToShowMsg("读取数据库出错!", "err")
                    Dim dr As DataRow
                    For Each dr In dt2.Rows
                        dt.ImportRow(dr)
                    Next
                End If
            Next
        End If

        If dt Is Nothing Then
            Me.ToShowMsg("读取数据库出错!", "err")
        End If

        ' For example, 45 rows with PageSize 20 give Ceiling(2.25) = 3 pages; a current index of 5
        ' is pulled back to 2. With 0 rows, Max(0, -1) keeps the index at 0.
        Dim recpages As Integer = CInt(Math.Ceiling(dt.Rows.Count / Me.dgMytasks.PageSize))
        If Me.dgMytasks.CurrentPageIndex > recpages - 1 Then Me.dgMytasks.CurrentPageIndex = Math.Max(0, recpages - 1)

        Me.dgMytasks.DataSource = dt
        Me.dgMytasks.DataBind()

        ' browseMode has the form "mode|peers". The first part picks the title wording; a second
        ' part of "1" adds the peers phrase, so "2|1" yields the all-subordinates-and-peers title.
        Dim strs() As String = CStr(bc.ClientSide.Vars.Item("browseMode")).Split("|")
        Dim withPeers As String = IIf(strs.Length > 1 AndAlso strs(1) = "1", "及平级人员", "")
        Select Case strs(0)
            Case "0"
                Me.ViewState("title") = "我的下属" & withPeers & "的任务"
            Case "1"
                Me.ViewState("title") = IIf(Me.dplUsers.SelectedValue = "", "我的直接下属" & withPeers & "的任务", Me.dplUsers.SelectedItem.Text & "的任务")
            Case "2"
                Me.ViewState("title") = IIf(Me.dplUsers.SelectedValue = "", "我的所有下属" & withPeers & "的任务", Me.dplUsers.SelectedItem.Text & "的任务")
            Case "3"
                Me.ViewState("title") = IIf(Me.dplUsers.SelectedValue = "", "其他所有人的任务", Me.dplUsers.SelectedItem.Text & "的任务")
        End Select

        ' The restore button is shown only while a keyword filter is stored.
        Me.ibRestore.Visible = Me.ViewState.Item("filter") <> ""
    End Sub

    ''' <summary>
    ''' Builds a Jet SQL query for one user and one tab, returning "" when the query cannot be
    ''' built. The Users column is matched as a pipe-delimited list, so '%|12|%' does not match user
    ''' 123. Completion is tracked per user in the detail table, not per task.
    ''' </summary>
    Function makeSql(ByVal idx As String, ByVal uid As String) As String
        Dim sql As String
        Dim fields As String
        Dim startD As DateTime
        Dim endD As DateTime
        Dim uidNum As Long

        If Not Long.TryParse(uid, uidNum) Then Return ""

        ' Single quotes in the user's name are doubled so the literal stays closed; the uid is
        ' already known to be numeric.
        fields = "ID,(select [name] from users where ID=maintab.MakerID) as Maker,MakerID,subject,class,taskCont,startTime,endTime,importLev," & _
            "'" & uid & "' as masterID,'" & Replace(DB.getNameById(uid), "'", "''") & "' as username,enOtherJoin"
        Select Case idx
            Case 0
                ' Tab 0 holds tasks that have started, have not ended (a null endTime counts as
                ' open) and that this user has not completed.
                sql = "select " & fields & " from wf as maintab where Users like '%|" & uid & "|%' and startTime <= Now and (endTime is null or endTime >= Now) and not exists (select * from detail where taskID = maintab.ID and UserID = " & uid & " and complete = true)"
                '地球人没有完成的任务

            Case 1
                sql = "select " & fields & " from wf as maintab where Users like '%|" & uid & "|%' and (not endTime is null and endTime < Now) and not exists (select * from detail where taskID = maintab.ID and UserID = " & uid & " and complete = true)"
                '超期任务

            Case 2
                sql = "select " & fields & " from wf as maintab where Users like '%|" & uid & "|%' and startTime > Now and not exists (select * from detail where taskID = maintab.ID and UserID = " & uid & " and complete = true)"
                '没有开始的任务

            Case 3
                sql = "select " & fields & " from wf as maintab where Users like '%|" & uid & "|%' and exists (select * from detail where taskID = maintab.ID and UserID = " & uid & " and complete = true)"
                '已经完成的任务

            Case 4
                ' finish counts this user's completed detail rows; ItemDataBound treats any value
                ' above 0 as done.
                sql = "select " & fields & ",(select count(*) from detail where taskID = maintab.ID and UserID = " & uid & " and complete = true) as finish from wf as maintab where Users like '%|" & uid & "|%'"
                '所有任务

            Case Else
                Return ""
        End Select

        ' Every tab's query already has a WHERE clause, so the stored keyword filter can be joined
        ' with "and".
        If Me.ViewState.Item("filter") <> "" Then sql = sql & " and " & Me.ViewState.Item("filter")

        ' The date range applies only when the checkbox is ticked and at least one box is filled.
        ' A missing bound falls back to the widest value.
        If Me.cbFilter.Checked = True And (Me.tbStart.Text <> "" Or Me.tbEnd.Text <> "") Then
            If Me.tbStart.Text <> "" Then
                Try
                    startD = DateTime.Parse(Me.tbStart.Text)
                Catch
                    DisplayAlert("无效的时间字符!")
                    Return ""
                End Try
            Else
                startD = New DateTime(100, 1, 1) ' Jet's earliest date
            End If

            If Me.tbEnd.Text <> "" Then
                Try
                    endD = DateTime.Parse(Me.tbEnd.Text)
                    ' The end date is moved to 23:59:59 of its day, so tasks built at any time on
                    ' the chosen last day are still included.
                    endD = (New DateTime(endD.Year, endD.Month, endD.Day)).AddDays(1).AddSeconds(-1)
                Catch
                    DisplayAlert("无效的时间字符!")
                    Return ""
                End Try
            Else
                endD = DateTime.MaxValue
            End If

            ' BETWEEN is inclusive at both ends; the dates use Jet's #...# literal form.
            sql = sql & " and buildTime between #" & startD.ToString & "# and #" & endD.ToString & "#"

        End If

        ' Private tasks are always excluded. ORDER BY has to come last, after every filter above.
        sql = sql & " and class <> '私事' order by buildTime desc"

        Return sql
    End Function

    ''' <summary>
    ''' Header, footer and pager rows have ItemIndex -1 and get no hover handlers. Data rows get a
    ''' status icon in their last cell and a subject link in cell 2.
    ''' </summary>
    Private Sub dgMytasks_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgMytasks.ItemDataBound
        If e.Item.ItemIndex <> -1 Then
            e.Item.Attributes.Add("onMouseOver", "mon(this);")
            e.Item.Attributes.Add("onMouseOut", "mout(this);")
        End If

        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim img As New HtmlControls.HtmlImage
                Select Case Me.mytab.SelectedIndex
                    Case 0      '0表示地球人还没有完成的任务
                        img.Src = "images/ing.gif"
                        img.Alt = "未到期，未完成"
                    Case 1      '表示超期任务
                        img.Src = "images/note.gif"
                        img.Alt = "已超期，未完成"
                    Case 2      '表示没有开始的任务
                        img.Src = "images/notstart.gif"
                        img.Alt = "尚未开始"
                    Case 3      '表示已经完成的任务
                        img.Src = "images/over.gif"
                        img.Alt = "已经完成"
                    Case 4      '表示所有任务
                        ' On the all-tasks tab, status is worked out per row. finish > 0 means
                        ' done. A start in the future means not started. A past endTime means
                        ' overdue. A null endTime or a future endTime means in progress. A null
                        ' startTime leaves the image without a source, and it is still added.
                        If e.Item.DataItem("finish") > 0 Then
                            img.Src = "images/over.gif"
                            img.Alt = "已经完成"
                        Else
                            Dim startTime As Object = e.Item.DataItem("startTime")
                            Dim endTime As Object = e.Item.DataItem("endTime")
                            If IsDBNull(startTime) Then Exit Select
                            If CDate(startTime) > Now Then
                                img.Src = "images/notstart.gif"
                                img.Alt = "尚未开始"
                            ElseIf Not IsDBNull(endTime) Then
                                If CDate(endTime) <= Now Then
                                    img.Src = "images/note.gif"
                                    img.Alt = "已超期，未完成"
                                Else
                                    img.Src = "images/ing.gif"
                                    img.Alt = "未到期，未完成"
                                End If
                            Else
                                img.Src = "images/ing.gif"
                                img.Alt = "未到期，未完成"
                            End If
                        End If
                End Select

                e.Item.Cells(e.Item.Cells.Count - 1).Controls.Add(img)

                ' masterID is passed along so the detail page knows whose copy of the task is
                ' being viewed, which matters when several users' rows are merged.
                Dim detailUrl As String = "othersTaskDetail.aspx?id=" & e.Item.DataItem("ID") & "&masterID=" & e.Item.DataItem("masterID")
                Dim subjectLink As New HtmlControls.HtmlAnchor
                subjectLink.HRef = "javascript:parent.detail('" & detailUrl & "');"
                ' The subject text is passed through trimStr with 19.
                subjectLink.InnerText = bc.MySub.trimStr(e.Item.DataItem("subject"), 19)
                e.Item.Cells(2).Controls.Add(subjectLink)
        End Select
    End Sub

    ''' <summary>
    ''' Returns the HTML-encoded name. It becomes an SMS link only when SMS is enabled globally, the
    ''' current user is allowed to send, and the phone number has at least 11 characters.
    ''' </summary>
    Public Function makeName(ByVal dr As DataRowView) As String
        Dim masterID As String = dr("masterID")
        Dim myName As String = Server.HtmlEncode(dr("username"))
        Dim tel As String

        If bc.ClientSide.Vars.Item("enSms") And Me.Session.Item("userInfo")("allowSendSms") Then
            tel = DB.getTelById(masterID)
            If tel.Length >= 11 Then
                Return "<a href='javascript:void(0);' title='给他/她发送手机短信' onclick='return top.sendsms(""" & tel & """);'>" & myName & "</a>"
            Else
                Return myName
            End If
        Else
            Return myName
        End If
    End Function

    ''' <summary>
    ''' Wraps the existing pager links in a left-floating div. It then moves the pnlDpl panel out of
    ''' its parent and into the pager row, so the panel sits beside the page links.
    ''' </summary>
    Private Sub dgMytasks_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgMytasks.ItemCreated
        If e.Item.ItemType = ListItemType.Pager Then

            e.Item.Controls(0).Controls.AddAt(0, New LiteralControl("<div style='float:left'>"))
            e.Item.Controls(0).Controls.Add(New LiteralControl("</div>"))
            pnlDpl.Parent.Controls.Remove(pnlDpl)
            e.Item.Controls(0).Controls.Add(pnlDpl)
        End If
    End Sub

    ''' <summary>
    ''' Changing page keeps the stored keyword filter and the date settings.
    ''' </summary>
    Private Sub dgMytasks_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgMytasks.PageIndexChanged
        Me.dgMytasks.CurrentPageIndex = e.NewPageIndex
        Me.BindDG(Me.mytab.SelectedIndex)
    End Sub

    Private Sub mytab_SelectedIndexChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles mytab.SelectedIndexChange
        Me.reBind()
    End Sub

    ''' <summary>
    ''' Builds a WHERE fragment from the chosen field and keyword, stores it in view state and
    ''' rebinds from page 0. An empty keyword searches for empty or null values. MakerID is searched
    ''' by the maker's name through a subquery rather than by ID.
    ''' </summary>
    Private Sub ibFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibFind.Click
        Dim filterStr As String
        Dim fld As String = Me.dplFileds.SelectedValue
        Dim keyword As String = bc.MySub.filterForLikeSQL(Me.tbKeyWord.Text)

        If keyword = "" Then
            If fld = "MakerID" Then
                filterStr = "((select [name] from users where ID = maintab.MakerID) = '' or (select [name] from users where ID = maintab.MakerID) is null)"
            Else
                filterStr = "([" & fld & "] = '' or [" & fld & "] is null)"
            End If
        Else
            If fld = "MakerID" Then
                filterStr = "(select [name] from users where ID = maintab.MakerID) like '%" & keyword & "%'"
            Else
                filterStr = "[" & fld & "] like '%" & keyword & "%'"
            End If
        End If

        Me.dgMytasks.CurrentPageIndex = 0
        Me.ViewState.Item("filter") = filterStr
        Me.BindDG(Me.mytab.SelectedIndex)
    End Sub

    Private Sub ibRestore_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibRestore.Click
        Me.reBind()
    End Sub

    Private Sub dplUsers_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dplUsers.SelectedIndexChanged
        Me.reBind()
    End Sub

    ''' <summary>
    ''' Shared by tab change, user change and restore: goes back to the first page and drops the
    ''' keyword filter before rebinding.
    ''' </summary>
    Sub reBind()
        Me.dgMytasks.CurrentPageIndex = 0
        Me.ViewState.Item("filter") = ""
        Me.BindDG(Me.mytab.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Keeps the keyword filter and resets to page 0; makeSql reads the date boxes on each bind.
    ''' </summary>
    Private Sub btnFilter_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFilter.ServerClick
        Me.dgMytasks.CurrentPageIndex = 0
        Me.BindDG(Me.mytab.SelectedIndex)
    End Sub


End Class
