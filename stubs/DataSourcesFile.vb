' Stand-in for ESRI.ArcGIS.DataSourcesFile: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.DataSourcesFile

Public Interface ICadDrawingDataset
End Interface

Public Interface ICadDrawingWorkspace
    Property OpenCadDrawingDataset As Object
End Interface

End Namespace
