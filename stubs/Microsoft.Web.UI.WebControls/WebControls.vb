' Stands in for the IE WebControls library (Microsoft.Web.UI.WebControls), which no registry serves:
' TabStrip/MultiPage, Toolbar and TreeView as plain HTML with a little shared script.
' This file: the shared client script, the base of the controls that use it, and CssCollection.
Imports System.Web.UI.WebControls

Namespace Microsoft.Web.UI.WebControls

    ' Inline CSS text ("font-weight:bold;color:#f60;") given to an item's style attribute.
    Public Class CssCollection
        Private ReadOnly _css As String

        Public Sub New(ByVal css As String)
            _css = css
        End Sub

        Public Overrides Function ToString() As String
            Return _css
        End Function
    End Class

    ' A div whose client side runs on the shared script (TabStrip, Toolbar, TreeView).
    Public MustInherit Class IewcControl
        Inherits WebControl

        Protected Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        ' Registers the script and __doPostBack.
        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Page.ClientScript.RegisterClientScriptBlock(GetType(IewcScript), "iewc", IewcScript.Js, True)
            Page.ClientScript.GetPostBackEventReference(Me, "")
        End Sub
    End Class

    Friend Module IewcScript
        ' iewcFire runs a client event written as an attribute (onbuttonclick, onSelectedIndexChange...).
        Public Const Js As String =
            "function iewcFire(el,name,self){var a=el&&el.getAttribute(name);return a?new Function(a).call(self||el):true;}" & vbLf &
            "function iewcTab(a,id,idx,mp){document.getElementById(id+'_sel').value=idx;" &
            "var t=document.getElementById(id).getElementsByTagName('a');for(var i=0;i<t.length;i++)t[i].className=t[i]==a?'selected':'';" &
            "mp=mp&&document.getElementById(mp);if(!mp)return;for(var i=0,n=0;i<mp.childNodes.length;i++){var v=mp.childNodes[i];" &
            "if(v.nodeType==1)v.style.display=(n++==idx)?'':'none';}iewcFire(mp,'onSelectedIndexChange');}" & vbLf &
            "function iewcTb(el,id,item){var tb=document.getElementById(id);tb.clickedItem=item;return iewcFire(tb,'onbuttonclick',el)!==false;}" & vbLf &
            "function iewcTvSel(a,id){var tv=document.getElementById(id),h=document.getElementById(id+'_sel'),idx=a.getAttribute('data-index');" &
            "if(h.value==idx)return;h.value=idx;var t=tv.getElementsByTagName('a');for(var i=0;i<t.length;i++)t[i].className=t[i]==a?'selected':'';" &
            "iewcFire(tv,'onselectedindexchange');}" & vbLf &
            "function iewcTvX(x,id){var ul=x.parentNode.getElementsByTagName('ul')[0],open=ul.style.display=='none';" &
            "ul.style.display=open?'':'none';x.innerHTML=open?'-':'+';iewcFire(document.getElementById(id),open?'onexpand':'oncollapse');}"

        Function Attr(ByVal s As String) As String
            Return HttpUtility.HtmlAttributeEncode(s)
        End Function
    End Module

End Namespace
