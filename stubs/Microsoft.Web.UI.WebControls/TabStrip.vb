' Stands in for the IE WebControls TabStrip (with Tab) and MultiPage (with PageView).
' Tabs are links; a click stores the tab's index in a hidden field, shows the matching PageView of the
' MultiPage named by TargetID and, with AutoPostBack, posts back to raise SelectedIndexChange.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Web.UI.WebControls

Namespace Microsoft.Web.UI.WebControls

    Public Class Tab
        Public Property Text As String = ""
    End Class

    <ParseChildren(True, "Items")>
    Public Class TabStrip
        Inherits IewcControl
        Implements IPostBackDataHandler

        Public Event SelectedIndexChange As EventHandler

        Public ReadOnly Property Items As New Collection(Of Tab)

        Public Property SelectedIndex As Integer
            Get
                Dim o As Object = ViewState("SelectedIndex")
                Return If(o Is Nothing, 0, CInt(o))
            End Get
            Set(ByVal value As Integer)
                ViewState("SelectedIndex") = value
            End Set
        End Property

        Public Property AutoPostBack As Boolean = True

        ' ID of the MultiPage whose PageView follows the selected tab.
        Public Property TargetID As String = ""

        Private Function Target() As MultiPage
            If TargetID = "" Then Return Nothing
            Return TryCast(NamingContainer.FindControl(TargetID), MultiPage)
        End Function

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Dim mp As MultiPage = Target()
            If mp IsNot Nothing Then mp.SelectedIndex = SelectedIndex
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim mp As MultiPage = Target()
            Dim click As String = "iewcTab(this,'" & ClientID & "',{0},'" & If(mp Is Nothing, "", mp.ClientID) & "');" &
                If(AutoPostBack, Page.ClientScript.GetPostBackEventReference(Me, "") & ";", "") & "return false;"
            writer.Write("<input type=""hidden"" id=""" & ClientID & "_sel"" name=""" & UniqueID & """ value=""" & SelectedIndex & """ />")
            For i As Integer = 0 To Items.Count - 1
                writer.Write("<a href=""#""" & If(i = SelectedIndex, " class=""selected"" style=""font-weight:bold""", "") &
                             " onclick=""" & Attr(String.Format(click, i)) & """>" & Items(i).Text & "</a> &nbsp;")
            Next
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim v As Integer
            If Integer.TryParse(postCollection(postDataKey), v) AndAlso v <> SelectedIndex Then
                SelectedIndex = v
                Return True
            End If
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChange(Me, EventArgs.Empty)
        End Sub
    End Class

    ' Renders every PageView; all but the selected one are hidden, so their fields still post back.
    <ParseChildren(False)>
    Public Class MultiPage
        Inherits WebControl

        ' Set by the TabStrip that targets this MultiPage, before each render.
        Friend SelectedIndex As Integer

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Protected Overrides Sub AddParsedSubObject(ByVal obj As Object)
            If TypeOf obj Is PageView Then Controls.Add(CType(obj, PageView))
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            For i As Integer = 0 To Controls.Count - 1
                Dim pv As PageView = CType(Controls(i), PageView)
                If i = SelectedIndex Then pv.Style.Remove("display") Else pv.Style("display") = "none"
                pv.RenderControl(writer)
            Next
        End Sub
    End Class

    <ParseChildren(False)>
    Public Class PageView
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub
    End Class

End Namespace
