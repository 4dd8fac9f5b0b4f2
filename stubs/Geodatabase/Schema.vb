' Stand-in for ESRI.ArcGIS.Geodatabase: fields, geometry definitions, filters, names, domains, subtypes, relationship classes and query definitions of the in-memory geodatabase, not the real library.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Namespace ESRI.ArcGIS.Geodatabase

Public Class Field
    Implements IField, IFieldEdit, IClone
    Private F_Alias As String, F_Type As esriFieldType, F_Editable As Boolean = True
    Public Property Name As String Implements IField.Name, IFieldEdit.Name
    Public Property AliasName As String Implements IField.AliasName, IFieldEdit.AliasName
        Get
            Return If(F_Alias, Name)
        End Get
        Set(value As String)
            F_Alias = value
        End Set
    End Property
    Public Property Type As esriFieldType Implements IField.Type, IFieldEdit.Type
        Get
            Return F_Type
        End Get
        Set(value As esriFieldType)
            F_Type = value
            If value = esriFieldType.esriFieldTypeOID Then F_Editable = False : IsNullable = False
        End Set
    End Property
    Public Property GeometryDef As IGeometryDef Implements IField.GeometryDef, IFieldEdit.GeometryDef
    Public Property IsNullable As Boolean = True Implements IField.IsNullable, IFieldEdit.IsNullable
    Public Property Length As Integer Implements IField.Length, IFieldEdit.Length
    Public ReadOnly Property Editable As Boolean Implements IField.Editable
        Get
            Return F_Editable
        End Get
    End Property
    Public WriteOnly Property IFieldEdit_Editable As Boolean Implements IFieldEdit.Editable
        Set(value As Boolean)
            F_Editable = value
        End Set
    End Property
    Public Function Clone() As IClone Implements IClone.Clone
        Dim c As Field = CType(MemberwiseClone(), Field)
        If TypeOf GeometryDef Is GeometryDefClass Then c.GeometryDef = GeometryDefClass.From(GeometryDef)
        Return c
    End Function
End Class

Public Class FieldsClass
    Implements IFields, IFieldsEdit
    Friend ReadOnly List As New List(Of IField)
    Public ReadOnly Property Field(Index As Integer) As IField Implements IFields.Field
        Get
            Return List(Index)
        End Get
    End Property
    Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
        Get
            Return List.Count
        End Get
    End Property
    Public Function FindField(Name As String) As Integer Implements IFields.FindField
        Return List.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function
    Public Sub AddField(Field As IField) Implements IFieldsEdit.AddField
        If FindField(Field.Name) >= 0 Then Throw GdbWorkspace.Fail("The field " & Field.Name & " already exists.")
        List.Add(Field)
    End Sub
End Class

' Helpers for making field lists (see the internal API at the top of Engine.vb).
Friend Class GdbFields
    ' A copy of the fields (fields and geometry definitions cloned), so a class never shares them with its maker.
    Friend Shared Function Copy(fields As IFields) As FieldsClass
        Dim c As New FieldsClass
        For i As Integer = 0 To fields.FieldCount - 1
            Dim f As IField = fields.Field(i)
            Dim n As New Field With {.Name = f.Name, .AliasName = f.AliasName, .Type = f.Type, .IsNullable = f.IsNullable, .Length = f.Length}
            n.IFieldEdit_Editable = f.Editable
            If f.GeometryDef IsNot Nothing Then n.GeometryDef = GeometryDefClass.From(f.GeometryDef)
            c.List.Add(n)
        Next
        Return c
    End Function
    Friend Shared Function Make(shapeType As esriGeometryType?, sr As ISpatialReference, ParamArray nameTypePairs() As Object) As FieldsClass
        Dim c As New FieldsClass
        c.List.Add(New Field With {.Name = "OBJECTID", .Type = esriFieldType.esriFieldTypeOID})
        If shapeType.HasValue Then c.List.Add(New Field With {.Name = "SHAPE", .Type = esriFieldType.esriFieldTypeGeometry, .GeometryDef = New GeometryDefClass With {.GeometryType = shapeType.Value, .SpatialReference = sr}})
        For i As Integer = 0 To nameTypePairs.Length - 2 Step 2
            c.List.Add(New Field With {.Name = CStr(nameTypePairs(i)), .Type = CType(nameTypePairs(i + 1), esriFieldType)})
        Next
        Return c
    End Function
End Class

Public Class GeometryDefClass
    Implements IGeometryDef, IGeometryDefEdit
    Private Grids As New List(Of Double)
    Friend Shared Function From(d As IGeometryDef) As GeometryDefClass
        Dim g As New GeometryDefClass With {.GeometryType = d.GeometryType, .SpatialReference = d.SpatialReference, .GridCount = d.GridCount}
        For i As Integer = 0 To d.GridCount - 1
            g.GridSize(i) = d.GridSize(i)
        Next
        Return g
    End Function
    Public Property GeometryType As esriGeometryType Implements IGeometryDef.GeometryType, IGeometryDefEdit.GeometryType
    Public Property GridCount As Integer Implements IGeometryDef.GridCount, IGeometryDefEdit.GridCount
        Get
            Return Grids.Count
        End Get
        Set(value As Integer)
            Do While Grids.Count < value : Grids.Add(0) : Loop
            If Grids.Count > value Then Grids.RemoveRange(value, Grids.Count - value)
        End Set
    End Property
    Public Property GridSize(Index As Integer) As Double Implements IGeometryDef.GridSize, IGeometryDefEdit.GridSize
        Get
            Return Grids(Index)
        End Get
        Set(value As Double)
            If Index < 0 OrElse Index >= Grids.Count Then Throw GdbWorkspace.Fail("The grid index " & Index & " is out of range.")
            Grids(Index) = value
        End Set
    End Property
    Public Property SpatialReference As ISpatialReference Implements IGeometryDef.SpatialReference, IGeometryDefEdit.SpatialReference
End Class

Public Class QueryFilterClass
    Implements IQueryFilter
    Public Property SubFields As String = "*" Implements IQueryFilter.SubFields
End Class

Public Class SpatialFilterClass
    Inherits QueryFilterClass
    Implements ISpatialFilter
    Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
    Public Property GeometryField As String Implements ISpatialFilter.GeometryField
    Public Property SpatialRel As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects Implements ISpatialFilter.SpatialRel
End Class

Public Class SpatialFilter
    Inherits SpatialFilterClass
End Class

' Names: a workspace name opens its workspace through the factory of its ProgID (PathName if set, else the
' connection properties); a dataset name opens its workspace name, then the dataset of its name.
Public Class WorkspaceNameClass
    Implements IWorkspaceName, IName
    Public Property BrowseName As String Implements IWorkspaceName.BrowseName
    Public Property Category As String Implements IWorkspaceName.Category
    Private W_Props As IPropertySet
    ' A name given only its path names its DATABASE by that path.
    Public Property ConnectionProperties As IPropertySet Implements IWorkspaceName.ConnectionProperties
        Get
            If W_Props Is Nothing AndAlso Not String.IsNullOrEmpty(PathName) Then
                Dim p As IPropertySet = New PropertySetClass
                p.SetProperty("DATABASE", PathName)
                Return p
            End If
            Return W_Props
        End Get
        Set(value As IPropertySet)
            W_Props = value
        End Set
    End Property
    Public Property PathName As String Implements IWorkspaceName.PathName
    Public Property WorkspaceFactoryProgID As String Implements IWorkspaceName.WorkspaceFactoryProgID
    Public ReadOnly Property WorkspaceFactory As IWorkspaceFactory Implements IWorkspaceName.WorkspaceFactory
        Get
            Return GdbName.FactoryOf(WorkspaceFactoryProgID)
        End Get
    End Property
    Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspaceName.Type
        Get
            Return WorkspaceFactory.WorkspaceType
        End Get
    End Property
    Public Function Open() As Object Implements IName.Open
        Dim factory As IWorkspaceFactory = WorkspaceFactory
        If Not String.IsNullOrEmpty(PathName) Then Return factory.OpenFromFile(PathName, 0)
        Return factory.Open(ConnectionProperties, 0)
    End Function
End Class

Public Class WorkspaceName
    Inherits WorkspaceNameClass
End Class

Public MustInherit Class GdbName
    Implements IDatasetName, IName
    Public Property Category As String Implements IDatasetName.Category
    Public Property Name As String Implements IDatasetName.Name
    Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName
    Public MustOverride ReadOnly Property Type As esriDatasetType Implements IDatasetName.Type
    ''' <summary>
    ''' Looks the name up in the stub's own GdbWorkspace first; when the workspace is another kind,
    ''' or holds nothing of this kind under the name, only feature class, table and feature dataset
    ''' names fall back to the IFeatureWorkspace open methods, so a raster, raster catalog,
    ''' relationship class or geometric network name then throws not found, where the library opens
    ''' the dataset its name describes.
    ''' </summary>
    Public Function Open() As Object Implements IName.Open
        If WorkspaceName Is Nothing Then Throw GdbWorkspace.Fail("The name has no workspace name.")
        Dim ws As IWorkspace = CType(WorkspaceName, IName).Open()
        Dim g As GdbWorkspace = TryCast(ws, GdbWorkspace)
        Dim d As IDataset = If(g Is Nothing, Nothing, g.Item(Name))
        If d Is Nothing OrElse d.Type <> Type Then
            Dim fw As IFeatureWorkspace = ws
            Select Case Type
                Case esriDatasetType.esriDTFeatureClass : Return fw.OpenFeatureClass(Name)
                Case esriDatasetType.esriDTTable : Return fw.OpenTable(Name)
                Case esriDatasetType.esriDTFeatureDataset : Return fw.OpenFeatureDataset(Name)
            End Select
            Throw GdbWorkspace.Fail("The dataset " & Name & " was not found.")
        End If
        Return d
    End Function

    ''' <summary>
    ''' Finds the factory among this assembly's types that carry a ProgIdAttribute, not in the COM
    ''' registry. Both sides are compared lowercased with a trailing .1 dropped, so X.Factory.1 and
    ''' x.factory both match a class marked X.Factory. Each call creates a new factory, whereas the
    ''' library's workspace factories are singletons.
    ''' </summary>
    Friend Shared Function FactoryOf(progId As String) As IWorkspaceFactory
        Dim key As String = If(progId, "").ToLowerInvariant()
        If key.EndsWith(".1") Then key = key.Substring(0, key.Length - 2)
        For Each t As System.Type In GetType(GdbName).Assembly.GetTypes()
            Dim a = CType(Attribute.GetCustomAttribute(t, GetType(ProgIdAttribute)), ProgIdAttribute)
            If a IsNot Nothing AndAlso a.Value.ToLowerInvariant().TrimEnd("1"c).TrimEnd("."c) = key Then Return CType(System.Activator.CreateInstance(t), IWorkspaceFactory)
        Next
        ' An unmatched ProgID raises the class-not-registered COM error 0x80040154, the same error
        ' that creating an unregistered COM class gives.
        Throw New COMException("Class not registered: " & progId, &H80040154)
    End Function

    Friend Shared Function OfWorkspace(ws As IWorkspace) As WorkspaceNameClass
        Dim n As New WorkspaceNameClass With {.ConnectionProperties = ws.ConnectionProperties}
        If ws.Type <> esriWorkspaceType.esriRemoteDatabaseWorkspace Then n.PathName = ws.PathName : n.BrowseName = Path.GetFileNameWithoutExtension(ws.PathName)
        If ws.WorkspaceFactory IsNot Nothing Then
            Dim a = CType(Attribute.GetCustomAttribute(ws.WorkspaceFactory.GetType(), GetType(ProgIdAttribute)), ProgIdAttribute)
            If a IsNot Nothing Then n.WorkspaceFactoryProgID = a.Value
        End If
        Return n
    End Function

    Friend Shared Function OfDataset(d As IDataset) As GdbName
        Dim n As GdbName
        Select Case d.Type
            Case esriDatasetType.esriDTFeatureClass : n = New FeatureClassName
            Case esriDatasetType.esriDTFeatureDataset : n = New FeatureDatasetName
            Case esriDatasetType.esriDTRelationshipClass : n = New RelationshipClassName
            Case esriDatasetType.esriDTRasterDataset : n = New GdbRasterDatasetName
            Case esriDatasetType.esriDTRasterCatalog : n = New RasterCatalogName
            Case Else : n = New TableName
        End Select
        n.Name = d.Name
        n.Category = d.Category
        n.WorkspaceName = OfWorkspace(d.Workspace)
        If TypeOf n Is FeatureClassName AndAlso CType(d, IFeatureClass).FeatureDataset IsNot Nothing Then CType(n, FeatureClassName).FeatureDatasetName = CType(d, IFeatureClass).FeatureDataset.FullName
        Return n
    End Function
End Class

Public Class FeatureClassName
    Inherits GdbName
    Implements IFeatureClassName
    Public Property FeatureDatasetName As IDatasetName Implements IFeatureClassName.FeatureDatasetName
    Public Overrides ReadOnly Property Type As esriDatasetType
        Get
            Return esriDatasetType.esriDTFeatureClass
        End Get
    End Property
End Class

Public Class TableName
    Inherits GdbName
    Implements ITableName
    Public Overrides ReadOnly Property Type As esriDatasetType
        Get
            Return esriDatasetType.esriDTTable
        End Get
    End Property
End Class

Public Class FeatureDatasetName
    Inherits GdbName
    Implements IFeatureDatasetName
    Public Overrides ReadOnly Property Type As esriDatasetType
        Get
            Return esriDatasetType.esriDTFeatureDataset
        End Get
    End Property
End Class

Public Class RasterCatalogName
    Inherits GdbName
    Public Overrides ReadOnly Property Type As esriDatasetType
        Get
            Return esriDatasetType.esriDTRasterCatalog
        End Get
    End Property
End Class

Public Class RelationshipClassName
    Inherits GdbName
    Implements IRelationshipClassName
    Public Overrides ReadOnly Property Type As esriDatasetType
        Get
            Return esriDatasetType.esriDTRelationshipClass
        End Get
    End Property
End Class

Public Class GeometricNetworkName
    Inherits GdbName
    Implements IGeometricNetworkName
    Public Overrides ReadOnly Property Type As esriDatasetType
        Get
            Return esriDatasetType.esriDTGeometricNetwork
        End Get
    End Property
End Class

Public Interface IRelationshipClassName
End Interface

Public Interface IGeometricNetworkName
End Interface

Public Interface IEnumDomain
    Function [Next]() As IDomain
    Sub Reset()
End Interface

Public Interface IDomain
    Property Description As String
    Property FieldType As esriFieldType
    Property MergePolicy As esriMergePolicyType
    Property Name As String
    Property SplitPolicy As esriSplitPolicyType
    ReadOnly Property Type As esriDomainType
End Interface

Public Interface ICodedValueDomain
    Sub AddCode(Value As Object, Name As String)
    ReadOnly Property CodeCount As Integer
    ReadOnly Property Name(Index As Integer) As String
    ReadOnly Property Value(Index As Integer) As Object
End Interface

Public Interface IWorkspaceDomains
    Sub AddDomain(Domain As IDomain)
    ReadOnly Property DomainByName(Name As String) As IDomain
    ReadOnly Property Domains As IEnumDomain
End Interface

' What every kind of domain keeps; the kind itself is the subclass's.
Public MustInherit Class DomainBase
    Implements IDomain
    Public Property Description As String Implements IDomain.Description
    Public Property FieldType As esriFieldType Implements IDomain.FieldType
    Public Property MergePolicy As esriMergePolicyType Implements IDomain.MergePolicy
    Public Property Name As String Implements IDomain.Name
    Public Property SplitPolicy As esriSplitPolicyType Implements IDomain.SplitPolicy
    Public MustOverride ReadOnly Property Type As esriDomainType Implements IDomain.Type
End Class

Public Class CodedValueDomain
    Inherits DomainBase
    Implements ICodedValueDomain, IClone
    Private ReadOnly Codes As New List(Of KeyValuePair(Of Object, String))
    Public Overrides ReadOnly Property Type As esriDomainType
        Get
            Return esriDomainType.esriDTCodedValue
        End Get
    End Property
    Public Sub AddCode(Value As Object, Name As String) Implements ICodedValueDomain.AddCode
        If Codes.Any(Function(c) Object.Equals(c.Key, Value)) Then Throw GdbWorkspace.Fail("The code " & CStr(Value) & " is already in the domain.")
        Codes.Add(New KeyValuePair(Of Object, String)(Value, Name))
    End Sub
    Public ReadOnly Property CodeCount As Integer Implements ICodedValueDomain.CodeCount
        Get
            Return Codes.Count
        End Get
    End Property
    Public ReadOnly Property CodeName(Index As Integer) As String Implements ICodedValueDomain.Name
        Get
            Return Codes(Index).Value
        End Get
    End Property
    Public ReadOnly Property Value(Index As Integer) As Object Implements ICodedValueDomain.Value
        Get
            Return Codes(Index).Key
        End Get
    End Property
    Public Function Clone() As IClone Implements IClone.Clone
        Dim c As New CodedValueDomain With {.Description = Description, .FieldType = FieldType, .MergePolicy = MergePolicy, .Name = Name, .SplitPolicy = SplitPolicy}
        c.Codes.AddRange(Codes)
        Return c
    End Function
End Class

' A range domain; its bounds are not kept, as nothing reads them.
Public Class RangeDomain
    Inherits DomainBase
    Public Overrides ReadOnly Property Type As esriDomainType
        Get
            Return esriDomainType.esriDTRange
        End Get
    End Property
End Class

Public Interface IEnumSubtype
    Function [Next](ByRef SubtypeCode As Integer) As String
    Sub Reset()
End Interface

Public Interface ISubtypes
    Sub AddSubtype(SubtypeCode As Integer, SubtypeName As String)
    Property DefaultSubtypeCode As Integer
    Property DefaultValue(SubtypeCode As Integer, FieldName As String) As Object
    Sub DeleteSubtype(SubtypeCode As Integer)
    Property Domain(SubtypeCode As Integer, FieldName As String) As IDomain
    ReadOnly Property HasSubtype As Boolean
    Property SubtypeFieldName As String
    ReadOnly Property Subtypes As IEnumSubtype
End Interface

Public Interface IEnumRelationshipClass
    Function [Next]() As IRelationshipClass
    Sub Reset()
End Interface

Public Interface IRelationshipClass
    ReadOnly Property BackwardPathLabel As String
    ReadOnly Property Cardinality As esriRelCardinality
    ReadOnly Property DestinationClass As IObjectClass
    ReadOnly Property DestinationForeignKey As String
    ReadOnly Property DestinationPrimaryKey As String
    ReadOnly Property ForwardPathLabel As String
    ReadOnly Property IsAttributed As Boolean
    ReadOnly Property IsComposite As Boolean
    ReadOnly Property Notification As esriRelNotification
    ReadOnly Property OriginClass As IObjectClass
    ReadOnly Property OriginForeignKey As String
    ReadOnly Property OriginPrimaryKey As String
End Interface

' A relationship class kept by its workspace: its two classes and keys (no related rows are kept).
Public Class GdbRelationshipClass
    Inherits GdbDataset
    Implements IRelationshipClass
    Public Property BackwardPathLabel As String Implements IRelationshipClass.BackwardPathLabel
    Public Property Cardinality As esriRelCardinality Implements IRelationshipClass.Cardinality
    Public Property DestinationClass As IObjectClass Implements IRelationshipClass.DestinationClass
    Public Property DestinationForeignKey As String Implements IRelationshipClass.DestinationForeignKey
    Public Property DestinationPrimaryKey As String Implements IRelationshipClass.DestinationPrimaryKey
    Public Property ForwardPathLabel As String Implements IRelationshipClass.ForwardPathLabel
    Public Property IsAttributed As Boolean Implements IRelationshipClass.IsAttributed
    Public Property IsComposite As Boolean Implements IRelationshipClass.IsComposite
    Public Property Notification As esriRelNotification Implements IRelationshipClass.Notification
    Public Property OriginClass As IObjectClass Implements IRelationshipClass.OriginClass
    Public Property OriginForeignKey As String Implements IRelationshipClass.OriginForeignKey
    Public Property OriginPrimaryKey As String Implements IRelationshipClass.OriginPrimaryKey
    Friend Overrides ReadOnly Property Kind As esriDatasetType
        Get
            Return esriDatasetType.esriDTRelationshipClass
        End Get
    End Property
    Friend Overrides Sub CopyInto(target As GdbWorkspace, name As String, fd As GdbFeatureDataset)
        Throw GdbWorkspace.Fail("A relationship class cannot be copied.")
    End Sub
End Class

''' <summary>
''' The library's IQueryDef also has WhereClause, which this one lacks, so Evaluate cannot filter
''' rows.
''' </summary>
Public Interface IQueryDef
    Function Evaluate() As ICursor
    Property SubFields As String
    Property Tables As String
End Interface

' A query definition over one table of the workspace (Tables names it).
Friend Class GdbQueryDef
    Implements IQueryDef
    Friend Ws As GdbWorkspace
    Public Property SubFields As String = "*" Implements IQueryDef.SubFields
    Public Property Tables As String Implements IQueryDef.Tables
    ''' <summary>
    ''' Tables is trimmed and used as the name of one table opened in the stub workspace; the
    ''' library's query definition instead joins a comma-separated list of tables.
    ''' </summary>
    Public Function Evaluate() As ICursor Implements IQueryDef.Evaluate
        Return Project(CType(Ws.OpenTable(Tables.Trim()), GdbTable))
    End Function
End Class

Public Enum esriDomainType
    esriDTRange = 1
    esriDTCodedValue = 2
End Enum

Public Enum esriMergePolicyType
    esriMPTSumValues = 1
    esriMPTAreaWeighted = 2
    esriMPTDefaultValue = 3
End Enum

Public Enum esriSplitPolicyType
    esriSPTGeometryRatio = 1
    esriSPTDuplicate = 2
    esriSPTDefaultValue = 3
End Enum

Public Enum esriRelRole
    esriRelRoleAny = 1
    esriRelRoleOrigin = 2
    esriRelRoleDestination = 3
End Enum

End Namespace
