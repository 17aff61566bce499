' Shows one section of a help page chosen by the "subject" query value. Page_Load looks up the
' page control whose ID equals that value, makes it visible and writes a heading taken from
' getSubjectCN. If the value is absent, empty or matches no control, lblMsg shows an error text
' instead. The panels declared below are the sections such a query can reveal.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
''' <summary>
''' 帮助页面
''' </summary>
''' <remarks></remarks>
Public Class help
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    Protected WithEvents subject_txt As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents index As System.Web.UI.WebControls.Panel
    Protected WithEvents orgTree As System.Web.UI.WebControls.Panel
    Protected WithEvents usersAdm As System.Web.UI.WebControls.Panel
    Protected WithEvents InfoEdit As System.Web.UI.WebControls.Panel
    Protected WithEvents InfoCenter As System.Web.UI.WebControls.Panel
    Protected WithEvents tasklist As System.Web.UI.WebControls.Panel
    Protected WithEvents myCalendar As System.Web.UI.WebControls.Panel
    Protected WithEvents contactList As System.Web.UI.WebControls.Panel
    Protected WithEvents makeTask As System.Web.UI.WebControls.Panel
    Protected WithEvents makeCalendar As System.Web.UI.WebControls.Panel
    Protected WithEvents msg As System.Web.UI.WebControls.Panel
    Protected WithEvents makeContact As System.Web.UI.WebControls.Panel
    Protected WithEvents unit As System.Web.UI.WebControls.Panel
    Protected WithEvents msms As System.Web.UI.WebControls.Panel
    Protected WithEvents mail As System.Web.UI.WebControls.Panel
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

#Region "Web Form 设计器生成的代码 "
    Private designerPlaceholderDeclaration As Object

    Protected WithEvents templetEdit As System.Web.UI.WebControls.Panel
    Protected WithEvents templet As System.Web.UI.WebControls.Panel
    Protected WithEvents searchInAll As System.Web.UI.WebControls.Panel
    Protected WithEvents searchInTem As System.Web.UI.WebControls.Panel
    Protected WithEvents SaveCond As System.Web.UI.WebControls.Panel
    Protected WithEvents prodforedit As System.Web.UI.WebControls.Panel
    Protected WithEvents prodtree As System.Web.UI.WebControls.Panel
    Protected WithEvents admin As System.Web.UI.WebControls.Panel

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '该调用是 Web 窗体设计器所必需的。
        '不要删除或移动该行。
        InitializeComponent()
    End Sub

    '注意: 以下过程是 Web 窗体设计器所必需的
    '可以使用 Web 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '--将此页面设置为不缓存，立即过期
        Response.Cache.SetCacheability(System.Web.HttpCacheability.NoCache)

        ' QueryString gives Nothing when the key is absent; VB compares Nothing to "" as equal, so
        ' a missing and an empty subject both take the "missing parameter" branch.
        Dim sid As String = Request.QueryString("subject")
        If sid <> "" Then
            ' Any control ID on the page can match here, not only the help panels. The result is
            ' typed Object, so setting Visible below relies on late binding.
            Dim subj As Object = Me.Page.FindControl(sid)
            If Not subj Is Nothing Then
                subj.Visible = True
                ' The heading is a dash followed by the section title, e.g. subject=tasklist gives
                ' " - 查看和管理我的任务".
                Me.subject_txt.InnerHtml = " - " & getSubjectCN(sid)
            Else
                Me.lblMsg.Text = "<br><br><br>没有对应的帮助文档!"
                Me.lblMsg.Visible = True
            End If


        Else
            Me.lblMsg.Text = "调用帮助时缺少参数!"
            Me.lblMsg.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Maps a section ID to its display title. Page_Load only calls it with a non-empty ID that
    ''' exists on the page.
    ''' </summary>
    Public Function getSubjectCN(subj As String) As String
        ' Lowercasing makes the match ignore case, so "InfoCenter" and "infocenter" both return
        ' the same title.
        Select Case subj.ToLower
            Case "infocenter"
                Return "信息中心"
            Case "tasklist"
                Return "查看和管理我的任务"
            Case "mycalendar"
                Return "查看和管理我的日程"
            Case "contactlist"
                Return "查看和管理联系人"
            Case "maketask"
                Return "新建或编辑任务"
            Case "makecalendar"
                Return "新建或编辑日程"
            Case "msg"
                Return "发送消息"
            Case "mail"
                Return "发送邮件"
            Case "msms"
                Return "发送手机短信"
            Case "makecontact"
                Return "编辑联系人"
            Case "orgtree"
                Return "组织机构"
            Case "usersadm"
                Return "用户权限设置"
            Case "unit"
                Return "机构和人员维护"
            Case "infoedit"
                Return "信息发布"
            Case Else
                ' IDs without their own case, such as "templet" or "index", get a generic title
                ' joined from bc.ClientSide.Vars entries "comAbbName" and "sysName" plus " V2.5".
                Return bc.ClientSide.Vars("comAbbName") & bc.ClientSide.Vars("sysName") & " V2.5"
        End Select
    End Function

End Class
