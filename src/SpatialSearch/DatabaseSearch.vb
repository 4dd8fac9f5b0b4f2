' Finds which geodatabase layers a search area touches and collects their names. Callers set Name,
' DisplayName and DatasetType, then call Search. Search stores the operator, search type, database
' search object and workspace in fields, turns the reference into a simplified geometry and passes
' it to DoSearch. DoSearch resets FoundLayers and sends a feature class, a raster dataset or every
' member of a feature dataset to the matching Process method. Feature classes are projected into
' the layer's spatial reference and tested by GeometryVsGeometry, while rasters are tested by
' intersecting their reprojected extent. DatabaseSearchSingleton hands out one shared instance, so
' all its callers share this state.
Imports Galrono.Compass.BusinessLayer.Spatial
Imports ESRI.ArcGIS.Geodatabase
Imports Galrono.Compass.Map.Arccommon.Conversion
Imports Galrono.Compass.Map.Arccommon.Workspace
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Namespace SpatialSearch

    ''' <summary>
    ''' Keeps the settings and results of the current search in instance fields, and each call to
    ''' Search overwrites them.
    ''' </summary>
    Public Class DatabaseSearch

        'Small list to hold onto what we find!
        Protected FoundLayers As List(Of String)

        'The geometry against which we are going to compare
        Protected SearchGeometry As ESRI.ArcGIS.Geometry.IGeometry

        ''' <summary>
        ''' Taken from the database search object in Search; feature datasets and feature classes
        ''' are opened through it, and raster workspaces are reopened from its connection
        ''' properties.
        ''' </summary>
        Protected CurrentFeatureWorkspace As IFeatureWorkspace

        'Are we searching with an imported geometry?
        Protected UseSpecifiedGeometry As Boolean

        ''' <summary>
        ''' Returns True when at least one layer matched. Name, DisplayName and DatasetType must be
        ''' set beforehand because DoSearch reads them. A Nothing reference leaves the fields
        ''' untouched and returns False, and any exception during the search is swallowed and also
        ''' returns False, so False covers both "no match" and "failed".
        ''' </summary>
        Public Function Search(ByVal databaseSearch As IGeoDatabaseSearch, ByVal spatialReference As IReference, ByVal compassSearch As Compass.BusinessLayer.Spatial.Search) As Boolean

            ' Starts empty so that a Nothing geometry skips DoSearch and falls through to the
            ' Count check as no match.
            Dim results As New List(Of String)
            Dim geometry As ESRI.ArcGIS.Geometry.IGeometry
            Dim returnValue As Boolean = False

            Try

                If Not spatialReference Is Nothing Then

                    ' The operator and search type are copied from the Compass search on every
                    ' call, replacing any values set earlier through the properties.
                    SearchMethod = compassSearch.SearchOperator

                    Me.SearchType = compassSearch.SearchType

                    Me.GeoDatabaseSearch = databaseSearch

                    Me.CurrentFeatureWorkspace = databaseSearch.Featureworkspace

                    geometry = spatialReference.ToGeometry()
                    ' Marks the geometry as supplied by the caller; ProcessFeatureClass
                    ' substitutes an envelope only when this flag is False.
                    Me.UseSpecifiedGeometry = True

                    If geometry IsNot Nothing Then

                        Dim newGeometry As ESRI.ArcGIS.Geometry.IGeometry

                        ' OuterBounds searches with the bounding rectangle instead of the outline,
                        ' so an L-shaped polygon becomes the full rectangle around it.
                        If SearchType = Compass.BusinessLayer.Spatial.SearchType.OuterBounds Then
                            newGeometry = geometry.Envelope.ToPolygon
                            ' The envelope polygon is given the source geometry's spatial
                            ' reference explicitly, because the projection steps later read
                            ' SearchGeometry.SpatialReference as the source coordinate system.
                            newGeometry.SpatialReference = geometry.SpatialReference
                        Else
                            newGeometry = geometry
                        End If

                        ' Simplify works in place and makes the geometry topologically correct
                        ' before the relational and topological operators in the Process methods
                        ' use it.
                        Dim topo = DirectCast(newGeometry, ITopologicalOperator)
                        topo.Simplify()
                        results = DoSearch(newGeometry)

                    End If

                    If results.Count > 0 Then
                        returnValue = True
                    Else
                        returnValue = False
                    End If

                End If

            Catch ex As Exception
                returnValue = False
            End Try

            Return returnValue

        End Function

#Region "Constants and Properties"


        ''' <summary>
        ''' Intersects is the default, but Search replaces it with the Compass search's operator
        ''' before any search runs.
        ''' </summary>
        Private SearchMethodValue As SearchOperator = SearchOperator.Intersects

        ''' <summary>
        ''' Gets or sets the Search Method to be used, Intersects by default.
        ''' </summary>
        ''' <value>The selected search operator.</value>
        ''' <returns>The selected search operator.</returns>
        Public Property SearchMethod() As SearchOperator
            Get
                Return SearchMethodValue
            End Get
            Set(ByVal Value As SearchOperator)
                SearchMethodValue = Value
            End Set
        End Property

        Private SearchTypeValue As Compass.BusinessLayer.Spatial.SearchType

        ''' <summary>
        ''' Gets or sets the search extents to be used i.e. Outerbounds or actual geometry.
        ''' </summary>
        ''' <value>The search extent type from the SearchType Enumeration.</value>
        ''' <returns>The search extent type from the SearchType Enumeration.</returns>
        Public Property SearchType() As Compass.BusinessLayer.Spatial.SearchType
            Get
                Return SearchTypeValue
            End Get
            Set(ByVal Value As Compass.BusinessLayer.Spatial.SearchType)

                SearchTypeValue = Value

            End Set
        End Property

        ''' <summary>
        ''' Built once with the default constructor and kept for the instance's lifetime;
        ''' ProjectSearchArea asks it for a transformation to each layer's spatial reference.
        ''' </summary>
        Private ESRITransformations As New ESRITransformations

        ''' <summary>
        ''' Set by each Search. It supplies per-layer spatial references, table names and geometry
        ''' type codes, and runs the database-side checks in GeometryVsGeometry.
        ''' </summary>
        Private GeoDatabaseSearch As IGeoDatabaseSearch

#End Region

        Private m_DisplayName As String
        ''' <summary>
        ''' Selects the DoSearch branch; any type other than feature class, raster dataset or
        ''' feature dataset finds nothing.
        ''' </summary>
        Private m_DatasetType As esriDatasetType
        ''' <summary>
        ''' Used only when a single feature class is searched: it is the name used for the spatial
        ''' reference, table and geometry lookups, for opening the class in GeometryVsGeometry, and
        ''' the name added to the results.
        ''' </summary>
        Public Property DisplayName() As String
            Get
                Return m_DisplayName
            End Get
            Set(ByVal Value As String)
                m_DisplayName = Value
            End Set
        End Property
        Private m_Name As String

        ''' <summary>
        ''' Name of the feature class, raster dataset or feature dataset that DoSearch opens.
        ''' </summary>
        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal Value As String)
                m_Name = Value
            End Set
        End Property

        Public Property DatasetType() As esriDatasetType
            Get
                Return m_DatasetType
            End Get
            Set(ByVal Value As esriDatasetType)
                m_DatasetType = Value
            End Set
        End Property

        ''' <summary>
        ''' Resets FoundLayers so results never carry over between searches, and stores the geometry
        ''' in SearchGeometry, which is where every Process method reads it from.
        ''' </summary>
        Private Function DoSearch(ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry) As List(Of String)

            FoundLayers = New List(Of String)

            'Specify the SearchGeometryValue
            Me.SearchGeometry = geometry

            If DatasetType = esriDatasetType.esriDTFeatureClass Then

                ProcessFeatureClass(Name, DisplayName)

            ElseIf DatasetType = esriDatasetType.esriDTRasterDataset Then

                ProcessRasterName(Name)

            ElseIf DatasetType = esriDatasetType.esriDTFeatureDataset Then

                Dim datasetname As IDataset
                Dim localFeatureDataset As IFeatureDataset

                Dim localEnumDataset As IEnumDataset
                Try
                    ' A feature dataset that can't be opened is treated as having no members, so
                    ' the search finds nothing instead of failing.
                    localFeatureDataset = CurrentFeatureWorkspace.OpenFeatureDataset(Name)
                Catch ex As Exception
                    localFeatureDataset = Nothing
                End Try

                If Not localFeatureDataset Is Nothing Then

                    localEnumDataset = localFeatureDataset.Subsets

                    ' Every member is checked even after a match, so one feature dataset can add
                    ' several layer names.
                    datasetname = localEnumDataset.Next()
                    While Not datasetname Is Nothing
                        ProcessFeatureDataset(datasetname)
                        datasetname = localEnumDataset.Next()
                    End While

                End If
            End If

            Return FoundLayers

        End Function

        ''' <summary>
        ''' Dispatches one dataset by its runtime interface. For a feature class, the dataset's Name
        ''' serves as both the feature class name and the display name. Nested feature datasets are
        ''' walked recursively, and other dataset kinds are ignored.
        ''' </summary>
        Private Sub ProcessFeatureDataset(ByVal dataset As IDataset)

            If TypeOf dataset Is IFeatureClass Then

                ProcessFeatureClass(dataset.Name, dataset.Name)

            ElseIf TypeOf dataset Is IRasterDataset Then

                ProcessRasterDataSet(dataset)

            ElseIf TypeOf dataset Is IFeatureDataset Then

                Dim subsets As IEnumDataset
                subsets = dataset.Subsets()

                dataset = subsets.Next

                While Not dataset Is Nothing
                    ProcessFeatureDataset(dataset)
                    dataset = subsets.Next()
                End While

            End If

        End Sub

        ''' <summary>
        ''' Reopens the current workspace's connection properties through a raster-capable factory
        ''' chosen by workspace type: AccessFactory for local databases and SDEFactory for remote
        ''' ones. Any other workspace type, or a raster that fails to open, means no raster is
        ''' checked.
        ''' </summary>
        Private Sub ProcessRasterName(ByVal rasterDataSetName As String)

            Dim objArcFactory As New ArcObjectsFactory

            Dim rasterDataset As IRasterDataset
            Dim rasterWorkSpace As IRasterWorkspaceEx
            Dim workspacefactory As IWorkspaceFactory = Nothing
            Dim workspace As IWorkspace

            workspace = CurrentFeatureWorkspace

            If workspace.Type = esriWorkspaceType.esriLocalDatabaseWorkspace Then

                workspacefactory = objArcFactory.AccessFactory

            ElseIf workspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then

                workspacefactory = objArcFactory.SDEFactory

            End If

            If Not workspacefactory Is Nothing Then

                ' Errors from Open are not caught here; they propagate to the handler in Search,
                ' which then returns False.
                rasterWorkSpace = workspacefactory.Open(workspace.ConnectionProperties, 0)
                Try
                    rasterDataset = rasterWorkSpace.OpenRasterDataset(rasterDataSetName)
                Catch ex As Exception
                    rasterDataset = Nothing
                End Try

                If Not rasterDataset Is Nothing Then
                    ProcessRasterDataSet(rasterDataset)
                End If

            End If

            objArcFactory = Nothing

        End Sub

        ''' <summary>
        ''' Adds the raster's name when its extent, moved into the search geometry's coordinate
        ''' system, overlaps the search area in two dimensions. The envelope is first turned into a
        ''' polygon because both the projection and the intersect work on that polygon.
        ''' </summary>
        Private Sub ProcessRasterDataSet(ByVal rasterdataSet As IRasterDataset)

            Dim rasterGeographicIsSame As Boolean = False
            Dim geodataset As IGeoDataset
            Dim rasterEnvelope As IEnvelope
            Dim geographicCoordinateSystem As IGeographicCoordinateSystem
            Dim IntersectDataset As IDataset
            Dim projectedCoordinateSystem As IProjectedCoordinateSystem
            Dim rasterExtents As IGeometry
            Dim rasterExtentsPolygon As IGeometry2 = Nothing
            Dim newProjectedExtent As IGeometry
            Dim newTopo As ITopologicalOperator
            Dim compasstransformation As Transformation

            geodataset = rasterdataSet
            rasterEnvelope = geodataset.Extent
            rasterExtents = rasterEnvelope.ToPolygon
            geographicCoordinateSystem = SearchGeometry.SpatialReference

            If TypeOf rasterExtents.SpatialReference Is IProjectedCoordinateSystem Then
                projectedCoordinateSystem = rasterExtents.SpatialReference

                If projectedCoordinateSystem.GeographicCoordinateSystem.FactoryCode = geographicCoordinateSystem.FactoryCode Then

                    'We can project the extents into the geographic coordinate system of the projected
                    'The faster than calling the transformation object.
                    rasterExtents.Project(geographicCoordinateSystem)
                    rasterExtentsPolygon = DirectCast(rasterExtents, IGeometry2)
                    ' Setting the flag skips the transformation lookup below.
                    rasterGeographicIsSame = True

                End If

            End If


            ' Otherwise a transformation between the raster's and the search geometry's spatial
            ' references is looked up. If none is available, the extents keep the raster's own
            ' coordinates and are intersected as they are.
            If rasterGeographicIsSame = False Then

                'First get a transformation class so we can transform the extents
                'The fact that the rasters are in the map is not important here.

                Dim rasterTransformations As New ESRITransformations(rasterExtents.SpatialReference, SearchGeometry.SpatialReference)

                compasstransformation = rasterTransformations.DefaultTransformation

                rasterExtentsPolygon = DirectCast(rasterExtents, IGeometry2)

                If Not compasstransformation Is Nothing Then

                    'Transform
                    rasterExtentsPolygon.ProjectEx(compasstransformation.StartingSpatialReference, esriTransformDirection.esriTransformForward, compasstransformation.GeoTransformation, True, 0, 0)

                End If

            End If

            If Not rasterExtentsPolygon Is Nothing Then

                If rasterExtentsPolygon.IsEmpty = False Then

                    'Intersect the raster extents with the search geometry.
                    newTopo = DirectCast(SearchGeometry, ITopologicalOperator)
                    ' The intersect returns the shared area in two dimensions, so extents that
                    ' only touch along an edge give an empty result and are not counted.
                    newProjectedExtent = newTopo.Intersect(rasterExtentsPolygon, esriGeometryDimension.esriGeometry2Dimension)

                    If Not newProjectedExtent Is Nothing Then
                        If newProjectedExtent.IsEmpty = False Then
                            IntersectDataset = rasterdataSet
                            ' The raster dataset's own name is recorded, not the Name or
                            ' DisplayName properties.
                            FoundLayers.Add(IntersectDataset.Name)
                        End If
                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Clones the search geometry first because ProjectSearchArea projects its argument in
        ''' place; without the clone, projecting for one layer would alter SearchGeometry for every
        ''' layer after it.
        ''' </summary>
        Private Sub ProcessFeatureClass(ByVal featureClassName As String, ByVal displayName As String)

            Dim localCloneable As ESRI.ArcGIS.esriSystem.IClone
            Dim selectGeometry As ESRI.ArcGIS.Geometry.IGeometry
            Dim selectTable As String = String.Empty
            Dim geometryType As Integer = -1
            Dim layerSpatialReference As ISpatialReference

            localCloneable = DirectCast(Me.SearchGeometry, ESRI.ArcGIS.esriSystem.IClone)
            selectGeometry = DirectCast(localCloneable.Clone, ESRI.ArcGIS.Geometry.IGeometry)

            If UseSpecifiedGeometry = False And Me.SearchType = Compass.BusinessLayer.Spatial.SearchType.ActualGeometry Then
                selectGeometry = selectGeometry.Envelope.ToPolygon
            End If

            'Obtain the spatial reference of the layer we are going to search against
            If TypeOf GeoDatabaseSearch Is FileBasedGeoDatabaseSearch Then
                Dim searchDB As FileBasedGeoDatabaseSearch = DirectCast(GeoDatabaseSearch, FileBasedGeoDatabaseSearch)
                layerSpatialReference = searchDB.GetSpatialReference(displayName)
            Else
                ' Other stores describe the spatial reference as a string; an empty or UNKNOWN
                ' string yields Nothing, and the geometry is then not projected.
                layerSpatialReference = ReturnSpatialReference(GeoDatabaseSearch.SpatialReference(displayName))
                Dim tableAndGeom As TableNameAndGeometry = GeoDatabaseSearch.FTableNameAndGeometryType(displayName)
                selectTable = tableAndGeom.TableName
                geometryType = tableAndGeom.GeometryType
            End If

            'get the select geometry projected to the same projection as the layer
            Dim projectedGeometry As IGeometry2 = ProjectSearchArea(DirectCast(selectGeometry, IGeometry2), layerSpatialReference)

            'Only continue if we have a valid geometry
            If projectedGeometry.IsEmpty = False Then
                ' A projection that leaves an empty geometry skips the layer without querying it.
                GeometryVsGeometry(projectedGeometry, featureClassName, selectTable, displayName, geometryType)
            End If

        End Sub

        ''' <summary>
        ''' Adds displayName when the layer matches. Line or polygon layers (type codes 2 or 7) go
        ''' to the database's AdvancedSearch when the store is an SDEDatabaseSearch or the operator
        ''' is Intersects. All other layers, including file-based ones with type -1, are queried
        ''' through a spatial filter, after an optional cheap first pass on SDE stores. Exceptions
        ''' are swallowed, so a failing layer is simply left out.
        ''' </summary>
        Private Sub GeometryVsGeometry(ByVal selectGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
         ByVal featureClassName As String, ByVal tableName As String, ByVal displayName As String, ByVal geometry_type As Integer)

            ' Defaults to True, so stores without ISDEDatabaseSearch go straight to the feature
            ' class query.
            Dim quickCheck As Boolean = True

            Try
                If (TypeOf GeoDatabaseSearch Is SDEDatabaseSearch And (geometry_type = 2 Or geometry_type = 7)) _
                                            Or (Me.SearchMethod = SearchOperator.Intersects And (geometry_type = 2 Or geometry_type = 7)) Then
                    'The layer holds lines or polygons
                    'and either we are using an SDE based search or we are using an Intersects operator
                    If GeoDatabaseSearch.AdvancedSearch(selectGeometry, _
                                featureClassName, tableName, displayName, SearchMethod) = True Then
                        FoundLayers.Add(displayName)
                    End If

                Else

                    If TypeOf GeoDatabaseSearch Is ISDEDatabaseSearch Then
                        Dim sdeBasedSearch As ISDEDatabaseSearch = DirectCast(GeoDatabaseSearch, ISDEDatabaseSearch)
                        ' A False first pass rules the layer out without opening the feature
                        ' class.
                        quickCheck = sdeBasedSearch.WithinFirstPass(selectGeometry, tableName)
                    End If

                    If quickCheck Then

                        Dim featureClass As IFeatureClass

                        Try
                            ' Opened by display name, not featureClassName; a class that fails to
                            ' open is skipped.
                            featureClass = CurrentFeatureWorkspace.OpenFeatureClass(displayName)
                        Catch ex As Exception
                            featureClass = Nothing
                        End Try

                        If Not featureClass Is Nothing Then

                            Dim spatialFilterClass = New SpatialFilterClass

                            With spatialFilterClass

                                .Geometry = selectGeometry
                                .GeometryField = "shape"
                                .SubFields = "Shape"
                                .SpatialRel = esriSpatialRelEnum.esriSpatialRelContains

                            End With

                            ' The relation set in the With block is always overwritten here.
                            ' IsWithin, or any shape type whose enum name contains POINT (such as
                            ' esriGeometryPoint or esriGeometryMultipoint), asks for features the
                            ' search area contains; everything else asks for any intersecting
                            ' feature.
                            If SearchMethod = SearchOperator.IsWithin Or _
                               featureClass.ShapeType.ToString().ToUpper.IndexOf("POINT") >= 0 Then
                                spatialFilterClass.SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                            Else
                                spatialFilterClass.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            End If

                            ' Only the first feature is fetched, which is enough to decide whether
                            ' the layer matches; afterwards only the returned reference is tested
                            ' for Nothing.
                            Dim searchCursor As IFeatureCursor = featureClass.Search(spatialFilterClass, False)
                            Dim searchFeature As IFeature = searchCursor.NextFeature
                            Galrono.Compass.BusinessLayer.Common.Memory.Memory.ReleaseComObjects(searchCursor)

                            If Not searchFeature Is Nothing Then
                                FoundLayers.Add(displayName)
                            End If

                        End If

                    End If

                End If

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Builds a spatial reference from its string form through the spatial reference
        ''' environment. Nothing, empty or UNKNOWN input returns Nothing, which ProjectSearchArea
        ''' treats as "do not project".
        ''' </summary>
        Protected Function ReturnSpatialReference(ByVal spatialRefernceString As String) As ISpatialReference

            Dim localSpatialReference As ISpatialReference = Nothing
            Dim localSpatialReferenceFactory As ISpatialReferenceFactory = New SpatialReferenceEnvironmentClass()

            If Not spatialRefernceString Is Nothing AndAlso spatialRefernceString.Length > 0 AndAlso spatialRefernceString <> "UNKNOWN" Then
                localSpatialReferenceFactory.CreateESRISpatialReference(spatialRefernceString, localSpatialReference, spatialRefernceString.Length())
            End If

            Return localSpatialReference

        End Function

        ''' <summary>
        ''' Projects the geometry in place into the layer's spatial reference, using the
        ''' transformation ESRITransformations gives for it in reverse direction, then simplifies
        ''' it. With no spatial reference or no transformation, the coordinates are unchanged but
        ''' the geometry is still simplified. The returned object is the argument itself.
        ''' </summary>
        Private Function ProjectSearchArea(ByVal geometry As IGeometry2, ByVal spatialreference As ISpatialReference) As IGeometry2

            Dim topo As ITopologicalOperator

            If spatialreference Is Nothing = False Then

                'Get the tranformation object
                Dim compasstransformation As Transformation = Me.ESRITransformations.GetTransformation(spatialreference)

                If Not compasstransformation Is Nothing Then

                    'Transform
                    geometry.ProjectEx(compasstransformation.StartingSpatialReference, esriTransformDirection.esriTransformReverse, compasstransformation.GeoTransformation, True, 0, 0)

                End If

            End If

            'Simplify the resulting geometry
            topo = DirectCast(geometry, ESRI.ArcGIS.Geometry.ITopologicalOperator)
            topo.Simplify()

            Return geometry

        End Function

    End Class

    ''' <summary>
    ''' Creates one DatabaseSearch on first access and returns that same instance afterwards, so
    ''' every caller shares its fields and results.
    ''' </summary>
    Public Class DatabaseSearchSingleton

        Private Shared databaseSearchValue As DatabaseSearch

        Public Shared ReadOnly Property DatabaseSearch() As DatabaseSearch
            Get

                If DatabaseSearchSingleton.databaseSearchValue Is Nothing Then
                    databaseSearchValue = New DatabaseSearch
                End If

                Return databaseSearchValue

            End Get
        End Property

        Public Shared Sub DisposeDatabaseSearch()

        End Sub

    End Class

End Namespace
