Imports System.Runtime.CompilerServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports Galrono.Compass.Map.Arccommon.SpatialReference

Namespace Conversion

    ''' <summary>
    ''' Conversions the searches and the dataset copies share: envelopes to polygons, high-precision
    ''' copies of spatial references and business references to ArcObjects geometries.
    ''' </summary>
    Public Module Extents

        ''' <summary>
        ''' The closed polygon through the envelope's corners, in the envelope's spatial reference.
        ''' </summary>
        <Extension()>
        Public Function ToPolygon(ByVal envelope As IEnvelope) As IPolygon
            Dim polygon As IPolygon = New PolygonClass()
            Dim points As IPointCollection = CType(polygon, IPointCollection)
            points.AddPoint(envelope.LowerLeft)
            points.AddPoint(envelope.UpperLeft)
            points.AddPoint(envelope.UpperRight)
            points.AddPoint(envelope.LowerRight)
            polygon.Close()
            polygon.SpatialReference = envelope.SpatialReference
            Return polygon
        End Function

        ''' <summary>
        ''' A clone of the reference switched to high precision, with its resolution and default XY
        ''' tolerance rebuilt for that precision. The given reference is left untouched.
        ''' </summary>
        Public Function HighPrecisionSpatialReference(ByVal spatialReference As ISpatialReference) As ISpatialReference
            If spatialReference Is Nothing Then
                Return Nothing
            End If
            Dim result As ISpatialReference = CType(CType(spatialReference, IClone).Clone(), ISpatialReference)
            ' The resolution depends on the precision mode and the tolerance on the resolution, so
            ' the order of these steps matters.
            CType(result, IControlPrecision2).IsHighPrecision = True
            CType(result, ISpatialReferenceResolution).ConstructFromHorizon()
            CType(result, ISpatialReferenceTolerance).SetDefaultXYTolerance()
            Return result
        End Function

        ''' <summary>
        ''' The reference's geometries as ArcObjects geometries, joined into one polygon; Nothing when
        ''' the reference holds no polygon.
        ''' </summary>
        <Extension()>
        Public Function ToGeometry(ByVal reference As BusinessLayer.Spatial.IReference) As IGeometry
            Dim converter As New SpatialReferenceToAOGeometries(reference.GeometryCollection)
            Return converter.GeometryCollection.Polygons()
        End Function

    End Module

End Namespace
