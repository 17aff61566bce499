Imports System.Text.RegularExpressions
Imports bc

Partial Public Class makecalendar
    Inherits bc.ClientSide

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' On the first request only, this fills the category dropdown from the taskType setting, split
    ''' on both ASCII and full-width semicolons. It then uses the id query value to decide between
    ''' editing an entry and creating a new one.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        '在此处放置用户代码以初始化页面
        If Not IsPostBack Then
            tbSubject.ToolTip = "若不填写日程主题，将自动提取日程内容的前20字作为主题！"
            dplClass.DataSource = CStr(vars("taskType")).Split(CChar(";"), CChar("；"))
            dplClass.DataBind()
            ' Users without enUpload get a restricted editor configuration, whose path is built
            ' from the application root with any trailing slash removed.
            If Not Session("userInfo")("enUpload") Then
                content.CustomConfigurationsPath = Request.ApplicationPath.TrimEnd("/"c) + "/Fckeditor/disall.js"
            End If

            ' The id is kept in ViewState so the submit postback can tell whether to update or
            ' insert; a missing or non-numeric id means a new entry.
            ViewState("rcid") = Request.QueryString("id")
            If IsNumeric(ViewState("rcid")) Then
                FillEditArea(ViewState("rcid"))
            Else
                ViewState("title") = "新建日程"
            End If
        End If
    End Sub
    ''' <summary>
    ''' Loads the calendar row with this ID and copies its start time, subject, class and content
    ''' into the form, after checking the row's UserID against the session user's ID.
    ''' </summary>
    Sub FillEditArea(ByVal rcid As String)
        Dim dt As DataTable = DB.SelectToDT("select * from calendar where ID = " & rcid)
        If dt Is Nothing Then ToShowMsg("数据读取错误！", "err")
        If dt.Rows.Count = 0 Then ToShowMsg("该事项已不存在，可能已被删除！", "info")
        If dt.Rows(0).Item("UserID") <> Session("userInfo")("ID") Then ToShowMsg("你无权编辑该日程！", "err")
        tbStartTime.Text = MySub.DateToStr(dt.Rows(0).Item("startTime"), "", "yyyy-MM-dd HH:mm")
        tbSubject.Text = dt.Rows(0).Item("subject")
        MySub.setSelected(dplClass, dt.Rows(0).Item("class"))
        content.Value = dt.Rows(0).Item("content")
        ViewState("title") = "编辑日程：" & dt.Rows(0).Item("subject")
    End Sub


    ''' <summary>
    ''' Null, DBNull or unconvertible input yields an empty string. Line breaks become spaces before
    ''' the other tags are removed, so "a&lt;br&gt;b" gives "a b" rather than "ab".
    ''' </summary>
    Public Function RemoveHTMLTag(ByVal obj As Object) As String
        Dim text As String = ""
        Try
            If Not IsDBNull(obj) Then text = obj
        Catch
        End Try
        If text = "" Then Return text

        Dim pattern As String = "<[^>]+>|</[^>]+>"
        Dim tagRegex As New Text.RegularExpressions.Regex(pattern)
        text = text.Replace("<br>", " ").Replace("<BR>", " ").Replace("<br />", " ")
        text = tagRegex.Replace(text, "")
        Return text.Trim
    End Function

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        ' Content is required, and an empty subject is replaced by the tag-free content shortened
        ' by trimStr to 20. If even that is empty, the save stops.
        Dim subj As String = MySub.commFilter(tbSubject.Text.Trim)
        Dim cont As String = content.Value.Replace("'", "&#39;")
        Dim strSQL As String
        If cont = "" Then
            DisplayAlert("必须输入日程内容！")
            Exit Sub
        End If
        If subj = "" Then
            subj = MySub.trimStr(RemoveHTMLTag(cont), 20)
        End If
        If subj = "" Then
            DisplayAlert("无法从内容中提取出有效的主题字符，请输入主题或修改内容！")
            Exit Sub
        End If
        ' Dots are accepted as date separators by turning them into dashes before IsDate checks
        ' the value.
        Dim startTime As String = tbStartTime.Text.Replace(".", "-")
        If startTime <> "" And Not (IsDate(startTime)) Then
            DisplayAlert("日程时间输入错误！")
            Exit Sub
        ElseIf IsDate(startTime) And startTime.Replace("　", " ").IndexOf(" ") = -1 AndAlso startTime.IndexOf(":") > -1 Then
            DisplayAlert("日程时间必须包含日期部份！")
            Exit Sub
        End If
        If startTime = "" Then startTime = Now.ToString("yyyy-MM-dd HH:mm")
        ' Uses the rcid from ViewState to choose between an update and an insert. The start time
        ' goes between # delimiters, apostrophes in content become &#39;, and in class they are
        ' doubled.
        If IsNumeric(ViewState("rcid")) Then
            strSQL = "update calendar set UserID = " & Session("userInfo")("ID") & ",subject = '" & subj & "',content = '" & cont & "',startTime = #" & startTime _
            & "#,class = '" & dplClass.SelectedValue.Replace("'", "''") & "' where ID = " & ViewState("rcid")
        Else
            strSQL = "insert into calendar (UserID,subject,class,content,startTime) values (" & Session("userInfo")("ID") & ",'" & subj _
              & "','" & dplClass.SelectedValue.Replace("'", "''") & "','" & cont & "',#" & startTime & "#)"
        End If
        If Not DB.ExecuteNonQuery(strSQL) Then
            DisplayAlert("保存日程时出错!")
        ElseIf IsNumeric(ViewState("rcid")) Then
            ' After an update, the message also runs script asking the parent list frame to
            ' reload.
            ToShowMsg("保存成功！ <a href='board.aspx?listUrl=myCalendar.aspx' target='_parent'>返回""我的日程""</a><script>try{parent.listframe.dg_reload();}catch(e){}</script>", "succ")
        Else
            ToShowMsg("日程记录已成功保存！ <a href='board.aspx?listUrl=myCalendar.aspx' target='_parent'>返回""我的日程""</a>", "succ")
        End If
    End Sub
End Class
