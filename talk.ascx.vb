Imports System.Data
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Partial Class talk
    Inherits System.Web.UI.UserControl

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '不要删除或移动以下行。
        InitializeComponent()
    End Sub

#End Region

    Public Property TaskID() As Integer
        Get
            ' ViewState gives Nothing until the key is set, and a stored 0 also compares equal to
            ' Nothing here, so the getter writes 0 first and CInt always receives a value.
            If Me.ViewState("TaskID") = Nothing Then
                Me.ViewState("TaskID") = 0
            End If
            Return CInt(Me.ViewState("TaskID"))
        End Get
        Set(ByVal value As Integer)
            ViewState("TaskID") = value
        End Set
    End Property
    Public Property IsMaker() As Boolean
        Get
            ' Same seeding as TaskID: a missing entry becomes False before the CBool conversion.
            If Me.ViewState("IsMaker") = Nothing Then
                Me.ViewState("IsMaker") = False
            End If
            Return CBool(Me.ViewState("IsMaker"))
        End Get
        Set(ByVal value As Boolean)
            ViewState("IsMaker") = value
        End Set
    End Property
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Replies are bound only on the first request; after a postback the repeater keeps its own
        ' state, and DelReply and btnReply_Click rebind themselves.
        If Not IsPostBack Then
            BindReplys()
            If IsMaker Then cbOnlyForMaker.Visible = False
            ' Users without the upload flag get a restricted editor configuration; TrimEnd stops a
            ' root application path "/" from producing "//Fckeditor/disall.js".
            If Not Session("userInfo")("enUpload") Then content.CustomConfigurationsPath = Request.ApplicationPath.TrimEnd("/") & "/Fckeditor/disall.js"
        End If
    End Sub


    ''' <summary>
    ''' Loads the replies for TaskID in ID order. A reply with OnlyForMaker set is returned only to
    ''' its author or to the task's maker. The query adds the UserName and MakerID columns that
    ''' makeName and rptReplys_ItemDataBound read.
    ''' </summary>
    Public Sub BindReplys()
        Dim sqlReply As String = "select ID,UserID,Content,TimeMark,OnlyForMaker,(select [name] from users where ID = a.UserID) as UserName, " _
            & "(select MakerID from wf where ID = a.TaskID) as MakerID from talkAboutTask a where TaskID = " & TaskID _
            & " and (OnlyForMaker = false or UserID = " & Session("userInfo")("ID") _
            & " or exists (select * from wf where ID = a.TaskID and MakerID = " & Session("userInfo")("ID") & ")) order by ID"
        Dim dt As DataTable = (New bc.DataCls).SelectToDT(sqlReply)
        rptReplys.DataSource = dt
        rptReplys.DataBind()
    End Sub

    Private Sub rptReplys_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptReplys.ItemDataBound
        Dim ibDelReply As ImageButton = CType(e.Item.FindControl("ibDelReply"), ImageButton)
        ibDelReply.Visible = False
        ' Each digit of the enDelReply setting is a permission rule, tried in order. For "13",
        ' rule 1 checks authorship and, if that fails, rule 3 checks sysAdm. A character that is
        ' not a digit makes Integer.Parse throw. A digit outside 1–3 leaves visibility unchanged.
        For Each ch As Char In bc.ClientSide.Vars("enDelReply")
            Select Case Integer.Parse(ch.ToString())
                Case 3 '系统管理员可删所有人的回复
                    ibDelReply.Visible = Session("userInfo")("sysAdm")
                Case 1 '可删除自己的回复
                    Try
                        ibDelReply.Visible = (e.Item.DataItem("UserID") = Session("userInfo")("ID"))
                    Catch ex As Exception
                        ibDelReply.Visible = False
                    End Try
                Case 2 'maker可删除自己任务的所有回复
                    ibDelReply.Visible = (e.Item.DataItem("MakerID") = Session("userInfo")("ID"))
            End Select
            ' Stopping at the first rule that grants deletion keeps a later rule from setting the
            ' button back to hidden.
            If ibDelReply.Visible Then Exit For
        Next
        If ibDelReply.Visible Then
            ' The reply ID travels in CommandArgument so DelReply knows which row to remove.
            ibDelReply.CommandArgument = e.Item.DataItem("ID")
            ibDelReply.Attributes("onclick") = "return confirm('确定要删除该回复吗？');"
        End If
    End Sub
    Public Function makeName(ByVal dr As DataRowView) As String
        Dim ret As String
        Dim sms As String
        Dim mobilePhone As String
        ' The name becomes an SMS link only when SMS is enabled globally and the current user may
        ' send it.
        If bc.ClientSide.Vars("enSms") And Session("userInfo")("allowSendSms") Then
            Dim uid As String = dr("UserID")
            ' The phone number is looked up by UserID in the cached users table.
            mobilePhone = bc.MySub.objToStr(bc.ClientSide.users.Compute("max([mobilePhone])", "ID=" & uid), "")
            ' Numbers shorter than 11 characters fall back to the plain name.
            If mobilePhone.Length >= 11 Then
                sms = "<a href='javascript:void(0);' title='给他/她发送手机短信' onclick='return top.sendsms(""" & mobilePhone & """);'>"
                ret = sms & dr("UserName") & "</a>"
            Else
                ret = dr("UserName")
            End If
        Else
            ret = dr("UserName")
        End If
        Return ret
    End Function

    Public Sub DelReply(ByVal sender As Object, ByVal e As ImageClickEventArgs)
        Dim ID As String = CType(sender, WebControls.ImageButton).CommandArgument
        Dim dc As New bc.DataCls
        Dim replyID As Integer
        ' A CommandArgument that is not an integer skips the delete, but the list is still
        ' rebound.
        If Integer.TryParse(ID, replyID) Then
            dc.ExecuteNonQuery("delete from talkAboutTask where ID = " & replyID)
        End If
        BindReplys()
    End Sub

    Private Sub btnReply_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReply.Click
        ' Single quotes become the HTML entity so the text fits inside the quoted SQL literal; the
        ' stored content keeps that entity.
        Dim content As String = Me.content.Value.Replace("'", "&#39;")
        Dim sql As String = "insert into talkAboutTask (TaskID,UserID,Content,OnlyForMaker) values (" _
            & TaskID & "," & Session("userInfo")("ID") & ",'" & content & "'," & cbOnlyForMaker.Checked.ToString & ")"
        Dim dc As New bc.DataCls
        ' The list is rebound only when ExecuteNonQuery's result evaluates as true.
        If dc.ExecuteNonQuery(sql) Then
            BindReplys()
        End If
    End Sub
End Class
