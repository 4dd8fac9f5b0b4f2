' Builds a collection of business-layer geometries from ArcObjects shapes taken from a feature
' class, an envelope or a collection of graphic elements. Each constructor first runs the
' parameterless one to create the empty output collection. It then sets the transformation and
' projection state and feeds shapes to ProcessShape, which dispatches by geometry type. Multipart
' polylines and polygons are split into single parts and handled recursively, and each single part
' is exploded point by point into one output geometry. Every point passes through the optional
' transformation, and for a projected envelope also through a projection to WGS84, before its X
' and Y are stored.
Option Explicit On
Option Strict On

Imports CoordinateSystems = Galrono.Compass.Map.Arccommon.SpatialReference

Namespace SpatialReference


    ''' <summary>
    ''' Converts an ESRI collection of AO geometris into a Spatial Ref collection
    ''' </summary>
    Public Class AOGeometriesToSpatialReference

        ''' <summary>
        ''' Output list: each exploded point, polyline path or polygon ring adds one entry, and
        ''' ComapssGeometries returns this same instance.
        ''' </summary>
        Private Geometries As BusinessLayer.Spatial.GeometryCollection
        ''' <summary>
        ''' When set, ExplodeShape projects every point from its StartingSpatialReference to its
        ''' TargetSpatialReference. Nothing means coordinates are read as they come.
        ''' </summary>
        Private CurrentTransformation As Transformation
        ''' <summary>
        ''' Set only by the envelope constructor. When True, every point is also projected to WGS84
        ''' after any transformation.
        ''' </summary>
        Private IsProjected As Boolean = False

        Public Sub New()
            Geometries = New BusinessLayer.Spatial.GeometryCollection
        End Sub

        ''' <summary>
        ''' Constructor for a Feature Class which indicates if the Feature Class is in WGS84
        ''' </summary>
        Public Sub New(ByVal featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, ByVal transformation As Transformation, _
                       Optional ByVal InWGS84 As Boolean = True)

            ' Runs first so that Geometries exists before any shape is added.
            Me.new()
            Me.CurrentTransformation = transformation
            ' Passing InWGS84 as False discards the transformation, so feature coordinates are
            ' read without being projected.
            If InWGS84 = False Then Me.CurrentTransformation = Nothing
            ProcessFeatureClass(featureClass)

        End Sub

        Public Sub New(ByVal envelope As ESRI.ArcGIS.Geometry.IEnvelope, ByVal transformation As Transformation)

            Me.new()
            Me.CurrentTransformation = transformation
            ' Only a projected coordinate system triggers the later WGS84 projection. A geographic
            ' envelope is left to the transformation alone.
            If TypeOf envelope.SpatialReference Is ESRI.ArcGIS.Geometry.IProjectedCoordinateSystem Then IsProjected = True

            ' The envelope becomes a polygon, so it follows the polygon path and yields one
            ' Polygon geometry made of its corner vertices.
            Dim shape As ESRI.ArcGIS.Geometry.IGeometry = Galrono.Compass.Map.Arccommon.Conversion.Extents.ToPolygon(envelope)
            ProcessShape(shape)

        End Sub


        ''' <summary>
        ''' Constructor for a COllection of Graphics; no transformation is applied to the conversion
        ''' </summary>
        Public Sub New(ByVal graphicElements As ESRI.ArcGIS.Carto.IElementCollection)

            Me.new()
            Dim graphicElement As ESRI.ArcGIS.Carto.IGraphicElement
            Dim element As ESRI.ArcGIS.Carto.IElement = Nothing
            Dim index As Integer
            ' A null or empty collection leaves Geometries empty rather than failing.
            If graphicElements IsNot Nothing Then
                If graphicElements.Count > 0 Then

                    'discover the initial graphic projection
                    index = 0
                    graphicElements.QueryItem(index, element, 0)
                    graphicElement = CType(element, ESRI.ArcGIS.Carto.IGraphicElement)

                    'transformations are not applied until the packager performs a
                    'geoprocessing
                    Me.CurrentTransformation = Nothing

                    ' With no transformation and IsProjected left False, element coordinates are
                    ' stored unchanged.
                    ProcessGraphicElements(graphicElements)


                End If
            End If

        End Sub


        ''' <summary>
        ''' Constructor for a COllection of Graphics which accepts a Transformation and indicates if the conversion
        ''' should be proccessed into WGS84
        ''' </summary>
        Public Sub New(ByVal graphicElements As ESRI.ArcGIS.Carto.IElementCollection, ByVal initialSpatialRef As ESRI.ArcGIS.Geometry.ISpatialReference, ByVal transformation As Transformation, _
                       ByVal InWGS84 As Boolean)

            Me.new()
            Dim graphicElement As ESRI.ArcGIS.Carto.IGraphicElement
            Dim element As ESRI.ArcGIS.Carto.IElement = Nothing
            Dim index As Integer
            If graphicElements IsNot Nothing Then
                If graphicElements.Count > 0 Then

                    'discover the initial graphic projection
                    index = 0
                    graphicElements.QueryItem(index, element, 0)
                    graphicElement = CType(element, ESRI.ArcGIS.Carto.IGraphicElement)

                    Me.CurrentTransformation = transformation
                    ' With InWGS84 False the given transformation is dropped, and this constructor
                    ' then behaves like the graphics-only one.
                    If InWGS84 = False Then Me.CurrentTransformation = Nothing

                    ProcessGraphicElements(graphicElements)

                End If
            End If

        End Sub


        ''' <summary>
        ''' Returns the live collection held by this instance, so a caller that changes it changes
        ''' the instance's own result.
        ''' </summary>
        Public ReadOnly Property ComapssGeometries() As BusinessLayer.Spatial.GeometryCollection
            Get
                Return Geometries
            End Get
        End Property

        Private Sub ProcessGraphicElements(ByVal graphicElements As ESRI.ArcGIS.Carto.IElementCollection)

            Dim element As ESRI.ArcGIS.Carto.IElement = Nothing

            For index = 0 To graphicElements.Count - 1

                graphicElements.QueryItem(index, element, 0)

                ' Only marker, line and polygon elements contribute; elements of any other type
                ' add nothing.
                If (TypeOf element Is ESRI.ArcGIS.Carto.IMarkerElement) Or _
                  (TypeOf element Is ESRI.ArcGIS.Carto.ILineElement) Or _
                  (TypeOf element Is ESRI.ArcGIS.Carto.IPolygonElement) Then

                    ProcessShape(element.Geometry)

                End If

            Next

        End Sub


        Private Sub ProcessFeatureClass(ByVal featureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass)

            Dim feature As ESRI.ArcGIS.Geodatabase.IFeature
            ' A cursor with no filter visits every feature. ShapeCopy hands each shape over as a
            ' copy, so the Simplify later done in PolygonSpatialReference does not act on the
            ' stored feature geometry.
            Dim featureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = featureClass.Search(Nothing, False)
            Try
                feature = featureCursor.NextFeature
                While Not (feature Is Nothing)

                    Dim shape As ESRI.ArcGIS.Geometry.IGeometry = feature.ShapeCopy
                    ProcessShape(shape)
                    feature = featureCursor.NextFeature

                End While
            Finally
                ' The cursor is released even when a shape throws, because errors from
                ' ProcessShape propagate out of the loop.
                BusinessLayer.Common.Memory.Memory.ReleaseComObjects(featureCursor)
            End Try

        End Sub


        Private Sub ProcessShape(ByVal shape As ESRI.ArcGIS.Geometry.IGeometry)
            ' Geometry types other than polygon, polyline and point, such as multipoints, fall
            ' through without adding anything.
            Select Case shape.GeometryType
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
                    PolygonSpatialReference(CType(shape, ESRI.ArcGIS.Geometry.IPolygon))
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
                    PolylineSpatialReference(CType(shape, ESRI.ArcGIS.Geometry.IPolyline))
                Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint
                    PointSpatialReference(CType(shape, ESRI.ArcGIS.Geometry.IPoint))
            End Select
        End Sub


        Private Sub PointSpatialReference(ByVal fullShape As ESRI.ArcGIS.Geometry.IPoint)

            ' A point yields a Point geometry holding one coordinate. If the point is empty,
            ' ExplodeShape returns Nothing and that Nothing is what gets added.
            Dim geometry As New BusinessLayer.Spatial.Geometry(BusinessLayer.Spatial.SpatialReferenceType.Point)

            With geometry
                .CoordinateCollection.Add(ExplodeShape(fullShape, BusinessLayer.Spatial.SpatialReferenceType.Point))
            End With

            Geometries.Add(geometry)

        End Sub


        Private Sub PolylineSpatialReference(ByVal fullShape As ESRI.ArcGIS.Geometry.IPolyline)

            Try

                Dim geometryCollection As ESRI.ArcGIS.Geometry.IGeometryCollection = CType(fullShape, ESRI.ArcGIS.Geometry.IGeometryCollection)
                Dim polyLineBranchSinglePart As ESRI.ArcGIS.Geometry.IPolyline = fullShape
                ' A polyline with three paths becomes three single-path polylines, and each
                ' recursion takes the else branch and is stored as its own Line geometry. A
                ' polyline with zero paths also takes the else branch and adds a Line geometry
                ' with no coordinates.
                If geometryCollection.GeometryCount > 1 Then

                    For branches = 0 To geometryCollection.GeometryCount - 1

                        Dim singlePathPolyline As ESRI.ArcGIS.Geometry.IGeometryCollection = New ESRI.ArcGIS.Geometry.PolylineClass

                        'the paths are split into polylines as polylines are handled individually.
                        singlePathPolyline.AddGeometry(geometryCollection.Geometry(branches))
                        PolylineSpatialReference(CType(singlePathPolyline, ESRI.ArcGIS.Geometry.IPolyline))

                    Next

                Else

                    Dim polylineSinglePartClass As ESRI.ArcGIS.Geometry.IPointCollection = CType(polyLineBranchSinglePart, ESRI.ArcGIS.Geometry.IPointCollection)
                    ' The whole polyline's spatial reference is handed down so that every vertex
                    ' carries it into the point-level ExplodeShape.
                    Me.ExplodeShape(polylineSinglePartClass, BusinessLayer.Spatial.SpatialReferenceType.Line, fullShape.SpatialReference)

                End If

            Catch ex As Exception

                'the polyline explode failed, so the caller gets the error rather than partial geometries
                Throw

            End Try

        End Sub


        Private Sub PolygonSpatialReference(ByVal fullShape As ESRI.ArcGIS.Geometry.IPolygon)

            Dim polygon As ESRI.ArcGIS.Geometry.IPolygon
            Dim geometryCollection As ESRI.ArcGIS.Geometry.IGeometryCollection
            Dim Branch As Integer

            Try

                Dim polygonSinglePartClass As ESRI.ArcGIS.Geometry.IGeometryCollection

                Dim branchFullPolygon As ESRI.ArcGIS.Geometry.IPolygon = fullShape
                geometryCollection = CType(fullShape, ESRI.ArcGIS.Geometry.IGeometryCollection)

                'as this is a polygon with holes cast it back to plygon4 (you can use ploygon5 if you want load in arcmap and go to identify)
                Dim polygon4 As ESRI.ArcGIS.Geometry.IPolygon4 = CType(branchFullPolygon, ESRI.ArcGIS.Geometry.IPolygon4)
                Dim topoOper As ESRI.ArcGIS.Geometry.ITopologicalOperator = CType(branchFullPolygon, ESRI.ArcGIS.Geometry.ITopologicalOperator)

                ' The incoming polygon is simplified in place before ExteriorRingBag is read, so
                ' both the ring count tested below and the exterior rings reflect the simplified
                ' shape.
                topoOper.Simplify()

                'the geometryBagFromPlygon4 isn't a polygon but has polygons with holes inside
                Dim geometryBag As ESRI.ArcGIS.Geometry.IGeometryBag = polygon4.ExteriorRingBag
                Dim geometryCollectionFromPolygon4 As ESRI.ArcGIS.Geometry.IGeometryCollection = CType(geometryBag, ESRI.ArcGIS.Geometry.IGeometryCollection)

                'if one exterior ring, no need to create the geometry bag for branch extraction
                If geometryCollection.GeometryCount > 1 Then

                    ' The test above counts every ring, holes included, but this loop walks only
                    ' exterior rings. One outer ring with one hole (two rings) loops once, and the
                    ' recursion sees a single ring and takes the else branch, so the hole's
                    ' vertices are not exploded.
                    For Branch = 0 To geometryCollectionFromPolygon4.GeometryCount - 1

                        polygonSinglePartClass = New ESRI.ArcGIS.Geometry.PolygonClass

                        'the paths are split into polygons as polygons are handled individually.
                        polygonSinglePartClass.AddGeometry(geometryCollectionFromPolygon4.Geometry(Branch))
                        topoOper = CType(polygonSinglePartClass, ESRI.ArcGIS.Geometry.ITopologicalOperator)
                        ' Each exterior ring is wrapped in a fresh polygon and simplified before
                        ' the recursion, so each outer ring ends up as a separate Polygon
                        ' geometry.
                        topoOper.Simplify()

                        'handles the case of only one polygon
                        Me.PolygonSpatialReference(CType(topoOper, ESRI.ArcGIS.Geometry.IPolygon))


                    Next

                Else

                    polygonSinglePartClass = New ESRI.ArcGIS.Geometry.PolygonClass

                    'the paths are split into polygons as polygons are handled individually.
                    polygonSinglePartClass.AddGeometry(geometryCollectionFromPolygon4.Geometry(Branch))
                    topoOper = CType(polygonSinglePartClass, ESRI.ArcGIS.Geometry.ITopologicalOperator)
                    topoOper.Simplify()
                    polygon = CType(topoOper, ESRI.ArcGIS.Geometry.IPolygon)

                    Dim pointCollectionClass As ESRI.ArcGIS.Geometry.IPointCollection = CType(polygon, ESRI.ArcGIS.Geometry.IPointCollection)
                    ' The vertices come from the rebuilt single-ring polygon, while the spatial
                    ' reference passed down is the incoming polygon's.
                    Me.ExplodeShape(pointCollectionClass, BusinessLayer.Spatial.SpatialReferenceType.Polygon, fullShape.SpatialReference)

                End If

            Catch ex As Exception

                'the shape explode failed, so the caller gets the error rather than partial geometries
                Throw

            End Try

        End Sub


        Private Sub ExplodeShape(ByVal pointCollection As ESRI.ArcGIS.Geometry.IPointCollection,
                                ByVal spatialReferenceType As BusinessLayer.Spatial.SpatialReferenceType, ByVal spatialReference As ESRI.ArcGIS.Geometry.ISpatialReference)

            Dim pointToAdd As ESRI.ArcGIS.Geometry.IPoint
            ' Each call produces one output geometry, so every polyline path or polygon ring forms
            ' its own entry.
            Dim geometry As New BusinessLayer.Spatial.Geometry(spatialReferenceType)

            'Read the AO return the compass
            For Index As Integer = 0 To pointCollection.PointCount - 1

                pointToAdd = pointCollection.Point(Index)
                ' This reference matters when no transformation is set, because the WGS84
                ' projection needs a source reference. When a transformation is set, the
                ' point-level overload replaces it with StartingSpatialReference.
                pointToAdd.SpatialReference = spatialReference
                geometry.CoordinateCollection.Add(ExplodeShape(pointToAdd, spatialReferenceType))

            Next

            Geometries.Add(geometry)

        End Sub


        Private Function ExplodeShape(ByVal point As ESRI.ArcGIS.Geometry.IPoint,
                                      ByVal spatialReferenceType As BusinessLayer.Spatial.SpatialReferenceType) As BusinessLayer.Spatial.Coordinate

            Dim coordinate As BusinessLayer.Spatial.Coordinate = Nothing
            Dim pointToReturn As ESRI.ArcGIS.Geometry.IPoint

            If Me.CurrentTransformation IsNot Nothing Then

                Dim geometry As ESRI.ArcGIS.Geometry.IGeometry2 = CType(point, ESRI.ArcGIS.Geometry.IGeometry2)
                ' The point's own reference is overwritten before ProjectEx moves it in place,
                ' forward through the transformation's GeoTransformation.
                geometry.SpatialReference = CurrentTransformation.StartingSpatialReference
                geometry.ProjectEx(CurrentTransformation.TargetSpatialReference, ESRI.ArcGIS.Geometry.esriTransformDirection.esriTransformForward, CurrentTransformation.GeoTransformation, False, 0.0, 0.0)
                pointToReturn = CType(geometry, ESRI.ArcGIS.Geometry.IPoint)

            Else

                pointToReturn = point

            End If

            ' Applied after the transformation, so a projected envelope with a transformation ends
            ' up in WGS84.
            If IsProjected Then
                pointToReturn.Project(CoordinateSystems.SpatialReferenceClass.WGS84SpatialReference)
            End If

            ' Empty points give Nothing instead of a coordinate, and both callers add that result
            ' without checking it.
            If Not pointToReturn.IsEmpty Then
                coordinate = New BusinessLayer.Spatial.Coordinate(pointToReturn.X, pointToReturn.Y)
            End If

            Return coordinate

        End Function


    End Class


End Namespace
