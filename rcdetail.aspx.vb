Imports System.Web.UI
Imports bc

Partial Class rcDetail
    Inherits ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Record id as text, taken from the query string on every request; the postback handlers use
    ''' it to build their SQL and the edit redirect.
    ''' </summary>
    Private rcid As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim idValue As Long
        ' When "id" is missing or not a whole number, TryParse leaves idValue at 0, so rcid
        ' becomes "0".
        If Not Long.TryParse(Request.QueryString("id"), idValue) Then
            ToShowMsg("参数错误！", "err")
        End If
        rcid = idValue.ToString()

        fillDetail(rcid)

        ' Returning the confirm result means choosing Cancel stops the delete postback.
        btnDel.Attributes.Add("onclick", "return confirm('确定要删除该事项吗？');")
    End Sub

    Sub fillDetail(ByVal theId As String)
        Dim dt As DataTable = DB.SelectToDT("select * from calendar where ID = " & theId)
        If dt Is Nothing Then
            ToShowMsg("数据库读取错误！", "err")
        End If

        If dt.Rows.Count = 0 Then
            ToShowMsg("该日程记录不存在，可能已被删除！", "err")
        End If

        phtd.Controls.Clear()
        If Request.QueryString("mode") = "1" Then
            ' Browse mode: Compute returns DBNull when no row of the session's browseUsers table
            ' has an ID equal to the record's UserID, meaning that creator is not among the users
            ' this viewer may browse.
            If IsDBNull(Session("browseUsers").Compute("max(ID)", "ID=" & dt.Rows(0)("UserID"))) Then
                ToShowMsg("你无权查看该日程内容！", "err")
            End If
            phtd.Controls.Add(New LiteralControl("<td class='htd' noWrap>创建人</TD><TD class='val'>" & DB.getNameById(CStr(dt.Rows(0)("UserID"))) & "&nbsp;</td>"))
        Else
            ' Outside browse mode, only the record's own user passes this check.
            If dt.Rows(0)("UserID") <> Session("userInfo")("ID") Then
                ToShowMsg("你无权查看该日程内容！", "err")
            End If
            phtd.Controls.Add(New LiteralControl("<td class='htd' noWrap>日程类型</TD><TD class='val'>" & dt.Rows(0)("class") & "</td>"))
        End If

        lblSubj.Text = CStr(dt.Rows(0)("subject"))
        taskCont.InnerHtml = CStr(dt.Rows(0)("content"))
        lblStart.Text = bc.MySub.DateToStr(dt.Rows(0)("startTime"), "&nbsp;", "yyyy-MM-dd HH:mm")
        ' Status text: a complete record always reads as done; otherwise a start time at or after
        ' now reads as not yet due, and an earlier one as overdue.
        If dt.Rows(0)("startTime") >= Now Then
            lblState.Text = IIf(CBool(dt.Rows(0)("complete")), "已完成", "未到期，未完成")
        Else
            lblState.Text = IIf(CBool(dt.Rows(0)("complete")), "已完成", "已超期，未完成")
        End If
        ' The button offers the opposite of the current completion state.
        btnChgState.Text = IIf(CBool(dt.Rows(0)("complete")), "标记为未完成", "标记为已完成")
        ' Even in browse mode, the footer appears only to the record's owner.
        divFooter.Visible = (dt.Rows(0)("UserID") = Session("userInfo")("ID"))
    End Sub

    Private Sub btnChgState_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChgState.Click
        ' Flips the stored flag, then refills the page so the status and button text match it.
        DB.ExecuteNonQuery("update calendar set complete = not complete where ID = " & rcid)
        fillDetail(rcid)
        ' Asks the parent frame's list to reload; the try/catch keeps the page working when no
        ' such frame exists.
        Response.Write("<script>try{parent.listframe.dg_reload();}catch(e){}</script>")
    End Sub

    Private Sub btnEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEdit.Click
        Response.Redirect("makecalendar.aspx?id=" & rcid)
    End Sub

    Private Sub btnDel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDel.Click
        If DB.ExecuteNonQuery("delete from calendar where ID = " & rcid) Then
            ToShowMsg("删除成功！<a href='board.aspx?listUrl=myCalendar.aspx' target='_parent'>点击此处进入""我的日程""</a><script>try{parent.listframe.dg_reload();}catch(e){}</script>", "succ")
        Else
            DisplayAlert("删除失败！")
        End If
    End Sub
End Class
