Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Composes and sends an internal message. It fills the recipient picker, can prefill from a reply
''' or forward, keeps pending attachments in ViewState across postbacks, and on submit inserts one
''' row into sms and moves the attachments into their final folder.
''' </summary>
Public Class SendMessagePage
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents tbSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents tbUsers As System.Web.UI.WebControls.TextBox
    Protected WithEvents dplUsers As System.Web.UI.WebControls.DropDownList
    Protected WithEvents content As FredCK.FCKeditorV2.FCKeditor
    Protected WithEvents UploadFile As System.Web.UI.HtmlControls.HtmlInputFile
    Protected WithEvents btnUpload As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cblFiles As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents btnDelFiles As System.Web.UI.WebControls.ImageButton
    Protected WithEvents filestr As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents tabFiles As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents btnSubmit As System.Web.UI.WebControls.Button
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' Set from the query string only on the first load, so it holds a value only during that
    ''' request.
    ''' </summary>
    Dim replyID As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not Page.IsPostBack Then
            replyID = Request.QueryString.Item("replyID")
            ' The session user's enUpload flag decides both the editor configuration here and,
            ' further down, whether the attachment table is shown.
            If Not Session("userInfo")("enUpload") Then
                content.CustomConfigurationsPath = Request.ApplicationPath.TrimEnd("/"c) & "/Fckeditor/disall.js"
            End If

            ' The client formVal() result is returned from onclick, so a false result stops the
            ' postback.
            Me.btnSubmit.Attributes.Add("onclick", "return formVal()")

            Me.dplUsers.DataSource = users
            Me.dplUsers.DataTextField = "name"
            Me.dplUsers.DataValueField = "ID"
            Me.dplUsers.DataBind()
            If Not Session("userInfo")("enUpload") Then
                tabFiles.Visible = False
            End If

            Dim item As System.Web.UI.WebControls.ListItem
            ' Each entry is inserted at index 0, so the last one inserted ends up first. The final
            ' order is 0, -1, -2, -3, then the bound users. The negative values are marked with
            ' the "func" class.
            item = New System.Web.UI.WebControls.ListItem("　→ 树形选择", "-3")
            item.Attributes("class") = "func"
            Me.dplUsers.Items.Insert(0, item)

            item = New System.Web.UI.WebControls.ListItem
            item.Value = -2
            item.Text = "　○  清除"
            item.Attributes("class") = "func"
            Me.dplUsers.Items.Insert(0, item)

            item = New System.Web.UI.WebControls.ListItem
            item.Value = -1
            item.Text = "　●  全选"
            item.Attributes("class") = "func"
            Me.dplUsers.Items.Insert(0, item)

            item = New System.Web.UI.WebControls.ListItem
            item.Value = 0
            item.Text = "-选择-"
            Me.dplUsers.Items.Insert(0, item)

            Me.dplUsers.Attributes.Add("onchange", "setUsers()")
            Me.tbUsers.ToolTip = "请输入消息的接收人，以逗号分隔。"

            ' A replyID in the query string prefills the recipient box with the name that matches
            ' that ID.
            If replyID <> "" Then
                Me.tbUsers.Text = DB.getNameById(replyID)
            End If

            If Not String.IsNullOrEmpty(Request.Item("fwid")) Then
                Dim dt As DataTable
                Dim fwid As Long
                ' A fwid that is not numeric leaves dt as Nothing, and the check below then skips
                ' the forward.
                If Long.TryParse(Request.Item("fwid"), fwid) Then
                    dt = DB.SelectToDT("select * from sms where ID = " & fwid)
                End If
                ' Users holds pipe-delimited IDs such as "|3|7|". The content and attachments are
                ' copied only when the current user appears there as a recipient or is the FromID
                ' sender.
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso (bc.MySub.objToStr(dt.Rows(0)("Users"), "").IndexOf("|" & Session("userInfo")("ID") & "|") > -1 Or dt.Rows(0)("FromID") = Session("userInfo")("ID")) Then
                    Me.content.Value = bc.MySub.objToStr(dt.Rows(0)("content"), "")
                    ' The forwarded message's attachment string is reused as it stands, so its
                    ' saveName#name| entries point to files that are already stored.
                    ViewState("strFiles") = bc.MySub.objToStr(dt.Rows(0)("Files"), "")
                    showFile()
                End If
            End If

            If Request("subject") IsNot Nothing Then
                tbSubject.Text = Request("subject")
            End If
        End If

    End Sub


    Sub showFile()
        Me.cblFiles.Items.Clear()
        ' An unset ViewState value counts as equal to "" here, so a page with no attachments skips
        ' parsing.
        If Me.ViewState("strFiles") <> "" Then
            Dim files() As String
            Dim item As System.Web.UI.WebControls.ListItem
            Dim file, fileName As String
            ' The string has the form "saveName#displayName|saveName#displayName|". The trailing
            ' pipe is trimmed first so the split gives no empty last entry.
            files = CType(Me.ViewState("strFiles"), String).TrimEnd("|"c).Split("|"c)
            For Each file In files
                fileName = ""
                ' Entries without a '#' or with an empty display name are skipped and never
                ' listed.
                If file.Split("#"c).Length > 1 Then
                    fileName = file.Split("#"c)(1)
                    If fileName <> "" Then
                        item = New System.Web.UI.WebControls.ListItem()
                        item.Text = fileName
                        item.Value = file.Split("#"c)(0)
                        Me.cblFiles.Items.Add(item)
                    End If
                End If
            Next
        End If
        ' The attachment row is shown only when at least one entry was listed.
        Me.filestr.Visible = CBool(Me.cblFiles.Items.Count > 0)
    End Sub

    Sub UpLoad(ByVal Src As Object, ByVal E As ImageClickEventArgs)
        '处理上传附件，并在附件列表中添加一个附件
        If Me.ViewState("strFiles") <> "" Then
            ' Every stored entry ends with "|", so three attachments split into four parts. A
            ' fourth upload is then refused.
            If CType(Me.ViewState("strFiles"), String).Split("|"c).Length > 3 Then
                DisplayAlert("每条消息最多允许粘贴三个附件，你已达到此限制！")
                Exit Sub
            End If
        End If
        ' Rejects an empty post and anything over 200,000,000 bytes.
        If UploadFile.PostedFile.ContentLength = 0 Or UploadFile.PostedFile.ContentLength > 200000000 Then
            DisplayAlert("未选择文件，或文件大小超过了限制(200MB)！")
        Else
            Dim FName As String = UploadFile.PostedFile.FileName '文件名称.扩展名
            ' The extension must match one in this list at the very end of the name, ignoring
            ' case. This also guarantees that the name contains a dot, which the Substring below
            ' relies on.
            Dim pattern As String = "\.(7z|aiff|asf|avi|bmp|csv|doc|fla|flv|gif|gz|gzip|jpeg|jpg|mid|mov|mp3|mp4|mpc|mpeg|mpg|ods|odt|pdf|png|ppt|pxd|qt|ram|rar|rm|rmi|rmvb|rtf|sdc|sitd|swf|sxc|sxw|tar|tgz|tif|tiff|txt|vsd|wav|wma|wmv|xls|xml|zip|docx|xlsx|pptx|psd|chm|dwg|cdr|iso|eps|ai)$"
            If Not Regex.IsMatch(FName, pattern, RegexOptions.IgnoreCase) Then
                DisplayAlert("不允许的文件类型！")
                Exit Sub
            End If

            Dim randomNum As Integer
            Dim saveName As String = ""

            Dim upOK As Boolean
            Try
                ' Gives an integer from 10000 to 99999, because Rnd() returns values in [0, 1).
                randomNum = CInt(Int((100000 - 10000) * Rnd()) + 10000)
                ' The date and time parts are joined without zero padding, and the random number
                ' follows. The original extension is added next, so the client's file name never
                ' becomes part of the server path.
                saveName = Year(Now) & Month(Now) & Day(Now) & Hour(Now) & Minute(Now) & Second(Now) & randomNum
                Dim nameParts() As String = Split(FName, ".")
                saveName = saveName & "." & nameParts(nameParts.Length - 1)
                ' The upload goes into TempFiles and stays there until the message is actually
                ' sent. If this save throws, upOK is left false.
                UploadFile.PostedFile.SaveAs(Server.MapPath(".") & "\TempFiles\" & saveName)

                upOK = True
            Catch
                upOK = False
            End Try

            If upOK Then
                Dim pathParts() As String
                Dim FileName As String
                Dim fn As String
                ' The posted name may include a client-side path, so only the part after the last
                ' backslash is kept. The extension is then removed to form the display name.
                pathParts = FName.Split("\"c)
                FileName = pathParts(pathParts.Length - 1)
                fn = FileName.Substring(0, FileName.LastIndexOf("."))
                ' Adds one entry in the saveName#displayName| form that showFile and
                ' btnSubmit_Click parse.
                Me.ViewState("strFiles") &= saveName + "#" + fn + "|"
                ' A new GUID key is used each time, so this script block is never skipped as a
                ' duplicate registration.
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), System.Guid.NewGuid.ToString, "uploading=false;", True)
            Else
                DisplayAlert("上传失败，请检查软件安装目录的权限设置!")
            End If
        End If
        ' Runs on every path except the two early exits, so the list reflects the current
        ' ViewState.
        showFile()
    End Sub


    Private Sub btnDelFiles_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnDelFiles.Click
        Dim item As ListItem
        Dim HaveChecked As Boolean
        Dim start As Integer
        Dim length As Integer
        For Each item In Me.cblFiles.Items
            If item.Selected Then
                ' The item's Value is the unique saveName, so its position marks the start of that
                ' entry. The entry's length runs up to and includes the next "|".
                start = CType(Me.ViewState("strFiles").IndexOf(item.Value), Integer)
                If start > -1 Then
                    length = CType(Me.ViewState("strFiles").Substring(start).IndexOf("|") + 1, Integer)
                    ' Only the ViewState record is removed. A file already saved in TempFiles is
                    ' left in place.
                    Me.ViewState("strFiles") = Me.ViewState("strFiles").Remove(start, length)
                End If
                HaveChecked = True
            End If
        Next
        If Not HaveChecked Then
            DisplayAlert("请选择要删除的附件！")
        End If
        showFile()
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        Dim receivers As String
        Dim i As Integer
        Dim str As String
        Dim invalidUsers As String
        Dim sql As String
        Dim sbj As String
        Dim cont As String
        ' Single quotes in the subject and content are swapped for look-alike characters before
        ' both are placed in single-quoted SQL literals.
        sbj = tbSubject.Text.Replace("'", "＇")
        cont = content.Value.Replace("'", "&#39;")
        If cont.Trim = "" Or sbj.Trim = "" Then
            DisplayAlert("必须输入主题和内容！")
        Else
            receivers = ""
            invalidUsers = ""

            If Me.tbUsers.Text <> "" Then

                Dim users() As String
                ' Full-width commas are turned into ASCII commas, so either kind can separate
                ' names. Blank entries from doubled commas are ignored.
                users = Me.tbUsers.Text.Trim.Replace("，", ",").Split(","c)
                For i = 0 To users.GetUpperBound(0)
                    If users(i) <> "" Then
                        str = DB.getIdByName(users(i))
                        ' An empty ID means the name was not matched, so it is collected for the
                        ' success notice instead of stopping the send.
                        If str = "" Then
                            invalidUsers += users(i) + "、"
                        Else
                            receivers += "|" + str
                        End If
                    End If
                Next i
            End If

            ' Each matched name adds "|" plus an ID, so fewer than two characters means no
            ' recipient was matched.
            If receivers.Length < 2 Then
                DisplayAlert("必须输入或选择有效的接收人！")
            Else
                ' The closing pipe makes the list look like "|3|7|", so every ID is bounded on
                ' both sides for the "|ID|" search at load time.
                receivers += "|"

                ' The same recipient list is written to both Users and oriUsers. The attachment
                ' string is stored with its quotes doubled.
                sql = "insert into sms (FromID,Users,oriUsers,subject,content,Files,sendTime) values (" & _
                      Session("userInfo")("ID") & ",'" & _
                      receivers & "','" & _
                      receivers & "','" & _
                      sbj & "','" & _
                      cont & "','" & _
                      Replace(CStr(ViewState("strFiles")), "'", "''") & "',Now)"

                ' When the insert fails the page returns early, and the temporary files stay where
                ' they are.
                If Not DB.ExecuteNonQuery(sql) Then
                    DisplayAlert("发送失败！")
                    Exit Sub
                Else
                    If Me.ViewState("strFiles") <> "" Then
                        Dim files() As String
                        Dim file As String
                        Dim serverFileName As String
                        files = CType(Me.ViewState("strFiles"), String).TrimEnd("|"c).Split("|"c)
                        For Each file In files
                            ' Only the server name before "#" is needed to find the temporary
                            ' file.
                            serverFileName = file.Split("#"c)(0)
                            If serverFileName <> "" Then
                                Dim f As FileInfo
                                f = New FileInfo(Server.MapPath(".") & "\TempFiles\" & serverFileName)
                                Try
                                    ' A missing temporary file is skipped, and a failed move is
                                    ' ignored, so the message still counts as sent.
                                    If f.Exists Then
                                        f.MoveTo(Server.MapPath(".") & "\UploadFiles\" & serverFileName)
                                    End If
                                Catch

                                End Try
                            End If

                        Next
                    End If

                End If

                ' The ignored names are listed without the trailing separator and only when there
                ' are any.
                str = "消息已成功发送！" & IIf(invalidUsers <> "", "下列不存在的接收人已忽略：<br>" + invalidUsers.TrimEnd("、"c), "")
                ToShowMsg(str + "<br><br><a href='board.aspx?listUrl=mymsg.aspx' target='_parent'>返回""我的消息""</a>", "succ")
            End If
        End If


    End Sub
End Class
