' Lists the child units and users of one unit as a browsable tree level and requires system-admin
' rights to view it. Page_Load reads the id and NodeTxt query values and stores them in NodeID and
' NodeTxt. It then binds one combined query of units and users to dlpre. makeUrl, makeID and
' dlpre_ItemDataBound shape each bound row by its IsUnit flag. btn2 goes up one level, relying on
' the NodeID that Page_Load has already set during the same postback.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class unit
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState

    Private designerPlaceholderDeclaration As System.Object

    Public NodeTxt, NodeID As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        '要求具有系统管理权限
        Dim userInfo = Session("userInfo")
        If Not userInfo("sysAdm") Then ToShowMsg("该页面要求具有系统管理权限!", "err")

        Context.Response.Cache.SetCacheability(HttpCacheability.NoCache)

        '显示指定ID节点下的下级节点（第一级节点=0）
        NodeID = Request.QueryString("id")
        NodeTxt = Request.QueryString("NodeTxt")

        '第一级节点特殊处理
        If NodeID = "" Then
            NodeID = "0"
            NodeTxt = IIf(Vars("comAbbName") = "", "公司", Vars("comAbbName"))
        End If

        '节点ID参数检查
        If Not IsNumeric(NodeID) Then
            ToShowMsg("页面调用参数错误!", "err")
            NodeID = "0"
        End If

        '联合读取子单位和子用户列表
        Dim selStr As String
        ' Units and users are merged into one list, with IsUnit telling them apart; the outer
        ' select lets the merged rows be sorted by group and then by sortNum.
        selStr = "select ID,unitname as NodeTxt,parentID,sortNum,true as IsUnit from units where parentID = " & NodeID
        selStr &= " union select ID,[name],unitid,sortNum,false from users where unitid = " & NodeID
        selStr = "select * from (" & selStr & ") order by IsUnit,sortNum"
        Dim dt As DataTable = DB.SelectToDT(selStr)

        If dt IsNot Nothing Then
            dlpre.DataSource = dt
            dlpre.DataBind()

            '根节点显示提示
            If NodeID = "0" And dt.Rows.Count < 2 Then
                phProm.Controls.Add(New LiteralControl("<div align='center' id='prom' style='margin-top:80px'><div style='border:#FC6 1px solid;background:#FFFDF0;height:50px;width:255px;padding:12px 6px 12px 14px;text-align:left;'><img src='images/info.gif' align='absmiddle' />请点击鼠标右键开始操作！&nbsp;&nbsp;&nbsp;<a href='javascript:showHelp()'>帮助</a></div></div>"))
            End If

        Else
            ToShowMsg("数据读取错误!", "err")
        End If
    End Sub


    '调用 url
    Public Function makeUrl(drv As DataRowView) As String
        ' A unit link reloads this page one level deeper, passing the unit's name on as the next
        ' caption; a user link opens that user's details in the parent frame.
        If drv("IsUnit") Then
            makeUrl = "loading.aspx?tourl=unit.aspx?id=" & drv("ID") & "&NodeTxt=" & Server.UrlEncode(drv("NodeTxt"))
        Else
            makeUrl = "javascript:parent.detail('usersAdm.aspx?IsUnit=false&id=" & drv("ID") & "');"
        End If
    End Function

    'makeID
    Public Function makeID(drv As DataRowView) As String
        ' The prefix keeps a unit and a user that share a numeric ID distinct, for example
        ' "Unit_5" versus "User_5"; the context-menu handlers use the same prefixes.
        makeID = IIf(drv("IsUnit"), "Unit_" & drv("ID"), "User_" & drv("ID"))
    End Function

    Private Sub dlpre_ItemDataBound(ByVal sender As Object, ByVal e As DataListItemEventArgs) Handles dlpre.ItemDataBound
        Dim drv As DataRowView = e.Item.DataItem
        Dim boxC As HtmlControls.HtmlContainerControl

        ' Header, footer and separator items have no data row, so only data items are styled.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            boxC = e.Item.FindControl("box")
            If boxC IsNot Nothing Then
                If drv("IsUnit") Then
                    boxC.Attributes.Add("class", "box unit")
                    boxC.Attributes.Add("oncontextmenu", "return unitmenu('Unit_" & drv("ID") & "','" & JsString(Convert.ToString(drv("NodeTxt"))) & "');")
                Else
                    boxC.Attributes.Add("class", "box user")
                    boxC.Attributes.Add("oncontextmenu", "return usermenu('User_" & drv("ID") & "');")
                End If
            End If
        End If

    End Sub

    '生成单引号 JavaScript 字符串内容
    Private Shared Function JsString(ByVal s As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In s
            If Char.IsLetterOrDigit(c) Then
                sb.Append(c)
            Else
                sb.Append("\u").Append(AscW(c).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

    Private Sub btn2_ServerClick(sender As Object, e As EventArgs) Handles btn2.ServerClick
        If NodeID = "0" Then Exit Sub

        ' Fetches the current unit plus its parent, so the filter below leaves the parent row if
        ' there is one.
        Dim dt As DataTable = DB.SelectToDT("select * from units where ID = " & NodeID & " or ID = (select parentID from units where ID=" & NodeID & ")")

        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            Dim dv As DataView = New DataView(dt)
            Dim ID, NodeTxt As String

            dv.RowFilter = "ID <> " & NodeID

            If dv.Count > 0 Then
                ID = dv(0)("ID")
                NodeTxt = dv(0)("unitname")
            Else
                ID = "0"
                NodeTxt = IIf(Vars("comAbbName") = "", "公司", Vars("comAbbName"))
            End If

            Response.Redirect("unit.aspx?id=" & ID & "&NodeTxt=" & Server.UrlEncode(NodeTxt))
        End If
    End Sub
End Class
