' Stand-in for ESRI.ArcGIS.DataSourcesOleDB: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.DataSourcesOleDB

Public Class FdoAdoConnection
End Class

Public Interface IFDOToADOConnection
    Property CreateADOConnection As Object
End Interface

End Namespace
