' Stand-in for ESRI.ArcGIS.GeoAnalyst: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.GeoAnalyst

Public Interface IRasterImportOp
    Property ImportFromASCII As Object
End Interface

Public Class RasterConversionOp
End Class

End Namespace
