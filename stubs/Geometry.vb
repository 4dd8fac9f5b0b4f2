' Stand-in for ESRI.ArcGIS.Geometry: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Geometry

Public Class EnvelopeClass
    Implements IEnvelope
    Implements IGeometry
    Public Property Envelope As ESRI.ArcGIS.Geometry.IEnvelope Implements IEnvelope.Envelope
    Public Function Expand(ParamArray args() As Object) As Object Implements IEnvelope.Expand
        Throw New NotImplementedException()
    End Function
    Public Property Height As Double Implements IEnvelope.Height
    Public Property IsEmpty As Boolean Implements IEnvelope.IsEmpty
    Public Property LowerLeft As ESRI.ArcGIS.Geometry.IPoint Implements IEnvelope.LowerLeft
    Public Property LowerRight As Object Implements IEnvelope.LowerRight
    Public Function PutCoords(ParamArray args() As Object) As Object Implements IEnvelope.PutCoords
        Throw New NotImplementedException()
    End Function
    Public Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IEnvelope.SpatialReference
    Public Property ToPolygon As Object Implements IEnvelope.ToPolygon
    Public Function Union(ParamArray args() As Object) As Object Implements IEnvelope.Union
        Throw New NotImplementedException()
    End Function
    Public Property UpperLeft As Object Implements IEnvelope.UpperLeft
    Public Property UpperRight As Object Implements IEnvelope.UpperRight
    Public Property Width As Double Implements IEnvelope.Width
    Public Property XMax As Double Implements IEnvelope.XMax
    Public Property XMin As Double Implements IEnvelope.XMin
    Public Property YMax As Double Implements IEnvelope.YMax
    Public Property YMin As Double Implements IEnvelope.YMin
    Public Property IGeometry_Envelope As ESRI.ArcGIS.Geometry.IEnvelope Implements IGeometry.Envelope
    Public Property GeometryType As ESRI.ArcGIS.Geometry.esriGeometryType Implements IGeometry.GeometryType
    Public Property IGeometry_IsEmpty As Boolean Implements IGeometry.IsEmpty
    Public Function Project(ParamArray args() As Object) As Object Implements IGeometry.Project
        Throw New NotImplementedException()
    End Function
    Public Property IGeometry_SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IGeometry.SpatialReference
End Class

Public Class GeometryBag
End Class

Public Interface IControlPrecision2
    Property IsHighPrecision As Object
    Property UsePrecision As Object
End Interface

Public Interface IEnumGeometry
End Interface

Public Interface IEnvelope
    Inherits IGeometry
    Property Envelope As ESRI.ArcGIS.Geometry.IEnvelope
    Function Expand(ParamArray args() As Object) As Object
    Property Height As Double
    Property IsEmpty As Boolean
    Property LowerLeft As ESRI.ArcGIS.Geometry.IPoint
    Property LowerRight As Object
    Function PutCoords(ParamArray args() As Object) As Object
    Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
    Property ToPolygon As Object
    Function Union(ParamArray args() As Object) As Object
    Property UpperLeft As Object
    Property UpperRight As Object
    Property Width As Double
    Property XMax As Double
    Property XMin As Double
    Property YMax As Double
    Property YMin As Double
End Interface

Public Interface IGeoTransformation
    Function GetSpatialReferences(ParamArray args() As Object) As Object
    Property Name As Object
End Interface

Public Interface IGeographicCoordinateSystem
    Property FactoryCode As Object
End Interface

Public Interface IGeometry
    Property Envelope As ESRI.ArcGIS.Geometry.IEnvelope
    Property GeometryType As ESRI.ArcGIS.Geometry.esriGeometryType
    Property IsEmpty As Boolean
    Function Project(ParamArray args() As Object) As Object
    Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
End Interface

Public Interface IGeometry2
    Inherits IGeometry
    Function ProjectEx(ParamArray args() As Object) As Object
End Interface

Public Interface IGeometryBag
    Inherits IGeometry
End Interface

Public Interface IGeometryCollection
    Function AddGeometry(ParamArray args() As Object) As Object
    Function Geometry(ParamArray args() As Object) As ESRI.ArcGIS.Geometry.IGeometry
    Property GeometryCount As Integer
End Interface

Public Interface IMultipoint
    Inherits IGeometry
End Interface

Public Interface IPoint
    Inherits IGeometry
    Function Project(ParamArray args() As Object) As Object
    Function PutCoords(ParamArray args() As Object) As Object
    Property X As Double
    Property Y As Double
End Interface

Public Interface IPointCollection
    Function AddPoint(ParamArray args() As Object) As Object
    Function Point(ParamArray args() As Object) As ESRI.ArcGIS.Geometry.IPoint
    Property PointCount As Integer
End Interface

Public Interface IPolygon
    Inherits IGeometry
    Function Close(ParamArray args() As Object) As Object
End Interface

Public Interface IPolygon4
    Inherits IGeometry
    Property ExteriorRingBag As ESRI.ArcGIS.Geometry.IGeometryBag
    Function SimplifyPreserveFromTo(ParamArray args() As Object) As Object
End Interface

Public Interface IPolyline
    Inherits IGeometry
End Interface

Public Interface IProjectedCoordinateSystem
    Property GeographicCoordinateSystem As Object
End Interface

Public Interface IRelationalOperator
    Property Touches As Object
    Property Within As Object
End Interface

Public Interface ISpatialReference
    Property FactoryCode As Object
End Interface

Public Interface ISpatialReferenceFactory
    Function CreateESRISpatialReference(ParamArray args() As Object) As Object
End Interface

Public Interface ISpatialReferenceFactory2
    Property CreateESRISpatialReferenceFromPRJFile As Object
    Property CreateGeographicCoordinateSystem As Object
    Property CreatePredefinedGeographicTransformations As Object
End Interface

Public Interface ISpatialReferenceResolution
    Function ConstructFromHorizon(ParamArray args() As Object) As Object
End Interface

Public Interface ISpatialReferenceTolerance
    Function SetDefaultXYTolerance(ParamArray args() As Object) As Object
End Interface

Public Interface ITopologicalOperator
    Function ConstructUnion(ParamArray args() As Object) As Object
    Property Intersect As Object
    Function Simplify(ParamArray args() As Object) As Object
End Interface

Public Class Multipoint
End Class

Public Class Point
    Inherits PointClass
End Class

Public Class PointClass
    Implements IPoint
    Implements IGeometry
    Public Function Project(ParamArray args() As Object) As Object Implements IPoint.Project
        Throw New NotImplementedException()
    End Function
    Public Function PutCoords(ParamArray args() As Object) As Object Implements IPoint.PutCoords
        Throw New NotImplementedException()
    End Function
    Public Property X As Double Implements IPoint.X
    Public Property Y As Double Implements IPoint.Y
    Public Property Envelope As ESRI.ArcGIS.Geometry.IEnvelope Implements IGeometry.Envelope
    Public Property GeometryType As ESRI.ArcGIS.Geometry.esriGeometryType Implements IGeometry.GeometryType
    Public Property IsEmpty As Boolean Implements IGeometry.IsEmpty
    Public Function IGeometry_Project(ParamArray args() As Object) As Object Implements IGeometry.Project
        Throw New NotImplementedException()
    End Function
    Public Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IGeometry.SpatialReference
End Class

Public Class Polygon
    Inherits PolygonClass
End Class

Public Class PolygonClass
    Implements IPolygon
    Implements IPolygon4
    Implements IGeometryCollection
    Implements IPointCollection
    Implements IGeometry
    Public Function Close(ParamArray args() As Object) As Object Implements IPolygon.Close
        Throw New NotImplementedException()
    End Function
    Public Property ExteriorRingBag As ESRI.ArcGIS.Geometry.IGeometryBag Implements IPolygon4.ExteriorRingBag
    Public Function SimplifyPreserveFromTo(ParamArray args() As Object) As Object Implements IPolygon4.SimplifyPreserveFromTo
        Throw New NotImplementedException()
    End Function
    Public Function AddGeometry(ParamArray args() As Object) As Object Implements IGeometryCollection.AddGeometry
        Throw New NotImplementedException()
    End Function
    Public Function Geometry(ParamArray args() As Object) As ESRI.ArcGIS.Geometry.IGeometry Implements IGeometryCollection.Geometry
        Throw New NotImplementedException()
    End Function
    Public Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
    Public Function AddPoint(ParamArray args() As Object) As Object Implements IPointCollection.AddPoint
        Throw New NotImplementedException()
    End Function
    Public Function Point(ParamArray args() As Object) As ESRI.ArcGIS.Geometry.IPoint Implements IPointCollection.Point
        Throw New NotImplementedException()
    End Function
    Public Property PointCount As Integer Implements IPointCollection.PointCount
    Public Property Envelope As ESRI.ArcGIS.Geometry.IEnvelope Implements IGeometry.Envelope
    Public Property GeometryType As ESRI.ArcGIS.Geometry.esriGeometryType Implements IGeometry.GeometryType
    Public Property IsEmpty As Boolean Implements IGeometry.IsEmpty
    Public Function Project(ParamArray args() As Object) As Object Implements IGeometry.Project
        Throw New NotImplementedException()
    End Function
    Public Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IGeometry.SpatialReference
End Class

Public Class PolylineClass
    Implements IPolyline
    Implements IGeometryCollection
    Implements IPointCollection
    Implements IGeometry
    Public Function AddGeometry(ParamArray args() As Object) As Object Implements IGeometryCollection.AddGeometry
        Throw New NotImplementedException()
    End Function
    Public Function Geometry(ParamArray args() As Object) As ESRI.ArcGIS.Geometry.IGeometry Implements IGeometryCollection.Geometry
        Throw New NotImplementedException()
    End Function
    Public Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
    Public Function AddPoint(ParamArray args() As Object) As Object Implements IPointCollection.AddPoint
        Throw New NotImplementedException()
    End Function
    Public Function Point(ParamArray args() As Object) As ESRI.ArcGIS.Geometry.IPoint Implements IPointCollection.Point
        Throw New NotImplementedException()
    End Function
    Public Property PointCount As Integer Implements IPointCollection.PointCount
    Public Property Envelope As ESRI.ArcGIS.Geometry.IEnvelope Implements IGeometry.Envelope
    Public Property GeometryType As ESRI.ArcGIS.Geometry.esriGeometryType Implements IGeometry.GeometryType
    Public Property IsEmpty As Boolean Implements IGeometry.IsEmpty
    Public Function Project(ParamArray args() As Object) As Object Implements IGeometry.Project
        Throw New NotImplementedException()
    End Function
    Public Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference Implements IGeometry.SpatialReference
End Class

Public Class SpatialReferenceEnvironment
    Inherits SpatialReferenceEnvironmentClass
End Class

Public Class SpatialReferenceEnvironmentClass
End Class

Public Enum esriGeometryDimension
    esriGeometry2Dimension = 0
End Enum

Public Enum esriGeometryType
    esriGeometryEnvelope = 0
    esriGeometryLine = 1
    esriGeometryMultipoint = 2
    esriGeometryPoint = 3
    esriGeometryPolygon = 4
    esriGeometryPolyline = 5
End Enum

Public Enum esriTransformDirection
    esriTransformForward = 0
    esriTransformReverse = 1
End Enum

End Namespace
