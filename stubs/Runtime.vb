' Stand-in for ESRI.ArcGIS: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS

Public Enum ProductCode
    Engine = 0
End Enum

Public Class RuntimeManager
    Public Shared Property Bind As Object
End Class

End Namespace
