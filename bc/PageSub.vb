Namespace bc

    ''' <summary>
    ''' Page helpers. msgdetail.aspx.vb imports this module; no member of it is called.
    ''' </summary>
    Public Module PageSub
    End Module

End Namespace
