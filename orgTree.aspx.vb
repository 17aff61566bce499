Imports System.Data.OleDb
Imports System.Web

''' <summary>
''' Shows the organisation as a tree of units and users and lets an administrator reorder siblings
''' and move items to a new parent, writing each change to the units and users tables. initTree
''' rebuilds any node collection from the cached units and users tables, placing child units first
''' (Checked = True, recursing into each) and then users sorted by sortNum (Checked = False). Two
''' hidden fields carry client state between postbacks: srcIndex holds the selected node's index
''' path (such as "0.1.3") and idxToMove holds the node chosen for moving. After every successful
''' write the handlers call DB.RefreshUsers, then rebuild the tree and reselect a node with
''' setSltedNode so the view matches the database.
''' </summary>
Public Class orgTree
    Inherits bc.ClientSide
    Implements System.Web.SessionState.IRequiresSessionState
#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Index path of the node currently selected on the client; it is the destination for paste and
    ''' the item for up/down.
    ''' </summary>
    Protected WithEvents srcIndex As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Index path of the node chosen for moving; cleared after a successful paste.
    ''' </summary>
    Protected WithEvents idxToMove As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnReloadTV As System.Web.UI.WebControls.Button
    Protected WithEvents btnPaste As System.Web.UI.HtmlControls.HtmlInputButton

    Protected WithEvents btnUp As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents btnDown As System.Web.UI.HtmlControls.HtmlInputButton
    Protected Unit_0 As Microsoft.Web.UI.WebControls.TreeNode
    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object

#End Region
    Protected WithEvents tvOrg As Microsoft.Web.UI.WebControls.TreeView
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents btnOpen As System.Web.UI.HtmlControls.HtmlInputButton

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not Session("userInfo")("sysAdm") Then

            ToShowMsg("该页面要求具有数据维护权限!", "err")
        End If
        ' No caching, so a reload always shows the current tree rather than a stale copy.
        Response.Cache.SetCacheability(HttpCacheability.NoCache)
        If Not IsPostBack Then

            ' "0" is the parentID of top-level units and the unitid of users at the top level, so
            ' the whole tree is built under the root node.
            Me.initTree(Me.tvOrg.Nodes(0).Nodes, "0")
            Me.tvOrg.Attributes("oncontextmenu") = "showmenu();"
            Me.tvOrg.Attributes("oncollapse") = "hidemenu();"
            Me.tvOrg.Attributes("onexpand") = "hidemenu();"
            Me.tvOrg.Attributes("onselectedindexchange") = "return false;"
            With Me.tvOrg.Nodes(0)
                Dim cnName As String
                ' Falls back to the literal label when the configured abbreviation is empty.
                cnName = IIf(Vars("comAbbName") = "", "公司", Vars("comAbbName"))
                .Text = cnName
                ' The node text is encoded inside the unit.aspx URL, and that whole URL is encoded
                ' again so it arrives at board.aspx as a single listUrl value.
                .NavigateUrl = "board.aspx?listUrl=" + Me.Server.UrlEncode("unit.aspx?id=0&NodeTxt=" + Me.Server.UrlEncode(cnName))
            End With
        End If
    End Sub


    ''' <summary>
    ''' Clears Nds and refills it with the children of parentID, recursing depth-first through
    ''' units. Within one collection all units come before all users, which up/down relies on.
    ''' </summary>
    Public Sub initTree(ByRef Nds As Microsoft.Web.UI.WebControls.TreeNodeCollection, ByVal parentID As String)
        Dim Nd As Microsoft.Web.UI.WebControls.TreeNode
        Dim strStyle As String
        Nds.Clear()

        Dim dv As New DataView(units)
        dv.RowFilter = "parentID=" + parentID
        Dim drv1 As DataRowView
        Dim drv2 As DataRowView
        For Each drv1 In dv
            Nd = New Microsoft.Web.UI.WebControls.TreeNode

            Nd.ID = "Unit_" & drv1("ID")
            Nd.Text = drv1("unitname")
            Nd.ImageUrl = "images/off.gif"
            ' Checked is used as a unit/user flag, not a checkbox: True marks a unit and False
            ' marks a user. The up/down handlers compare it to stop a move across the unit/user
            ' boundary.
            Nd.Checked = True
            Nd.NavigateUrl = "board.aspx?listUrl=" + Me.Server.UrlEncode("unit.aspx?id=" & drv1("ID") & "&NodeTxt=" & Me.Server.UrlEncode(drv1("unitname")))
            Nds.Add(Nd)
            ' Recurses into the node just added, so the depth of the tree follows the parentID
            ' chain in the units table.
            Me.initTree(Nds(Nds.Count - 1).Nodes, drv1("ID"))
        Next
        dv = New DataView(users)
        dv.Sort = "sortNum"
        dv.RowFilter = "unitid=" + parentID
        For Each drv2 In dv
            Nd = New Microsoft.Web.UI.WebControls.TreeNode
            Nd.ID = "User_" & drv2("ID")
            ' Rectors are shown bold and system administrators orange; a user who is both gets
            ' both styles.
            strStyle = IIf(drv2("IsRector"), "font-weight:bold;", "")
            If drv2("sysAdm") Then
                strStyle = strStyle & "color:#f60;"
            End If
            If strStyle <> "" Then

                Nd.DefaultStyle = New Microsoft.Web.UI.WebControls.CssCollection(strStyle)

            End If
            Nd.Text = drv2("name")
            Nd.NavigateUrl = "board.aspx?listUrl=" + Me.Server.UrlEncode("usersAdm.aspx?IsUnit=false&id=" & drv2("ID"))
            Nd.Checked = False
            Nds.Add(Nd)
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds the whole tree from the cached tables and restores the client's selection.
    ''' </summary>
    Public Sub tvreload(ByVal sender As Object, ByVal e As EventArgs)
        Me.initTree(Me.tvOrg.Nodes(0).Nodes, "0")
        setSltedNode(srcIndex.Value)
    End Sub

    ''' <summary>
    ''' Moves a unit or user one place among its siblings by swapping sortNum with its neighbour.
    ''' The siblings are reloaded from the database ordered by sortNum, not taken from the tree. It
    ''' returns False only when nothing is found or the swap fails, and True when the item is
    ''' already at the edge.
    ''' </summary>
    Public Function UpDownNode(ByVal direc As String, ByVal itemid As String) As Boolean
        Dim blnUnit As Boolean
        Dim pk As String
        Dim tabName As String
        Dim sql As String
        ' Node IDs have the form "Unit_<id>" or "User_<id>"; the prefix picks the table and the
        ' text after "_" is the key.
        blnUnit = itemid.IndexOf("Unit") = 0
        pk = itemid.Substring(itemid.IndexOf("_") + 1)
        Dim dt As DataTable
        If blnUnit Then
            tabName = "units"
            sql = "select * from units where parentID = (select parentID from units where ID = " + pk + ") order by sortNum"
        Else
            tabName = "users"
            sql = "select * from users where unitid = (select unitid from users where ID = " + pk + ") order by sortNum"
        End If
        dt = DB.SelectToDT(sql)
        If dt Is Nothing Then
            Return False
        ElseIf dt.Rows.Count = 0 Then
            Return False
        ElseIf dt.Rows.Count = 1 Then
            Return True
        End If
        Dim i As Integer
        For i = 0 To dt.Rows.Count - 1

            ' Example: siblings with IDs A, B, C and sortNum 1, 3, 7. Moving B "up" calls
            ' swapSortNum(B, A, 3, 1), so B gets 1 and A gets 3.
            If dt.Rows(i)("ID") = pk Then
                If direc = "up" Then
                    If i = 0 Then
                        Return True
                    Else
                        Return swapSortNum(pk, dt.Rows(i - 1)("ID"), dt.Rows(i)("sortNum"), dt.Rows(i - 1)("sortNum"), tabName)
                    End If
                Else
                    If i = dt.Rows.Count - 1 Then
                        Return True
                    Else
                        Return swapSortNum(pk, dt.Rows(i + 1)("ID"), dt.Rows(i)("sortNum"), dt.Rows(i + 1)("sortNum"), tabName)
                    End If
                End If
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Gives ID1 the value SortNum2 and ID2 the value SortNum1 in one transaction, so both rows
    ''' change or neither does. On an exception it rolls back and returns False by default. The
    ''' connection is opened here and always closed in Finally.
    ''' </summary>
    Public Function swapSortNum(ByVal ID1 As Integer, ByVal ID2 As Integer, ByVal SortNum1 As Integer, ByVal SortNum2 As Integer, ByVal tabName As String) As Boolean
        Dim strSql As String
        Dim cmd As OleDbCommand
        Dim sngTrans As OleDbTransaction
        strSql = "update " & tabName & " set sortNum = " & SortNum2 & " where ID = " & ID1
        cmd = New OleDbCommand(strSql, DB.Conn)
        cmd.Connection.Open()
        sngTrans = DB.Conn.BeginTransaction
        cmd.Transaction = sngTrans

        Try

            cmd.ExecuteNonQuery()
            cmd.CommandText = "update " & tabName & " set sortNum = " & SortNum1 & " where ID = " & ID2
            cmd.ExecuteNonQuery()
            sngTrans.Commit()
            Return True
        Catch ex As Exception

            sngTrans.Rollback()
        Finally
            cmd.Connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Calls the getMaxSortNum_Unit stored procedure for the highest sortNum among the children of
    ''' parentID. It returns 0 when there are none (DBNull) and -1 if the call throws, so a caller
    ''' adding 1 gets 1 or 0.
    ''' </summary>
    Public Function getMaxSortNum(ByVal parentID As String) As Integer
        Dim i As Integer = 0
        Dim cmd As New OleDbCommand("getMaxSortNum_Unit", DB.Conn)
        cmd.CommandType = CommandType.StoredProcedure
        Dim sp As OleDbParameter
        sp = cmd.Parameters.Add("@PID", OleDbType.Char)
        sp.Direction = ParameterDirection.Input
        sp.Value = parentID
        DB.Conn.Open()
        Try

            Dim val As Object
            val = cmd.ExecuteScalar
            If Not IsDBNull(val) Then

                i = val
            End If
        Catch ex As Exception

            i = -1
        Finally
            DB.Conn.Close()
        End Try
        Return i
    End Function

    ''' <summary>
    ''' Moves the node in idxToMove under the node in srcIndex, making it the last child by giving
    ''' it max sortNum + 1.
    ''' </summary>
    Private Sub btnPaste_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPaste.ServerClick
        Dim idxToMove As String
        Dim srcIndex As String
        Dim srcNode As Microsoft.Web.UI.WebControls.TreeNode
        Dim desNode As Microsoft.Web.UI.WebControls.TreeNode
        Dim done As Boolean
        Dim intSortNum As Integer
        Dim srcId As String
        Dim desId As String
        idxToMove = Me.idxToMove.Value
        srcIndex = Me.srcIndex.Value
        ' Skips the move when nothing is chosen, when the root is chosen, when source and
        ' destination are the same, or when the destination lies inside the moved node. Example:
        ' moving "0.2" into "0.2.1" is refused, but moving it into "0.21" is allowed because that
        ' path does not start with "0.2.".
        If idxToMove = "" Or idxToMove = "0" Or srcIndex = "" Or idxToMove = srcIndex Or srcIndex.IndexOf(idxToMove & ".") = 0 Then

        Else
            srcNode = Me.tvOrg.GetNodeFromIndex(idxToMove)
            desNode = Me.tvOrg.GetNodeFromIndex(srcIndex)
            srcId = srcNode.ID.Substring(srcNode.ID.IndexOf("_") + 1)
            desId = desNode.ID.Substring(desNode.ID.IndexOf("_") + 1)
            If srcNode.ID.IndexOf("Unit") = 0 Then

                intSortNum = getMaxSortNum(desId) + 1
                done = DB.ExecuteNonQuery("update units set sortNum = " & intSortNum & ",parentID = " & desId & " where ID = " & srcId)
            Else
                intSortNum = getMaxSortNum_User(desId) + 1
                done = DB.ExecuteNonQuery("update users set sortNum = " & intSortNum & ",unitid = " & desId & " where ID = " & srcId)
                ' Keeps the session copy of the signed-in user in step when that user moves
                ' themselves.
                If srcId = Session("userInfo")("ID") Then

                    Session("userInfo")("sortNum") = intSortNum
                    Session("userInfo")("unitid") = desId
                End If
            End If


            If done Then

                DB.RefreshUsers()
                Me.initTree(Me.tvOrg.Nodes(0).Nodes, "0")
                ' The destination is expanded so the moved item is visible under it.
                setSltedNode(srcIndex, True)
                Me.idxToMove.Value = ""
                RefreshCache()
            Else
                DisplayAlert("操作失败！")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the highest sortNum of users in the unit, or 0 when the unit has none or the query
    ''' throws.
    ''' </summary>
    Public Function getMaxSortNum_User(ByVal unitid As String) As Integer
        Dim maxnum As Integer = 0
        Try

            Dim val As Object
            val = DB.ScalarToObj("SELECT max(sortNum) FROM users where unitid = " + unitid)
            If Not Convert.IsDBNull(val) Then
                maxnum = val
            End If
        Catch ex As Exception
        End Try
        Return maxnum
    End Function
    Private Sub btnUp_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUp.ServerClick
        ' Paths shorter than two characters are empty or the root "0", which has no siblings to
        ' swap with.
        If srcIndex.Value.Length < 2 Then

        Else
            Dim nd As Microsoft.Web.UI.WebControls.TreeNode
            Dim idxN As Integer
            Dim done As Boolean
            nd = tvOrg.GetNodeFromIndex(srcIndex.Value)
            idxN = nd.GetSiblingNodeCollection.IndexOf(nd)
            If idxN > 0 Then
                ' Neighbours with different Checked values are a unit and a user, so nothing is
                ' swapped and the selection is only restored.
                If nd.Checked <> nd.GetSiblingNodeCollection()(idxN - 1).Checked Then

                    Me.setSltedNode(srcIndex.Value)
                Else
                    done = UpDownNode("up", nd.ID)

                    If done Then
                        Dim par As Microsoft.Web.UI.WebControls.TreeNode

                        par = nd.Parent
                        DB.RefreshUsers()
                        ' Only the parent's child list is rebuilt, using the key after "_" in the
                        ' parent's ID as parentID.
                        Me.initTree(par.Nodes, par.ID.Substring(par.ID.IndexOf("_") + 1))
                        ' After the swap the moved item sits at position idxN-1 in the rebuilt
                        ' siblings, so that node is selected.
                        setSltedNode(nd.GetSiblingNodeCollection()(idxN - 1).GetNodeIndex())

                    Else
                        DisplayAlert("操作失败！")
                        setSltedNode(srcIndex.Value)
                    End If
                End If

            Else
                setSltedNode(srcIndex.Value)
            End If
        End If
    End Sub

    Private Sub btnDown_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDown.ServerClick
        If srcIndex.Value.Length < 2 Then

        Else

            Dim nd As Microsoft.Web.UI.WebControls.TreeNode
            Dim idxN As Integer
            Dim done As Boolean
            nd = tvOrg.GetNodeFromIndex(srcIndex.Value)
            idxN = nd.GetSiblingNodeCollection.IndexOf(nd)
            ' The last sibling cannot move down; the selection is restored instead.
            If idxN < nd.GetSiblingNodeCollection.Count - 1 Then
                If nd.Checked <> nd.GetSiblingNodeCollection()(idxN + 1).Checked Then

                    Me.setSltedNode(srcIndex.Value)
                Else
                    done = UpDownNode("down", nd.ID)

                    If done Then
                        Dim par As Microsoft.Web.UI.WebControls.TreeNode

                        par = nd.Parent

                        DB.RefreshUsers()
                        Me.initTree(par.Nodes, par.ID.Substring(par.ID.IndexOf("_") + 1))
                        ' The moved item is now at idxN+1 in the rebuilt siblings.
                        setSltedNode(nd.GetSiblingNodeCollection()(idxN + 1).GetNodeIndex())

                    Else
                        DisplayAlert("操作失败！")
                        setSltedNode(srcIndex.Value)
                    End If
                End If

            Else
                setSltedNode(srcIndex.Value)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Selects the node at index path idx, expanding it when asked and every ancestor node so it is
    ''' visible.
    ''' </summary>
    Public Sub setSltedNode(ByVal idx As String, Optional ByVal expand As Boolean = False)
        Try
            Dim nd As Microsoft.Web.UI.WebControls.TreeNode
            nd = Me.tvOrg.GetNodeFromIndex(idx)

            If expand Then

                nd.Expanded = True
            End If
            Dim pNode As Object = nd.Parent
            ' The walk stops when Parent is no longer a TreeNode, which is when it reaches the
            ' tree itself.
            Do While TypeOf pNode Is Microsoft.Web.UI.WebControls.TreeNode
                CType(pNode, Microsoft.Web.UI.WebControls.TreeNode).Expanded = True
                pNode = pNode.Parent
            Loop
            Me.tvOrg.SelectedNodeIndex = idx
        Catch ex As Exception

        End Try
    End Sub

End Class
