' Stands in for the IE WebControls Toolbar (with ToolbarButton, ToolbarLabel, ToolbarSeparator).
' Buttons are links: a click runs the toolbar's client "onbuttonclick" code and, with AutoPostBack,
' posts back to raise ButtonClick with the clicked item as sender. Removed items and item texts are
' kept in ViewState, so they stay as code left them on later postbacks.
Imports System.Collections.ObjectModel

Namespace Microsoft.Web.UI.WebControls

    Public MustInherit Class ToolbarItem
        Friend Owner As ToolbarItemCollection

        Public Property ID As String = ""
        Public Property Text As String = ""
        Public Property AutoPostBack As Boolean = True

        ' Current position in the toolbar's Items; -1 once removed.
        Public ReadOnly Property Index As Integer
            Get
                Return Owner.IndexOf(Me)
            End Get
        End Property
    End Class

    Public Class ToolbarButton
        Inherits ToolbarItem
    End Class

    Public Class ToolbarLabel
        Inherits ToolbarItem
    End Class

    Public Class ToolbarSeparator
        Inherits ToolbarItem
    End Class

    Public Class ToolbarItemCollection
        Inherits Collection(Of ToolbarItem)

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ToolbarItem)
            MyBase.InsertItem(index, item)
            item.Owner = Me
        End Sub
    End Class

    <ParseChildren(True, "Items")>
    Public Class Toolbar
        Inherits IewcControl
        Implements IPostBackEventHandler

        Public Event ButtonClick As EventHandler

        Public ReadOnly Property Items As New ToolbarItemCollection()
        ' The items as the markup declares them; ViewState names items by their place here.
        Private _declared As List(Of ToolbarItem)

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            _declared = New List(Of ToolbarItem)(Items)
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim st As New ArrayList()
            For Each it As ToolbarItem In Items
                st.Add(New Pair(_declared.IndexOf(it), it.Text))
            Next
            Return New Pair(MyBase.SaveViewState(), st)
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim p As Pair = CType(savedState, Pair)
            MyBase.LoadViewState(p.First)
            Items.Clear()
            For Each s As Pair In CType(p.Second, ArrayList)
                Dim it As ToolbarItem = _declared(CInt(s.First))
                it.Text = CStr(s.Second)
                Items.Add(it)
            Next
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            For i As Integer = 0 To Items.Count - 1
                Dim it As ToolbarItem = Items(i)
                If TypeOf it Is ToolbarButton Then
                    Dim click As String = "if(iewcTb(this,'" & ClientID & "','" & it.ID & "'))" &
                        If(it.AutoPostBack, "{" & Page.ClientScript.GetPostBackEventReference(Me, i.ToString()) & "}", "{}") & "return false;"
                    writer.Write("<a href=""#"" class=""button"" onclick=""" & Attr(click) & """>" & it.Text & "</a> ")
                ElseIf TypeOf it Is ToolbarLabel Then
                    writer.Write("<span class=""label"">" & it.Text & "</span> ")
                Else
                    writer.Write("<span class=""sep"">|</span> ")
                End If
            Next
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim i As Integer
            If Integer.TryParse(eventArgument, i) AndAlso i >= 0 AndAlso i < Items.Count Then
                RaiseEvent ButtonClick(Items(i), EventArgs.Empty)
            End If
        End Sub
    End Class

End Namespace
