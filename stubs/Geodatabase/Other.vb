' Stand-in for ESRI.ArcGIS.Geodatabase: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Geodatabase

Public Class FeatureDataConverter
End Class

Public Class FieldChecker
End Class

Public Class GeoDBDataTransfer
End Class

Public Class GeoDatabaseHelper
End Class

Public Interface IEnumFieldError
End Interface

Public Interface IEnumInvalidObject
End Interface

Public Interface IEnumNameMapping
End Interface

Public Interface IFeatureClassDescription
    Property ShapeFieldName As Object
End Interface

Public Interface IFeatureDataConverter
    Property ConvertFeatureClass As Object
    Function ConvertTable(ParamArray args() As Object) As Object
End Interface

Public Interface IFieldChecker
    Function Validate(ParamArray args() As Object) As Object
End Interface

Public Interface IGeoDBDataTransfer
    Property GenerateNameMapping As Object
    Function Transfer(ParamArray args() As Object) As Object
End Interface

Public Interface IGeoDatabaseBridge
    Property GetFeatures As Object
End Interface

Public Interface IObjectClassDescription
    Property ClassExtensionCLSID As Object
    Property InstanceCLSID As Object
    Property RequiredFields As Object
End Interface

Public Interface IRaster
End Interface

Public Interface IRasterCatalog
    ReadOnly Property RasterFieldIndex As Integer
    ReadOnly Property RasterFieldName As String
End Interface

Public Interface IRasterCatalogItem
    Property RasterDataset As Object
End Interface

Public Interface IRasterDataset
    ReadOnly Property CompleteName As String
    Function Copy(copyName As String, copyWorkspace As IWorkspace) As ESRI.ArcGIS.esriSystem.IName
    ReadOnly Property Format As String
End Interface

Public Interface IRasterDataset2
    Property CreateFullRaster As Object
End Interface

Public Interface IRasterDatasetName
End Interface

Public Interface IRasterStorageDef
End Interface

Public Interface IRasterValue
    Property RasterDataset As Object
    Property RasterStorageDef As Object
End Interface

Public Interface IRasterWorkspaceEx
    Function CreateRasterCatalog(Name As String, Fields As IFields, ShapeFieldName As String, RasterFieldName As String, ConfigKeyword As String) As IRasterCatalog
    Function OpenRasterCatalog(Name As String) As IRasterCatalog
    Function OpenRasterDataset(Name As String) As IRasterDataset
End Interface

Public Interface IRelationshipClassContainer
    Function CreateRelationshipClass(ParamArray args() As Object) As Object
End Interface

Public Interface ISaveAs
    Property SaveAs As Object
End Interface

Public Interface ISetDefaultConnectionInfo
    Sub SetParameters(Server As String, Instance As String, User As String, Password As String, Version As String)
End Interface

Public Interface ITin
    Sub SaveAs(newName As String, Optional overwrite As Object = Nothing)
End Interface

Public Interface ITinWorkspace
    Function OpenTin(name As String) As ITin
    Function IsTin(name As String) As Boolean
End Interface

''' <summary>The name of a raster dataset of a folder (see DataSourcesFile/FolderDatasets.vb).</summary>
Public Class RasterDatasetNameClass
    Inherits ESRI.ArcGIS.DataSourcesFile.FileDatasetName
    Implements IRasterDatasetName
End Class

Public Class RasterStorageDefClass
    Implements IRasterStorageDef
End Class

Public Class RasterValueClass
    Implements IRasterValue
    Public Property RasterDataset As Object Implements IRasterValue.RasterDataset
    Public Property RasterStorageDef As Object Implements IRasterValue.RasterStorageDef
End Class

End Namespace
