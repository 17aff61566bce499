' Stands in for the IE WebControls TreeView (with TreeNode, TreeNodeCollection).
' Renders nested lists: a +/- toggle, an optional check box (CheckBoxes), and a link to NavigateUrl
' (in Target). Pressing a node selects it client side; the selected index ("0.1.2") posts back in a
' hidden field as SelectedNodeIndex. The whole node tree is kept in ViewState.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Namespace Microsoft.Web.UI.WebControls

    <ParseChildren(True, "Nodes")>
    Public Class TreeNode
        Friend Owner As TreeNodeCollection

        Public Property ID As String = ""
        Public Property Text As String = ""
        Public Property ImageUrl As String = ""
        Public Property NavigateUrl As String = ""
        Public Property Checked As Boolean
        Public Property Expanded As Boolean
        Public Property DefaultStyle As CssCollection

        Public ReadOnly Property Nodes As TreeNodeCollection

        Public Sub New()
            Nodes = New TreeNodeCollection(Me)
        End Sub

        ' The TreeNode or TreeView holding this node.
        Public ReadOnly Property Parent As Object
            Get
                Return If(Owner Is Nothing, Nothing, Owner.Parent)
            End Get
        End Property

        ' The collection the node was added to; still returned after that collection is cleared.
        Public Function GetSiblingNodeCollection() As TreeNodeCollection
            Return Owner
        End Function

        Public Function GetNodeIndex() As String
            Dim p As TreeNode = TryCast(Parent, TreeNode)
            Return If(p Is Nothing, "", p.GetNodeIndex() & ".") & Owner.IndexOf(Me)
        End Function

        Public Sub Remove()
            Owner.Remove(Me)
        End Sub
    End Class

    Public Class TreeNodeCollection
        Inherits Collection(Of TreeNode)

        ' The TreeNode or TreeView that holds the collection.
        Public ReadOnly Property Parent As Object

        Public Sub New(ByVal holder As Object)
            Parent = holder
        End Sub

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TreeNode)
            MyBase.InsertItem(index, item)
            item.Owner = Me
        End Sub
    End Class

    <ParseChildren(True, "Nodes")>
    Public Class TreeView
        Inherits IewcControl
        Implements IPostBackDataHandler

        Public ReadOnly Property Nodes As TreeNodeCollection

        Public Sub New()
            Nodes = New TreeNodeCollection(Me)
        End Sub

        Public Property CheckBoxes As Boolean
        ' Frame or window that node links open in.
        Public Property Target As String = ""

        ' Comes back with each postback in the hidden field.
        Public Property SelectedNodeIndex As String = "0"

        ' index is dotted: "0.1.2" is the third child of the second child of the first root node.
        ' Nothing when no node has that index.
        Public Function GetNodeFromIndex(ByVal index As String) As TreeNode
            Dim nds As TreeNodeCollection = Nodes
            Dim nd As TreeNode = Nothing
            Dim i As Integer
            For Each part As String In index.Split("."c)
                If Not Integer.TryParse(part, i) OrElse i < 0 OrElse i >= nds.Count Then Return Nothing
                nd = nds(i)
                nds = nd.Nodes
            Next
            Return nd
        End Function

        Protected Overrides Function SaveViewState() As Object
            Return New Pair(MyBase.SaveViewState(), SaveNodes(Nodes))
        End Function

        Private Shared Function SaveNodes(ByVal nds As TreeNodeCollection) As ArrayList
            Dim st As New ArrayList()
            For Each nd As TreeNode In nds
                st.Add(New Object() {nd.ID, nd.Text, nd.ImageUrl, nd.NavigateUrl, nd.Checked, nd.Expanded,
                                     If(nd.DefaultStyle Is Nothing, Nothing, nd.DefaultStyle.ToString()), SaveNodes(nd.Nodes)})
            Next
            Return st
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim p As Pair = CType(savedState, Pair)
            MyBase.LoadViewState(p.First)
            LoadNodes(Nodes, CType(p.Second, ArrayList))
        End Sub

        ' Nodes declared in markup are reused in place, so their page fields stay valid.
        Private Shared Sub LoadNodes(ByVal nds As TreeNodeCollection, ByVal st As ArrayList)
            While nds.Count > st.Count
                nds.RemoveAt(nds.Count - 1)
            End While
            For i As Integer = 0 To st.Count - 1
                If i = nds.Count Then nds.Add(New TreeNode())
                Dim nd As TreeNode = nds(i)
                Dim s() As Object = CType(st(i), Object())
                nd.ID = CStr(s(0)) : nd.Text = CStr(s(1)) : nd.ImageUrl = CStr(s(2)) : nd.NavigateUrl = CStr(s(3))
                nd.Checked = CBool(s(4)) : nd.Expanded = CBool(s(5))
                nd.DefaultStyle = If(s(6) Is Nothing, Nothing, New CssCollection(CStr(s(6))))
                LoadNodes(nd.Nodes, CType(s(7), ArrayList))
            Next
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.Write("<input type=""hidden"" id=""" & ClientID & "_sel"" name=""" & UniqueID & """ value=""" & Attr(SelectedNodeIndex) & """ />")
            RenderNodes(writer, Nodes, "", True)
        End Sub

        Private Sub RenderNodes(ByVal w As HtmlTextWriter, ByVal nds As TreeNodeCollection, ByVal prefix As String, ByVal shown As Boolean)
            w.Write("<ul" & If(shown, "", " style=""display:none""") & ">")
            For i As Integer = 0 To nds.Count - 1
                Dim nd As TreeNode = nds(i)
                Dim idx As String = prefix & i
                w.Write("<li data-id=""" & Attr(nd.ID) & """>")
                If nd.Nodes.Count > 0 Then
                    w.Write("<span class=""toggle"" onclick=""iewcTvX(this,'" & ClientID & "')"">" & If(nd.Expanded, "-", "+") & "</span>")
                End If
                If CheckBoxes Then
                    w.Write("<input type=""checkbox"" value=""" & Attr(nd.ID) & """" & If(nd.Checked, " checked=""checked""", "") & " />")
                End If
                w.Write("<a data-index=""" & idx & """" & If(idx = SelectedNodeIndex, " class=""selected""", "") &
                        " href=""" & Attr(If(nd.NavigateUrl = "", "javascript:void(0)", nd.NavigateUrl)) & """" &
                        If(Target = "", "", " target=""" & Attr(Target) & """") &
                        If(nd.DefaultStyle Is Nothing, "", " style=""" & Attr(nd.DefaultStyle.ToString()) & """") &
                        " onmousedown=""iewcTvSel(this,'" & ClientID & "')"">")
                If nd.ImageUrl <> "" Then w.Write("<img src=""" & Attr(ResolveUrl(nd.ImageUrl)) & """ alt="""" />")
                w.Write(HttpUtility.HtmlEncode(nd.Text) & "</a>")
                If nd.Nodes.Count > 0 Then RenderNodes(w, nd.Nodes, idx & ".", nd.Expanded)
                w.Write("</li>")
            Next
            w.Write("</ul>")
        End Sub

        ''' <summary>
        ''' In this stub a selection change raises no event, because LoadPostData always returns
        ''' False and RaisePostDataChangedEvent is empty, unlike the IE WebControls TreeView, which
        ''' raises SelectedIndexChange. The rendered check boxes have no name, so Checked never
        ''' changes on postback.
        ''' </summary>
        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim v As String = postCollection(postDataKey)
            If v IsNot Nothing Then SelectedNodeIndex = v
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub
    End Class

End Namespace
