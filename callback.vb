' On each load the page fills three repeaters for the user whose ID is in Session("userInfo"):
' incomplete tasks, new messages and new schedule entries. Each comes from its own stored
' procedure. The three bind methods share one pattern: open the shared DB.Conn, fill a DataTable,
' close the connection in Finally, then show either the repeater or its empty-state label. Each
' method opens and closes the connection itself, so they can run in any order.
Imports System.Data
Imports System.Data.OleDb

Public Class callback
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState


#Region " Web 窗体设计器生成的代码 "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents nonerec As System.Web.UI.WebControls.Label
    Protected WithEvents Repeater1 As System.Web.UI.WebControls.Repeater
    Protected WithEvents more1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents norc As System.Web.UI.WebControls.Label
    Protected WithEvents Repeater3 As System.Web.UI.WebControls.Repeater
    Protected WithEvents more3 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents nosms As System.Web.UI.WebControls.Label
    Protected WithEvents Repeater2 As System.Web.UI.WebControls.Repeater
    Protected WithEvents more2 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm

    Private designerPlaceholderDeclaration As System.Object

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call makeIncomplete()
        Call smsBind()
        Call rcBind()
    End Sub

    Public Sub makeIncomplete()
        Dim table As New DataTable
        Dim hasRecord As Boolean
        Dim da As New OleDb.OleDbDataAdapter("Incomplete", DB.Conn)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        ' Session("userInfo") must already hold a value indexable by "ID"; its ID is passed as the
        ' integer @uid argument.
        With da.SelectCommand.Parameters.Add("@uid", OleDbType.Integer)
            .Direction = ParameterDirection.Input
            .Value = Session("userInfo")("ID")
        End With
        ' Open sits outside the Try, so a failure to connect is not caught here and propagates out
        ' of Page_Load.
        DB.Conn.Open()
        Try
            da.Fill(table)
        Catch ex As Exception
            ' A read failure only shows the error message. If no rows were loaded, the empty-state
            ' branch below runs as if the user had no tasks.
            ToShowMsg("数据读取错误！", "err")
        Finally
            DB.Conn.Close()
        End Try

        hasRecord = table.Rows.Count > 0
        If hasRecord Then
            Repeater1.DataSource = table
            Repeater1.DataBind()
            ' The "more" link stays visible only with seven or more rows. For example, 5 rows
            ' hides it and 7 rows keeps it. Setting visibility rather than Visible keeps its
            ' layout space.
            If table.Rows.Count < 7 Then
                more1.Style("visibility") = "hidden"
            End If
        Else
            nonerec.Text = "暂无待办任务。"
            more1.Style("visibility") = "hidden"
        End If
        ' These two lines make exactly one of the label and the repeater visible.
        nonerec.Visible = Not hasRecord
        Repeater1.Visible = hasRecord
    End Sub

    Public Sub smsBind()

        Dim table As New DataTable
        Dim hasRecord As Boolean
        Dim da As New OleDb.OleDbDataAdapter("getNewSMS", DB.Conn)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        With da.SelectCommand.Parameters.Add("@uid", OleDbType.Integer)
            .Direction = ParameterDirection.Input
            .Value = Session("userInfo")("ID")
        End With
        DB.Conn.Open()
        Try
            da.Fill(table)
        Catch ex As Exception
            ToShowMsg("数据读取错误！", "err")
        Finally
            DB.Conn.Close()
        End Try

        hasRecord = table.Rows.Count > 0
        If hasRecord Then
            Repeater2.DataSource = table
            Repeater2.DataBind()
            ' This uses the same seven-row threshold as the task list.
            If table.Rows.Count < 7 Then
                more2.Style("visibility") = "hidden"
            End If
        Else
            nosms.Text = "目前没有新的消息。"
            more2.Style("visibility") = "hidden"
        End If
        nosms.Visible = Not hasRecord
        Repeater2.Visible = hasRecord

    End Sub

    Public Sub rcBind()

        Dim table As New DataTable
        Dim hasRecord As Boolean
        Dim da As New OleDb.OleDbDataAdapter("getNewRc", DB.Conn)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        With da.SelectCommand.Parameters.Add("@uid", OleDbType.Integer)
            .Direction = ParameterDirection.Input
            .Value = Session("userInfo")("ID")
        End With
        DB.Conn.Open()
        Try
            da.Fill(table)
        Catch ex As Exception
            ToShowMsg("数据读取错误！", "err")
        Finally
            DB.Conn.Close()
        End Try

        hasRecord = table.Rows.Count > 0
        If hasRecord Then
            Repeater3.DataSource = table
            Repeater3.DataBind()
            ' This uses the same seven-row threshold for schedule entries.
            If table.Rows.Count < 7 Then
                more3.Style("visibility") = "hidden"
            End If
        Else
            norc.Text = "近期没有日程安排。"
            more3.Style("visibility") = "hidden"
        End If
        norc.Visible = Not hasRecord
        Repeater3.Visible = hasRecord

    End Sub

    ''' <summary>
    ''' A value that is not a date returns "blue". A date at or before the current time returns
    ''' "#CC3333", and a later date returns "blue". For example, yesterday's date gives "#CC3333".
    ''' </summary>
    Public Function setColor(ByVal t) As String
        If Not IsDate(t) Then Return "blue"
        Return IIf(t <= Now, "#CC3333", "blue")
    End Function
End Class
