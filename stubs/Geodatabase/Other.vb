' Stand-in for ESRI.ArcGIS.Geodatabase: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Geodatabase

Public Interface IRasterCatalog
    ReadOnly Property RasterFieldIndex As Integer
    ReadOnly Property RasterFieldName As String
End Interface

Public Interface IRasterDataset
    ReadOnly Property CompleteName As String
    Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset
    ReadOnly Property Format As String
End Interface

Public Interface IRasterDatasetName
End Interface

Public Interface IRasterWorkspaceEx
    Function CreateRasterCatalog(Name As String, Fields As IFields, ShapeFieldName As String, RasterFieldName As String, ConfigKeyword As String) As IRasterCatalog
    Function OpenRasterCatalog(Name As String) As IRasterCatalog
    Function OpenRasterDataset(Name As String) As IRasterDataset
End Interface

Public Interface ISetDefaultConnectionInfo
    Sub SetParameters(Server As String, Instance As String, User As String, Password As String, Version As String)
End Interface

Public Interface ITin
    Sub SaveAs(newName As String, Optional overwrite As Object = Nothing)
End Interface

Public Interface ITinWorkspace
    Function OpenTin(name As String) As ITin
End Interface

''' <summary>The name of a raster dataset of a folder (see DataSourcesFile/FolderDatasets.vb).</summary>
Public Class RasterDatasetNameClass
    Inherits ESRI.ArcGIS.DataSourcesFile.FileDatasetName
    Implements IRasterDatasetName
End Class

End Namespace
