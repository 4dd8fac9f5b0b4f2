' Stand-in for ESRI.ArcGIS.DataSourcesFile: a plain replacement for the ArcObjects types the library calls, not the real library.
' The factories are in DataSourcesFile/Factories.vb, their rules in DataSourcesFile/FileRules.vb.
Namespace ESRI.ArcGIS.DataSourcesFile

''' <summary>A CAD drawing file as one dataset (drawn whole by a CAD layer).</summary>
Public Interface ICadDrawingDataset
End Interface

Public Interface ICadDrawingWorkspace
    Function OpenCadDrawingDataset(ByVal name As String) As ICadDrawingDataset
End Interface

End Namespace
