Option Explicit On
Option Strict On

Namespace SpatialReference

    ''' <summary>
    ''' Display Spatial Reference to MapControl
    ''' </summary>
    Public Class DisplaySpatialReference

        Private Shared RefreshGeometryValue As ESRI.ArcGIS.Geometry.IGeometry
        ''' <summary>
        ''' Built once from the first map control's spatial reference and reused for every later
        ''' call, even with another map control.
        ''' </summary>
        Private Shared transformations As ESRITransformations


        ''' <summary>
        ''' Single Spatial Reference
        ''' </summary>
        Public Shared Sub Display(ByVal spatialRef As BusinessLayer.Spatial.IReference, ByVal mapControl As ESRI.ArcGIS.Controls.IMapControl2, ByVal tag As String,
                                  Optional ByVal zoomToSpatialReference As Boolean = True)

            Dim geometryCollection As AOGeometryCollection
            Dim graphicElement As ESRI.ArcGIS.Carto.IElement
            Dim geometry As ESRI.ArcGIS.Geometry.IGeometry
            Dim geomToGraphicElement As GeometryToGraphicElement
            Dim graphicsContainer As ESRI.ArcGIS.Carto.IGraphicsContainer
            Dim aoGraphicElement As ESRI.ArcGIS.Carto.IGraphicElement
            Dim aoEnvelope As ESRI.ArcGIS.Geometry.IEnvelope
            Dim outlineColor As ESRI.ArcGIS.Display.IRgbColor
            Dim spatialReferenceToAOGeometries As SpatialReferenceToAOGeometries
            Dim transformation As Transformation

            Dim refreshEnvelope As ESRI.ArcGIS.Geometry.IEnvelope = Nothing
            geomToGraphicElement = New GeometryToGraphicElement
            outlineColor = New ESRI.ArcGIS.Display.RgbColor
            outlineColor.Red = 255

            If DisplaySpatialReference.transformations Is Nothing Then
                transformations = New ESRITransformations(mapControl.SpatialReference)
            End If

            transformation = transformations.DefaultTransformation
            graphicsContainer = CType(mapControl.Map, ESRI.ArcGIS.Carto.IGraphicsContainer)

            'project all geometries from Geographic WGS84 back to the map
            spatialReferenceToAOGeometries = New SpatialReferenceToAOGeometries(spatialRef.GeometryCollection, Nothing)

            geometryCollection = spatialReferenceToAOGeometries.GeometryCollection
            For index As Integer = 0 To geometryCollection.Count() - 1

                geometry = geometryCollection.Item(index)
                If geometry.IsEmpty = False Then

                    If transformation IsNot Nothing Then
                        'project the AO geometry so it conforms to my graphics
                        Dim aoGeometries As ESRI.ArcGIS.Geometry.IGeometry2 = CType(geometry, ESRI.ArcGIS.Geometry.IGeometry2)
                        ' Geometries arrive in the transformation's target reference; the reverse
                        ' direction brings them back to its starting reference.
                        aoGeometries.ProjectEx(transformation.StartingSpatialReference, ESRI.ArcGIS.Geometry.esriTransformDirection.esriTransformReverse, _
                                               transformation.GeoTransformation, False, 0, 0)
                    End If

                    aoGraphicElement = geomToGraphicElement.GetGraphicElement(geometry, tag, outlineColor)

                    'Assign the map's spatial reference to the graphic element
                    aoGraphicElement.SpatialReference = mapControl.Map.SpatialReference
                    graphicElement = CType(aoGraphicElement, ESRI.ArcGIS.Carto.IElement)

                    ' refreshEnvelope grows to cover every drawn graphic and stays Nothing when
                    ' every geometry is empty.
                    If refreshEnvelope Is Nothing Then
                        refreshEnvelope = graphicElement.Geometry.Envelope
                    Else
                        refreshEnvelope.Union(graphicElement.Geometry.Envelope)
                    End If
                    graphicsContainer.AddElement(graphicElement, 0)

                End If

            Next

            aoEnvelope = mapControl.Extent

            'Can't move to the extents of this line if it is fully within the current
            'extents. Just expand to include the entire line.

            If refreshEnvelope IsNot Nothing Then

                If zoomToSpatialReference Then

                    'When the Geometry is a Point, and refreshEnvelope has only one point
                    'So other methods of mapControl.Extent would not work
                    'should pan to that point keeping the extents

                    If refreshEnvelope.Envelope.IsEmpty = False AndAlso refreshEnvelope.Envelope.Width > 0 Then
                        ' The view changes only when the graphics reach outside the current
                        ' extent; otherwise the extent is left as it is.
                        If (refreshEnvelope.Envelope.XMax > aoEnvelope.Envelope.XMax) Or (refreshEnvelope.Envelope.XMin < aoEnvelope.Envelope.XMin) Or _
                           (refreshEnvelope.Envelope.YMax > aoEnvelope.Envelope.YMax) Or (refreshEnvelope.Envelope.YMin < aoEnvelope.Envelope.YMin) Then
                            ' Expanding by a ratio of 1.5 leaves a margin around the graphics. For
                            ' example, an envelope 100 wide becomes 150 wide about the same
                            ' centre.
                            refreshEnvelope.Expand(1.5, 1.5, True)
                            mapControl.ActiveView.Extent = refreshEnvelope.Envelope
                        End If
                    Else
                        mapControl.CenterAt(refreshEnvelope.Envelope.LowerLeft)
                    End If

                End If

            End If

            ' Shared across all callers, so each call replaces the envelope kept by the previous
            ' one.
            RefreshGeometryValue = refreshEnvelope

        End Sub


        ''' <summary>
        ''' Refreshes the current geometry
        ''' </summary>
        Public Shared ReadOnly Property RefreshGeometry() As ESRI.ArcGIS.Geometry.IGeometry
            Get
                Return RefreshGeometryValue
            End Get
        End Property

    End Class

End Namespace
