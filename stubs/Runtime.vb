' Stand-in for ESRI.ArcGIS (RuntimeManager): no ArcGIS runtime is installed here, so binding to a product fails. Not the real library.
Namespace ESRI.ArcGIS

Public Enum ProductCode
    Engine = 0
    Desktop = 1
    Server = 2
End Enum

Public Class RuntimeManager
    ' Binds to an installed runtime of the product; none is installed, so nothing is bound.
    Public Shared Function Bind(productCode As ProductCode) As Boolean
        Return False
    End Function
End Class

End Namespace
