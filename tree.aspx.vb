Imports System.Web.SessionState
Imports Microsoft.Web.UI.WebControls

Partial Public Class tree
    Inherits bc.ClientSide
    Implements IRequiresSessionState

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' An unauthenticated request gets an error message through ToShowMsg; the tree setup below
        ' is not guarded by this check.
        If Not Request.IsAuthenticated Then ToShowMsg("请登录后进行相关操作！", "err")
        If Not IsPostBack Then
            ' The root label falls back to a fixed text when Vars("comAbbName") is empty.
            Dim newOrgName As String = IIf(Vars("comAbbName") = "", "公司", Vars("comAbbName"))
            tvOrg.Nodes(0).Text = newOrgName
            tvOrg.Nodes(0).Checked = True
            ' Building starts at id "0", so the top level holds users whose unitid is 0 and units
            ' whose parentID is 0.
            initTree(tvOrg.Nodes(0).Nodes, "0")
        End If

    End Sub

    ''' <summary>
    ''' Fills Nds with users of unit parentID (sorted by sortNum), then each child unit, recursing
    ''' into that unit's own nodes.
    ''' </summary>
    Public Sub initTree(ByRef Nds As TreeNodeCollection, ByVal parentID As String)
        Nds.Clear()
        Dim Dv As DataView
        ' When "from" is "maketask", users come from Session("assignUsers") instead of users.
        If Request("from") = "maketask" Then
            Dv = New DataView(CType(Session("assignUsers"), DataTable))
        Else
            Dv = New DataView(users)
        End If
        Dv.Sort = "sortNum"
        ' parentID goes into the filter unquoted, so it must be numeric text.
        Dv.RowFilter = "unitid=" & parentID
        Dim tmpNode As TreeNode
        For Each DRV As DataRowView In Dv

            tmpNode = New TreeNode()
            tmpNode.ID = "User_" & DRV("ID") '修改了以及允许的编辑，为User_加的ID标识
            tmpNode.Text = DRV("name")
            tmpNode.Checked = False
            Nds.Add(tmpNode)
        Next

        Dv = New DataView(units)
        Dv.RowFilter = "parentID=" & parentID
        For Each DRV As DataRowView In Dv
            tmpNode = New TreeNode()
            tmpNode.ID = "Unit_" & DRV("ID")
            tmpNode.Text = DRV("unitname")
            tmpNode.ImageUrl = "images/off.gif"
            tmpNode.Checked = True

            Nds.Add(tmpNode)
            Me.initTree(Nds(Nds.Count - 1).Nodes, DRV("ID"))
        Next
        ' A node left with no users and no subunits removes itself, so empty units are pruned.
        If Nds.Count = 0 Then
            CType(Nds.Parent, TreeNode).Remove()
        End If
    End Sub

End Class
