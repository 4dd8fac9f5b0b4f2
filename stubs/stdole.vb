' Stand-in for stdole: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace stdole

Public Interface IFontDisp
    Property Name As Object
    Property Size As Object
End Interface

Public Class StdFont
End Class

End Namespace
