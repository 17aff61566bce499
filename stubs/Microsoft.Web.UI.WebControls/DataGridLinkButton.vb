' Stands in for System.Web.UI.WebControls.DataGridLinkButton, the LinkButton a .NET ButtonColumn makes. Mono's
' ButtonColumn makes a type of another name, and pages find their grid's link button by this name; their markup
' puts this control in a TemplateColumn where a ButtonColumn would be.
Namespace System.Web.UI.WebControls

    Public Class DataGridLinkButton
        Inherits LinkButton
    End Class

End Namespace
