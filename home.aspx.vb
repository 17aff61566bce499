Imports System.Data
Imports bc

''' <summary>
''' Builds the home page's lists of recent documents on first load. It splits the Vars("infoType")
''' list into types and runs one query per type for the five newest documents the session user may
''' see. Each type with rows becomes an HTML table block appended to one buffer, which fills infos.
''' When no type yields rows, infos is hidden and panel's padding is changed instead.
''' </summary>
Public Class home
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents Div1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents smsIcon As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents panel As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents infos As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Only the first request builds the lists; postbacks leave the controls as they are.
        If IsPostBack Then Exit Sub

        Dim typeStr As String = Vars("infoType")
        ' ASCII and full-width semicolons both separate types, so "A；B;C" gives three; an empty
        ' segment still runs a query for infoType ''.
        Dim types() As String = typeStr.Split(";"c, "；"c)

        Dim userID As String = Session("userInfo")("ID")
        Dim fields As String = "ID,title,buildTime,authorID,(select [name] from users where ID = maintab.authorID) as realName,authorName,(select count(*) from docOpinion where DocID = maintab.ID) as replies,clickTimes"
        ' AND binds tighter than OR: a row shows if it has no readers and its secLev is in
        ' powerStr, or the user wrote it, or readers holds the ID in pipes, e.g. "|12|".
        Dim sql As String = "select top 5 " & fields & " from docs as maintab where ((readers is null or readers = '') and secLev in (" & Session("powerStr") & ") or authorID = " & userID & " or readers like '%|" & userID & "|%')"
        Dim orderby As String = " order by buildTime desc"

        Dim dt As DataTable

        Dim buf As New Text.StringBuilder
        For i As Int16 = 0 To types.Length - 1
            ' Single quotes are doubled so a type containing one stays inside the SQL literal.
            dt = DB.SelectToDT(sql & " and infoType = '" & types(i).Replace("'", "''") & "'" & orderby)
            If dt.Rows.Count > 0 Then
                buf.Append("<table class='block' cellspacing='0' cellpadding='0' border='0'><tr><td class='ltd'>&nbsp;</td><td class='headtxt'><span class='dot'>☉</span>")
                buf.Append(types(i))
                buf.Append("</td><td class='rtd'><a href='infocenter.aspx?type=" & Server.UrlEncode(types(i)) & "' target='_self' title='更多此类信息'>更多…</a></td></tr><tr><td class='list' colspan='3'>")
                buf.Append("<ul>")
                For Each row As DataRow In dt.Rows
                    buf.Append("<li>")
                    ' The users-table name wins; authorName is used when the subquery finds no
                    ' user.
                    buf.Append("【" + Server.HtmlEncode(objToStr(IIf(IsDBNull(row.Item("realName")), row.Item("authorName"), row.Item("realName")), "")) & "】")
                    buf.Append("<a href=""javascript:parent.detail('InfoDetail.aspx?id=" & row.Item("ID") & "')"">" & Server.HtmlEncode(trimStr(row.Item("title"), 40)) & "</a>")
                    ' Shown as replies/clicks.
                    buf.Append(" (" & row.Item("replies") & "/" & row.Item("clickTimes") & ") ")
                    buf.Append("<span class='date'>" & DateToStr(row.Item("buildTime"), "", "yyyy-M-d H:mm") & "</span>")
                    ' Days truncates, so documents up to just under six days old get the new icon.
                    If Now.Subtract(row.Item("buildTime")).Days <= 5 Then buf.Append("<img src='images/newb.gif' />")
                    buf.Append("</li>")
                Next
                buf.Append("</ul></td></tr></table>")
            End If
        Next
        If buf.Length = 0 Then
            infos.Visible = False
            panel.Style.Item("padding") = "28px 2px 18px 6px"
        Else
            infos.InnerHtml = buf.ToString
        End If

    End Sub

End Class
