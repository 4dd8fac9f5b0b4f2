' Turns geometries into graphic elements with a simple symbol in one colour. Every public path
' dispatches on geometry type to one private builder per element kind (marker, line, polygon), and
' each builder assigns the symbol before the geometry. Envelopes are first rebuilt as a
' four-corner polygon. GetGraphicElements does this for each feature of a cursor with one shared
' set of symbols, and GetGraphicElement does it for a single geometry. Element uses a red-only
' colour and leaves the name and spatial reference unset.
Imports Galrono.Compass.Map.Arccommon.SpatialReference
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace SpatialReference
Public Class GeometryToGraphicElement
    Sub New()
        ' Every instance triggers LicenseSingleton.LicenseApplication before any element is built
        ' through it.
        LicenseSingleton.LicenseApplication()
    End Sub

    Public Function GetGraphicElements(ByVal featureCursor As IFeatureCursor, ByVal tag As String, ByVal rgbcolour As IRgbColor) As IElementCollection
        Dim newElement As IElement = Nothing
        Dim collection As IElementCollection = New ElementCollection
        ' A missing argument yields an empty collection, and the cursor is not advanced.
        If featureCursor Is Nothing OrElse tag Is Nothing OrElse rgbcolour Is Nothing Then
            Return collection
        End If

        Dim feature As IFeature
        Dim geometry As IGeometry
        Dim graphicsElement As IGraphicElement
        Dim elementProperties As IElementProperties
        ' The three symbols are made once, before the loop, and each one is passed to every
        ' element of its kind.
        Dim markerSymbol As ISimpleMarkerSymbol = GraphicOperations.MakeNewSimpleMarkerSymbol(rgbcolour)
        Dim lineSymbol As ISimpleLineSymbol = GraphicOperations.MakeNewSimpleLineSymbol(rgbcolour)
        Dim fillSymbol As ISimpleFillSymbol = GraphicOperations.MakeNewSimpleFillSymbol(rgbcolour)

        feature = featureCursor.NextFeature
        While Not feature Is Nothing
            ' ShapeCopy gives each element its own geometry rather than the feature's shape
            ' object.
            geometry = feature.ShapeCopy
            Select Case geometry.GeometryType
                Case esriGeometryType.esriGeometryPoint
                    newElement = PointElement(geometry, markerSymbol)
                Case esriGeometryType.esriGeometryPolyline
                    newElement = PolylineElement(geometry, lineSymbol)
                Case esriGeometryType.esriGeometryPolygon
                    newElement = PolygonElement(geometry, fillSymbol)
                Case esriGeometryType.esriGeometryEnvelope
                    newElement = EnvelopeElement(geometry, fillSymbol)
                ' Multipoints, lines and other types produce no element and are skipped.
                Case Else
                    newElement = Nothing
            End Select

            If Not newElement Is Nothing Then
                graphicsElement = newElement
                ' The element takes the geometry's spatial reference and is named with the tag,
                ' which is the name Elements matches by substring when it collects tagged
                ' graphics.
                graphicsElement.SpatialReference = geometry.SpatialReference
                elementProperties = newElement
                elementProperties.Name = tag
                collection.Add(newElement)
            End If

            feature = featureCursor.NextFeature
        End While

        Return collection
    End Function

    ''' <summary>
    ''' Uses the same type dispatch as GetGraphicElement with a fixed colour, but the element gets
    ''' no name or spatial reference. Unsupported types return Nothing.
    ''' </summary>
    Public Function Element(ByVal geometry As IGeometry) As IElement
        Dim newElement As IElement = Nothing
        Dim red As IRgbColor = New RgbColor
        ' Only the Red channel of the new RgbColor is set.
        red.Red = 255
        Select Case geometry.GeometryType
            Case esriGeometryType.esriGeometryPoint
                Dim markerSymbol As ISimpleMarkerSymbol
                markerSymbol = GraphicOperations.MakeNewSimpleMarkerSymbol(red)
                newElement = PointElement(geometry, markerSymbol)
            Case esriGeometryType.esriGeometryPolyline
                Dim lineSymbol As ISimpleLineSymbol
                lineSymbol = GraphicOperations.MakeNewSimpleLineSymbol(red)
                newElement = PolylineElement(geometry, lineSymbol)
            Case esriGeometryType.esriGeometryPolygon
                Dim fillSymbol As ISimpleFillSymbol
                fillSymbol = GraphicOperations.MakeNewSimpleFillSymbol(red)
                newElement = PolygonElement(geometry, fillSymbol)
            Case esriGeometryType.esriGeometryEnvelope
                Dim fillSymbol As ISimpleFillSymbol
                fillSymbol = GraphicOperations.MakeNewSimpleFillSymbol(red)
                newElement = EnvelopeElement(geometry, fillSymbol)
        End Select
        Return newElement
    End Function

    ''' <summary>
    ''' Names the element with the tag and gives it the geometry's spatial reference, then returns
    ''' it through IGraphicElement. Unsupported geometry types return Nothing.
    ''' </summary>
    Public Function GetGraphicElement(ByVal geometry As IGeometry, ByVal tag As String, ByVal rgbcolour As IRgbColor) As IGraphicElement
        Dim newElement As IElement = Nothing
        Dim graphicsElement As IGraphicElement = Nothing
        Select Case geometry.GeometryType
            Case esriGeometryType.esriGeometryPoint
                Dim markerSymbol As ISimpleMarkerSymbol
                markerSymbol = GraphicOperations.MakeNewSimpleMarkerSymbol(rgbcolour)
                newElement = PointElement(geometry, markerSymbol)
            Case esriGeometryType.esriGeometryPolyline
                Dim lineSymbol As ISimpleLineSymbol
                lineSymbol = GraphicOperations.MakeNewSimpleLineSymbol(rgbcolour)
                newElement = PolylineElement(geometry, lineSymbol)
            Case esriGeometryType.esriGeometryPolygon
                Dim fillSymbol As ISimpleFillSymbol
                fillSymbol = GraphicOperations.MakeNewSimpleFillSymbol(rgbcolour)
                newElement = PolygonElement(geometry, fillSymbol)
            Case esriGeometryType.esriGeometryEnvelope
                Dim fillSymbol As ISimpleFillSymbol
                fillSymbol = GraphicOperations.MakeNewSimpleFillSymbol(rgbcolour)
                newElement = EnvelopeElement(geometry, fillSymbol)
        End Select
        If Not newElement Is Nothing Then
            graphicsElement = newElement
            graphicsElement.SpatialReference = geometry.SpatialReference
            Dim elementProperties As IElementProperties
            elementProperties = newElement
            elementProperties.Name = tag
        End If
        Return graphicsElement
    End Function

    ''' <summary>
    ''' The IPoint parameter receives an IGeometry through a late-bound conversion, so callers pass
    ''' it only for point geometry types.
    ''' </summary>
    Private Function PointElement(ByVal point As IPoint, ByVal markerSymbol As ISimpleMarkerSymbol) As IElement
        Dim newMarkerElement As IMarkerElement
        newMarkerElement = New MarkerElement()
        newMarkerElement.Symbol = markerSymbol
        Dim returnVal As IElement
        returnVal = newMarkerElement
        returnVal.Geometry = point
        Return returnVal
    End Function

    Private Function PolylineElement(ByVal polyline As IPolyline, ByVal lineSymbol As ILineSymbol) As IElement
        Dim newLineElement As ILineElement
        newLineElement = New LineElement()
        newLineElement.Symbol = lineSymbol
        Dim returnVal As IElement
        returnVal = newLineElement
        returnVal.Geometry = polyline
        Return returnVal
    End Function

    Private Function PolygonElement(ByVal polygon As IPolygon, ByVal fillSymbol As ISimpleFillSymbol) As IElement
        Dim newPolygonElement As IElement
        ' Fully qualified because this method's own name, PolygonElement, would otherwise resolve
        ' to the method rather than the ESRI class.
        newPolygonElement = New ESRI.ArcGIS.Carto.PolygonElement()
        Dim fillShapeElement As IFillShapeElement
        ' Polygon elements take their symbol through IFillShapeElement rather than through
        ' IElement.
        fillShapeElement = newPolygonElement
        fillShapeElement.Symbol = fillSymbol
        Dim returnVal As IElement
        returnVal = newPolygonElement
        returnVal.Geometry = polygon
        Return returnVal
    End Function

    Private Function EnvelopeElement(ByVal envelope As IEnvelope, ByVal fillSymbol As ISimpleFillSymbol) As IElement
        Dim newElement As IElement = Nothing
        Dim points As IPointCollection
        Dim envelopePolygon As IPolygon4
        Try
            ' An empty envelope gives Nothing, which the callers skip or return as is.
            If Not envelope.IsEmpty Then
                points = New Polygon
                ' Corners go in as lower-left, upper-left, upper-right, lower-right, so an
                ' envelope from (0,0) to (10,5) gives (0,0), (0,5), (10,5), (10,0). The ring is
                ' not closed explicitly.
                points.AddPoint(envelope.LowerLeft)
                points.AddPoint(envelope.UpperLeft)
                points.AddPoint(envelope.UpperRight)
                points.AddPoint(envelope.LowerRight)
                envelopePolygon = points
                ' Simplifying makes the four-point ring a topologically valid polygon while
                ' keeping its from and to points.
                envelopePolygon.SimplifyPreserveFromTo()
                newElement = PolygonElement(envelopePolygon, fillSymbol)
            End If
        Catch ex As Exception
            newElement = Nothing
        End Try
        Return newElement
    End Function

End Class
End Namespace
