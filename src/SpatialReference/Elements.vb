' Collects map content as new elements without symbols, whose geometries are projected with the
' default transformation built from the map's spatial reference. SpatialReferences is the entry
' point. Depending on the Graphics value, it reads the map's graphics container, either every
' element or only the selected ones, optionally filtered by a name tag. It also reads the selected
' features of each feature layer, recursing through group layers. NewElement wraps each geometry,
' and everything goes into one ElementCollection, with graphics ahead of features.
Imports Galrono.Compass.Map.Arccommon.SpatialReference
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace SpatialReference
Public Class Elements
    ''' <summary>
    ''' Chooses the sources SpatialReferences reads. All takes drawn graphics and then selected
    ''' features, while Features and Graphics each take one source. GraphicsFirst takes graphics and
    ''' adds selected features only when no graphics were found.
    ''' </summary>
    Public Enum Graphics As Integer
        All = 0
        Features = 1
        Graphics = 2
        GraphicsFirst = 3
    End Enum

    Public Function SpatialReferences(ByVal map As IMap) As IElementCollection
        Return SpatialReferences("", map, Elements.Graphics.All, False)
    End Function

    Public Function SpatialReferences(ByVal tag As String, ByVal map As IMap, ByVal type As Elements.Graphics, ByVal selected As Boolean) As IElementCollection
        Dim graphicsCollection As IElementCollection
        Dim element As IElement = Nothing
        Dim featureElements As IElementCollection
        Dim selectedElementCollection As IElementCollection = New ElementCollection()
        Dim graphicsZOrder As Integer
        Dim featuresZOrder As Integer
        Dim graphicsI As Integer
        Dim featuresI As Integer
        ' Graphics are gathered first so that the count test below can tell, for GraphicsFirst,
        ' whether any were found.
        If type = Elements.Graphics.All Or type = Elements.Graphics.Graphics Or type = Elements.Graphics.GraphicsFirst Then
            If selected Then
                graphicsCollection = GetSelectedDrawnElements(tag, map)
            Else
                graphicsCollection = GetDrawnElements(tag, map)
            End If
            For graphicsI = 0 To graphicsCollection.Count - 1
                graphicsCollection.QueryItem(graphicsI, element, graphicsZOrder)
                selectedElementCollection.Add(element)
            Next
        End If
        ' And binds tighter than Or, so this reads All Or Features Or (GraphicsFirst And no
        ' graphics). With GraphicsFirst and 3 graphics collected, the count is 3, the test fails
        ' and only graphics are returned. With 0 graphics, the selected features are added
        ' instead. Graphics alone never reaches this branch.
        If type = Elements.Graphics.All Or type = Elements.Graphics.Features Or type = Elements.Graphics.GraphicsFirst And selectedElementCollection.Count = 0 Then
            ' ProcessLayer rethrows its exceptions and nothing here catches them, whereas the two
            ' graphics readers return an empty collection instead.
            featureElements = GetSelectedElements(map)
            For featuresI = 0 To featureElements.Count - 1
                featureElements.QueryItem(featuresI, element, featuresZOrder)
                selectedElementCollection.Add(element)
            Next
        End If
        Return selectedElementCollection
    End Function

    Private Function GetSelectedElements(ByVal map As IMap) As IElementCollection
        Dim spatialReferenceElements As IElementCollection = New ElementCollection()
        Dim layerI As Integer
        ' Only top-level layers are listed here; ProcessLayer descends into group layers itself.
        For layerI = 0 To map.LayerCount - 1
            ProcessLayer(map, map.Layer(layerI), spatialReferenceElements)
        Next

        Return spatialReferenceElements
    End Function

    Private Function GetSelectedDrawnElements(ByVal tag As String, ByVal map As IMap) As IElementCollection
        Dim element As IElement = Nothing
        Dim pElementProperty As IElementProperties = Nothing
        Dim pGeometry As IGeometry2
        Dim selectedElementCollection As IElementCollection
        Dim pGraphicsContainer As IGraphicsContainer = Nothing
        Dim pGraphicsContainerSelect As IGraphicsContainerSelect = Nothing
        Dim selectedElements As IEnumElement
        ' The transformation depends only on the map's spatial reference, so it is built once and
        ' applied to every element. When DefaultTransformation is Nothing, geometries are kept
        ' unprojected.
        Dim transformations As New ESRITransformations(map.SpatialReference)
        Dim et As Transformation = transformations.DefaultTransformation
        Try
            selectedElementCollection = New ElementCollection()
            pGraphicsContainer = map
            pGraphicsContainerSelect = pGraphicsContainer
            selectedElements = pGraphicsContainerSelect.SelectedElements
            selectedElements.Reset()
            element = selectedElements.Next()
            While Not element Is Nothing
                pElementProperty = element
                pGeometry = Nothing

                ' An empty tag accepts every selected element of any type. A non-empty tag
                ' requires the element name to contain the tag as a case-sensitive substring, and
                ' the element must be a marker, line or polygon graphic element, such as those
                ' GeometryToGraphicElement names with a tag.
                If tag = "" Then
                    pGeometry = element.Geometry
                Else
                    If pElementProperty.Name.IndexOf(tag) >= 0 And (TypeOf element Is IMarkerElement Or TypeOf element Is ILineElement Or TypeOf element Is IPolygonElement) And TypeOf element Is IGraphicElement Then
                        pGeometry = element.Geometry
                    End If
                End If

                If Not pGeometry Is Nothing Then
                    If Not et Is Nothing Then
                        pGeometry.ProjectEx(et.TargetSpatialReference, esriTransformDirection.esriTransformForward, et.GeoTransformation, False, 0, 0)
                    End If
                    ' NewElement returns Nothing for geometry types it does not map. Setting
                    ' Geometry on Nothing then raises, and the Catch turns the whole call into an
                    ' empty collection.
                    Dim e As IElement = NewElement(pGeometry)
                    e.Geometry = pGeometry
                    selectedElementCollection.Add(e)
                End If

                element = selectedElements.Next()
            End While
            Return selectedElementCollection
        Catch ex As Exception
            Return New ElementCollection()
        Finally
            pGraphicsContainer = Nothing
            element = Nothing
            pElementProperty = Nothing
            pGraphicsContainerSelect = Nothing
        End Try
    End Function

    Private Function GetDrawnElements(ByVal tag As String, ByVal map As IMap) As IElementCollection
        Dim element As IElement = Nothing
        Dim pElementProperty As IElementProperties = Nothing
        Dim pGeometry As IGeometry2
        Dim showElementCollection As IElementCollection
        Dim pGraphicsContainer As IGraphicsContainer = Nothing
        Dim pGraphicsContainerSelect As IGraphicsContainerSelect = Nothing
        Dim transformations As New ESRITransformations(map.SpatialReference)
        Dim et As Transformation = transformations.DefaultTransformation
        Try
            showElementCollection = New ElementCollection()
            pGraphicsContainer = map
            pGraphicsContainerSelect = pGraphicsContainer
            ' Reset rewinds the container's enumeration so that Next starts from the first element
            ' rather than wherever an earlier walk stopped.
            pGraphicsContainer.Reset()
            element = pGraphicsContainer.Next()
            While Not element Is Nothing
                pElementProperty = element
                pGeometry = Nothing

                If tag = "" Then
                    pGeometry = element.Geometry
                Else
                    If pElementProperty.Name.IndexOf(tag) >= 0 And (TypeOf element Is IMarkerElement Or TypeOf element Is ILineElement Or TypeOf element Is IPolygonElement) And TypeOf element Is IGraphicElement Then
                        pGeometry = element.Geometry
                    End If
                End If

                If Not pGeometry Is Nothing Then
                    If Not et Is Nothing Then
                        pGeometry.ProjectEx(et.TargetSpatialReference, esriTransformDirection.esriTransformForward, et.GeoTransformation, False, 0, 0)
                    End If

                    Dim se As IElement = NewElement(pGeometry)
                    se.Geometry = pGeometry
                    se.Geometry.SpatialReference = pGeometry.SpatialReference
                    showElementCollection.Add(se)
                End If

                element = pGraphicsContainer.Next()
            End While
            Return showElementCollection
        Catch ex As Exception
            Return New ElementCollection()
        Finally
            pGraphicsContainer = Nothing
            element = Nothing
            pElementProperty = Nothing
            pGraphicsContainerSelect = Nothing
        End Try
    End Function

    Private Sub ProcessLayer(ByVal map As IMap, ByVal layer As ILayer, ByVal selectedFeaturesCollection As IElementCollection)
        'example using cursors to loop through a layer's selected features
        Dim pCursor As ICursor = Nothing
        Dim graphicElementConverter As New GeometryToGraphicElement()
        Try
            Dim cLayer As ICompositeLayer
            ' Group layers are walked through ICompositeLayer, and each child is processed
            ' recursively into the same output collection, so selected features of nested feature
            ' layers are collected in layer order.
            If TypeOf layer Is IGroupLayer Then
                cLayer = layer
                Dim j As Integer
                For j = 0 To cLayer.Count - 1
                    ProcessLayer(map, cLayer.Layer(j), selectedFeaturesCollection)
                Next
            ElseIf TypeOf layer Is IFeatureLayer Then
                Dim currentFeatureLayer As IFeatureLayer = layer
                Dim currentFeatureClass As IFeatureClass = currentFeatureLayer.FeatureClass
                If Not currentFeatureClass Is Nothing Then
                    Dim featureSelection As IFeatureSelection
                    featureSelection = currentFeatureLayer
                    ' Layers with no feature class or an empty selection add nothing and open no
                    ' cursor.
                    If featureSelection.SelectionSet.Count > 0 Then
                        Dim pESRITransformations As New ESRITransformations(map.SpatialReference)
                        Dim et As Transformation = pESRITransformations.DefaultTransformation
                        Dim pFeature As IFeature
                        Dim spatialReferenceElement As IElement
                        Dim pGeometry As IGeometry2
                        ' A Nothing filter returns every selected row. Recycling False gives a
                        ' separate feature object on each NextFeature, which matters because each
                        ' shape is kept in an element after the loop moves on.
                        featureSelection.SelectionSet.Search(Nothing, False, pCursor)
                        Dim featureCursor As IFeatureCursor = pCursor
                        pFeature = featureCursor.NextFeature
                        While Not pFeature Is Nothing
                            ' The element kind is chosen from the shape type before projection.
                            ' Unmapped shape types yield Nothing, and the check below skips those
                            ' features.
                            spatialReferenceElement = NewElement(pFeature.Shape)
                            pGeometry = pFeature.Shape
                            If Not et Is Nothing Then
                                pGeometry.ProjectEx(et.TargetSpatialReference, esriTransformDirection.esriTransformForward, et.GeoTransformation, False, 0, 0)
                            End If
                            If Not spatialReferenceElement Is Nothing Then
                                spatialReferenceElement.Geometry = pGeometry
                                selectedFeaturesCollection.Add(spatialReferenceElement)
                            End If
                            spatialReferenceElement = Nothing
                            pFeature = featureCursor.NextFeature
                        End While
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception goes to the caller, while the Finally still releases this call's
            ' cursor; each recursive call releases its own.
            Throw
        Finally
            Galrono.Compass.BusinessLayer.Common.Memory.Memory.ReleaseComObjects(pCursor)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an empty element with no symbol, chosen only by geometry type. A point or multipoint
    ''' gives a marker element, a polyline or line gives a line element, and a polygon or envelope
    ''' gives a polygon element. Any other type gives Nothing.
    ''' </summary>
    Private Function NewElement(ByVal geometry As IGeometry) As IElement
        Dim e As IElement = Nothing
        Select Case geometry.GeometryType
            Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                e = New MarkerElement()
            Case esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryLine
                e = New LineElement()
            Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryEnvelope
                e = New PolygonElement()
        End Select
        Return e
    End Function
End Class
End Namespace
