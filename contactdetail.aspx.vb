Imports System.Data
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports bc

Public Class contactDetail
    Inherits ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents lblName As Global.System.Web.UI.WebControls.Label
    Protected WithEvents imgPict As Global.System.Web.UI.WebControls.Image
    Protected WithEvents lblPost As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblOrg As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblAddress As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblZip As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblTel As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblBirthday As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblFax As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblMsn As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblWeb As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblClass As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblEmail As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblQQ As Global.System.Web.UI.WebControls.Label
    Protected WithEvents content As Global.System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    Private designerPlaceholderDeclaration As System.Object

    Private contactid As String

    Protected ReadOnly Property Profile() As Global.System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, Global.System.Web.Profile.DefaultProfile)
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        contactid = Me.Request.QueryString("id")
        ' IsNumeric accepts values such as "1.5" or " 12", so passing this check does not
        ' guarantee an integer; fillDetail parses the value again on its own.
        If Not IsNumeric(contactid) Then
            ToShowMsg("参数错误！", "err")
        End If
        ' contactid is set on every request, but the controls are filled only on the first
        ' request.
        If Not IsPostBack Then
            fillDetail(contactid)
        End If
    End Sub

    Public Sub fillDetail(ByVal theId As String)
        Dim dt As DataTable
        Dim idValue As Long
        ' TryParse leaves idValue at 0 when the text is not a whole number. For example, "42"
        ' gives 42, while "1.5" or "abc" gives 0. Only that integer's text is placed into the
        ' query.
        Long.TryParse(theId, idValue)
        dt = DB.SelectToDT("select * from contact where ID = " & idValue.ToString())
        If dt Is Nothing Then
            ToShowMsg("数据库读取错误！", "err")
        End If
        If dt.Rows.Count = 0 Then
            ToShowMsg("该联系人不存在，可能已被删除！", "err")
        End If
        If Not IsPostBack Then
            ' A contact is visible when its pub field is true or its UserID equals the ID held in
            ' Session("userInfo"). VB's And does not short-circuit, so the session value is read
            ' even for public rows.
            If Not dt.Rows(0)("pub") And (dt.Rows(0)("UserID") <> Session("userInfo")("ID")) Then
                ToShowMsg("你无权查看该联系人！", "err")
            End If
        End If

        lblBirthday.Text = textOrSpace(dt.Rows(0)("birthday"))
        lblName.Text = textOrSpace(dt.Rows(0)("name"))
        lblOrg.Text = textOrSpace(dt.Rows(0)("org"))
        lblPost.Text = textOrSpace(dt.Rows(0)("post"))
        lblAddress.Text = textOrSpace(dt.Rows(0)("address"))
        lblZip.Text = textOrSpace(dt.Rows(0)("zip"))
        lblTel.Text = textOrSpace(dt.Rows(0)("tel"))
        lblFax.Text = textOrSpace(dt.Rows(0)("fax"))
        ' Email and web go through makeLink, which returns markup rather than plain text. An empty
        ' value becomes &nbsp;, as textOrSpace does for the other fields.
        Dim email As String = objToStr(dt.Rows(0)("email"), "")
        lblEmail.Text = IIf(email = "", "&nbsp;", makeLink(email, "email"))
        Dim web As String = objToStr(dt.Rows(0)("web"), "")
        lblWeb.Text = IIf(web = "", "&nbsp;", makeLink(web, "web"))
        lblMsn.Text = textOrSpace(dt.Rows(0)("msn"))
        lblQQ.Text = textOrSpace(dt.Rows(0)("qq"))
        lblClass.Text = textOrSpace(dt.Rows(0)("class"))
        ' The comment column is assigned as HTML, with &nbsp; used when it is null or empty.
        content.InnerHtml = objToStr(dt.Rows(0)("comment"), "&nbsp;")
        Dim photo As Object
        photo = dt.Rows(0)("photo")
        ' A null photo and an empty photo both show the placeholder image. The DBNull test runs
        ' before the string comparison.
        If IsDBNull(photo) Then
            imgPict.ImageUrl = "images/nopict.gif"
        ElseIf photo = "" Then
            imgPict.ImageUrl = "images/nopict.gif"
        Else
            ' The shown image is served by img.aspx with rule=120 and the backslash path. The
            ' anchor below points to the file under images/photo.
            imgPict.ImageUrl = "img.aspx?rule=120&src=images\photo\" & photo
            Dim photoLink As New HtmlControls.HtmlAnchor
            photoLink.HRef = "images/photo/" & photo
            photoLink.Target = "_blank"
            imgPict.Style.Item("border") = "0"
            ' The anchor is appended to the image's parent before the image is removed, because
            ' after Remove imgPict.Parent no longer gives that container. The wrapped image ends
            ' up last among the parent's controls.
            imgPict.Parent.Controls.Add(photoLink)
            imgPict.Parent.Controls.Remove(imgPict)
            photoLink.Controls.Add(imgPict)
        End If
        ViewState("title") = "联系人：" & objToStr(dt.Rows(0)("name"), "")
    End Sub

    ''' <summary>
    ''' Null or empty values become "&amp;nbsp;", and every other value is HTML-encoded.
    ''' </summary>
    Private Function textOrSpace(ByVal obj As Object) As String
        Dim s As String = objToStr(obj, "")
        If s = "" Then Return "&nbsp;"
        Return Server.HtmlEncode(s)
    End Function

    ''' <summary>
    ''' Returns "" for null or empty input. Otherwise the regex tests the raw text, and the
    ''' HTML-encoded text is used as both the link target and the link label. When the test fails,
    ''' only the encoded text is returned.
    ''' </summary>
    Public Function makeLink(ByVal obj As Object, ByVal mode As String) As String
        If IsDBNull(obj) Then
            makeLink = ""
        ElseIf obj = "" Then
            makeLink = ""
        Else
            Dim strRegex As String
            Dim encoded As String = Server.HtmlEncode(CStr(obj))
            If mode = "email" Then
                strRegex = "^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$"
                makeLink = IIf(Regex.IsMatch(obj, strRegex, RegexOptions.IgnoreCase), "<a href=""mailto:" & encoded & """>" & encoded & "</a>", encoded)
            Else
                strRegex = "^http:\/\/([\w.]+\/?)\S*"
                makeLink = IIf(Regex.IsMatch(obj, strRegex, RegexOptions.IgnoreCase), "<a href=""" & encoded & """ target=""_blank"">" & encoded & "</a>", encoded)
            End If
        End If
    End Function

End Class
