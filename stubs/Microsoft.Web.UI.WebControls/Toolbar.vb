' Stands in for the IE WebControls Toolbar (with ToolbarButton, ToolbarLabel, ToolbarSeparator).
' Buttons are links: a click runs the toolbar's client "onbuttonclick" code and, with AutoPostBack,
' posts back to raise ButtonClick with the clicked item as sender. Removed items and item texts are
' kept in ViewState, so they stay as code left them on later postbacks.
Imports System.Collections.ObjectModel
Imports System.Web.UI.WebControls

Namespace Microsoft.Web.UI.WebControls

    Public MustInherit Class ToolbarItem
        Friend Owner As ToolbarItemCollection
        Friend Origin As Integer = -1

        Public Property ID As String = ""
        Public Property Text As String = ""
        Public Property ImageUrl As String = ""
        Public Property AutoPostBack As Boolean = True

        ' Current position in the toolbar's Items.
        Public ReadOnly Property Index As Integer
            Get
                Return If(Owner Is Nothing, -1, Owner.IndexOf(Me))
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

        Protected Overrides Sub RemoveItem(ByVal index As Integer)
            Me(index).Owner = Nothing
            MyBase.RemoveItem(index)
        End Sub
    End Class

    <ParseChildren(True, "Items"), PersistChildren(False)>
    Public Class Toolbar
        Inherits WebControl
        Implements IPostBackEventHandler

        Public Event ButtonClick As EventHandler

        Private ReadOnly _items As New ToolbarItemCollection()

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public ReadOnly Property Items As ToolbarItemCollection
            Get
                Return _items
            End Get
        End Property

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            For i As Integer = 0 To _items.Count - 1
                _items(i).Origin = i
            Next
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim st As New ArrayList()
            For Each it As ToolbarItem In _items
                st.Add(New Pair(it.Origin, it.Text))
            Next
            Return New Pair(MyBase.SaveViewState(), st)
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim p As Pair = CType(savedState, Pair)
            MyBase.LoadViewState(p.First)
            Dim all As New List(Of ToolbarItem)(_items)
            _items.Clear()
            For Each s As Pair In CType(p.Second, ArrayList)
                Dim it As ToolbarItem = all(CInt(s.First))
                it.Text = CStr(s.Second)
                _items.Add(it)
            Next
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            IewcScript.Register(Me)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            For i As Integer = 0 To _items.Count - 1
                Dim it As ToolbarItem = _items(i)
                Dim img As String = If(it.ImageUrl = "", "", "<img src=""" & Attr(ResolveUrl(it.ImageUrl)) & """ alt="""" />")
                If TypeOf it Is ToolbarButton Then
                    Dim click As String = "if(iewcTb(this,'" & ClientID & "','" & it.ID & "'))" &
                        If(it.AutoPostBack, "{" & Page.ClientScript.GetPostBackEventReference(Me, i.ToString()) & "}", "{}") & "return false;"
                    writer.Write("<a href=""#"" class=""button"" onclick=""" & Attr(click) & """>" & img & it.Text & "</a> ")
                ElseIf TypeOf it Is ToolbarLabel Then
                    writer.Write("<span class=""label"">" & img & it.Text & "</span> ")
                Else
                    writer.Write("<span class=""sep"">|</span> ")
                End If
            Next
        End Sub

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim i As Integer
            If Integer.TryParse(eventArgument, i) AndAlso i >= 0 AndAlso i < _items.Count Then
                RaiseEvent ButtonClick(_items(i), EventArgs.Empty)
            End If
        End Sub
    End Class

End Namespace
