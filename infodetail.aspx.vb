Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports bc.MySub

''' <summary>
''' Shows one document chosen by the query-string id, lists its replies and lets users post replies;
''' every query is built from DocID and the session's userInfo values.
''' </summary>
Public Class InfoDetail
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents dlDoc As Global.System.Web.UI.WebControls.DataList
    Protected WithEvents rptOpition As Global.System.Web.UI.WebControls.Repeater
    Protected WithEvents btnEdit As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnReply As Global.System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents disOpin As Global.System.Web.UI.WebControls.Label
    Protected WithEvents content As Global.FredCK.FCKeditorV2.FCKeditor
    Protected WithEvents btnSubmit As Global.System.Web.UI.WebControls.Button
    Protected WithEvents writeOpin As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents OpinArea As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Set from the query string at the start of every request in Page_Load. Postback handlers run
    ''' after Load, so they always see it filled in.
    ''' </summary>
    Dim DocID As String

    '''<summary>
    '''Profile 属性。
    '''</summary>
    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    '''<summary>
    '''ApplicationInstance 属性。
    '''</summary>
    Protected ReadOnly Property ApplicationInstance() As Global.ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, Global.ASP.global_asax)
        End Get
    End Property

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置初始化页的用户代码 
        DocID = Request.QueryString("id")
        If Not IsNumeric(DocID) Then
            ' Execution still goes on to BindDL after this call unless ToShowMsg itself ends the
            ' response.
            ToShowMsg("缺少参数或参数不正确！", "err")
        End If

        ' Runs on postbacks too, so the document and replies are rebound before button handlers
        ' run. Those handlers then call showOpinion again to show their changes.
        BindDL()

        If Not IsPostBack Then
            If Not Session("userInfo")("enUpload") Then
                ' TrimEnd keeps the path from getting a double slash. For example, an
                ' ApplicationPath of "/" becomes "", which gives "/Fckeditor/disall.js".
                content.CustomConfigurationsPath = Request.ApplicationPath.TrimEnd("/") & "/Fckeditor/disall.js"
            End If

            '增加点击次数 
            DB.ExecuteNonQuery("update docs set clickTimes=clickTimes+1 where ID=" & DocID)
        End If

    End Sub

    Sub BindDL()
        Dim userID As String = Session("userInfo")("ID")
        ' Returns the row only if the user may read it: the document has no reader list and its
        ' secLev is in powerStr, or the user is the author, or readers contains "|userID|". For
        ' example, readers "|3|7|" matches user 7 through '%|7|%'. The outer parentheses keep the
        ' ID test applied to every branch.
        Dim dt As DataTable = DB.SelectToDT("select *,(select [name] from users where ID = maintab.authorID) as realName from docs as maintab where ID = " & DocID & " and ((readers is null or readers = '') and secLev in (" & Session("powerStr") & ") or authorID = " & userID & " or readers like '%|" & userID & "|%')")
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                dlDoc.DataSource = dt
                dlDoc.DataBind()
                ' Kept in ViewState so the title survives postbacks.
                ViewState("title") = objToStr(dt.Rows(0)("title"))
                '显示评论 
                If CBool(dt.Rows(0)("enOpin")) Then
                    showOpinion()
                Else
                    ' When replies are off, the reply list is never loaded, and writeOpin and
                    ' disOpin keep their markup visibility.
                    btnReply.Visible = False
                End If

                btnEdit.Visible = dt.Rows(0)("authorID") = userID
                ' The script calls detail on the parent window, so the containing page must define
                ' that function.
                If btnEdit.Visible Then btnEdit.Attributes("onclick") = "parent.detail('InfoEdit.aspx?id=" & dt.Rows(0)("ID") & "');"
            Else
                ToShowMsg("该信息不存在，或者保密级别高于你的浏览权限！", "err")
            End If
        Else
            ToShowMsg("数据读取错误！", "err")
        End If
    End Sub

    Sub showOpinion()
        ' Replies are listed oldest first, and the author's current name comes from users.
        Dim dt As DataTable = DB.SelectToDT("select *,(select [name] from users where ID = maintab.authorID) as realName from docOpinion as maintab where DocID = " & DocID & " order by ID")
        If dt IsNot Nothing Then
            If dt.Rows.Count > 0 Then
                rptOpition.DataSource = dt
                rptOpition.DataBind()
                rptOpition.Visible = True
                Dim dv As New DataView(dt)
                ' Sorting the view by ID descending puts the newest reply at index 0 without
                ' changing the repeater's order.
                dv.Sort = "ID desc"
                Dim opinBlocked As Boolean
                ' Replies are blocked only when there are at least five and the three newest were
                ' all posted by the current user. For example, with six replies and the last three
                ' by user 4, user 4 sees disOpin instead of the form.
                If dv.Count >= 5 Then
                    If dv(0)("authorID") = Session("userInfo")("ID") Then
                        opinBlocked = (dv(0)("authorID") = dv(1)("authorID") And dv(0)("authorID") = dv(2)("authorID"))
                    End If
                End If
                writeOpin.Visible = Not opinBlocked
                disOpin.Visible = opinBlocked
            Else
                ' With no replies, writeOpin and disOpin are left as they were.
                rptOpition.Visible = False
            End If
        Else
            ToShowMsg("数据读取错误！", "err")
        End If
    End Sub

    Private Sub rptOpition_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptOpition.ItemDataBound
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim ib As ImageButton = e.Item.FindControl("ibDelOpin")
            If Session("userInfo")("sysAdm") Then
                ' The button's ID is set to the reply's ID, which DelOpin reads back through
                ' sender.id.
                ib.ID = e.Item.DataItem("ID")
                ib.Attributes.Add("onclick", "return confirm('确定要删除该回复吗？');")
                ib.ToolTip = "删除该回复"
            Else
                ib.Visible = False
            End If
        End If
    End Sub

    Sub DelOpin(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs)
        ' Rechecked on the server, because hiding the button alone does not stop the click from
        ' arriving.
        If Session("userInfo")("sysAdm") Then
            DB.ExecuteNonQuery("delete from docOpinion where ID = " & sender.id)
            showOpinion()
        Else
            DisplayAlert("你不具备该操作所需要的权限!")
        End If
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        If content.Value <> "" Then
            If content.Value.Length > 10000 Then
                DisplayAlert("输入的内容太多，请限制在10000字(含HTML代码)以内再发表！")
            Else
                ' Single quotes in the body become the &#39; entity, while quotes in the name are
                ' doubled. A False result from ExecuteNonQuery means the insert failed.
                If Not DB.ExecuteNonQuery("insert into docOpinion (content,authorID,authorName,DocID) values ('" & (content.Value).Replace("'", "&#39;") & "'," & Session("userInfo")("ID") & ",'" & Replace(CStr(Session("userInfo")("name")), "'", "''") & "'," & DocID & ")") Then
                    ToShowMsg("保存评论时出现错误!", "err")
                End If
                ' The list is refreshed and the editor cleared even when saving failed.
                showOpinion()
                content.Value = ""
            End If
        Else
            DisplayAlert("请输入内容后再发表！")
        End If
    End Sub

    Function getAuthName(ByVal drv As DataRowView) As String
        ' Uses the name stored on the reply when the users lookup gives NULL.
        Dim author As Object = IIf(IsDBNull(drv("realName")), drv("authorName"), drv("realName"))
        Return objToStr(author)
    End Function

End Class
