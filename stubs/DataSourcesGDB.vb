' Stand-in for ESRI.ArcGIS.DataSourcesGDB: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.DataSourcesGDB

Public Class Sde3Workspace
End Class

End Namespace
