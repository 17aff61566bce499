' Stands in for the FCKeditor ASP.NET control (FredCK.FCKeditorV2), which no registry serves:
' a plain textarea whose HTML text posts back into Value.
Imports System.Collections.Specialized
Imports System.Web.UI.WebControls

Namespace FredCK.FCKeditorV2

    Public Class FCKeditor
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Textarea)
        End Sub

        Public Property Value As String
            Get
                Return If(CStr(ViewState("Value")), "")
            End Get
            Set(ByVal v As String)
                ViewState("Value") = v
            End Set
        End Property

        ' Pages set it to switch uploads off; a plain textarea has none, so nothing reads it.
        Public Property CustomConfigurationsPath As String

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Rows, "12")
            If Width.IsEmpty Then writer.AddStyleAttribute(HtmlTextWriterStyle.Width, "100%")
            MyBase.AddAttributesToRender(writer)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            ' The browser drops a first newline in a textarea, so one is written before the text.
            writer.Write(vbLf & HttpUtility.HtmlEncode(Value))
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim v As String = postCollection(postDataKey)
            If v IsNot Nothing Then Value = v
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub
    End Class

End Namespace
