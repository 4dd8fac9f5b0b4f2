Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Galrono.Compass.Map.Arccommon.SpatialReference
Imports G = Galrono.Compass.Map.Arccommon.Tests.GraphicOperationsTests

Public Class GraphicElementsTests

    Private Shared ReadOnly Mercator As ISpatialReference = New SpatialReferenceEnvironment().CreateProjectedCoordinateSystem(3857)

    ' Pseudo-Mercator x of a longitude on the equator: R lon, R = 6378137 m.
    Private Shared Function MercX(lon As Double) As Double
        ' Worked number: MercX(1) = 6378137 × π / 180 ≈ 111319.49 m, which the tests expect to
        ' come back as 1 degree after reprojection to longitude and latitude.
        Return 6378137.0 * lon * Math.PI / 180
    End Function

    ''' <summary>
    ''' Copies an element collection into a list so xUnit and LINQ can inspect it; QueryItem fills e
    ''' by reference, and an empty collection gives an empty list because the loop runs from 0 to
    ''' -1.
    ''' </summary>
    Private Shared Function Items(collection As IElementCollection) As List(Of IElement)
        Dim result As New List(Of IElement)
        For i = 0 To collection.Count - 1
            Dim e As IElement = Nothing
            collection.QueryItem(i, e, 0)
            result.Add(e)
        Next
        Return result
    End Function

    ' A map in Pseudo-Mercator whose group layer holds a point feature layer with points at longitudes 2 and 3 on the equator,
    ' the second selected.
    Private Shared Function MapWithSelectedFeature() As IMap
        ' The map takes the shared Mercator object, so graphics added through AddGraphic and the
        ' features share one coordinate system.
        Dim map As IMap = New MapClass() With {.SpatialReference = Mercator}
        Dim layer As New FeatureLayerClass() With {.Name = "points", .FeatureClass = SpatialReferenceTests.NewFeatureClass(esriGeometryType.esriGeometryPoint, Mercator, G.Pt(MercX(2), 0), G.Pt(MercX(3), 0))}
        ' The cursor reads the two points in insertion order; NextFeature is called once to skip
        ' the longitude-2 point, so only the longitude-3 point is put in the selection set.
        Dim cursor = layer.FeatureClass.Search(Nothing, False)
        cursor.NextFeature()
        layer.SelectionSet.Add(cursor.NextFeature().OID)
        ' The feature layer is added inside a group layer rather than directly to the map, so the
        ' tests exercise a nested selected feature.
        Dim group As IGroupLayer = New GroupLayerClass()
        group.Add(layer)
        map.AddLayer(group)
        Return map
    End Function

    Private Shared Function AddGraphic(map As IMap, element As IElement, name As String, geometry As IGeometry, selected As Boolean) As IElement
        ' The geometry is stamped with Mercator before G.Add stores it, so reprojection to 4326 in
        ' the tests starts from metres.
        geometry.SpatialReference = Mercator
        G.Add(map, element, name, geometry)
        ' Only graphics added with selected = True enter the map's element selection, which
        ' SpatialReferencesTakesSelectedTaggedGeometryGraphicsOnly relies on.
        If selected Then CType(map, IGraphicsContainerSelect).SelectElement(element)
        Return element
    End Function

    <Fact>
    Public Sub GetGraphicElementsMakesOneNamedElementPerFeature()
        Dim green As IRgbColor = New RgbColor() With {.Green = 128}
        Dim features = SpatialReferenceTests.NewFeatureClass(esriGeometryType.esriGeometryPoint, Mercator, G.Pt(1, 2), G.Pt(3, 4))

        Dim elements = Items(New GeometryToGraphicElement().GetGraphicElements(features.Search(Nothing, False), "site", green))

        ' The second element carries the second feature's point (3, 4), so elements follow cursor
        ' order.
        Assert.Equal({3.0, 4.0}, {CType(elements(1).Geometry, IPoint).X, CType(elements(1).Geometry, IPoint).Y})
        ' Every element gets the given name, the feature class's spatial reference object itself
        ' and the passed colour object itself on its marker symbol.
        Assert.All(elements, Sub(e)
                                 Assert.Equal("site", CType(e, IElementProperties).Name)
                                 Assert.Same(Mercator, CType(e, IGraphicElement).SpatialReference)
                                 Assert.Same(green, CType(e, IMarkerElement).Symbol.Color)
                             End Sub)
        Assert.Equal(2, elements.Count)
    End Sub

    <Fact>
    Public Sub GetGraphicElementsOfNoCursorIsEmpty()
        ' A Nothing cursor gives an empty collection rather than an exception.
        Assert.Equal(0, New GeometryToGraphicElement().GetGraphicElements(Nothing, "site", New RgbColor()).Count)
    End Sub

    <Fact>
    Public Sub GetGraphicElementTurnsAnEnvelopeIntoAPolygonFromItsLowerLeftCorner()
        Dim envelope = G.Env(0, 0, 4, 2)
        envelope.SpatialReference = Mercator

        Dim element = New GeometryToGraphicElement().GetGraphicElement(envelope, "box", New RgbColor() With {.Red = 9})

        Dim points As IPointCollection = CType(element, IElement).Geometry
        Assert.IsAssignableFrom(Of IPolygonElement)(element)
        Assert.Equal("box", CType(element, IElementProperties).Name)
        Assert.Same(Mercator, element.SpatialReference)
        ' The 0–4 by 0–2 envelope becomes a closed ring of five points: lower left (0,0), up to
        ' (0,2), across to (4,2), down to (4,0) and back to (0,0).
        Assert.Equal({0.0, 0.0, 0.0, 2.0, 4.0, 2.0, 4.0, 0.0, 0.0, 0.0}, Enumerable.Range(0, points.PointCount).SelectMany(Function(i) {points.Point(i).X, points.Point(i).Y}))
        ' Red = 9 reads back as RGB 9 because red sits in the low byte of the RGB value.
        Assert.Equal(9, CType(element, IFillShapeElement).Symbol.Color.RGB)
    End Sub

    <Fact>
    Public Sub GetGraphicElementOfAMultipointIsNothing()
        ' A multipoint has no matching element type, so the result is Nothing.
        Assert.Null(New GeometryToGraphicElement().GetGraphicElement(G.Shape(New Multipoint(), 1, 1), "m", New RgbColor()))
    End Sub

    <Fact>
    Public Sub ElementMakesARedThinLine()
        Dim element = New GeometryToGraphicElement().Element(G.Shape(New Polyline(), 0, 0, 1, 1))
        Dim symbol = CType(element, ILineElement).Symbol
        ' Without a colour argument the line is RGB 255, pure red in the low byte, and 0.1 wide.
        Assert.Equal({255.0, 0.1}, {CDbl(symbol.Color.RGB), symbol.Width})
    End Sub

    <Fact>
    Public Sub SpatialReferencesOfAMapGivesEveryGraphicThenSelectedFeaturesInLongitudeAndLatitude()
        ' The map holds an unselected graphic at longitude 1, an unselected feature at longitude 2
        ' and a selected feature at longitude 3.
        Dim map = MapWithSelectedFeature()
        AddGraphic(map, New MarkerElement(), "a", G.Pt(MercX(1), 0), False)

        Dim found = Items(New Elements().SpatialReferences(map))

        ' Two results: the unselected graphic is still included, the unselected feature is not,
        ' and the graphic comes before the feature.
        Assert.Equal(2, found.Count)
        Assert.All(found, Sub(e) Assert.IsAssignableFrom(Of IMarkerElement)(e))
        ' X values of 1 and 3 after rounding show both were converted from metres back to degrees.
        Assert.Equal({1.0, 3.0}, found.Select(Function(e) Math.Round(CType(e.Geometry, IPoint).X, 9)))
        Assert.Equal(4326, found(1).Geometry.SpatialReference.FactoryCode)
    End Sub

    <Fact>
    Public Sub SpatialReferencesTakesSelectedTaggedGeometryGraphicsOnly()
        Dim map = MapWithSelectedFeature()
        ' ref-1 is tagged, selected and a line, so it is the only graphic expected; ref-2 is
        ' unselected, other lacks the tag and ref-frame is a map frame, not a geometry graphic.
        Dim wanted = AddGraphic(map, New LineElement(), "ref-1", G.Shape(New Polyline(), 0, 0, MercX(1), 0), True)
        AddGraphic(map, New MarkerElement(), "ref-2", G.Pt(0, 0), False)
        AddGraphic(map, New PolygonElement(), "other", G.Shape(New Polygon(), 0, 0, 0, 1, 1, 1), True)
        AddGraphic(map, New MapFrame(), "ref-frame", G.Env(0, 0, 1, 1), True)

        ' With Graphics mode the selected feature at longitude 3 is left out even though it is
        ' selected.
        Dim found = Items(New Elements().SpatialReferences("ref", map, Elements.Graphics.Graphics, True))

        Assert.IsAssignableFrom(Of ILineElement)(found.Single())
        ' The returned element is a new object, and its second vertex at X = 1 shows it was
        ' reprojected to degrees rather than passed through.
        Assert.NotSame(wanted, found.Single())
        Assert.Equal(1.0, CType(found.Single().Geometry, IPointCollection).Point(1).X, 9)
    End Sub

    <Fact>
    Public Sub GraphicsFirstTakesFeaturesOnlyWhenNoGraphicMatches()
        Dim map = MapWithSelectedFeature()
        AddGraphic(map, New MarkerElement(), "other", G.Pt(0, 0), False)

        ' No graphic is named ref yet, so GraphicsFirst falls back to the selected feature at
        ' longitude 3; with the last argument False an unselected graphic can still match.
        Dim featuresOnly = Items(New Elements().SpatialReferences("ref", map, Elements.Graphics.GraphicsFirst, False))
        AddGraphic(map, New MarkerElement(), "ref", G.Pt(MercX(1), 0), False)
        ' Once a ref graphic exists, only that graphic at longitude 1 is returned and the feature
        ' is no longer added.
        Dim graphicsOnly = Items(New Elements().SpatialReferences("ref", map, Elements.Graphics.GraphicsFirst, False))

        Assert.Equal(3.0, CType(featuresOnly.Single().Geometry, IPoint).X, 9)
        Assert.Equal(1.0, CType(graphicsOnly.Single().Geometry, IPoint).X, 9)
    End Sub

End Class
