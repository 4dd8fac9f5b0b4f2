' Stand-in for ESRI.ArcGIS.Geodatabase: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Geodatabase

Public Class CodedValueDomain
End Class

Public Class FeatureClassName
End Class

Public Class FeatureDataConverter
End Class

Public Class FeatureDatasetName
End Class

Public Class Field
End Class

Public Class FieldChecker
End Class

Public Class FieldsClass
    Implements IFields
    Public Property Field As Object Implements IFields.Field
    Public Property FieldCount As Object Implements IFields.FieldCount
    Public Property FindField As Object Implements IFields.FindField
End Class

Public Class GeoDBDataTransfer
End Class

Public Class GeoDatabaseHelper
End Class

Public Class GeometricNetworkName
End Class

Public Interface ICodedValueDomain
    Function AddCode(ParamArray args() As Object) As Object
    Property CodeCount As Object
    Property Name As Object
    Property Value As Object
End Interface

Public Interface ICursor
    Property NextRow As Object
End Interface

Public Interface IDataset
    Property BrowseName As Object
    Property CanCopy As Object
    Property Category As Object
    Function Copy(ParamArray args() As Object) As Object
    Property FullName As Object
    Property Name As Object
    Property Subsets As Object
    Property Type As Object
    Property Workspace As Object
End Interface

Public Interface IDatasetName
    Property Category As Object
    Property Name As Object
    Property Type As Object
    Property WorkspaceName As Object
End Interface

Public Interface IDomain
    Property Description As Object
    Property FieldType As Object
    Property MergePolicy As Object
    Property Name As Object
    Property SplitPolicy As Object
    Property Type As Object
End Interface

Public Interface IEnumDataset
    Property [Next] As Object
    Function Reset(ParamArray args() As Object) As Object
End Interface

Public Interface IEnumDatasetName
    Property [Next] As Object
End Interface

Public Interface IEnumDomain
    Property [Next] As Object
End Interface

Public Interface IEnumFieldError
End Interface

Public Interface IEnumInvalidObject
End Interface

Public Interface IEnumNameMapping
End Interface

Public Interface IEnumRelationshipClass
    Property [Next] As Object
End Interface

Public Interface IEnumSubtype
    Property [Next] As Object
    Function Reset(ParamArray args() As Object) As Object
End Interface

Public Interface IFeature
    Property Fields As Object
    Property Shape As ESRI.ArcGIS.Geometry.IGeometry
    Property ShapeCopy As ESRI.ArcGIS.Geometry.IGeometry
    Property Value As Object
End Interface

Public Interface IFeatureBuffer
    Property Fields As Object
    Property Shape As Object
    Property Value As Object
End Interface

Public Interface IFeatureClass
    Property CreateFeatureBuffer As Object
    Property Extension As Object
    Property FeatureCount As Object
    Property FeatureDataset As Object
    Property FeatureType As Object
    Property Fields As Object
    Property Insert As Object
    Property RelationshipClasses As Object
    Function Search(ParamArray args() As Object) As ESRI.ArcGIS.Geodatabase.IFeatureCursor
    Property ShapeFieldName As Object
    Property ShapeType As Object
End Interface

Public Interface IFeatureClassDescription
    Property ShapeFieldName As Object
End Interface

Public Interface IFeatureClassName
    Property FeatureDatasetName As Object
End Interface

Public Interface IFeatureCursor
    Function Flush(ParamArray args() As Object) As Object
    Function InsertFeature(ParamArray args() As Object) As Object
    Function NextFeature(ParamArray args() As Object) As ESRI.ArcGIS.Geodatabase.IFeature
End Interface

Public Interface IFeatureDataConverter
    Property ConvertFeatureClass As Object
    Function ConvertTable(ParamArray args() As Object) As Object
End Interface

Public Interface IFeatureDataset
    Property Subsets As Object
End Interface

Public Interface IFeatureDatasetName
End Interface

Public Interface IFeatureWorkspace
    Property CreateFeatureDataset As Object
    Property CreateQueryDef As Object
    Function CreateRelationshipClass(ParamArray args() As Object) As Object
    Property OpenFeatureClass As Object
    Property OpenFeatureDataset As Object
    Property OpenTable As Object
End Interface

Public Interface IField
    Property AliasName As Object
    Property Editable As Object
    Property GeometryDef As Object
    Property Name As Object
    Property Type As Object
End Interface

Public Interface IFieldChecker
    Function Validate(ParamArray args() As Object) As Object
End Interface

Public Interface IFieldEdit
    Property AliasName As Object
    Property GeometryDef As Object
    Property IsNullable As Object
    Property Name As Object
    Property Type As Object
End Interface

Public Interface IFields
    Property Field As Object
    Property FieldCount As Object
    Property FindField As Object
End Interface

Public Interface IFieldsEdit
    Function AddField(ParamArray args() As Object) As Object
End Interface

Public Interface IGeoDBDataTransfer
    Property GenerateNameMapping As Object
    Function Transfer(ParamArray args() As Object) As Object
End Interface

Public Interface IGeoDatabaseBridge
    Property GetFeatures As Object
End Interface

Public Interface IGeoDataset
    ReadOnly Property Extent As ESRI.ArcGIS.Geometry.IEnvelope
    ReadOnly Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
End Interface

Public Interface IGeometricNetworkName
End Interface

Public Interface IGeometryDef
    Property SpatialReference As Object
End Interface

Public Interface IGeometryDefEdit
    Property GridCount As Object
    Property GridSize As Object
    Property SpatialReference As Object
End Interface

Public Interface IObjectClass
    Property Fields As Object
End Interface

Public Interface IObjectClassDescription
    Property ClassExtensionCLSID As Object
    Property InstanceCLSID As Object
    Property RequiredFields As Object
End Interface

Public Interface IQueryDef
    Property Evaluate As Object
    Property SubFields As Object
    Property Tables As Object
End Interface

Public Interface IRaster
End Interface

Public Interface IRasterCatalog
    Property RasterFieldIndex As Object
    Property RasterFieldName As Object
End Interface

Public Interface IRasterCatalogItem
    Property RasterDataset As Object
End Interface

Public Interface IRasterDataset
    Property CompleteName As Object
    Function Copy(ParamArray args() As Object) As Object
    Property Format As Object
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
    Property CreateRasterCatalog As Object
    Property OpenRasterCatalog As Object
    Property OpenRasterDataset As Object
End Interface

Public Interface IRelationshipClass
    Property BackwardPathLabel As Object
    Property Cardinality As Object
    Property DestinationClass As Object
    Property DestinationForeignKey As Object
    Property DestinationPrimaryKey As Object
    Property ForwardPathLabel As Object
    Property IsAttributed As Object
    Property IsComposite As Object
    Property Notification As Object
    Property OriginClass As Object
    Property OriginForeignKey As Object
    Property OriginPrimaryKey As Object
End Interface

Public Interface IRelationshipClassContainer
    Function CreateRelationshipClass(ParamArray args() As Object) As Object
End Interface

Public Interface IRelationshipClassName
End Interface

Public Interface IRow
    Property Value As Object
End Interface

Public Interface ISaveAs
    Property SaveAs As Object
End Interface

Public Interface ISetDefaultConnectionInfo
    Function SetParameters(ParamArray args() As Object) As Object
End Interface

Public Interface ISpatialFilter
    Property Geometry As Object
    Property GeometryField As Object
    Property SpatialRel As Object
End Interface

Public Interface ISubtypes
    Function AddSubtype(ParamArray args() As Object) As Object
    Property DefaultSubtypeCode As Object
    Property DefaultValue As Object
    Function DeleteSubtype(ParamArray args() As Object) As Object
    Property Domain As Object
    Property HasSubtype As Object
    Property SubtypeFieldName As Object
    Property Subtypes As Object
End Interface

Public Interface ITable
    Property Fields As Object
End Interface

Public Interface ITableName
End Interface

Public Interface ITin
    Function SaveAs(ParamArray args() As Object) As Object
End Interface

Public Interface ITinWorkspace
    Property OpenTin As Object
End Interface

Public Interface IWorkspace
    Property ConnectionProperties As Object
    Property DatasetNames As Object
    Property PathName As Object
    Property Type As Object
    Property WorkspaceFactory As Object
End Interface

Public Interface IWorkspaceDomains
    Function AddDomain(ParamArray args() As Object) As Object
    Property DomainByName As Object
    Property Domains As Object
End Interface

Public Interface IWorkspaceFactory
    Function Create(ParamArray args() As Object) As Object
    Property IsWorkspace As Object
    Function Open(ParamArray args() As Object) As Object
    Property OpenFromFile As Object
    Property ReadConnectionPropertiesFromFile As Object
End Interface

Public Interface IWorkspaceFactory2
End Interface

Public Interface IWorkspaceFactoryStatus
    Function OpenAvailableWorkspace(ParamArray args() As Object) As Object
    Property PingWorkspaceStatus As Object
End Interface

Public Interface IWorkspaceName
    Property BrowseName As Object
    Property Category As Object
    Property ConnectionProperties As Object
    Property PathName As Object
    Property WorkspaceFactoryProgID As Object
End Interface

Public Interface IWorkspaceStatus
    Property ConnectionStatus As Object
End Interface

Public Class RasterDatasetNameClass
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

Public Class RelationshipClassName
End Class

Public Class SpatialFilter
    Inherits SpatialFilterClass
End Class

Public Class SpatialFilterClass
    Implements ISpatialFilter
    Public Property Geometry As Object Implements ISpatialFilter.Geometry
    Public Property GeometryField As Object Implements ISpatialFilter.GeometryField
    Public Property SpatialRel As Object Implements ISpatialFilter.SpatialRel
    Public Property SubFields As Object
End Class

Public Class TableName
End Class

Public Class WorkspaceName
    Inherits WorkspaceNameClass
End Class

Public Class WorkspaceNameClass
    Implements IWorkspaceName
    Public Property BrowseName As Object Implements IWorkspaceName.BrowseName
    Public Property Category As Object Implements IWorkspaceName.Category
    Public Property ConnectionProperties As Object Implements IWorkspaceName.ConnectionProperties
    Public Property PathName As Object Implements IWorkspaceName.PathName
    Public Property WorkspaceFactoryProgID As Object Implements IWorkspaceName.WorkspaceFactoryProgID
End Class

Public Enum esriDatasetType
    esriDTAny = 0
    esriDTFeatureClass = 1
    esriDTFeatureDataset = 2
    esriDTGeometricNetwork = 3
    esriDTRasterCatalog = 4
    esriDTRasterDataset = 5
    esriDTRelationshipClass = 6
    esriDTTable = 7
    esriDTTin = 8
End Enum

Public Enum esriDomainType
    esriDTCodedValue = 0
End Enum

Public Enum esriFeatureType
    esriFTAnnotation = 0
End Enum

Public Enum esriFieldType
    esriFieldTypeGeometry = 0
    esriFieldTypeOID = 1
End Enum

Public Enum esriRelRole
    esriRelRoleAny = 0
    esriRelRoleDestination = 1
    esriRelRoleOrigin = 2
End Enum

Public Enum esriSpatialRelEnum
    esriSpatialRelContains = 0
    esriSpatialRelEnvelopeIntersects = 1
    esriSpatialRelIntersects = 2
End Enum

Public Enum esriWorkspaceConnectionStatus
    esriWCSLost = 0
    esriWCSUp = 1
End Enum

Public Enum esriWorkspaceType
    esriFileSystemWorkspace = 0
    esriLocalDatabaseWorkspace = 1
    esriRemoteDatabaseWorkspace = 2
End Enum

End Namespace
