Imports Galrono.Compass.BusinessLayer.Spatial
Imports Spatial = Galrono.Compass.BusinessLayer.Spatial
Imports esriGeometry = ESRI.ArcGIS.Geometry

Namespace SpatialReference
''' <summary>
''' Converts business-layer geometries into ArcObjects geometries. Coordinates are copied as given
''' and are not projected.
''' </summary>
Public Class SpatialReferenceToAOGeometries

    Private SpatialReference As Spatial.IReference

    Private GeomCollection As New AOGeometryCollection

#Region "Constructors"

    ''' <summary>
    ''' The output does not line up index-for-index with the input. A point geometry adds one point
    ''' per coordinate, a Line or Linestring becomes a polyline, and a Polygon a polygon.
    ''' </summary>
    Public Sub New(ByVal galronoGeometries As Spatial.GeometryCollection, Optional ByVal esriSpatialRef As esriGeometry.ISpatialReference = Nothing)

        For i As Integer = 0 To galronoGeometries.Count - 1
            Dim galronoGeom As Spatial.IGeometry = galronoGeometries.Item(i)
            Select Case galronoGeom.Type

                Case Spatial.SpatialReferenceType.Point
                    GeneratePointGeometry(galronoGeom)

                Case Else
                    GeneratePolyGeometry(galronoGeom)
            End Select
        Next

        'Setup spatial reference:
        Dim spatRef As esriGeometry.ISpatialReference
        ' With no reference supplied, coordinates are taken to be WGS 84 longitude and latitude.
        If esriSpatialRef Is Nothing Then
            spatRef = SpatialReferenceClass.WGS84SpatialReference

        Else
            spatRef = esriSpatialRef
        End If

        ' Set the spatial reference property for all the created geometries
        For geometryIndex As Integer = 0 To GeomCollection.Count - 1
            Dim geom As esriGeometry.IGeometry = GeomCollection.Item(geometryIndex)
            geom.SpatialReference = spatRef
        Next

    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property GeometryCollection() As AOGeometryCollection
        Get
            ' Return the Geometry Collection
            Return GeomCollection
        End Get
    End Property

#End Region

#Region "Generate the AO.Geometry Objects"

    Private Sub GeneratePointGeometry(ByVal geometry As Spatial.IGeometry)

        For i As Integer = 0 To geometry.CoordinateCollection.Count - 1
            ' Create the coordinates
            Dim spoint As Spatial.ICoordinate = geometry.CoordinateCollection.Item(i)
            ' Convert to AO Geometries
            ' *****************************************
            Dim esriPoint As esriGeometry.IPoint
            esriPoint = New esriGeometry.PointClass
            ' X is stored first and then Y. For WGS 84 that means longitude, then latitude.
            esriPoint.PutCoords(spoint.X, spoint.Y)

            ' Add the geometry To the collection
            ' *****************************************
            GeomCollection.Add(esriPoint)
        Next
    End Sub

    ''' <summary>
    ''' Each polygon, line or linestring becomes one single-part geometry that holds all of its
    ''' coordinates in order; a polygon is closed by its first point.
    ''' </summary>
    Private Sub GeneratePolyGeometry(ByVal geometry As Spatial.IGeometry)
        ' A geometry Is made up of a collection of coordinates
        ' A polyline Is a type of pointcollection geometry
        Dim esriPointCollection As esriGeometry.IPointCollection = Nothing

        If geometry.Type = Spatial.SpatialReferenceType.Polygon Then
            ' Create a new esrigeometry polygon
            esriPointCollection = New esriGeometry.PolygonClass
        ElseIf geometry.Type = Spatial.SpatialReferenceType.Linestring OrElse geometry.Type = Spatial.SpatialReferenceType.Line Then
            ' Create a new esrigeometry Polyline
            esriPointCollection = New esriGeometry.PolylineClass
        End If

        If Not esriPointCollection Is Nothing Then

            ' Loop through all the coordinates for a given geometry
            For i As Integer = 0 To geometry.CoordinateCollection.Count - 1
                ' Create the point collection
                Dim spoint As Spatial.ICoordinate = geometry.CoordinateCollection.Item(i)

                ' Convert to AO Geometries
                ' *****************************************
                Dim esriPoint As esriGeometry.IPoint
                esriPoint = New esriGeometry.PointClass
                esriPoint.PutCoords(spoint.X, spoint.Y)

                ' Add the geometry point to the collection
                ' *****************************************
                esriPointCollection.AddPoint(esriPoint)
            Next

            ' Add the first point again to close the polygon
            If geometry.Type = Spatial.SpatialReferenceType.Polygon Then esriPointCollection.AddPoint(esriPointCollection.Point(0))
            GeomCollection.Add(esriPointCollection)
        End If
    End Sub

#End Region

End Class
End Namespace
