Imports ESRI.ArcGIS.Geometry
Imports IndexGrid = Galrono.Compass.Map.Arccommon.Grid.Grid

Public Class GridTests

    ''' <summary>
    ''' All test classes share one projected coordinate system, so grid sizes come out in its linear
    ''' units.
    ''' </summary>
    Private Shared Function NewFeatureClass(shapeType As esriGeometryType, ParamArray shapes As IGeometry()) As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Return SpatialReferenceTests.NewFeatureClass(shapeType, New SpatialReferenceEnvironment().CreateProjectedCoordinateSystem(27700), shapes)
    End Function

    Private Shared Function Box(x As Double, y As Double, width As Double, height As Double) As IGeometry
        ' The ring runs from (x, y) up, across, down and back to its start, so Box(0, 0, 30, 10)
        ' has a 30 by 10 envelope.
        Return SpatialReferenceTests.Multipart(Of PolygonClass)(SpatialReferenceTests.Part(Of RingClass)(x, y, x, y + height, x + width, y + height, x + width, y, x, y))
    End Function

    Private Shared Function Point(x As Double, y As Double) As IGeometry
        Dim result As IPoint = New PointClass()
        result.PutCoords(x, y)
        Return result
    End Function

    <Fact>
    Public Sub IndexGridIsThreeTimesTheMeanEnvelopeSize()
        ' Means of width and height: (30 + 10) / 2 = 20 and (10 + 10) / 2 = 10; their mean 15, times 3.
        Dim features = NewFeatureClass(esriGeometryType.esriGeometryPolygon, Box(0, 0, 30, 10), Box(100, 100, 10, 10))
        Assert.Equal(45.0, IndexGrid.DefaultIndexGrid(features), 9)
    End Sub

    <Fact>
    Public Sub IndexGridOfNoFeaturesIs1000()
        ' A class with no features gives 1000 rather than a mean over zero envelopes.
        Assert.Equal(1000.0, IndexGrid.DefaultIndexGrid(NewFeatureClass(esriGeometryType.esriGeometryPolygon)))
    End Sub

    <Fact>
    Public Sub PointIndexGridIsTheRootOfTheExtentAreaPerPoint()
        ' Extent 10 by 40 = 400, over 4 points = 100, root 10.
        Dim features = NewFeatureClass(esriGeometryType.esriGeometryPoint, Point(0, 0), Point(10, 40), Point(5, 5), Point(2, 30))
        ' A point class gives 10 through both DefaultIndexGrid and DefaultIndexGridPoint, so the
        ' general entry point agrees with the point formula here.
        Assert.Equal(10.0, IndexGrid.DefaultIndexGrid(features), 9)
        Assert.Equal(10.0, IndexGrid.DefaultIndexGridPoint(features), 9)
    End Sub

End Class
