' Builds a portal home page for the signed-in user, using the user record held in
' Session("userInfo") under the keys "name", "sysAdm" and "ID". On the first request Page_Load
' fills in up to three quick links, the user label and the admin-only toolbar items. It then calls
' makeIncomplete, smsBind and rcBind, which fill three repeaters from stored procedures over the
' shared DB.Conn connection. Finally it picks the board page from the btnidx query value. A
' toolbar click on btn9 ends the session and returns the user to the login page.
Imports System.Text

Public Class index
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState
    Protected WithEvents icon As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents corptd As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents links As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rtd As System.Web.UI.HtmlControls.HtmlTableCell
    Protected lblUser As Microsoft.Web.UI.WebControls.ToolbarLabel
    ''' <summary>
    ''' Toolbar buttons are matched by ID: btn6 and btn7 are removed for non-admin users, and btn9
    ''' is the logout button handled in tbar_ButtonClick.
    ''' </summary>
    Protected btn0 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn1 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn2 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn3 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn4 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn5 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn6 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn7 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn8 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn9 As Microsoft.Web.UI.WebControls.ToolbarButton
    Protected WithEvents tbar As Microsoft.Web.UI.WebControls.Toolbar
    Protected WithEvents headTab As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents nonerec As System.Web.UI.WebControls.Label
    Protected WithEvents Repeater1 As System.Web.UI.WebControls.Repeater
    Protected WithEvents more1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents norc As System.Web.UI.WebControls.Label
    Protected WithEvents Repeater3 As System.Web.UI.WebControls.Repeater
    Protected WithEvents more3 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents nosms As System.Web.UI.WebControls.Label
    Protected WithEvents Repeater2 As System.Web.UI.WebControls.Repeater
    Protected WithEvents more2 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Protected WithEvents Panel3 As System.Web.UI.WebControls.Panel

    Private designerPlaceholderDeclaration As System.Object
#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码

        If IsPostBack = False Then
            ' Everything in this block runs only on the first request; control state and
            ' ViewState("mfsrc") carry the results across postbacks.
            tbar.Attributes("onbuttonclick") = "JScript:buttonClick()"

            '显示快速入口
            Dim linksStr As String = bc.ClientSide.Vars("links")
            If Not String.IsNullOrEmpty(linksStr) Then
                Dim href As StringBuilder = New StringBuilder()
                Dim linksArr() As String = linksStr.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                ' RemoveEmptyEntries drops blank entries such as a trailing ";". An entry made
                ' only of "|" still leaves lksingle empty, so lksingle(0) would throw.
                Dim lksingle() As String = linksArr(0).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)

                href.Append("·<a href='" & lksingle(0) & "' target='_blank'>")
                ' When an entry has no "|text" part, the URL itself is used as the link text.
                If lksingle.Length > 1 Then
                    href.Append(lksingle(1) & "</a><br />")
                Else : href.Append(lksingle(0) & "</a><br />")
                End If

                ' At most three entries are rendered; any after the third are ignored.
                If linksArr.Length > 1 Then
                    lksingle = linksArr(1).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                    href.Append("·<a href='" & lksingle(0) & "' target='_blank'>")
                    If lksingle.Length > 1 Then
                        href.Append(lksingle(1) & "</a><br />")
                    Else : href.Append(lksingle(0) & "</a><br />")
                    End If
                End If

                If linksArr.Length > 2 Then
                    lksingle = linksArr(2).Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                    href.Append("·<a href='" & lksingle(0) & "' target='_blank'>")
                    If lksingle.Length > 1 Then
                        ' The third link gets no trailing line break, unlike the first two.
                        href.Append(lksingle(1) & "</a>")
                    Else : href.Append(lksingle(0) & "</a>")
                    End If
                End If

                links.InnerHtml = href.ToString()
            End If

            ' The display name is passed through trimStr with a length of 15 before being placed
            ' after the user icon.
            lblUser.Text = "<img src='images/user.jpg' style='margin-right:2px' />" & bc.MySub.trimStr(Session("userInfo")("name"), 15)


            If Not Session("userInfo")("sysAdm") Then
                ' Each admin button is removed together with the toolbar item just before it.
                ' btn7.Index is read only after the btn6 pair is gone, so it reflects the shifted
                ' positions.
                tbar.Items.Remove(tbar.Items(btn6.Index - 1))
                tbar.Items.Remove(btn6)

                tbar.Items.Remove(tbar.Items(btn7.Index - 1))
                tbar.Items.Remove(btn7)
            End If

            makeIncomplete()
            smsBind()
            rcBind()
            Dim btnidx As String = Request.QueryString("btnidx")

            ' A missing or unknown btnidx falls to Case Else, so the board opens home.aspx.
            Select Case btnidx
                Case "1"
                    ViewState("mfsrc") = "board.aspx?listUrl=InfoCenter.aspx"
                Case "2"
                    ViewState("mfsrc") = "board.aspx?listUrl=taskList.aspx"
                Case "3"
                    ViewState("mfsrc") = "board.aspx?listUrl=myCalendar.aspx"
                Case "4"
                    ViewState("mfsrc") = "board.aspx?listUrl=mymsg.aspx"
                Case "5"
                    ViewState("mfsrc") = "board.aspx?listUrl=contactList.aspx"
                Case Else
                    ViewState("mfsrc") = "board.aspx?listUrl=home.aspx"
            End Select

        End If

    End Sub

    Private Sub tbar_ButtonClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbar.ButtonClick
        ' Only the button with ID btn9 is acted on here; clicks on other buttons do nothing on the
        ' server.
        Select Case CType(sender, Microsoft.Web.UI.WebControls.ToolbarItem).ID
            Case "btn9"
                ' The session is abandoned and the forms-authentication ticket cleared before the
                ' redirect, because Redirect ends the response.
                Session.Abandon()
                System.Web.Security.FormsAuthentication.SignOut()
                Me.Response.Redirect("Login.aspx")
        End Select
    End Sub

    Sub makeIncomplete()
        Dim dt As New DataTable()
        Dim hasRows As Boolean
        Dim da As New System.Data.OleDb.OleDbDataAdapter("Incomplete", DB.Conn)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim uidParam As OleDb.OleDbParameter = da.SelectCommand.Parameters.Add("@uid", OleDb.OleDbType.Integer)
        uidParam.Direction = ParameterDirection.Input
        uidParam.Value = Session("userInfo")("ID")

        ' The connection is opened here and closed in Finally, so it is released whether Fill
        ' succeeds or throws.
        DB.Conn.Open()
        Try
            ' If Fill fails, ToShowMsg shows the error and ends the request.
            da.Fill(dt)
        Catch ex As Exception
            ToShowMsg("数据读取错误！", "err")
        Finally
            DB.Conn.Close()
        End Try

        hasRows = dt.Rows.Count > 0
        If hasRows Then
            Repeater1.DataSource = dt
            Repeater1.DataBind()
            ' The "more" link stays visible only when there are at least 7 rows. For example, 5
            ' rows hide it and 7 rows show it.
            If dt.Rows.Count < 7 Then more1.Style("visibility") = "hidden"
        Else
            nonerec.Text = "暂无待办任务。"
            more1.Style("visibility") = "hidden"
        End If

        ' Exactly one of the empty-message label and the repeater is visible: the label when there
        ' are no rows, the repeater otherwise.
        nonerec.Visible = Not hasRows
        Repeater1.Visible = hasRows
    End Sub

    Sub smsBind()
        Dim dt As New DataTable()
        Dim hasRows As Boolean
        Dim da As New System.Data.OleDb.OleDbDataAdapter("getNewSMS", DB.Conn)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim uidParam As OleDb.OleDbParameter = da.SelectCommand.Parameters.Add("@uid", OleDb.OleDbType.Integer)
        uidParam.Direction = ParameterDirection.Input
        uidParam.Value = Session("userInfo")("ID")

        DB.Conn.Open()
        Try
            da.Fill(dt)
        Catch ex As Exception
            ToShowMsg("数据读取错误！", "err")
        Finally
            DB.Conn.Close()
        End Try

        hasRows = dt.Rows.Count > 0
        If hasRows Then
            Repeater2.DataSource = dt
            Repeater2.DataBind()
            If dt.Rows.Count < 7 Then more2.Style("visibility") = "hidden"
        Else
            ' Shown when getNewSMS returns no rows; with rows, Repeater2 is bound instead.
            nosms.Text = "目前没有新的消息。"
            more2.Style("visibility") = "hidden"
        End If

        nosms.Visible = Not hasRows
        Repeater2.Visible = hasRows
    End Sub

    Sub rcBind()
        Dim dt As New DataTable()
        Dim hasRows As Boolean
        Dim da As New System.Data.OleDb.OleDbDataAdapter("getNewRc", DB.Conn)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        Dim uidParam As OleDb.OleDbParameter = da.SelectCommand.Parameters.Add("@uid", OleDb.OleDbType.Integer)
        uidParam.Direction = ParameterDirection.Input
        uidParam.Value = Session("userInfo")("ID")

        DB.Conn.Open()
        Try
            da.Fill(dt)
        Catch ex As Exception
            ToShowMsg("数据读取错误！", "err")
        Finally
            DB.Conn.Close()
        End Try

        hasRows = dt.Rows.Count > 0
        If hasRows Then
            Repeater3.DataSource = dt
            Repeater3.DataBind()
            If dt.Rows.Count < 7 Then more3.Style("visibility") = "hidden"
        Else
            ' Shown when getNewRc returns no rows; with rows, Repeater3 is bound instead.
            norc.Text = "近期没有日程安排。"
            more3.Style("visibility") = "hidden"
        End If

        norc.Visible = Not hasRows
        Repeater3.Visible = hasRows
    End Sub

    ''' <summary>
    ''' Returns "#CC3333" for a date at or before the current time and "blue" for a later date. Any
    ''' value that IsDate rejects, including Nothing, also gets "blue".
    ''' </summary>
    Function setColor(ByVal t) As String
        If Not IsDate(t) Then Return "blue" Else Return IIf(t <= Now(), "#CC3333", "blue")
    End Function
End Class
