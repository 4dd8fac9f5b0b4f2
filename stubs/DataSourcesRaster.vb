' Stand-in for ESRI.ArcGIS.DataSourcesRaster: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.DataSourcesRaster

Public Interface IRasterWorkspace
    Function OpenRasterDataset(ByVal name As String) As ESRI.ArcGIS.Geodatabase.IRasterDataset
End Interface

Public Interface IRasterProps
    ReadOnly Property Width As Integer
    ReadOnly Property Height As Integer
End Interface

End Namespace
