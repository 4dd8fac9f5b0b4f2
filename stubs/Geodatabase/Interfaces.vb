' Stand-in for ESRI.ArcGIS.Geodatabase: the interfaces of the in-memory geodatabase core (workspaces, datasets, fields, rows, cursors, filters), not the real library.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Namespace ESRI.ArcGIS.Geodatabase

Public Interface IWorkspace
    ReadOnly Property ConnectionProperties As IPropertySet
    ReadOnly Property DatasetNames(DatasetType As esriDatasetType) As IEnumDatasetName
    ReadOnly Property PathName As String
    ReadOnly Property Type As esriWorkspaceType
    ReadOnly Property WorkspaceFactory As IWorkspaceFactory
End Interface

Public Interface IFeatureWorkspace
    Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As Object, EXTCLSID As Object, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass
    Function CreateFeatureDataset(Name As String, SpatialReference As ISpatialReference) As IFeatureDataset
    Function CreateTable(Name As String, Fields As IFields, CLSID As Object, EXTCLSID As Object, ConfigKeyword As String) As ITable
    Function OpenFeatureClass(Name As String) As IFeatureClass
    Function OpenFeatureDataset(Name As String) As IFeatureDataset
    Function OpenTable(Name As String) As ITable
    Function CreateQueryDef() As IQueryDef
    Function CreateRelationshipClass(relClassName As String, OriginClass As IObjectClass, DestinationClass As IObjectClass, ForwardLabel As String, BackwardLabel As String, Cardinality As esriRelCardinality, Notification As esriRelNotification, IsComposite As Boolean, IsAttributed As Boolean, relAttrFields As IFields, OriginPrimaryKey As String, destPrimaryKey As String, OriginForeignKey As String, destForeignKey As String) As IRelationshipClass
End Interface

Public Interface IWorkspaceFactory
    Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName
    Function IsWorkspace(FileName As String) As Boolean
    Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace
    Function OpenFromFile(FileName As String, hWnd As Integer) As IWorkspace
    Function ReadConnectionPropertiesFromFile(FileName As String) As IPropertySet
    ReadOnly Property WorkspaceDescription(plural As Boolean) As String
    ReadOnly Property WorkspaceType As esriWorkspaceType
End Interface

''' <summary>
''' Adds nothing, whereas the library's IWorkspaceFactory2 also declares ContainsWorkspace,
''' GetWorkspaceName and OpenFromString.
''' </summary>
Public Interface IWorkspaceFactory2
    Inherits IWorkspaceFactory
End Interface

Public Interface IWorkspaceFactoryStatus
    Function OpenAvailableWorkspace(WorkspaceStatus As IWorkspaceStatus) As IWorkspace
    Function PingWorkspaceStatus(Workspace As IWorkspace) As IWorkspaceStatus
End Interface

Public Interface IWorkspaceStatus
    ReadOnly Property ConnectionStatus As esriWorkspaceConnectionStatus
    ReadOnly Property Workspace As IWorkspace
End Interface

Public Interface IDataset
    ReadOnly Property BrowseName As String
    Function CanCopy() As Boolean
    ReadOnly Property Category As String
    Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset
    ReadOnly Property FullName As IName
    ReadOnly Property Name As String
    ReadOnly Property Subsets As IEnumDataset
    ReadOnly Property Type As esriDatasetType
    ReadOnly Property Workspace As IWorkspace
End Interface

Public Interface IGeoDataset
    ReadOnly Property Extent As IEnvelope
    ReadOnly Property SpatialReference As ISpatialReference
End Interface

Public Interface IDatasetName
    Property Category As String
    Property Name As String
    ReadOnly Property Type As esriDatasetType
    Property WorkspaceName As IWorkspaceName
End Interface

Public Interface IFeatureClassName
    Property FeatureDatasetName As IDatasetName
End Interface

Public Interface IFeatureDatasetName
End Interface

Public Interface ITableName
End Interface

Public Interface IWorkspaceName
    Property BrowseName As String
    Property Category As String
    Property ConnectionProperties As IPropertySet
    Property PathName As String
    Property WorkspaceFactoryProgID As String
    ReadOnly Property Type As esriWorkspaceType
    ReadOnly Property WorkspaceFactory As IWorkspaceFactory
End Interface

Public Interface IEnumDataset
    Function [Next]() As IDataset
    Sub Reset()
End Interface

Public Interface IEnumDatasetName
    Function [Next]() As IDatasetName
    Sub Reset()
End Interface

Public Interface IFeatureDataset
    Inherits IDataset
    Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As Object, EXTCLSID As Object, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass
End Interface

Public Interface IClass
    ReadOnly Property Fields As IFields
    Function FindField(Name As String) As Integer
    ReadOnly Property Extension As Object
End Interface

Public Interface IObjectClass
    Inherits IClass
    ReadOnly Property AliasName As String
    ReadOnly Property RelationshipClasses(role As esriRelRole) As IEnumRelationshipClass
End Interface

Public Interface ITable
    Inherits IClass
    Function CreateRow() As IRow
    Function Insert(useBuffering As Boolean) As ICursor
    Function RowCount(QueryFilter As IQueryFilter) As Integer
    Function Search(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor
End Interface

Public Interface IFeatureClass
    Inherits IObjectClass
    Function CreateFeature() As IFeature
    Function CreateFeatureBuffer() As IFeatureBuffer
    Function FeatureCount(QueryFilter As IQueryFilter) As Integer
    ReadOnly Property FeatureDataset As IFeatureDataset
    ReadOnly Property FeatureType As esriFeatureType
    Function Insert(useBuffering As Boolean) As IFeatureCursor
    Function Search(QueryFilter As IQueryFilter, Recycling As Boolean) As IFeatureCursor
    ReadOnly Property ShapeFieldName As String
    ReadOnly Property ShapeType As esriGeometryType
End Interface

Public Interface IRowBuffer
    ReadOnly Property Fields As IFields
    Property Value(Index As Integer) As Object
End Interface

Public Interface IRow
    Inherits IRowBuffer
    ReadOnly Property OID As Integer
    Sub Store()
    Sub Delete()
End Interface

Public Interface IFeatureBuffer
    Inherits IRowBuffer
    Property Shape As IGeometry
End Interface

Public Interface IFeature
    Inherits IRow
    Property Shape As IGeometry
    ReadOnly Property ShapeCopy As IGeometry
    ReadOnly Property Extent As IEnvelope
End Interface

''' <summary>
''' Only NextRow and Flush are declared; the library's ICursor also has InsertRow, UpdateRow and
''' DeleteRow, so rows cannot be inserted through an ITable.Insert cursor here.
''' </summary>
Public Interface ICursor
    Function NextRow() As IRow
    Sub Flush()
End Interface

''' <summary>
''' Lacks the library's UpdateFeature and DeleteFeature.
''' </summary>
Public Interface IFeatureCursor
    Function NextFeature() As IFeature
    Function InsertFeature(buffer As IFeatureBuffer) As Object
    Sub Flush()
End Interface

''' <summary>
''' No WhereClause, unlike the library's IQueryFilter, so filters here cannot select rows by
''' attribute values.
''' </summary>
Public Interface IQueryFilter
    Property SubFields As String
End Interface

Public Interface ISpatialFilter
    Inherits IQueryFilter
    Property Geometry As IGeometry
    Property GeometryField As String
    Property SpatialRel As esriSpatialRelEnum
End Interface

Public Interface IField
    ReadOnly Property AliasName As String
    ReadOnly Property Editable As Boolean
    ReadOnly Property GeometryDef As IGeometryDef
    ReadOnly Property IsNullable As Boolean
    ReadOnly Property Length As Integer
    ReadOnly Property Name As String
    ReadOnly Property Type As esriFieldType
End Interface

''' <summary>
''' Setters use the plain names, whereas the library's .NET IFieldEdit writes through Name_2,
''' Type_2, AliasName_2 and so on, so edit.Name = ... compiles here but not against the library.
''' </summary>
Public Interface IFieldEdit
    Property AliasName As String
    WriteOnly Property Editable As Boolean
    Property GeometryDef As IGeometryDef
    Property IsNullable As Boolean
    Property Length As Integer
    Property Name As String
    Property Type As esriFieldType
End Interface

Public Interface IFields
    ReadOnly Property Field(Index As Integer) As IField
    ReadOnly Property FieldCount As Integer
    Function FindField(Name As String) As Integer
End Interface

Public Interface IFieldsEdit
    Sub AddField(Field As IField)
End Interface

Public Interface IGeometryDef
    ReadOnly Property GeometryType As esriGeometryType
    ReadOnly Property GridCount As Integer
    ReadOnly Property GridSize(Index As Integer) As Double
    ReadOnly Property SpatialReference As ISpatialReference
End Interface

''' <summary>
''' As with IFieldEdit, the library sets these through GeometryType_2, SpatialReference_2,
''' GridCount_2 and GridSize_2.
''' </summary>
Public Interface IGeometryDefEdit
    Property GeometryType As esriGeometryType
    Property GridCount As Integer
    Property GridSize(Index As Integer) As Double
    Property SpatialReference As ISpatialReference
End Interface

Public Enum esriDatasetType
    esriDTAny = 1
    esriDTContainer = 2
    esriDTGeo = 3
    esriDTFeatureDataset = 4
    esriDTFeatureClass = 5
    esriDTGeometricNetwork = 7
    esriDTTable = 10
    esriDTRelationshipClass = 11
    esriDTRasterDataset = 12
    esriDTTin = 14
    esriDTCadDrawing = 15
    esriDTRasterCatalog = 16
End Enum

Public Enum esriFeatureType
    esriFTSimple = 1
    esriFTAnnotation = 11
End Enum

Public Enum esriFieldType
    esriFieldTypeSmallInteger = 0
    esriFieldTypeInteger = 1
    esriFieldTypeSingle = 2
    esriFieldTypeDouble = 3
    esriFieldTypeString = 4
    esriFieldTypeDate = 5
    esriFieldTypeOID = 6
    esriFieldTypeGeometry = 7
    esriFieldTypeBlob = 8
    esriFieldTypeRaster = 9
End Enum

Public Enum esriSpatialRelEnum
    esriSpatialRelUndefined = 0
    esriSpatialRelIntersects = 1
    esriSpatialRelEnvelopeIntersects = 2
    esriSpatialRelTouches = 4
    esriSpatialRelWithin = 7
    esriSpatialRelContains = 8
End Enum

Public Enum esriWorkspaceConnectionStatus
    esriWCSUp = 1
    esriWCSDown = 2
    esriWCSLost = 3
    esriWCSAvailable = 4
End Enum

Public Enum esriWorkspaceType
    esriFileSystemWorkspace = 0
    esriLocalDatabaseWorkspace = 1
    esriRemoteDatabaseWorkspace = 2
End Enum

End Namespace
