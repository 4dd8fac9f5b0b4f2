' Stand-in for ESRI.ArcGIS.Output: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Output

Public Class ExportAI
End Class

Public Class ExportBMP
End Class

Public Class ExportEMF
End Class

Public Class ExportGIF
End Class

Public Class ExportJPEG
End Class

Public Class ExportPDF
End Class

Public Class ExportPNG
End Class

Public Class ExportPS
End Class

Public Class ExportSVG
End Class

Public Class ExportTIFF
End Class

Public Interface IExport
    Function Cleanup(ParamArray args() As Object) As Object
    Property ExportFileName As Object
    Property Filter As Object
    Function FinishExporting(ParamArray args() As Object) As Object
    Property PixelBounds As Object
    Property Resolution As Object
    Property StartExporting As Object
End Interface

Public Interface IExportImage
End Interface

End Namespace
