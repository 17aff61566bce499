Imports System.Data
Imports FredCK.FCKeditorV2
Imports bc.MySub

Public Class InfoEdit
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents tbSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlInfoType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents dplSecLev As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Holds reader names separated by commas; btnSubmit_Click turns them into stored user IDs, and
    ''' getNames turns the stored IDs back into names when the form is filled.
    ''' </summary>
    Protected WithEvents tbUsers As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlUsers As System.Web.UI.WebControls.DropDownList
    Protected WithEvents content As FredCK.FCKeditorV2.FCKeditor
    Protected WithEvents cbEnOpin As System.Web.UI.WebControls.CheckBox
    Protected WithEvents prompt As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Security level captions bound to dplSecLev. The caption text itself, not its index, is
    ''' written to the secLev column, and FillForm passes the stored value back to setSelected.
    ''' </summary>
    Private SecLevel() As String = {"低", "中", "高", "绝密"}

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' The configured info types are split on both the ASCII and the full-width semicolon,
            ' and each piece serves as both the item text and the item value.
            Me.ddlInfoType.DataSource = CStr(Vars("infoType")).Split(New Char() {";"c, "；"c})
            ddlInfoType.DataBind()
            Me.dplSecLev.DataSource = SecLevel
            dplSecLev.DataBind()
            Me.ddlUsers.DataSource = users
            Me.ddlUsers.DataTextField = "name"
            Me.ddlUsers.DataValueField = "ID"
            Me.ddlUsers.DataBind()
            ' Each item is inserted at index 0, so the final order is the reverse of insertion:
            ' "-选择-" (0), select all (-1), clear (-2), tree select (-3), then the bound users. The
            ' three action entries carry the "func" class, while the placeholder does not.
            Dim li As New System.Web.UI.WebControls.ListItem("　→ 树形选择", "-3")
            li.Attributes("class") = "func"
            Me.ddlUsers.Items.Insert(0, li)
            li = New System.Web.UI.WebControls.ListItem()
            li.Value = "-2"
            li.Text = "　○  清除"
            li.Attributes("class") = "func"
            Me.ddlUsers.Items.Insert(0, li)
            li = New System.Web.UI.WebControls.ListItem()
            li.Value = "-1"
            li.Text = "　●  全选"
            li.Attributes("class") = "func"
            Me.ddlUsers.Items.Insert(0, li)
            li = New System.Web.UI.WebControls.ListItem()
            li.Value = "0"
            li.Text = "-选择-"
            Me.ddlUsers.Items.Insert(0, li)
            Me.ddlUsers.Attributes.Add("onchange", "setUsers()")
            Me.btnSubmit.Attributes.Add("onclick", "return valForm();")
            ' Users without the enUpload flag get the editor configuration from disall.js, and the
            ' prompt element is hidden.
            If Not Session("userInfo")("enUpload") Then
                content.CustomConfigurationsPath = Me.Request.ApplicationPath.TrimEnd("/"c) & "/Fckeditor/disall.js"
                prompt.Visible = False
            End If
            ' A numeric id in the query string means edit mode. btnSubmit_Click repeats the same
            ' test on postback to choose between update and insert.
            Dim strid As String = Me.Request.QueryString("id")
            If IsNumeric(strid) Then
                FillForm(strid)
                btnSubmit.Text = "保 存"
            Else
                btnSubmit.Text = "发 布"
                ViewState("title") = "发布信息"
            End If
        End If
    End Sub


    Public Sub FillForm(ByVal DocID As String)
        Dim dt As DataTable
        Dim dr As DataRow
        ' The authorID condition restricts loading to the current user's own documents; when no
        ' row matches, the else branch shows the not-found message.
        dt = DB.SelectToDT("select * from docs where ID = " & DocID & " and authorID = " & Session("userInfo")("ID"))
        If dt Is Nothing Then
            ToShowMsg("数据读取错误！", "err")
        End If
        If dt.Rows.Count > 0 Then
            dr = dt.Rows(0)
            tbSubject.Text = objToStr(dr("title"))
            tbUsers.Text = getNames(dt.Rows(0)("readers"))
            cbEnOpin.Checked = CBool(dt.Rows(0)("enOpin"))
            setSelected(dplSecLev, dt.Rows(0)("secLev"))
            content.Value = objToStr(dr("content"))
            ' An empty stored info type leaves the dropdown on its first item; any other value is
            ' selected by value.
            Select Case objToStr(dr("infoType"))
                Case "" '不处理
                Case Else
                    ddlInfoType.SelectedValue = CStr(dt.Rows(0)("infoType"))
            End Select
            ViewState("title") = "编辑信息：" & objToStr(dr("title"))

        Else
            ToShowMsg("该信息不存在，或者不是你自己发布的信息！", "err")
        End If
    End Sub
    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        ' Apostrophes in the body become the HTML entity &#39;, so the text can sit inside the
        ' single-quoted SQL literal below.
        Dim subject As String = commFilter(tbSubject.Text.Trim)
        Dim docText As String = content.Value.Replace("'", "&#39;")
        ' The length limit is checked after that replacement, so each apostrophe in the body
        ' counts as five characters toward the 50000.
        If subject = "" Or docText = "" Then
            DisplayAlert("必须输入标题和正文！")
            Exit Sub
        ElseIf docText.Length > 50000 Then
            DisplayAlert("输入的内容太多，请删减或分拆后再提交！")
            Exit Sub
        End If
        Dim readers As String
        ' Full-width commas are normalised first and empty entries are dropped. For example,
        ' "A，B,," becomes {"A", "B"}.
        Dim users() As String = tbUsers.Text.Replace("，", ",").Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim userName, userID As String
        readers = ""
        For Each userName In users
            ' The current user's own name resolves from the session without a database lookup;
            ' names that resolve to "" are skipped below.
            If userName = Session("userInfo")("name") Then
                userID = CStr(Session("userInfo")("ID"))
            Else
                userID = DB.getIdByName(userName)
            End If
            If userID <> "" Then
                readers = readers & "|" & userID
            End If
        Next
        ' Resolved IDs 3 and 7 give "|3|7|". If names were typed but none resolved, readers falls
        ' back to the author's own ID alone; if the box is empty, readers stays "".
        If readers <> "" Then
            readers &= "|"
        ElseIf tbUsers.Text.Trim <> "" Then
            readers = "|" & Session("userInfo")("ID") & "|"
        End If

        Dim sqlStr As String
        Dim secLev As String = dplSecLev.SelectedItem.Text.Replace("'", "''")
        ' CStr of a Boolean yields "True" or "False", and that text is placed in the SQL without
        ' quotes.
        Dim enOpin As String = CStr(cbEnOpin.Checked)
        Dim strid As String = Me.Request.QueryString("id")
        Dim infoType As String = ddlInfoType.SelectedValue.Replace("'", "''")
        If IsNumeric(strid) Then
            ' The update is also limited by authorID, so it only changes the current user's own
            ' document. lastModify is set by the database's Now.
            sqlStr = "update docs set title='" & subject & "',content='" & docText & "',secLev='" & secLev & "',enOpin=" & enOpin & ",infoType = '" & infoType & "',readers = '" & readers & "',lastModify = Now where ID = " & strid & " and authorID = " & Session("userInfo")("ID")
            If DB.ExecuteNonQuery(sqlStr) Then
                ToShowMsg("保存成功！ <a href='board.aspx?listUrl=InfoCenter.aspx' target='_parent'>返回""信息中心""</a>", "succ")
            Else
                ToShowMsg("保存失败！", "err")
            End If
        Else
            ' authorID and authorName are taken from the session. The author name has its
            ' apostrophes doubled to fit the SQL literal.
            sqlStr = "insert into docs (title,content,authorID,authorName,secLev,enOpin,infoType,readers) " _
            & "values ('" & subject & "','" & docText & "'," & Session("userInfo")("ID") & ",'" _
            & Replace(CStr(Session("userInfo")("name")), "'", "''") & "','" & secLev & "'," & enOpin & ",'" & infoType & "','" & readers & "')"
            If DB.ExecuteNonQuery(sqlStr) Then
                ToShowMsg("信息已发布！ <a href='board.aspx?listUrl=InfoCenter.aspx' target='_parent'>返回""信息中心""</a>", "succ")
            Else
                ToShowMsg("发布失败！", "err")
            End If
        End If

    End Sub
    ''' <summary>
    ''' Reverses the encoding made in btnSubmit_Click: the "|"-delimited IDs are split with empty
    ''' entries dropped, each ID is looked up, and unknown IDs are skipped. For example, "|3|7|"
    ''' gives "name3,name7", and DBNull gives "".
    ''' </summary>
    Function getNames(ByVal obj As Object) As String
        If IsDBNull(obj) Then
            Return ""
        End If
        Dim userNames As String = ""
        Dim userIDs As String
        Dim userName As String
        Dim userID As String
        userIDs = CStr(obj)
        For Each userID In userIDs.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
            userName = DB.getNameById(userID)
            If userName <> "" Then
                userNames &= userName & ","
            End If
        Next
        ' Names are appended with a trailing comma each, so the last one is trimmed here.
        Return userNames.TrimEnd(","c)
    End Function


End Class
