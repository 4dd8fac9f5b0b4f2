Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports Galrono.Compass.Map.Arccommon

Public Class GraphicOperationsTests

    Friend Shared Function Pt(x As Double, y As Double) As IPoint
        Dim p As IPoint = New ESRI.ArcGIS.Geometry.Point()
        p.PutCoords(x, y)
        Return p
    End Function

    Friend Shared Function Env(xMin As Double, yMin As Double, xMax As Double, yMax As Double) As IEnvelope
        Dim e As IEnvelope = New EnvelopeClass()
        e.PutCoords(xMin, yMin, xMax, yMax)
        Return e
    End Function

    ''' <summary>
    ''' Coordinates are read in x, y pairs, so Shape(New Polyline(), 0, 0, 2, 2) adds (0,0) then
    ''' (2,2); an odd count fails when xy(i + 1) runs past the array.
    ''' </summary>
    Friend Shared Function Shape(geometry As IPointCollection, ParamArray xy() As Double) As IGeometry
        For i = 0 To xy.Length - 1 Step 2
            geometry.AddPoint(Pt(xy(i), xy(i + 1)))
        Next
        Return CType(geometry, IGeometry)
    End Function

    ' Adds a named element to the map's graphics.
    Friend Shared Function Add(map As IMap, element As IElement, name As String, geometry As IGeometry) As IElement
        element.Geometry = geometry
        CType(element, IElementProperties).Name = name
        ' The element goes to the map's graphics container at z-order 0, where the operations
        ' under test look for named graphics.
        CType(map, IGraphicsContainer).AddElement(element, 0)
        Return element
    End Function

    Private Shared Function Names(map As IMap) As List(Of String)
        ' Reset is needed before walking the container so an earlier walk cannot leave the cursor
        ' at its end; names come back in container order.
        Dim gc As IGraphicsContainer = map, result As New List(Of String)
        gc.Reset()
        Dim e = gc.Next()
        Do Until e Is Nothing
            result.Add(CType(e, IElementProperties).Name)
            e = gc.Next()
        Loop
        Return result
    End Function

    <Fact>
    Public Sub GetGeometryGraphicsReturnsTaggedGeometryGraphicsAndUnselectsThem()
        Dim map As New MapClass()
        ' site-1 and site-2 match the tag, road does not, and site-frame matches by name but is a
        ' map frame, so it is not a geometry graphic.
        Dim marker = Add(map, New MarkerElement(), "site-1", Pt(1, 1))
        Dim line = Add(map, New LineElement(), "site-2", Shape(New Polyline(), 0, 0, 2, 2))
        Dim other = Add(map, New PolygonElement(), "road", Shape(New Polygon(), 0, 0, 0, 1, 1, 1))
        Add(map, New MapFrame(), "site-frame", Env(0, 0, 1, 1))
        map.SelectElement(marker)
        map.SelectElement(other)

        ' marker and other are selected beforehand, so the asserts below can show which selections
        ' the call clears.
        Dim found = GraphicOperations.GetGeometryGraphics("site", map)

        Dim first As IElement = Nothing, second As IElement = Nothing
        found.QueryItem(0, first, 0)
        found.QueryItem(1, second, 0)
        Assert.Equal(2, found.Count)
        Assert.Same(marker, first)
        Assert.Same(line, second)
        ' Only the matched marker is unselected; the untagged polygon stays the one selected
        ' element.
        Assert.Equal(1, map.ElementSelectionCount)
        Assert.Same(other, map.SelectedElements.Next())
    End Sub

    <Fact>
    Public Sub GetGeometryGraphicsThrowsOnAnUnnamedElement()
        Dim map As New MapClass()
        Add(map, New MarkerElement(), Nothing, Pt(1, 1))
        ' An element with a Nothing name makes the lookup throw even when the tag is empty, so
        ' every graphic must be named before calling.
        Assert.Throws(Of NullReferenceException)(Function() GraphicOperations.GetGeometryGraphics("", map))
    End Sub

    <Fact>
    Public Sub DeleteGraphics2DeletesTaggedElementsRefreshesTheirEnvelopesAndUnselectsAll()
        Dim map As New MapClass()
        ' tag-a starts with the tag and b-tag only contains it; both are deleted, so any name
        ' containing the tag matches.
        Add(map, New LineElement(), "tag-a", Shape(New Polyline(), 0, 0, 4, 2))
        Dim keep = Add(map, New MarkerElement(), "keep", Pt(9, 9))
        Add(map, New PolygonElement(), "b-tag", Shape(New Polygon(), 10, 10, 10, 13, 15, 13))
        map.SelectElement(keep)

        GraphicOperations.DeleteGraphics2("tag", map)

        Assert.Equal({"keep"}, Names(map))
        ' The selection ends empty, including keep, which was never matched.
        Assert.Equal(0, map.ElementSelectionCount)
        ' Every refresh asks for graphics, graphic selection and geographic selection together.
        Dim phases = esriViewDrawPhase.esriViewGraphics Or esriViewDrawPhase.esriViewGraphicSelection Or esriViewDrawPhase.esriViewGeoSelection
        Assert.All(map.Refreshes, Sub(r) Assert.Equal(phases, r.Item1))
        ' Deleted from the last match back to the first.
        Assert.Equal({15.0, 4.0}, map.Refreshes.Select(Function(r) r.Item3.XMax))
        ' The polygon's envelope tops out at (15, 13) and the line's at (4, 2), giving the
        ' expected XMax and YMax pairs.
        Assert.Equal({13.0, 2.0}, map.Refreshes.Select(Function(r) r.Item3.YMax))
    End Sub

    <Fact>
    Public Sub DeleteGraphicsThroughTheControlsDeletesEveryTaggedElement()
        Dim ax As New AxMapControl()
        ' The same control is handled through both the wrapper and its IMapControl2 object,
        ' covering both overloads.
        Dim control As IMapControl2 = ax.Object
        For i = 1 To 3
            Add(control.Map, New MarkerElement(), "a" & i, Pt(i, i))
        Next
        Add(control.Map, New MarkerElement(), "b1", Pt(5, 5))
        Add(control.Map, New MarkerElement(), "c1", Pt(6, 6))

        ' Tag a removes a1 to a3 and tag b then removes b1, so only c1 survives.
        GraphicOperations.DeleteGraphics("a", ax)
        GraphicOperations.DeleteGraphics("b", control)

        Assert.Equal({"c1"}, Names(control.Map))
        ' Each deleted element's envelope is refreshed twice.
        Assert.Equal({1.0, 1.0, 2.0, 2.0, 3.0, 3.0, 5.0, 5.0}, CType(control.Map, MapClass).Refreshes.Select(Function(r) r.Item3.XMin))
    End Sub

    <Fact>
    Public Sub SymbolMakersBuildSymbolsInTheGivenColour()
        Dim blue As IRgbColor = New RgbColor() With {.Blue = 200}

        Dim marker = GraphicOperations.MakeNewSimpleMarkerSymbol(blue)
        Dim line = GraphicOperations.MakeNewSimpleLineSymbol(blue)
        Dim fill = GraphicOperations.MakeNewSimpleFillSymbol(blue)
        Dim selection = GraphicOperations.SelectionSymbol(blue)

        Assert.Equal({12.0, 0.4}, {marker.Size, marker.OutlineSize})
        Assert.True(marker.Outline)
        Assert.Equal(esriSimpleMarkerStyle.esriSMSCircle, marker.Style)
        ' Blue 200 sits in the third byte, so the outline colour's RGB is 200 << 16, equal to the
        ' passed colour's value.
        Assert.Equal(200 << 16, marker.OutlineColor.RGB)
        Assert.Equal(0.1, line.Width)
        ' The fill and selection symbols share one recipe: forward-diagonal hatch, the very colour
        ' object passed in and a solid outline 1 wide.
        For Each f In {fill, selection}
            Assert.Equal(esriSimpleFillStyle.esriSFSForwardDiagonal, f.Style)
            Assert.Same(blue, f.Color)
            Assert.Equal(1.0, f.Outline.Width)
            Assert.Equal(esriSimpleLineStyle.esriSLSSolid, CType(f.Outline, ISimpleLineSymbol).Style)
        Next
    End Sub

End Class
