Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for a page that creates or edits one contact record, including an optional photo, a
''' group picked from the user's own group list, and a public/private flag. Page_Load reads the "id"
''' query value into ViewState: a numeric id loads that row through FillEditArea, and any other
''' value starts a new contact. Photo upload and delete postbacks keep the stored file name in
''' ViewState("pictName") so that getSQL can write it later. Both submit buttons build one INSERT or
''' UPDATE through getSQL, which returns an empty string when validation fails. The per-user
''' settings "enUpload", "contactClass" and "ID" are read from Session("userInfo").
''' </summary>
Public Class makeContact : Inherits bc.ClientSide : Implements System.Web.SessionState.IRequiresSessionState


#Region " Web 窗体设计器生成的代码 "

    'Web 窗体设计器所必需的
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If IsPostBack = False Then

            ' After a successful save, btnSubmit1 redirects here with refresh=true, so a new empty
            ' form appears and the script asks the parent frame's list to reload, if that frame
            ' exists.
            If Request.QueryString("refresh") = "true" Then
                Response.Write("<script>try{parent.listframe.dg_reload();}catch(e){}</script>")
            End If

            '为生日文本框添加时间拾取功能
            tbBirthday.Attributes.Add("ondblclick", "WdatePicker({dateFmt:'yyyy-MM-dd'});")
            tbBirthday.ToolTip = "双击该文本框选择日期"


            btnUpload.ToolTip = "粘贴选中的照片！"

            ' One permission flag controls the client upload button here and the editor
            ' configuration below, and UpLoad checks it again on the server.
            If Session("userInfo")("enUpload") Then
                btnUpload.Attributes.Add("onclick", "return chkFileType('" & UploadFile.ClientID & "');")
            Else
                btnUpload.Attributes.Add("onclick", "alert('你当前的权限不允许粘贴照片！');return false;")
                UploadFile.Disabled = True
            End If

            '显示照片
            imgPict.ToolTip = "照片预览"
            ibDelPict.ToolTip = "删除当前照片"

            '验证表单
            btnSubmit1.Attributes.Add("onclick", "return formVal()")
            btnSubmit2.Attributes.Add("onclick", "return formVal()")


            ' The current pipe-delimited group list is passed to the client editor;
            ' btnSaveCls_ServerClick rewrites this attribute after saving, so the editor opens
            ' with the new list.
            aEditCls.Attributes("onclick") = "EditOptions('Items','ItemSet','" & Session("userInfo")("contactClass") & "');"

            If Not Session("userInfo")("enUpload") Then
                comment.CustomConfigurationsPath = Request.ApplicationPath.TrimEnd("/"c) & "/Fckeditor/disall.js"
            End If

            Call dplClassBind()

            '增加name,post,org,address,zip,tel,fax,email,web,qq,msn,birthday的键盘遍历
            tbName.Attributes.Add("onkeydown", "moveFocus(null,'" & UploadFile.ClientID & "','" & tbPost.ClientID & "',null)")
            ' Each field passes four neighbouring client IDs to moveFocus, with null where there
            ' is no neighbour, so this chain must be edited whenever a field is added, removed or
            ' moved.
            tbPost.Attributes.Add("onkeydown", "moveFocus('" & tbName.ClientID & "','" & tbOrg.ClientID & "','" & tbOrg.ClientID & "','" & tbName.ClientID & "')")
            tbOrg.Attributes.Add("onkeydown", "moveFocus('" & tbPost.ClientID & "','" & tbAddress.ClientID & "','" & tbAddress.ClientID & "','" & tbPost.ClientID & "')")
            tbAddress.Attributes.Add("onkeydown", "moveFocus('" & tbOrg.ClientID & "','" & tbZip.ClientID & "','" & tbZip.ClientID & "','" & tbOrg.ClientID & "')")
            tbZip.Attributes.Add("onkeydown", "moveFocus('" & tbAddress.ClientID & "','" & tbTel.ClientID & "','" & tbTel.ClientID & "','" & tbAddress.ClientID & "')")
            tbTel.Attributes.Add("onkeydown", "moveFocus('" & tbZip.ClientID & "','" & tbFax.ClientID & "','" & tbFax.ClientID & "','" & tbZip.ClientID & "')")
            tbFax.Attributes.Add("onkeydown", "moveFocus('" & tbTel.ClientID & "','" & tbBirthday.ClientID & "','" & tbWeb.ClientID & "','" & tbTel.ClientID & "')")
            tbBirthday.Attributes.Add("onkeydown", "moveFocus('" & UploadFile.ClientID & "','" & tbWeb.ClientID & "','" & tbMsn.ClientID & "','" & tbFax.ClientID & "')")
            tbWeb.Attributes.Add("onkeydown", "moveFocus('" & tbFax.ClientID & "','" & tbMsn.ClientID & "','" & tbEmail.ClientID & "','" & tbBirthday.ClientID & "')")
            tbMsn.Attributes.Add("onkeydown", "moveFocus('" & tbBirthday.ClientID & "','" & tbEmail.ClientID & "','" & dplClass.ClientID & "','" & tbWeb.ClientID & "')")
            tbEmail.Attributes.Add("onkeydown", "moveFocus('" & tbWeb.ClientID & "','" & dplClass.ClientID & "','" & tbQQ.ClientID & "','" & tbMsn.ClientID & "')")
            tbQQ.Attributes.Add("onkeydown", "moveFocus('" & tbEmail.ClientID & "','" & dplBelong.ClientID & "',null,'" & dplClass.ClientID & "')")
            UploadFile.Attributes.Add("onkeydown", "moveFocus('" & tbName.ClientID & "','" & tbPost.ClientID & "','" & tbBirthday.ClientID & "','" & tbName.ClientID & "')")


            ' Keeping the id in ViewState lets later postbacks know whether they are editing
            ' (numeric id) or creating (anything else, including no id).
            ViewState("id") = Request.QueryString("id")
            If IsNumeric(ViewState("id")) = True Then        '编辑
                Call FillEditArea(ViewState("id"))
            Else                                            '新建
                ViewState("title") = "新建联系人"
            End If

        End If
    End Sub

    '绑定分类
    Sub dplClassBind()
        ' The stored list is split on "|", and empty entries are skipped, so "a||b|" gives the two
        ' items a and b.
        Dim itemArr As String() = bc.MySub.objToStr(Session("userInfo")("contactClass"), "").Split("|"c)
        Dim itemAL As New ArrayList
        For Each item As String In itemArr
            If item <> "" Then itemAL.Add(item)
        Next

        Me.dplClass.DataSource = itemAL
        Me.dplClass.DataBind()

        Dim li As New ListItem
        li.Value = ""
        li.Text = "-未分组-"
        ' The blank "-未分组-" entry is inserted after DataBind because DataBind would replace it;
        ' its empty value is saved as an empty class.
        Me.dplClass.Items.Insert(0, li)
    End Sub

    '填充编辑区
    Sub FillEditArea(ByVal id As String)
        Dim dr As DataRow
        Dim dt As DataTable

        ' The id is numeric here because Page_Load checks it with IsNumeric before calling this
        ' method.
        dt = DB.SelectToDT("select * from contact where ID = " & id)
        If dt Is Nothing Then
            ToShowMsg("数据读取错误！", "err")
        End If
        If dt.Rows.Count = 0 Then
            ToShowMsg("该联系人已不存在，可能已被删除！", "info")
        End If

        dr = dt.Rows(0)

        tbName.Text = bc.MySub.objToStr(dr("name"), "")
        tbPost.Text = bc.MySub.objToStr(dr("post"), "")
        tbOrg.Text = bc.MySub.objToStr(dr("org"), "")
        tbAddress.Text = bc.MySub.objToStr(dr("address"), "")
        tbZip.Text = bc.MySub.objToStr(dr("zip"), "")
        tbTel.Text = bc.MySub.objToStr(dr("tel"), "")
        tbFax.Text = bc.MySub.objToStr(dr("fax"), "")
        tbBirthday.Text = bc.MySub.objToStr(dr("birthday"), "")
        tbWeb.Text = bc.MySub.objToStr(dr("web"), "")
        tbMsn.Text = bc.MySub.objToStr(dr("msn"), "")
        tbEmail.Text = bc.MySub.objToStr(dr("email"), "")
        tbQQ.Text = bc.MySub.objToStr(dr("qq"), "")

        ' The photo cell may be DBNull; setPictureCtls handles that case and also records the file
        ' name in ViewState for later saves.
        Call setPictureCtls(dr("photo"))            '对图片相关控件的填充

        '设置分类选项
        bc.MySub.setSelected(dplClass, bc.MySub.objToStr(dr("class"), ""))

        ' The Boolean "pub" value becomes "True" or "False" and is lowercased, so the dplBelong
        ' item values must be "true" and "false".
        dplBelong.SelectedValue = CStr(dt.Rows(0).Item("pub")).ToLower

        comment.Value = bc.MySub.objToStr(dr("comment"), "")

        ViewState("title") = "编辑联系人：" & dt.Rows(0)("name")
    End Sub

    '设置有关照片的控件
    Sub setPictureCtls(ByVal obj As Object)
        Dim hasPicture As Boolean
        ' hasPicture stays False both for DBNull and for an empty name, so either case leaves the
        ' upload controls enabled.
        If Not IsDBNull(obj) Then hasPicture = obj <> ""

        If hasPicture Then
            ViewState("pictName") = obj
            ' The name is recorded in ViewState because getSQL writes it into the photo column,
            ' and ibDelPict_Click uses it to find the file.
            imgPict.ImageUrl = "img.aspx?rule=120&src=images\photo\" & obj

        Else
            ViewState("pictName") = ""

        End If

        ibDelPict.Visible = hasPicture
        btnUpload.Visible = Not hasPicture
        UploadFile.Disabled = hasPicture

    End Sub

    '上传头像
    Sub UpLoad(ByVal Src As Object, ByVal E As ImageClickEventArgs)

        ' The client onclick guard does not stop a postback from reaching this handler, so the
        ' upload permission is checked again here.
        If Not Session("userInfo")("enUpload") Then
            DisplayAlert("你无权进行该操作！")
            Exit Sub
        End If

        ' The limit is 1024 * 1024 * 2 = 2,097,152 bytes; an empty or missing file has a length of
        ' 0 and is also rejected.
        If UploadFile.PostedFile.ContentLength = 0 Or UploadFile.PostedFile.ContentLength > 1024 * 1024 * 2 Then
            DisplayAlert("粘贴照片失败。文件不存在，或大小超过了限制（2MB）！")
            Exit Sub
        End If

        Dim nameParts As String() = Split(UploadFile.PostedFile.FileName, ".")
        ' The extension is whatever follows the last dot, so "a.b.PNG" gives "png"; a name without
        ' a dot uses the whole name and fails the check below.
        Dim ext As String = nameParts(nameParts.Length - 1).ToLower

        '文件格式限制
        If ext <> "jpg" And ext <> "gif" And ext <> "png" And ext <> "jpeg" Then
            DisplayAlert("文件格式不符合要求，请重新选择文件！")
            Exit Sub
        End If

        ' The random name replaces the client's file name, so only the extension from the upload
        ' is kept.
        Dim newname As String = getRanNum() & "." & ext

        UploadFile.PostedFile.SaveAs(Me.Server.MapPath(".") & "\images\photo\" & newname)
        ' The new name is shown and kept in ViewState only; the record keeps its old photo value
        ' until a submit runs getSQL.
        Call setPictureCtls(newname)                 '对图片相关控件进行填充
    End Sub

    '产生随机数
    '结构：yyyymmddhhnnss + 5位数随机数
    Function getRanNum() As String
        Dim ranNum As Integer
        ' Rnd() is in [0,1), so Int(90000 * Rnd()) is 0 to 89999, and adding 10000 always gives a
        ' five-digit value from 10000 to 99999.
        ranNum = Int(90000 * Rnd()) + 10000
        ' The date and time parts are joined without zero padding, so a single-digit month or hour
        ' adds one digit and the total length varies.
        Return Year(Now()) & Month(Now()) & Day(Now()) & Hour(Now()) & Minute(Now()) & Second(Now()) & ranNum
    End Function

    '保存分类设置
    Private Sub btnSaveCls_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveCls.ServerClick
        ' Single quotes in the list are doubled for the SQL literal, but the session copy and the
        ' client attribute keep the original text.
        If DB.ExecuteNonQuery("update users set contactClass = '" & Me.dplItems.Value.Replace("'", "''") & "' where ID = " & Session("userInfo")("ID")) = True Then
            Session("userInfo")("contactClass") = Me.dplItems.Value
            Call dplClassBind()
            aEditCls.Attributes("onclick") = "EditOptions('Items','ItemSet','" & Me.dplItems.Value & "');"
        Else
            DisplayAlert("保存失败！请重新登录后再试。")
        End If

    End Sub

    Private Sub ibDelPict_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibDelPict.Click
        ' An empty pictName means there is no photo, so the click does nothing; a failed file
        ' delete is ignored, and the controls are still reset.
        If ViewState("pictName") <> "" Then
            Dim photoFile As New FileInfo(Me.Server.MapPath(".") & "\images\photo\" & ViewState("pictName"))
            If photoFile.Exists Then
                Try
                    photoFile.Delete()
                Catch ex As Exception
                End Try

            End If

            ViewState("pictName") = ""

            imgPict.ImageUrl = "images/nopict.gif"
            ibDelPict.Visible = False
            btnUpload.Visible = True
            UploadFile.Disabled = False

        End If
    End Sub

    ''' <summary>
    ''' Validates the name, then builds the full statement: an UPDATE of the ViewState id when it is
    ''' numeric, otherwise an INSERT with the same columns in the same order.
    ''' </summary>
    Function getSQL() As String
        ' 保存联系人
        Dim columns As String           '列
        Dim values As String            '数值

        Dim post, org, address, zip, tel, fax, birthday, web, msn, email, qq, [class], comment As String

        Dim pub As Boolean

        Dim name As String = bc.MySub.commFilter(tbName.Text.Trim)
        ' SelectedValue "true" or "false" is converted to a Boolean; when concatenated into SQL
        ' below, it becomes True or False.
        pub = dplBelong.SelectedValue

        Dim errMsg As String = ""  '错误信息

        If name = "" Then
            errMsg = "必须输入名称！"
        Else
            ' Duplicates are counted only among this user's contacts with the same name and the
            ' same pub flag, and the record being edited is excluded by its ID.
            Dim sameNameCount As Object = DB.ScalarToObj("select count(*) from contact where UserID=" & Session("userInfo")("ID") & " and [name]='" & name & "' and pub=" & pub & IIf(IsNumeric(ViewState("id")), " and ID<>" & ViewState("id"), ""))
            If IsDBNull(sameNameCount) = False Then
                If CType(sameNameCount, Integer) > 0 Then errMsg = "该联系人已存在！"
            End If
        End If

        If errMsg <> "" Then
            DisplayAlert(errMsg)
            ' Callers treat an empty string as "stop": the alert is already queued, and nothing is
            ' executed.
            Return ""
        End If

        ' firstChar comes from getSpell: an ASCII letter is kept, otherwise a letter is looked up
        ' from the name's first two encoded bytes, with "*" as the fallback.
        Dim firstChar As String = getSpell(name).ToUpper

        post = bc.MySub.commFilter(tbPost.Text.Trim)
        org = bc.MySub.commFilter(tbOrg.Text.Trim)
        address = bc.MySub.commFilter(tbAddress.Text.Trim)
        zip = bc.MySub.commFilter(tbZip.Text.Trim)
        tel = bc.MySub.commFilter(tbTel.Text.Trim)
        fax = bc.MySub.commFilter(tbFax.Text.Trim)
        birthday = bc.MySub.commFilter(tbBirthday.Text.Trim)
        web = bc.MySub.commFilter(tbWeb.Text.Trim)
        msn = bc.MySub.commFilter(tbMsn.Text.Trim)
        email = bc.MySub.commFilter(tbEmail.Text.Trim)
        qq = bc.MySub.commFilter(tbQQ.Text.Trim)
        [class] = bc.MySub.commFilter(dplClass.SelectedValue)
        ' In the rich-text comment, apostrophes become the HTML entity &#39; rather than being
        ' doubled, so the stored value stays valid inside the quoted SQL literal.
        comment = Me.comment.Value.Replace("'", "&#39;")

        columns = "firstChar,UserID,[name],post,org,address,zip,birthday,tel,fax,email,web,qq,msn,photo,class,comment,pub"
        values = "'" & firstChar & "',"
        ' An empty birthday is written as null; otherwise the text is wrapped in # # as a date
        ' literal, e.g. "1990-05-01" becomes #1990-05-01#.
        values &= Session("userInfo")("ID") & ",'" & name & "','" & post & "','" & org & "','" & address & "','" & zip & "'," & _
            IIf(birthday = "", "null", "#" & birthday & "#") & ",'" & _
            tel & "','" & fax & "','" & email & "','" & web & "','" & qq & "','" & msn & "','" & ViewState("pictName") & "','" & _
            [class] & "','" & comment & "'," & pub

        Return IIf( _
            IsNumeric(ViewState("id")) = True, _
            "update contact set firstChar='" & firstChar & "',UserID=" & Session("userInfo")("ID") & ",[name]='" & name & "',post='" & post & "',org='" & org & "',address='" & address & "',zip='" & zip & "',birthday=" & IIf(birthday = "", "null", "#" & birthday & "#") & _
            ",tel='" & tel & "',fax='" & fax & "',email='" & email & "',web='" & web & "',qq='" & qq & "',msn='" & msn & "',photo='" & ViewState("pictName") & "',class='" & [class] & "',comment='" & comment & "',pub=" & pub & " where ID = " & ViewState("id"), _
            "insert into contact (" & columns & ") values (" & values & ")" _
            )
    End Function

    Private Sub btnSubmit1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit1.Click
        Dim sql As String = getSQL()
        If sql = "" Then Exit Sub

        If DB.ExecuteNonQuery(sql) Then
            ' Redirecting here without an id opens a blank form for the next contact, and
            ' refresh=true makes Page_Load reload the parent list.
            Me.Response.Redirect("makeContact.aspx?refresh=true")
        Else
            DisplayAlert("保存失败！")
        End If

    End Sub

    Private Sub btnSubmit2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit2.Click
        Dim sql As String = getSQL()
        If sql = "" Then Exit Sub

        If DB.ExecuteNonQuery(sql) Then
            ' On success the message includes a script that sends the parent window back to the
            ' board, with the contact list as its list page.
            ToShowMsg("联系人已保存！<script>try{parent.location='board.aspx?listUrl=contactList.aspx';}catch(e){}</script>", "succ")
        Else
            DisplayAlert("保存失败！")
        End If
    End Sub

    Function getSpell(ByVal str As String) As String
        ' An empty name gives "*", the same value used when no letter can be found.
        If str = "" Then Return "*"

        Dim strChar As String = str.Substring(0, 1)
        If strChar >= "A" And strChar <= "Z" Or strChar >= "a" And strChar <= "z" Then
            Return strChar
        End If

        ' For text that does not start with an ASCII letter, the first two bytes of the string in
        ' the system default encoding form one code: for example, bytes 176 and 161 give 176 * 256
        ' + 161 = 45217.
        Dim arrCN As Byte() = Text.Encoding.Default.GetBytes(str)
        If arrCN.Length > 1 Then
            Dim intCode As Integer
            Dim intCN As Integer = arrCN(0)
            intCode = (intCN << 8) + arrCN(1)
            Dim arr As Integer() = New Integer(25) {45217, 45253, 45761, 46318, 46826, _
                47010, 47297, 47614, 48119, 48119, 49062, 49324, 49896, 50371, 50614, _
                50622, 50906, 51387, 51446, 52218, 52698, 52698, 52698, 52980, 53689, _
                54481}
            ' The code is matched against ascending ranges [arr(i), arr(i+1)), and the last range
            ' ends at 55290; a match returns the letter with code 65 + i, so 45217 returns "A".
            ' Equal neighbouring bounds make empty ranges, so indices 8, 20 and 21 never match.
            For i As Integer = 0 To 25
                Dim intFCode As Integer = arr(i)
                Dim intECode As Integer = 55290
                If i <> 25 Then intECode = arr(i + 1)

                If intFCode <= intCode And intECode > intCode Then
                    Return Text.Encoding.Default.GetString(New Byte(0) {65 + i})
                End If
            Next
        End If

        ' Reached for a single-byte non-letter, or for a code outside all ranges.
        Return "*"
    End Function

End Class
