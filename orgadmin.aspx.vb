Option Explicit On

Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Web.HttpRuntime
Imports Microsoft.Web.UI.WebControls

''' <summary>
''' Code-behind for the organisation admin page. It checks the session's admin flag, builds up to
''' three external links from a configured string, sets up the toolbar for the user, and handles
''' sign-out from the toolbar.
''' </summary>
Public Class orgAdmin
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents icon As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents corptd As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents links As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents rtd As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected lblUser As Global.Microsoft.Web.UI.WebControls.ToolbarLabel
    ''' <summary>
    ''' Of the toolbar buttons, only btn6 and btn7 (hidden from non-admins) and btn9 (sign-out) are
    ''' referred to in this code-behind.
    ''' </summary>
    Protected btn0 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn1 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn2 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn3 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn4 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn5 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn6 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn7 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn8 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected btn9 As Global.Microsoft.Web.UI.WebControls.ToolbarButton
    Protected WithEvents tbar As Global.Microsoft.Web.UI.WebControls.Toolbar
    Protected WithEvents headTab As Global.System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents lframe As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Typed view of the request's profile, cast to the default profile type.
    ''' </summary>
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

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The session entry is late-bound; it is indexed by key for "sysAdm" and "name" further
        ' down.
        Dim userInfo = Session("userInfo")
        ' A user without the system-admin flag is given an error message, but the rest of
        ' Page_Load still runs.
        If Not userInfo("sysAdm") Then
            ToShowMsg("该页面要求具有系统管理权限！", "err")
        End If

        ' Turns off caching so that, after sign-out, the browser does not serve a stale copy of
        ' this page through history.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        If Not IsPostBack Then
            ' The expected format is "url|text;url|text;…"; entries are split on ';' and fields on
            ' '|'. Only the first three entries are rendered.
            Dim linksStr As String = CStr(bc.ClientSide.Vars("links"))
            If Not String.IsNullOrEmpty(linksStr) Then
                Dim sb As New System.Text.StringBuilder
                Dim linksArr() As String = linksStr.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim itmStr As String
                Dim itmArr() As String
                itmStr = linksArr(0)
                itmArr = itmStr.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                sb.Append("·<a href='" & itmArr(0) & "' target='_blank'>")
                ' If an entry has no text part, its URL is also used as the link text. For
                ' example, "a.htm" gives the anchor a.htm with the text a.htm.
                If itmArr.Length > 1 Then
                    sb.Append(itmArr(1) & "</a><br />")
                Else
                    sb.Append(itmArr(0) & "</a><br />")
                End If
                If linksArr.Length > 1 Then
                    itmStr = linksArr(1)
                    itmArr = itmStr.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                    sb.Append("·<a href='" & itmArr(0) & "' target='_blank'>")
                    If itmArr.Length > 1 Then
                        sb.Append(itmArr(1) & "</a><br />")
                    Else
                        sb.Append(itmArr(0) & "</a><br />")
                    End If
                End If
                If linksArr.Length > 2 Then
                    itmStr = linksArr(2)
                    itmArr = itmStr.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                    sb.Append("·<a href='" & itmArr(0) & "' target='_blank'>")
                    If itmArr.Length > 1 Then
                        ' The third link gets no trailing line break because it is the last one
                        ' shown.
                        sb.Append(itmArr(1) & "</a>")
                    Else
                        sb.Append(itmArr(0) & "</a>")
                    End If
                End If
                links.InnerHtml = sb.ToString
            End If
            ' Client-side button clicks are routed to the page's ToolClick script function.
            tbar.Attributes("onbuttonclick") = "JScript:ToolClick()"
            lblUser.Text = "<img src='images/user.jpg' style='margin-right:2px' />" _
                 & bc.MySub.trimStr(Session("userInfo")("name"), 15)
            If Not Session("userInfo")("sysAdm") Then
                ' Each button is removed together with the toolbar item just before it. The index
                ' is read before the button itself is removed. For example, if btn6 is at index
                ' 12, item 11 is removed first, which moves btn6 to index 11, and then btn6 goes.
                ' btn7's index is read afresh after these removals.
                tbar.Items.Remove(tbar.Items(btn6.Index - 1))
                tbar.Items.Remove(btn6)
                tbar.Items.Remove(tbar.Items(btn7.Index - 1))
                tbar.Items.Remove(btn7)
            End If
        End If
    End Sub

    Private Sub tbar_ButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tbar.ButtonClick
        ' Only btn9 has server-side handling; clicks on any other button return without action
        ' here.
        Select Case CType(sender, ToolbarItem).ID
            Case "btn9"
                ' Ends the session state and clears the forms-authentication ticket before sending
                ' the user to the login page. The redirect then ends the current response.
                Me.Session.Abandon()
                System.Web.Security.FormsAuthentication.SignOut()
                Me.Response.Redirect("Login.aspx")
        End Select
    End Sub

End Class
