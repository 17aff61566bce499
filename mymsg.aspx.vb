Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports bc

''' <summary>
''' Lists the current user's messages in three tabs and lets the user search, page through and
''' delete them. State lives in two places: ViewState("filter") holds an extra SQL condition, and
''' dgMysms.CurrentPageIndex holds the grid page. Each handler first adjusts one or both of these,
''' then calls BindDG with mytab.SelectedIndex.
''' </summary>
Public Class mymsg
    Inherits ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents btnReloadDG As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents mytab As Microsoft.Web.UI.WebControls.TabStrip
    Protected WithEvents dplFileds As System.Web.UI.WebControls.DropDownList
    Protected WithEvents tbKeyWord As System.Web.UI.WebControls.TextBox
    Protected WithEvents ibFind As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ibRestore As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents dgMysms As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnMsms As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnMail As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    '注意: 由于 Web 窗体设计器要求才需要下面的占位符声明。
    '请不要删除或修改它。
    Private designerPlaceholderDeclaration As System.Object

#Region " Web 窗体设计器生成的代码 "

    'CODEGEN: 该方法调用是 Web 窗体设计器所必需的
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected Shadows ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property
    Protected Shadows ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Runs only on the first request. The filter is set to "" before BindDG runs, because BindDG
    ''' compares ViewState("filter") with "" to decide whether to append it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码
        If Not IsPostBack Then
            btnMsms.Visible = Smsable()
            btnMail.Visible = AllowMail()
            tbKeyWord.ToolTip = "输入关键字"
            tbKeyWord.Attributes.Add("onkeydown", "return chkEnterKey();")
            ibFind.ToolTip = "在当前分类中查找"
            ibRestore.ToolTip = "取消"
            ViewState("filter") = ""
            BindDG(0)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid for one tab: 0 inbox, 1 read messages, 2 outbox. Users and readYet hold
    ''' user IDs wrapped in pipes, such as "|3|17|". Matching '%|7|%' therefore finds user 7 but not
    ''' user 17. Any other index shows an alert and binds nothing.
    ''' </summary>
    Public Sub BindDG(ByVal idx As Integer)
        '改变绑定数据!
        Dim sql As String
        Dim strEmptyMsg As String
        Select Case idx
            Case 0 '收件箱
                strEmptyMsg = "暂无新消息！"
                ' Unread means the user is in Users but not in readYet. The "readYet is null"
                ' branch is needed because NOT LIKE against NULL is not true, so messages nobody
                ' has read would otherwise be left out.
                sql = "select * from sms as maintab where Users like '%|" & Session("userInfo")("ID") & "|%' and (not readYet like '%|" & Session("userInfo")("ID") & "|%' or readYet is null)"
            Case 1 '已读消息
                strEmptyMsg = "没有已读消息！"
                sql = "select * from sms as maintab where Users like '%|" & Session("userInfo")("ID") & "|%' and readYet like '%|" & Session("userInfo")("ID") & "|%'"
            Case 2
                strEmptyMsg = "发件箱中没有内容！"

                ' The outbox shows messages this user sent, apart from those the user has hidden
                ' from the outbox by deleting them there.
                sql = "select * from sms as maintab where FromID = " & Session("userInfo")("ID") & " and deletedFromOutBox = false"

            Case Else
                DisplayAlert("程序出现意外错误!")
                Exit Sub
        End Select
        ' The filter is joined with " and ", so it must be a complete boolean condition. Rows are
        ' sorted newest first whether or not a filter is set.
        sql = IIf(ViewState("filter") = "", sql, sql & " and " & ViewState("filter")) & " order by sendTime desc"

        Dim dt As DataTable = DB.SelectToDT(sql)
        If dt Is Nothing Then ToShowMsg("读取数据库出错!", "err")
        If dt.Rows.Count > 0 Then
            ' The "/" operator gives a Double, so Ceiling rounds partial pages up. For example, 23
            ' rows with a page size of 10 give 3 pages. If a delete left CurrentPageIndex at 3, it
            ' is pulled back to 2, so DataBind does not receive a page that no longer exists.
            Dim pageCount As Integer = Math.Ceiling(dt.Rows.Count / dgMysms.PageSize)
            If dgMysms.CurrentPageIndex > pageCount - 1 Then dgMysms.CurrentPageIndex = Math.Max(0, pageCount - 1)
            dgMysms.DataSource = dt
            dgMysms.DataBind()
            lblMsg.Visible = False
            dgMysms.Visible = True
        Else
            ' When a filter is active, the text says nothing matched rather than giving the tab's
            ' usual empty-box message.
            lblMsg.Text = "<img src='images/info.gif' align='absMiddle' />" & IIf(ViewState("filter") = "", strEmptyMsg, "没有符合条件的消息！")
            lblMsg.Visible = True
            dgMysms.Visible = False
        End If
        ibRestore.Visible = (ViewState("filter") <> "")
    End Sub

#Region " Event Handlers "
    ''' <summary>
    ''' Returns the sender's name for a row. It becomes a link that opens the SMS dialog only when
    ''' SMS is enabled for the site, the current user may send SMS, and the sender's phone number
    ''' has at least 11 characters. Otherwise the plain name is returned.
    ''' </summary>
    Public Function makeName(ByVal dr As DataRowView) As String
        Dim uId As String = dr("FromID")
        Dim uName As String = DB.getNameById(uId)
        If ClientSide.Vars("enSms") And Session("userInfo")("allowSendSms") Then
            Dim uTel As String = DB.getTelById(uId)
            If uTel.Length >= 11 Then
                Return "<a href='javascript:void(0);' title='给他/她发送手机短信' onclick='return top.sendsms(""" & uTel & """);'>" & uName & "</a>"
            Else
                Return uName
            End If
        End If
        Return uName
    End Function

    Private Sub dgMysms_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgMysms.ItemDataBound
        ' Header, footer and pager rows have ItemIndex -1, so only data rows get the hover
        ' handlers.
        If e.Item.ItemIndex <> -1 Then
            e.Item.Attributes.Add("onMouseOver", "mon(this);")
            e.Item.Attributes.Add("onMouseOut", "mout(this);")
        End If
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim ctl As Control
                ' Only the first control in the last cell is checked, because of the Exit For. If
                ' that control is the grid's delete link, the confirm prompt returning false stops
                ' the postback.
                For Each ctl In e.Item.Cells(e.Item.Cells.Count - 1).Controls
                    If ctl.GetType.ToString = "System.Web.UI.WebControls.DataGridLinkButton" Then
                        CType(ctl, LinkButton).Attributes.Add("onclick", "return confirm('确定要删除该消息吗？');")
                    End If
                    Exit For
                Next
        End Select
    End Sub

    Private Sub dgMysms_PageIndexChanged(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridPageChangedEventArgs) Handles dgMysms.PageIndexChanged
        dgMysms.CurrentPageIndex = e.NewPageIndex
        ' The current filter is kept, so paging stays within the search results.
        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub mytab_SelectedIndexChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles mytab.SelectedIndexChange
        ' A new tab starts on page 0 with no filter, so a search from the previous tab is not
        ' carried over.
        dgMysms.CurrentPageIndex = 0
        ViewState("filter") = ""
        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub dgMysms_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgMysms.DeleteCommand
        ' Cell 0 is expected to hold the message ID.
        Dim SmsID As String = e.Item.Cells(0).Text
        Dim dt As DataTable = DB.SelectToDT("select [Users],[Files] from sms where ID = " & SmsID)
        If dt Is Nothing Then ToShowMsg("数据读取错误！", "err")
        If dt.Rows.Count < 1 Then ToShowMsg("当前消息可能已被删除！", "err")
        Dim dr As DataRow = dt.Rows(0)
        Dim strUsers As String = MySub.objToStr(dr("Users"), "")
        Dim updateSql As String
        ' Deleting from the outbox only hides the message from the sender. Deleting from the other
        ' tabs removes the current user from the recipient list.
        If mytab.SelectedIndex = 2 Then
            updateSql = "update sms set deletedFromOutBox = true where ID = " + SmsID
        Else
            ' Example: Users "|3|7|9|" with the current user 7 splits into "",3,7,9,"". Empty
            ' parts and 7 are skipped, which gives "|3|9".
            Dim userIDs() As String = strUsers.Split("|")
            updateSql = ""
            Dim i As Integer
            For i = 0 To userIDs.GetUpperBound(0)
                If userIDs(i) <> "" And userIDs(i) <> CStr(Session("userInfo")("ID")) Then
                    updateSql &= "|" & userIDs(i)
                End If
            Next
            ' The closing pipe keeps the "|id|" format that the LIKE patterns depend on. If the
            ' user was the only recipient, Users becomes an empty string instead.
            If updateSql <> "" Then updateSql &= "|"
            updateSql = "update sms set Users = '" & updateSql & "' where ID = " + SmsID
        End If
        DB.ExecuteNonQuery(updateSql)

        Dim strFiles As String = MySub.objToStr(dr("Files"), "")
        ' The row is removed only after the sender has hidden it and no recipients remain.
        ' Attachments are examined only when that delete actually removed a row. strFiles was read
        ' before the updates, so it still lists the files.
        If DB.Execute("delete from sms where ID = " + SmsID + " and deletedFromOutBox = true and (Users = '' or Users is null)") > 0 Then
            If strFiles <> "" Then
                Dim AllFiles() As String = strFiles.TrimEnd("|").Split("|")
                Dim strFile As String
                For Each strFile In AllFiles
                    If strFile <> "" Then
                        ' Each entry in Files is split on "#", and the text before the first "#"
                        ' is used as the file name under UploadFiles.
                        Dim relName As String = strFile.Split("#")(0)
                        Try
                            Dim FileObj As New System.IO.FileInfo(Server.MapPath(".") + "\UploadFiles\" + relName)
                            ' The reference count runs after the row is deleted, so a file is
                            ' removed only when no other message mentions it. The empty Catch lets
                            ' the remaining files still be processed if one fails.
                            If FileObj.Exists AndAlso DB.ScalarParams("select count(*) from sms where Files like ?", "%" & relName & "%") = 0 Then FileObj.Delete()
                        Catch
                        End Try
                    End If
                Next
            End If
        End If

        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub ibFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibFind.Click
        Dim tmpFilter As String
        Dim strField As String = CStr(dplFileds.SelectedValue)
        Dim strKeyWord As String = MySub.filterForLikeSQL(tbKeyWord.Text)
        ' An empty keyword searches for rows where the chosen field is empty or null.
        If strKeyWord = "" Then
            tmpFilter = "([" + strField + "] = '' or [" & strField & "] is null)"
        Else
            If strField = "FromID" Then
                ' For the sender field the keyword is matched against the sender's name through a
                ' correlated subquery. This is why BindDG's queries alias the sms table as
                ' maintab.
                tmpFilter = "(select [name] from users where ID = maintab.FromID) like '%" & strKeyWord & "%'"
            Else
                tmpFilter = "[" & strField & "] like '%" & strKeyWord & "%'"
            End If
        End If
        ' Searching restarts at page 0 within the current tab.
        dgMysms.CurrentPageIndex = 0
        ViewState("filter") = tmpFilter
        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub ibRestore_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibRestore.Click
        dgMysms.CurrentPageIndex = 0
        ViewState("filter") = ""
        BindDG(mytab.SelectedIndex)
    End Sub

    Private Sub btnReloadDG_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReloadDG.ServerClick
        ' Rebinds the grid while keeping the current page and filter.
        BindDG(mytab.SelectedIndex)
    End Sub
#End Region

    Public Function getUrl(ByVal idobj As Object) As String
        Dim SmsId As String = MySub.objToStr(idobj, "")
        ' Inbox links pass yet=false and read-tab links pass yet=true. Outbox rows point to a
        ' separate detail page that takes no yet flag.
        Dim tmpUrl As String = "msgdetail.aspx?smsid=" & SmsId & "&yet=" & IIf(mytab.SelectedIndex = 0, "false", "true")
        If mytab.SelectedIndex = 2 Then
            tmpUrl = "msgdetail_outbox.aspx?smsid=" & SmsId
        End If
        Return tmpUrl
    End Function
End Class
