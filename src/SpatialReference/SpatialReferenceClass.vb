' Shared helpers align a map's coordinate system and view extent with a layer, and build a spatial
' filter from a search geometry projected into a target spatial reference.
Imports Galrono.Compass.Map.Arccommon.SpatialReference
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace SpatialReference
Public Class SpatialReferenceClass

    Public Shared Function WGS84SpatialReference() As ISpatialReference
        Dim spatialReferenceFactory As ISpatialReferenceFactory2
        spatialReferenceFactory = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment()
        ' 4326 is the well-known code for the WGS 1984 geographic coordinate system; a new factory
        ' is created on each call.
        Return spatialReferenceFactory.CreateGeographicCoordinateSystem(4326)
    End Function

    ''' <summary>
    ''' The map's spatial reference comes from the child layer, but the extent and the refresh come
    ''' from the group layer. If the group layer is not a geodataset, the view is neither moved nor
    ''' refreshed.
    ''' </summary>
    Public Shared Sub SetSpatialReference(ByVal map As IMap, ByVal groupLayer As ILayer, ByVal groupChildLayer As ILayer)
        Dim activeView As IActiveView
        activeView = map
        Dim dataset As IGeoDataset
        If TypeOf groupChildLayer Is IGeoDataset Then
            dataset = groupChildLayer
            If Not dataset.SpatialReference Is Nothing Then
                map.SpatialReference = dataset.SpatialReference
            End If
        End If
        If TypeOf groupLayer Is IGeoDataset Then
            dataset = groupLayer
            If Not dataset.Extent Is Nothing Then
                Dim extent As IEnvelope = dataset.Extent
                ' With asRatio False the amounts are added on each side, so a 100 by 50 extent
                ' grows by 10 and 5 per side to 120 by 60.
                extent.Expand(extent.Width / 10, extent.Height / 10, False)
                activeView.Extent = extent
            End If
            activeView.Refresh()
        End If
    End Sub

    Public Shared Sub SetSpatialReference(ByVal map As IMap, ByVal layer As ILayer)
        Dim activeView As IActiveView
        activeView = map
        If TypeOf layer Is IGeoDataset Then
            Dim dataset As IGeoDataset
            dataset = layer
            If Not dataset.SpatialReference Is Nothing Then
                map.SpatialReference = dataset.SpatialReference
            End If
            If Not dataset.Extent Is Nothing Then
                Dim extent As IEnvelope = dataset.Extent
                extent.Expand(extent.Width / 10, extent.Height / 10, False)
                activeView.Extent = extent
            End If
            activeView.Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing when the search geometry is Nothing. The IGeometry2 variable refers to the
    ''' same object, so the caller's geometry is projected in place before it is set on the filter.
    ''' </summary>
    Public Shared Function GetSpatialFilter(ByVal searchgeometry As IGeometry, ByVal targetSpatialReference As ISpatialReference) As ISpatialFilter
        Dim spacialFilter As ISpatialFilter = Nothing
        Dim projectGeometry As IGeometry2 = searchgeometry
        If Not searchgeometry Is Nothing Then
            Dim pESRITransformations As New ESRITransformations(searchgeometry.SpatialReference, targetSpatialReference)
            Dim et As Transformation = pESRITransformations.DefaultTransformation
            If Not et Is Nothing Then
                projectGeometry.ProjectEx(et.TargetSpatialReference, esriTransformDirection.esriTransformForward, et.GeoTransformation, True, 0, 0)
            End If

            spacialFilter = New SpatialFilter
            With spacialFilter
                .Geometry = projectGeometry
                ' The shape field name is fixed. Envelope-intersects compares only bounding
                ' envelopes, so features are matched when their extents overlap the search
                ' geometry's extent.
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects
            End With
        End If

        Return spacialFilter
    End Function

End Class
End Namespace
