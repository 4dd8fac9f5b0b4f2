' Stand-in for ESRI.ArcGIS.Geodatabase: the in-memory geodatabase engine (workspaces, datasets, tables, feature classes, rows, cursors), not the real library.
'
' Internal API for other stand-in factories (Friend):
'   GdbWorkspace.ForPath(path, type, factory)  the one store of that full path (made on first call, kept for the process;
'                                              GdbWorkspace.Normal(path) is its key and PathName)
'   ws.AddClass(name, fields, shapeFieldName, featureDataset)   a new GdbTable (feature class when fields hold a geometry field)
'   ws.AddFeatureDataset(name, spatialReference), ws.Item(name)  datasets by name (case ignored), ws.All
'   GdbFields.Make(shapeType or Nothing, spatialReference, ParamArray name, esriFieldType, ...)  OBJECTID (+ SHAPE) + the given fields
'   table.AddRow(shape, ParamArray values)     stores a row: values fill the fields after OBJECTID/SHAPE in order
'   table.Rows                                 the stored rows (GdbRow: Value(i), Shape, OID)
'   ws.CategoryOf(dataset)                     a dataset's category, e.g. "File Geodatabase Feature Class", "SDE Table" (file workspaces override)
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Namespace ESRI.ArcGIS.Geodatabase

Public Class GdbWorkspace
    Implements IWorkspace, IFeatureWorkspace, IDataset, IWorkspaceDomains, IRasterWorkspaceEx
    ''' <summary>
    ''' Each workspace lives only in this dictionary for the life of the process, and nothing is
    ''' read from or written to disk. In ArcObjects, opening a path reads the geodatabase stored
    ''' there.
    ''' </summary>
    Private Shared ReadOnly Stores As New Dictionary(Of String, GdbWorkspace)(StringComparer.OrdinalIgnoreCase)
    Friend All As New List(Of IDataset)
    Friend DomainList As New List(Of IDomain)
    Friend Path As String
    Friend Kind As esriWorkspaceType
    Friend Factory As IWorkspaceFactory
    Friend Props As IPropertySet

    ' The full path, "\" read as the folder separator, without a trailing separator: the key of a store.
    Friend Shared Function Normal(path As String) As String
        Return System.IO.Path.GetFullPath(path.Replace("\"c, System.IO.Path.DirectorySeparatorChar)).TrimEnd(System.IO.Path.DirectorySeparatorChar)
    End Function

    Friend Shared Function ForPath(path As String, kind As esriWorkspaceType, factory As IWorkspaceFactory) As GdbWorkspace
        path = Normal(path)
        SyncLock Stores
            Dim ws As GdbWorkspace = Nothing
            If Not Stores.TryGetValue(path, ws) Then
                ws = New GdbWorkspace
                ws.Path = path : ws.Kind = kind : ws.Factory = factory
                Stores(path) = ws
            End If
            Return ws
        End SyncLock
    End Function

    ' The category of a dataset, e.g. "File Geodatabase Feature Class", "SDE Feature Class".
    Friend Overridable Function CategoryOf(d As GdbDataset) As String
        Dim prefix As String = If(Kind = esriWorkspaceType.esriRemoteDatabaseWorkspace OrElse Factory Is Nothing, "SDE", Factory.WorkspaceDescription(False))
        Return prefix & " " & Regex.Replace(d.Kind.ToString().Substring("esriDT".Length), "(?<=[a-z])(?=[A-Z])", " ")
    End Function

    Friend Shared Function Fail(message As String) As Exception
        Return New COMException(message, &H80040228)
    End Function

    Default Friend ReadOnly Property Item(name As String) As IDataset
        Get
            Dim n As String = name.Substring(name.LastIndexOf("."c) + 1)
            For Each d As IDataset In All
                If String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(d.Name, n, StringComparison.OrdinalIgnoreCase) Then Return d
                If TypeOf d Is GdbFeatureDataset Then
                    For Each c As IDataset In CType(d, GdbFeatureDataset).Children
                        If String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(c.Name, n, StringComparison.OrdinalIgnoreCase) Then Return c
                    Next
                End If
            Next
            Return Nothing
        End Get
    End Property

    Friend Function AddFeatureDataset(name As String, sr As ISpatialReference) As GdbFeatureDataset
        If Item(name) IsNot Nothing Then Throw Fail("The dataset " & name & " already exists.")
        Dim fd As New GdbFeatureDataset With {.DsName = name, .Ws = Me, .SR = sr}
        All.Add(fd)
        Return fd
    End Function

    Friend Function AddClass(name As String, fields As IFields, shapeFieldName As String, Optional fd As GdbFeatureDataset = Nothing) As GdbTable
        If Item(name) IsNot Nothing Then Throw Fail("The table " & name & " already exists.")
        Dim t As New GdbTable With {.DsName = name, .Ws = Me, .Dataset = fd, .FieldList = GdbFields.Copy(fields)}
        For i As Integer = 0 To t.FieldList.FieldCount - 1
            If t.FieldList.Field(i).Type = esriFieldType.esriFieldTypeGeometry AndAlso (shapeFieldName Is Nothing OrElse String.Equals(t.FieldList.Field(i).Name, shapeFieldName, StringComparison.OrdinalIgnoreCase) OrElse t.ShapeIndex < 0) Then t.ShapeIndex = i
            If t.FieldList.Field(i).Type = esriFieldType.esriFieldTypeOID Then t.OidIndex = i
        Next
        If t.ShapeIndex >= 0 AndAlso fd IsNot Nothing AndAlso fd.SR IsNot Nothing Then CType(t.FieldList.Field(t.ShapeIndex).GeometryDef, IGeometryDefEdit).SpatialReference = fd.SR
        If fd Is Nothing Then All.Add(t) Else fd.Children.Add(t)
        Return t
    End Function

    Private Function Typed(Of T As Class)(name As String, what As String) As T
        Dim d As T = TryCast(Item(name), T)
        If d Is Nothing Then Throw Fail("The " & what & " " & name & " was not found.")
        Return d
    End Function

    Friend Iterator Function Walk(type As esriDatasetType) As IEnumerable(Of IDataset)
        For Each d As IDataset In All
            If type = esriDatasetType.esriDTAny OrElse d.Type = type Then Yield d
        Next
    End Function

    Public ReadOnly Property ConnectionProperties As IPropertySet Implements IWorkspace.ConnectionProperties
        Get
            If Props Is Nothing Then
                Props = New PropertySetClass
                Props.SetProperty("DATABASE", Path)
            End If
            Return Props
        End Get
    End Property
    Public ReadOnly Property DatasetNames(DatasetType As esriDatasetType) As IEnumDatasetName Implements IWorkspace.DatasetNames
        Get
            Return New ListEnum(Walk(DatasetType).Select(Function(d) CType(d.FullName, Object)))
        End Get
    End Property
    Public ReadOnly Property PathName As String Implements IWorkspace.PathName
        Get
            Return Path
        End Get
    End Property
    Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
        Get
            Return Kind
        End Get
    End Property
    Public ReadOnly Property WorkspaceFactory As IWorkspaceFactory Implements IWorkspace.WorkspaceFactory
        Get
            Return Factory
        End Get
    End Property

    ''' <summary>
    ''' CLSID, EXTCLSID and ConfigKeyword are ignored, so every class made here is a plain GdbTable.
    ''' ArcObjects takes the class behavior from the CLSID and the storage settings from the
    ''' configuration keyword.
    ''' </summary>
    Public Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As Object, EXTCLSID As Object, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
        Dim t As GdbTable = AddClass(Name, Fields, ShapeFieldName)
        t.FType = FeatureType
        Return t
    End Function
    Public Function CreateFeatureDataset(Name As String, SpatialReference As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
        Return AddFeatureDataset(Name, SpatialReference)
    End Function
    Public Function CreateTable(Name As String, Fields As IFields, CLSID As Object, EXTCLSID As Object, ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
        Return AddClass(Name, Fields, Nothing)
    End Function
    Public Overridable Function OpenFeatureClass(Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
        Dim t As GdbTable = Typed(Of GdbTable)(Name, "feature class")
        If t.ShapeIndex < 0 Then Throw Fail("The table " & Name & " is not a feature class.")
        Return t
    End Function
    Public Function OpenFeatureDataset(Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
        Return Typed(Of GdbFeatureDataset)(Name, "feature dataset")
    End Function
    Public Function OpenTable(Name As String) As ITable Implements IFeatureWorkspace.OpenTable
        Return Typed(Of GdbTable)(Name, "table")
    End Function
    Public Function CreateQueryDef() As IQueryDef Implements IFeatureWorkspace.CreateQueryDef
        Return New GdbQueryDef With {.Ws = Me}
    End Function
    Public Function CreateRelationshipClass(relClassName As String, OriginClass As IObjectClass, DestinationClass As IObjectClass, ForwardLabel As String, BackwardLabel As String, Cardinality As esriRelCardinality, Notification As esriRelNotification, IsComposite As Boolean, IsAttributed As Boolean, relAttrFields As IFields, OriginPrimaryKey As String, destPrimaryKey As String, OriginForeignKey As String, destForeignKey As String) As IRelationshipClass Implements IFeatureWorkspace.CreateRelationshipClass
        Return GdbRelationshipClass.Make(Me, Nothing, relClassName, OriginClass, DestinationClass, ForwardLabel, BackwardLabel, Cardinality, Notification, IsComposite, IsAttributed, OriginPrimaryKey, destPrimaryKey, OriginForeignKey, destForeignKey)
    End Function

    Public ReadOnly Property BrowseName As String Implements IDataset.BrowseName
        Get
            Return System.IO.Path.GetFileNameWithoutExtension(If(Path, ""))
        End Get
    End Property
    Public Function CanCopy() As Boolean Implements IDataset.CanCopy
        Return False
    End Function
    Public ReadOnly Property Category As String Implements IDataset.Category
        Get
            Return ""
        End Get
    End Property
    Public Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
        Throw Fail("A workspace cannot be copied.")
    End Function
    Public ReadOnly Property FullName As IName Implements IDataset.FullName
        Get
            Return GdbName.OfWorkspace(Me)
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IDataset.Name
        Get
            Return Path
        End Get
    End Property
    Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
        Get
            Return New ListEnum(Walk(esriDatasetType.esriDTAny))
        End Get
    End Property
    Public ReadOnly Property IDataset_Type As esriDatasetType Implements IDataset.Type
        Get
            Return esriDatasetType.esriDTContainer
        End Get
    End Property
    Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
        Get
            Return Me
        End Get
    End Property

    ' Raster catalogs are feature classes with a raster field; raster datasets are whatever IRasterDataset a factory adds to All.
    Public Function CreateRasterCatalog(Name As String, Fields As IFields, ShapeFieldName As String, RasterFieldName As String, ConfigKeyword As String) As IRasterCatalog Implements IRasterWorkspaceEx.CreateRasterCatalog
        Dim t As GdbTable = AddClass(Name, Fields, ShapeFieldName)
        If t.FindField(RasterFieldName) < 0 Then t.FieldList.List.Add(New Field With {.Name = RasterFieldName, .Type = esriFieldType.esriFieldTypeRaster})
        t.RasterField = RasterFieldName
        Return t
    End Function
    Public Function OpenRasterCatalog(Name As String) As IRasterCatalog Implements IRasterWorkspaceEx.OpenRasterCatalog
        Dim t As GdbTable = TryCast(Item(Name), GdbTable)
        If t Is Nothing OrElse t.RasterField Is Nothing Then Throw Fail("The raster catalog " & Name & " was not found.")
        Return t
    End Function
    Public Function OpenRasterDataset(Name As String) As IRasterDataset Implements IRasterWorkspaceEx.OpenRasterDataset
        Return Typed(Of IRasterDataset)(Name, "raster dataset")
    End Function

    Public Sub AddDomain(Domain As IDomain) Implements IWorkspaceDomains.AddDomain
        If DomainByName(Domain.Name) IsNot Nothing Then Throw Fail("The domain " & Domain.Name & " already exists.")
        DomainList.Add(Domain)
    End Sub
    Public ReadOnly Property DomainByName(Name As String) As IDomain Implements IWorkspaceDomains.DomainByName
        Get
            Return DomainList.FirstOrDefault(Function(d) String.Equals(d.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Get
    End Property
    Public ReadOnly Property Domains As IEnumDomain Implements IWorkspaceDomains.Domains
        Get
            Return New ListEnum(DomainList)
        End Get
    End Property
End Class

' One Next/Reset enumerator over a list, for every such enumeration of the stand-in.
Friend Class ListEnum
    Implements IEnumDataset, IEnumDatasetName, IEnumDomain, IEnumRelationshipClass, IEnumFieldError, IEnumInvalidObject, IEnumNameMapping, Carto.IEnumElement, Carto.IEnumLayer
    Friend ReadOnly Items As New List(Of Object)
    Private Pos As Integer
    Sub New(Optional items As IEnumerable = Nothing)
        If items IsNot Nothing Then Me.Items.AddRange(items.Cast(Of Object))
    End Sub
    Private Function Take() As Object
        If Pos >= Items.Count Then Return Nothing
        Pos += 1
        Return Items(Pos - 1)
    End Function
    Public Function NextDataset() As IDataset Implements IEnumDataset.Next
        Return Take()
    End Function
    Public Function NextName() As IDatasetName Implements IEnumDatasetName.Next
        Return Take()
    End Function
    Public Function NextDomain() As IDomain Implements IEnumDomain.Next
        Return Take()
    End Function
    Public Function NextRelationshipClass() As IRelationshipClass Implements IEnumRelationshipClass.Next
        Return Take()
    End Function
    Public Function NextError() As IFieldError Implements IEnumFieldError.Next
        Return Take()
    End Function
    Public Function NextInvalid() As IInvalidObjectInfo Implements IEnumInvalidObject.Next
        Return Take()
    End Function
    Public Function NextMapping() As INameMapping Implements IEnumNameMapping.Next
        Return Take()
    End Function
    Public Function NextElement() As Carto.IElement Implements Carto.IEnumElement.Next
        Return Take()
    End Function
    Public Function NextLayer() As Carto.ILayer Implements Carto.IEnumLayer.Next
        Return Take()
    End Function
    Public Sub Reset() Implements IEnumDataset.Reset, IEnumDatasetName.Reset, IEnumDomain.Reset, IEnumRelationshipClass.Reset, IEnumFieldError.Reset, IEnumInvalidObject.Reset, IEnumNameMapping.Reset, Carto.IEnumElement.Reset, Carto.IEnumLayer.Reset
        Pos = 0
    End Sub
End Class

' What every dataset of a workspace shares.
Public MustInherit Class GdbDataset
    Implements IDataset
    Friend DsName As String
    Friend Ws As GdbWorkspace
    Friend Dataset As GdbFeatureDataset
    Friend MustOverride ReadOnly Property Kind As esriDatasetType
    Public ReadOnly Property BrowseName As String Implements IDataset.BrowseName
        Get
            Return DsName
        End Get
    End Property
    Public Function CanCopy() As Boolean Implements IDataset.CanCopy
        Return Kind <> esriDatasetType.esriDTRelationshipClass
    End Function
    Public ReadOnly Property Category As String Implements IDataset.Category
        Get
            Return Ws.CategoryOf(Me)
        End Get
    End Property
    ' Copies the dataset with its rows into another workspace of the engine.
    Public Overridable Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
        Dim target As GdbWorkspace = TryCast(copyWorkspace, GdbWorkspace)
        If target Is Nothing OrElse Not CanCopy() Then Throw GdbWorkspace.Fail("The dataset cannot be copied there.")
        CopyInto(target, copyName, Nothing)
        Return target.Item(copyName)
    End Function
    Friend MustOverride Sub CopyInto(target As GdbWorkspace, name As String, fd As GdbFeatureDataset)
    Public ReadOnly Property FullName As IName Implements IDataset.FullName
        Get
            Return GdbName.OfDataset(Me)
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IDataset.Name
        Get
            Return DsName
        End Get
    End Property
    Public Overridable ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
        Get
            Return New ListEnum
        End Get
    End Property
    Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
        Get
            Return Kind
        End Get
    End Property
    Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
        Get
            Return Ws
        End Get
    End Property
    Friend Shared Function Union(envelopes As IEnumerable(Of IEnvelope), sr As ISpatialReference) As IEnvelope
        Dim e As IEnvelope = New EnvelopeClass
        Dim first As Boolean = True
        For Each g As IEnvelope In envelopes
            If g Is Nothing OrElse g.IsEmpty Then Continue For
            If first Then
                e.XMin = g.XMin : e.YMin = g.YMin : e.XMax = g.XMax : e.YMax = g.YMax : first = False
            Else
                e.XMin = Math.Min(e.XMin, g.XMin) : e.YMin = Math.Min(e.YMin, g.YMin) : e.XMax = Math.Max(e.XMax, g.XMax) : e.YMax = Math.Max(e.YMax, g.YMax)
            End If
        Next
        e.SpatialReference = sr
        Return e
    End Function
End Class

Public Class GdbFeatureDataset
    Inherits GdbDataset
    Implements IFeatureDataset, IGeoDataset
    Friend SR As ISpatialReference
    Friend ReadOnly Children As New List(Of IDataset)
    Friend Overrides ReadOnly Property Kind As esriDatasetType
        Get
            Return esriDatasetType.esriDTFeatureDataset
        End Get
    End Property
    Public Overrides ReadOnly Property Subsets As IEnumDataset
        Get
            Return New ListEnum(Children)
        End Get
    End Property
    Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
        Get
            Return Union(Children.OfType(Of IGeoDataset).Select(Function(c) c.Extent), SR)
        End Get
    End Property
    Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
        Get
            Return SR
        End Get
    End Property
    Friend Overrides Sub CopyInto(target As GdbWorkspace, name As String, fd As GdbFeatureDataset)
        Dim copy As GdbFeatureDataset = target.AddFeatureDataset(name, SR)
        For Each c As GdbDataset In Children
            c.CopyInto(target, c.Name, copy)
        Next
    End Sub
End Class

' A table, or a feature class when it has a geometry field.
Public Class GdbTable
    Inherits GdbDataset
    Implements ITable, IFeatureClass, IGeoDataset, ISubtypes, IRasterCatalog
    Friend RasterField As String
    Friend FieldList As FieldsClass
    Friend ShapeIndex As Integer = -1
    Friend OidIndex As Integer = -1
    Friend FType As esriFeatureType = esriFeatureType.esriFTSimple
    Friend ReadOnly Rows As New List(Of GdbRow)
    Private NextOid As Integer = 1

    Friend Overrides ReadOnly Property Kind As esriDatasetType
        Get
            Return If(RasterField IsNot Nothing, esriDatasetType.esriDTRasterCatalog, If(ShapeIndex >= 0, esriDatasetType.esriDTFeatureClass, esriDatasetType.esriDTTable))
        End Get
    End Property

    Friend Function NewRow() As GdbRow
        Return New GdbRow With {.Owner = Me, .Values = New Object(FieldList.FieldCount - 1) {}}
    End Function
    ' Stores the row (a new OID on its first store) and returns its OID.
    Friend Function Save(r As GdbRow) As Integer
        If r.Owner IsNot Me OrElse Not Rows.Contains(r) Then
            Dim stored As GdbRow = If(r.Owner Is Me AndAlso r.RowId = 0, r, NewRow())
            If stored IsNot r Then Array.Copy(r.Values, stored.Values, Math.Min(r.Values.Length, stored.Values.Length))
            stored.RowId = NextOid : NextOid += 1
            If OidIndex >= 0 Then stored.Values(OidIndex) = stored.RowId
            LoadRaster(stored)
            Rows.Add(stored)
            Return stored.RowId
        End If
        Return r.RowId
    End Function
    Friend Function AddRow(shape As IGeometry, ParamArray values() As Object) As GdbRow
        Dim r As GdbRow = NewRow()
        If ShapeIndex >= 0 Then r.Values(ShapeIndex) = shape
        Dim k As Integer = 0
        For i As Integer = 0 To r.Values.Length - 1
            If i <> ShapeIndex AndAlso i <> OidIndex AndAlso k < values.Length Then r.Values(i) = values(k) : k += 1
        Next
        Save(r)
        Return r
    End Function
    ''' <summary>A spatial filter's geometry is compared as a copy projected into the class's spatial reference.</summary>
    Friend Function Query(filter As IQueryFilter) As List(Of GdbRow)
        Dim sf As ISpatialFilter = TryCast(filter, ISpatialFilter)
        If sf IsNot Nothing AndAlso sf.Geometry IsNot Nothing Then
            Dim q As IGeometry = CType(CType(sf.Geometry, IClone).Clone(), IGeometry)
            q.Project(SpatialReference)
            filter = New SpatialFilterClass With {.Geometry = q, .SpatialRel = sf.SpatialRel}
        End If
        ' Only the spatial part of a filter is applied. A WhereClause is ignored, so an attribute
        ' filter matches every row; ArcObjects evaluates the where clause.
        Return Rows.Where(Function(r) GdbFilter.Matches(r, filter)).ToList()
    End Function

    Public ReadOnly Property Fields As IFields Implements IClass.Fields
        Get
            Return FieldList
        End Get
    End Property
    Public Function FindField(Name As String) As Integer Implements IClass.FindField
        Return FieldList.FindField(Name)
    End Function
    Public ReadOnly Property Extension As Object Implements IClass.Extension
        Get
            Return ClassExtension
        End Get
    End Property
    Public ReadOnly Property AliasName As String Implements IObjectClass.AliasName
        Get
            Return DsName
        End Get
    End Property
    Public ReadOnly Property RelationshipClasses(role As esriRelRole) As IEnumRelationshipClass Implements IObjectClass.RelationshipClasses
        Get
            Return New ListEnum(Ws.All.Concat(Ws.All.OfType(Of GdbFeatureDataset).SelectMany(Function(f) f.Children)).OfType(Of GdbRelationshipClass).Where(Function(r) (role <> esriRelRole.esriRelRoleDestination AndAlso r.OriginClass Is Me) OrElse (role <> esriRelRole.esriRelRoleOrigin AndAlso r.DestinationClass Is Me)))
        End Get
    End Property
    Public Function CreateRow() As IRow Implements ITable.CreateRow
        Return NewRow()
    End Function
    ''' <summary>
    ''' The useBuffering argument is ignored, because InsertFeature stores each row at once.
    ''' IFeatureClass.Insert below does the same.
    ''' </summary>
    Public Function InsertRows(useBuffering As Boolean) As ICursor Implements ITable.Insert
        Return New GdbCursor With {.Owner = Me}
    End Function
    Public Function RowCount(QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
        Return Query(QueryFilter).Count
    End Function
    ''' <summary>
    ''' Recycling is ignored, and the cursor hands out the stored row objects themselves. A value
    ''' set on a found row therefore changes the table at once, even without Store. In ArcObjects,
    ''' edits to a fetched row reach the table only on Store. Search below behaves the same way.
    ''' </summary>
    Public Function SearchRows(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor Implements ITable.Search
        Return New GdbCursor With {.Owner = Me, .Found = Query(QueryFilter)}
    End Function
    Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
        Return NewRow()
    End Function
    Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
        Return NewRow()
    End Function
    Public Function FeatureCount(QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
        Return Query(QueryFilter).Count
    End Function
    Public ReadOnly Property FeatureDataset As IFeatureDataset Implements IFeatureClass.FeatureDataset
        Get
            Return Dataset
        End Get
    End Property
    Public ReadOnly Property FeatureType As esriFeatureType Implements IFeatureClass.FeatureType
        Get
            Return FType
        End Get
    End Property
    Public Function Insert(useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
        Return New GdbCursor With {.Owner = Me}
    End Function
    Public Function Search(QueryFilter As IQueryFilter, Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
        Return New GdbCursor With {.Owner = Me, .Found = Query(QueryFilter)}
    End Function
    Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
        Get
            Return If(ShapeIndex >= 0, FieldList.Field(ShapeIndex).Name, "")
        End Get
    End Property
    Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
        Get
            Return If(ShapeIndex >= 0, FieldList.Field(ShapeIndex).GeometryDef.GeometryType, esriGeometryType.esriGeometryNull)
        End Get
    End Property
    Public ReadOnly Property RasterFieldName As String Implements IRasterCatalog.RasterFieldName
        Get
            Return RasterField
        End Get
    End Property
    Public ReadOnly Property RasterFieldIndex As Integer Implements IRasterCatalog.RasterFieldIndex
        Get
            Return FindField(RasterField)
        End Get
    End Property
    Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
        Get
            Return Union(Rows.Where(Function(r) r.Shape IsNot Nothing).Select(Function(r) r.Shape.Envelope), SpatialReference)
        End Get
    End Property
    Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
        Get
            If ShapeIndex < 0 OrElse FieldList.Field(ShapeIndex).GeometryDef Is Nothing Then Return Nothing
            Return FieldList.Field(ShapeIndex).GeometryDef.SpatialReference
        End Get
    End Property

    ' Subtypes: a class of the engine has none of its own; the copy code asks and finds none.
    Friend SubtypeList As New SortedDictionary(Of Integer, String)
    Friend SubtypeField As String
    Public Sub AddSubtype(SubtypeCode As Integer, SubtypeName As String) Implements ISubtypes.AddSubtype
        SubtypeList(SubtypeCode) = SubtypeName
    End Sub
    Public Property DefaultSubtypeCode As Integer Implements ISubtypes.DefaultSubtypeCode
    Friend ReadOnly Defaults As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Friend ReadOnly FieldDomains As New Dictionary(Of String, IDomain)(StringComparer.OrdinalIgnoreCase)
    Public Property DefaultValue(SubtypeCode As Integer, FieldName As String) As Object Implements ISubtypes.DefaultValue
        Get
            Dim v As Object = Nothing
            If Not Defaults.TryGetValue(SubtypeCode & ":" & FieldName, v) Then v = DBNull.Value
            Return v
        End Get
        Set(value As Object)
            Defaults(SubtypeCode & ":" & FieldName) = value
        End Set
    End Property
    Public Sub DeleteSubtype(SubtypeCode As Integer) Implements ISubtypes.DeleteSubtype
        SubtypeList.Remove(SubtypeCode)
    End Sub
    Public Property Domain(SubtypeCode As Integer, FieldName As String) As IDomain Implements ISubtypes.Domain
        Get
            Dim d As IDomain = Nothing
            FieldDomains.TryGetValue(SubtypeCode & ":" & FieldName, d)
            Return d
        End Get
        Set(value As IDomain)
            FieldDomains(SubtypeCode & ":" & FieldName) = value
        End Set
    End Property
    Public ReadOnly Property HasSubtype As Boolean Implements ISubtypes.HasSubtype
        Get
            Return SubtypeList.Count > 0
        End Get
    End Property
    Public Property SubtypeFieldName As String Implements ISubtypes.SubtypeFieldName
        Get
            Return If(SubtypeField, "")
        End Get
        Set(value As String)
            SubtypeField = value
        End Set
    End Property
    Public ReadOnly Property Subtypes As IEnumSubtype Implements ISubtypes.Subtypes
        Get
            Return New GdbSubtypeEnum(SubtypeList.ToList())
        End Get
    End Property

    Friend Overrides Sub CopyInto(target As GdbWorkspace, name As String, fd As GdbFeatureDataset)
        Dim copy As GdbTable = target.AddClass(name, FieldList, ShapeFieldName, fd)
        copy.FType = FType : copy.RasterField = RasterField
        For Each r As GdbRow In Rows
            copy.Save(r)
        Next
    End Sub
End Class

Friend Class GdbSubtypeEnum
    Implements IEnumSubtype
    Private ReadOnly Items As List(Of KeyValuePair(Of Integer, String))
    Private Pos As Integer
    Sub New(items As List(Of KeyValuePair(Of Integer, String)))
        Me.Items = items
    End Sub
    Public Function [Next](ByRef SubtypeCode As Integer) As String Implements IEnumSubtype.Next
        If Pos >= Items.Count Then Return Nothing
        SubtypeCode = Items(Pos).Key : Pos += 1
        Return Items(Pos - 1).Value
    End Function
    Public Sub Reset() Implements IEnumSubtype.Reset
        Pos = 0
    End Sub
End Class

' A row, feature or buffer of a table: values by field index; Store writes it into its table.
Public Class GdbRow
    Implements IRow, IFeature, IFeatureBuffer
    Friend Owner As GdbTable
    Friend Values() As Object
    Friend RowId As Integer
    Public ReadOnly Property Fields As IFields Implements IRowBuffer.Fields
        Get
            Return Owner.FieldList
        End Get
    End Property
    Public Property Value(Index As Integer) As Object Implements IRowBuffer.Value
        Get
            Return Values(Index)
        End Get
        Set(v As Object)
            If Index < 0 OrElse Index >= Values.Length Then Throw GdbWorkspace.Fail("The field index " & Index & " is out of range.")
            Values(Index) = v
        End Set
    End Property
    Public ReadOnly Property OID As Integer Implements IRow.OID
        Get
            Return RowId
        End Get
    End Property
    Public Sub Store() Implements IRow.Store
        Owner.Save(Me)
    End Sub
    Public Sub Delete() Implements IRow.Delete
        Owner.Rows.Remove(Me)
    End Sub
    Public Property Shape As IGeometry Implements IFeature.Shape, IFeatureBuffer.Shape
        Get
            Return If(Owner.ShapeIndex >= 0, CType(Values(Owner.ShapeIndex), IGeometry), Nothing)
        End Get
        Set(v As IGeometry)
            If Owner.ShapeIndex < 0 Then Throw GdbWorkspace.Fail("The table has no shape field.")
            Values(Owner.ShapeIndex) = v
        End Set
    End Property
    Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
        Get
            Dim c As IClone = TryCast(Shape, IClone)
            Return If(c Is Nothing, Shape, CType(c.Clone(), IGeometry))
        End Get
    End Property
    Public ReadOnly Property Extent As IEnvelope Implements IFeature.Extent
        Get
            Return If(Shape Is Nothing, Nothing, Shape.Envelope)
        End Get
    End Property
End Class

' Search and insert cursors of tables and feature classes.
Friend Class GdbCursor
    Implements ICursor, IFeatureCursor
    Friend Owner As GdbTable
    Friend Found As List(Of GdbRow)
    Private Pos As Integer
    Public Function NextRow() As IRow Implements ICursor.NextRow
        If Found Is Nothing OrElse Pos >= Found.Count Then Return Nothing
        Pos += 1
        Return Found(Pos - 1)
    End Function
    Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
        Return NextRow()
    End Function
    Public Function InsertFeature(buffer As IFeatureBuffer) As Object Implements IFeatureCursor.InsertFeature
        Dim src As GdbRow = CType(buffer, GdbRow)
        Dim r As GdbRow = Owner.NewRow()
        If src.Owner Is Owner Then
            Array.Copy(src.Values, r.Values, r.Values.Length)
        Else
            For i As Integer = 0 To src.Values.Length - 1
                Dim k As Integer = Owner.FindField(src.Fields.Field(i).Name)
                If k >= 0 Then r.Values(k) = src.Values(i)
            Next
        End If
        Return Owner.Save(r)
    End Function
    ''' <summary>
    ''' The empty body does nothing because rows were already stored by InsertFeature. In
    ''' ArcObjects, Flush writes the buffered inserts of an insert cursor.
    ''' </summary>
    Public Sub Flush() Implements ICursor.Flush, IFeatureCursor.Flush
    End Sub
End Class

' Spatial filters: the filter geometry q against the row's shape s (NetTopologySuite through the geometry stand-in):
' Contains means q contains s, Within means q lies within s.
Friend Class GdbFilter
    Friend Shared Function Matches(r As GdbRow, filter As IQueryFilter) As Boolean
        Dim sf As ISpatialFilter = TryCast(filter, ISpatialFilter)
        If sf Is Nothing OrElse sf.Geometry Is Nothing Then Return True
        Dim q As IGeometry = sf.Geometry, s As IGeometry = r.Shape
        If s Is Nothing OrElse s.IsEmpty OrElse q.IsEmpty Then Return False
        Dim a As IEnvelope = q.Envelope, b As IEnvelope = s.Envelope
        If a.XMax < b.XMin OrElse b.XMax < a.XMin OrElse a.YMax < b.YMin OrElse b.YMax < a.YMin Then Return False
        Dim qn = CType(q, GeometryBase).ToNts(), sn = CType(s, GeometryBase).ToNts()
        Select Case sf.SpatialRel
            Case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects : Return True
            Case esriSpatialRelEnum.esriSpatialRelIntersects : Return qn.Intersects(sn)
            Case esriSpatialRelEnum.esriSpatialRelContains : Return qn.Contains(sn)
            Case esriSpatialRelEnum.esriSpatialRelWithin : Return qn.Within(sn)
            Case esriSpatialRelEnum.esriSpatialRelTouches : Return qn.Touches(sn)
            ' Relations other than the five above throw here, for example overlaps or crosses.
            ' ArcObjects evaluates those relations too.
            Case Else : Throw GdbWorkspace.Fail("The spatial relation " & sf.SpatialRel.ToString() & " is not supported.")
        End Select
    End Function
End Class

End Namespace
