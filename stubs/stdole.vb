' Stand-in for stdole (OLE's font object), which needs ole32 and cannot run here; not the real library.
Namespace stdole

Public Interface IFontDisp
    Property Name As String
    Property Size As Decimal
End Interface

Public Class StdFont
    Implements IFontDisp
    Public Property Name As String = "MS Sans Serif" Implements IFontDisp.Name
    Public Property Size As Decimal = 8 Implements IFontDisp.Size
End Class

End Namespace
