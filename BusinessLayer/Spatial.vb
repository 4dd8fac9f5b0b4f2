Namespace Spatial

    ''' <summary>
    ''' The kind of coordinate system a reference's coordinates are given in.
    ''' </summary>
    Public Enum CoordinateSystemType
        Geographic
        Projected
    End Enum

    ''' <summary>
    ''' The kind of shape a geometry's coordinates describe.
    ''' </summary>
    Public Enum SpatialReferenceType
        Point
        Line
        Linestring
        Polygon
    End Enum

    ''' <summary>
    ''' How a search area is compared with the data.
    ''' </summary>
    Public Enum SearchOperator
        Intersects
        IsWithin
        Intersect
        Contain
    End Enum

    ''' <summary>
    ''' Whether a search uses the area itself or its bounding rectangle.
    ''' </summary>
    Public Enum SearchType
        ActualGeometry
        OuterBounds
    End Enum

    ''' <summary>
    ''' The settings of a spatial search.
    ''' </summary>
    Public Class Search
        Public Property SearchOperator As SearchOperator = SearchOperator.Intersects
        Public Property SearchType As SearchType = SearchType.ActualGeometry
    End Class

    ''' <summary>
    ''' A set of geometries and the coordinate system their coordinates are in.
    ''' </summary>
    Public Interface IReference
        ReadOnly Property GeometryCollection As GeometryCollection
        ReadOnly Property CoordinateSystem As CoordinateSystemType
    End Interface

    Public Class Reference
        Implements IReference

        Public Property GeometryCollection As New GeometryCollection() Implements IReference.GeometryCollection
        Public Property CoordinateSystem As CoordinateSystemType = CoordinateSystemType.Geographic Implements IReference.CoordinateSystem
    End Class

    Public Interface ICoordinate
        ReadOnly Property X As Double
        ReadOnly Property Y As Double
    End Interface

    Public Class Coordinate
        Implements ICoordinate

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public ReadOnly Property X As Double Implements ICoordinate.X
        Public ReadOnly Property Y As Double Implements ICoordinate.Y
    End Class

    Public Class CoordinateCollection
        Inherits Collection(Of ICoordinate)
    End Class

    ''' <summary>
    ''' IGeometry is nested in a module on purpose. The library reaches it as Spatial.IGeometry,
    ''' which finds module members, but also imports this namespace together with
    ''' ESRI.ArcGIS.Geometry and writes a bare IGeometry meaning the ESRI one. A type declared
    ''' directly in this namespace would make that bare name ambiguous (BC30561); a module's
    ''' nested type is only looked at after the namespaces' own types, so both forms resolve.
    ''' </summary>
    Public Module GeometryTypes
        Public Interface IGeometry
            ReadOnly Property Type As SpatialReferenceType
            ReadOnly Property CoordinateCollection As CoordinateCollection
        End Interface
    End Module

    Public Class Geometry
        Implements IGeometry

        Public Sub New(type As SpatialReferenceType)
            Me.Type = type
        End Sub

        Public ReadOnly Property Type As SpatialReferenceType Implements IGeometry.Type
        Public ReadOnly Property CoordinateCollection As New CoordinateCollection() Implements IGeometry.CoordinateCollection
    End Class

    Public Class GeometryCollection
        Inherits Collection(Of IGeometry)
    End Class

End Namespace
