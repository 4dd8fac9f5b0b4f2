' Stand-in for ESRI.ArcGIS.DataSourcesRaster: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.DataSourcesRaster

Public Interface IRasterWorkspace
    Property OpenRasterDataset As Object
End Interface

End Namespace
