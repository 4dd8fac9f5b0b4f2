' Stand-in for ESRI.ArcGIS.Geometry (geometries and operators): not the real library. Geometries keep parts and
' points as ArcObjects does; relations and overlays convert to NetTopologySuite, projection goes through ProjNET.
Imports Nts = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

Public Enum esriGeometryType
    esriGeometryNull = 0
    esriGeometryPoint = 1
    esriGeometryMultipoint = 2
    esriGeometryPolyline = 3
    esriGeometryPolygon = 4
    esriGeometryEnvelope = 5
    esriGeometryPath = 6
    esriGeometryRing = 11
    esriGeometryLine = 13
    esriGeometryBag = 17
End Enum

Public Enum esriGeometryDimension
    esriGeometry0Dimension = 1
    esriGeometry1Dimension = 2
    esriGeometry2Dimension = 4
End Enum

Public Enum esriTransformDirection
    esriTransformForward = 0
    esriTransformReverse = 1
End Enum

Public Interface IGeometry
    ReadOnly Property Envelope As IEnvelope
    ReadOnly Property GeometryType As esriGeometryType
    ReadOnly Property IsEmpty As Boolean
    Sub Project(newReferenceSystem As ISpatialReference)
    Property SpatialReference As ISpatialReference
End Interface

Public Interface IGeometry2
    Inherits IGeometry
    Sub ProjectEx(newReferenceSystem As ISpatialReference, direction As esriTransformDirection, transformation As ITransformation, bAngularDensify As Boolean, maxSegmentLength As Double, maxDeviation As Double)
End Interface

Public Interface IPoint
    Inherits IGeometry
    Sub PutCoords(x As Double, y As Double)
    Property X As Double
    Property Y As Double
End Interface

Public Interface IEnvelope
    Inherits IGeometry
    Sub Expand(dx As Double, dy As Double, asRatio As Boolean)
    Property Height As Double
    Property Width As Double
    ReadOnly Property LowerLeft As IPoint
    ReadOnly Property LowerRight As IPoint
    ReadOnly Property UpperLeft As IPoint
    ReadOnly Property UpperRight As IPoint
    Sub PutCoords(xMin As Double, yMin As Double, xMax As Double, yMax As Double)
    Sub Union(inEnvelope As IEnvelope)
    Property XMax As Double
    Property XMin As Double
    Property YMax As Double
    Property YMin As Double
End Interface

Public Interface IPointCollection
    Sub AddPoint(inPoint As IPoint)
    ReadOnly Property Point(index As Integer) As IPoint
    ReadOnly Property PointCount As Integer
End Interface

Public Interface IGeometryCollection
    Sub AddGeometry(inGeometry As IGeometry)
    ReadOnly Property Geometry(index As Integer) As IGeometry
    ReadOnly Property GeometryCount As Integer
End Interface

Public Interface IEnumGeometry
    ReadOnly Property Count As Integer
    Function [Next]() As IGeometry
    Sub Reset()
End Interface

Public Interface IGeometryBag
    Inherits IGeometry
End Interface

Public Interface IPolyline
    Inherits IGeometry
End Interface

Public Interface IPolygon
    Inherits IGeometry
    Sub Close()
    Sub SimplifyPreserveFromTo()
End Interface

Public Interface IPolygon4
    Inherits IPolygon
    ReadOnly Property ExteriorRingBag As IGeometryBag
End Interface

Public Interface ITopologicalOperator
    Sub ConstructUnion(geometries As IEnumGeometry)
    Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry
    Sub Simplify()
End Interface

Public Interface IRelationalOperator
    Function Disjoint(other As IGeometry) As Boolean
    Function Touches(other As IGeometry) As Boolean
    Function Within(other As IGeometry) As Boolean
End Interface

''' <summary>What every stand-in geometry shares: reference, projection, clone and the NTS operators.</summary>
Public MustInherit Class GeometryBase
    Implements IGeometry2, ESRI.ArcGIS.esriSystem.IClone, ITopologicalOperator, IRelationalOperator

    Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
    Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
    Friend MustOverride Function AllPoints() As List(Of PointClass)
    Friend MustOverride Function ToNts() As Nts.Geometry
    Friend MustOverride Function Copy() As GeometryBase

    Public Overridable ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Get
            Return AllPoints().All(Function(p) p.IsEmpty)
        End Get
    End Property

    ''' <summary>A new envelope round the points, in this geometry's reference.</summary>
    Public Overridable ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
        Get
            Dim result As New EnvelopeClass With {.SpatialReference = SpatialReference}
            For Each p In AllPoints().Where(Function(q) Not q.IsEmpty)
                result.Union(p.Envelope)
            Next
            Return result
        End Get
    End Property

    Friend Overridable Sub Transform(f As Func(Of Double(), Double()))
        For Each p In AllPoints()
            If Not p.IsEmpty Then
                Dim r = f(New Double() {p.X, p.Y})
                p.PutCoords(r(0), r(1))
            End If
        Next
    End Sub

    ''' <summary>Does nothing when either reference is missing, as ArcObjects does.</summary>
    Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
        ProjectEx(newReferenceSystem, esriTransformDirection.esriTransformForward, Nothing, False, 0, 0)
    End Sub

    ''' <summary>Projects through the geographic systems; the datum shift is the transformation's, in either direction.</summary>
    Public Sub ProjectEx(newReferenceSystem As ISpatialReference, direction As esriTransformDirection, transformation As ITransformation, bAngularDensify As Boolean, maxSegmentLength As Double, maxDeviation As Double) Implements IGeometry2.ProjectEx
        If SpatialReference Is Nothing OrElse newReferenceSystem Is Nothing Then Return
        ' The direction, bAngularDensify, maxSegmentLength and maxDeviation arguments are not
        ' passed on here, so no densifying is done before the points move. In ArcObjects the last
        ' three control densifying segments during projection, and direction picks which way the
        ' geotransformation is applied.
        Transform(Projection.Transformer(SpatialReference, newReferenceSystem, TryCast(transformation, IGeoTransformation)))
        SpatialReference = newReferenceSystem
    End Sub

    Public Function Clone() As ESRI.ArcGIS.esriSystem.IClone Implements ESRI.ArcGIS.esriSystem.IClone.Clone
        Dim result = Copy()
        result.SpatialReference = SpatialReference
        Return result
    End Function

    ''' <summary>
    ''' This body is empty, so points, envelopes, multipoints and bags stay as they are. ArcObjects'
    ''' Simplify on a multipoint removes duplicate points.
    ''' </summary>
    Public Overridable Sub Simplify() Implements ITopologicalOperator.Simplify
    End Sub

    Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
        Dim result As GeometryBase
        Select Case resultDimension
            Case esriGeometryDimension.esriGeometry2Dimension : result = New PolygonClass()
            Case esriGeometryDimension.esriGeometry1Dimension : result = New PolylineClass()
            Case Else : result = New MultipointClass()
        End Select
        CType(result, PointCollectionBase).FromNts(ToNts().Intersection(CType(other, GeometryBase).ToNts()))
        result.SpatialReference = SpatialReference
        Return result
    End Function

    ''' <summary>This geometry becomes the union of itself and every geometry of the enumeration.</summary>
    Public Sub ConstructUnion(geometries As IEnumGeometry) Implements ITopologicalOperator.ConstructUnion
        Dim union As Nts.Geometry = ToNts()
        geometries.Reset()
        Dim g As IGeometry = geometries.Next()
        While g IsNot Nothing
            union = union.Union(CType(g, GeometryBase).ToNts())
            g = geometries.Next()
        End While
        CType(Me, PointCollectionBase).FromNts(union)
    End Sub

    Public Function Disjoint(other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
        Return ToNts().Disjoint(CType(other, GeometryBase).ToNts())
    End Function

    Public Function Touches(other As IGeometry) As Boolean Implements IRelationalOperator.Touches
        Return ToNts().Touches(CType(other, GeometryBase).ToNts())
    End Function

    Public Function Within(other As IGeometry) As Boolean Implements IRelationalOperator.Within
        Return ToNts().Within(CType(other, GeometryBase).ToNts())
    End Function
End Class

Public Class PointClass
    Inherits GeometryBase
    Implements IPoint
    Public Property X As Double = Double.NaN Implements IPoint.X
    Public Property Y As Double = Double.NaN Implements IPoint.Y
    Public Sub PutCoords(x As Double, y As Double) Implements IPoint.PutCoords
        Me.X = x : Me.Y = y
    End Sub
    Public Overrides ReadOnly Property GeometryType As esriGeometryType
        Get
            Return esriGeometryType.esriGeometryPoint
        End Get
    End Property
    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return Double.IsNaN(X) OrElse Double.IsNaN(Y)
        End Get
    End Property
    Public Overrides ReadOnly Property Envelope As IEnvelope
        Get
            Dim result As New EnvelopeClass With {.SpatialReference = SpatialReference}
            If Not IsEmpty Then result.PutCoords(X, Y, X, Y)
            Return result
        End Get
    End Property
    Friend Overrides Function AllPoints() As List(Of PointClass)
        Return New List(Of PointClass) From {Me}
    End Function
    Friend Overrides Function ToNts() As Nts.Geometry
        Return If(IsEmpty, NtsOf.Factory.CreatePoint(), NtsOf.Factory.CreatePoint(New Nts.Coordinate(X, Y)))
    End Function
    Friend Overrides Function Copy() As GeometryBase
        Return New PointClass With {.X = X, .Y = Y}
    End Function
End Class

Public Class Point
    Inherits PointClass
End Class

Public Class EnvelopeClass
    Inherits GeometryBase
    Implements IEnvelope
    Private Empty As Boolean = True
    ''' <summary>XMin, YMin, XMax, YMax; setting any of them makes the envelope non-empty.</summary>
    Private Bounds(3) As Double

    Public Property XMin As Double Implements IEnvelope.XMin
        Get
            Return Bounds(0)
        End Get
        Set(value As Double)
            Bounds(0) = value : Empty = False
        End Set
    End Property
    Public Property YMin As Double Implements IEnvelope.YMin
        Get
            Return Bounds(1)
        End Get
        Set(value As Double)
            Bounds(1) = value : Empty = False
        End Set
    End Property
    Public Property XMax As Double Implements IEnvelope.XMax
        Get
            Return Bounds(2)
        End Get
        Set(value As Double)
            Bounds(2) = value : Empty = False
        End Set
    End Property
    Public Property YMax As Double Implements IEnvelope.YMax
        Get
            Return Bounds(3)
        End Get
        Set(value As Double)
            Bounds(3) = value : Empty = False
        End Set
    End Property

    Public Sub PutCoords(xMin As Double, yMin As Double, xMax As Double, yMax As Double) Implements IEnvelope.PutCoords
        Me.XMin = Math.Min(xMin, xMax) : Me.XMax = Math.Max(xMin, xMax)
        Me.YMin = Math.Min(yMin, yMax) : Me.YMax = Math.Max(yMin, yMax)
        Empty = False
    End Sub
    Public Property Width As Double Implements IEnvelope.Width
        Get
            Return If(Empty, 0, XMax - XMin)
        End Get
        Set(value As Double)
            XMax = XMin + value
        End Set
    End Property
    Public Property Height As Double Implements IEnvelope.Height
        Get
            Return If(Empty, 0, YMax - YMin)
        End Get
        Set(value As Double)
            YMax = YMin + value
        End Set
    End Property
    Private Function Corner(x As Double, y As Double) As IPoint
        Dim p As New PointClass With {.SpatialReference = SpatialReference}
        If Not Empty Then p.PutCoords(x, y)
        Return p
    End Function
    Public ReadOnly Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
        Get
            Return Corner(XMin, YMin)
        End Get
    End Property
    Public ReadOnly Property LowerRight As IPoint Implements IEnvelope.LowerRight
        Get
            Return Corner(XMax, YMin)
        End Get
    End Property
    Public ReadOnly Property UpperLeft As IPoint Implements IEnvelope.UpperLeft
        Get
            Return Corner(XMin, YMax)
        End Get
    End Property
    Public ReadOnly Property UpperRight As IPoint Implements IEnvelope.UpperRight
        Get
            Return Corner(XMax, YMax)
        End Get
    End Property

    ''' <summary>By ratio the envelope is scaled about its centre; otherwise each side moves out by dx or dy.</summary>
    Public Sub Expand(dx As Double, dy As Double, asRatio As Boolean) Implements IEnvelope.Expand
        If Empty Then Return
        If asRatio Then
            dx = Width * (dx - 1) / 2 : dy = Height * (dy - 1) / 2
        End If
        PutCoords(XMin - dx, YMin - dy, XMax + dx, YMax + dy)
    End Sub
    Public Sub Union(inEnvelope As IEnvelope) Implements IEnvelope.Union
        If inEnvelope Is Nothing OrElse inEnvelope.IsEmpty Then Return
        If Empty Then
            PutCoords(inEnvelope.XMin, inEnvelope.YMin, inEnvelope.XMax, inEnvelope.YMax)
        Else
            PutCoords(Math.Min(XMin, inEnvelope.XMin), Math.Min(YMin, inEnvelope.YMin), Math.Max(XMax, inEnvelope.XMax), Math.Max(YMax, inEnvelope.YMax))
        End If
    End Sub

    Public Overrides ReadOnly Property GeometryType As esriGeometryType
        Get
            Return esriGeometryType.esriGeometryEnvelope
        End Get
    End Property
    Public Overrides ReadOnly Property IsEmpty As Boolean
        Get
            Return Empty
        End Get
    End Property
    Public Overrides ReadOnly Property Envelope As IEnvelope
        Get
            Return CType(Clone(), IEnvelope)
        End Get
    End Property
    Friend Overrides Function AllPoints() As List(Of PointClass)
        If Empty Then Return New List(Of PointClass)
        Return New List(Of PointClass) From {LowerLeft, UpperLeft, UpperRight, LowerRight}
    End Function
    ''' <summary>The corners and side midpoints are projected and the envelope becomes their bounds.</summary>
    Friend Overrides Sub Transform(f As Func(Of Double(), Double()))
        If Empty Then Return
        Dim cx = (XMin + XMax) / 2, cy = (YMin + YMax) / 2
        Dim pts = New Double()() {New Double() {XMin, YMin}, New Double() {XMin, cy}, New Double() {XMin, YMax}, New Double() {cx, YMax}, New Double() {XMax, YMax}, New Double() {XMax, cy}, New Double() {XMax, YMin}, New Double() {cx, YMin}}.Select(f).ToList()
        PutCoords(pts.Min(Function(p) p(0)), pts.Min(Function(p) p(1)), pts.Max(Function(p) p(0)), pts.Max(Function(p) p(1)))
    End Sub
    Friend Overrides Function ToNts() As Nts.Geometry
        Return If(Empty, NtsOf.Factory.CreatePolygon(), NtsOf.Factory.ToGeometry(New Nts.Envelope(XMin, XMax, YMin, YMax)))
    End Function
    Friend Overrides Function Copy() As GeometryBase
        Dim result = CType(MemberwiseClone(), EnvelopeClass)
        result.Bounds = CType(Bounds.Clone(), Double())
        Return result
    End Function
End Class

''' <summary>Points kept as a list of parts, each a list of points; the point collection runs over every part.</summary>
Public MustInherit Class PointCollectionBase
    Inherits GeometryBase
    Implements IPointCollection
    Friend Parts As New List(Of List(Of PointClass))

    ''' <summary>A copy of the point goes at the end of the last part.</summary>
    Public Sub AddPoint(inPoint As IPoint) Implements IPointCollection.AddPoint
        If Parts.Count = 0 Then Parts.Add(New List(Of PointClass))
        Parts(Parts.Count - 1).Add(CType(CType(inPoint, PointClass).Copy(), PointClass))
    End Sub
    ''' <summary>A copy of the point, in this geometry's reference.</summary>
    Public ReadOnly Property Point(index As Integer) As IPoint Implements IPointCollection.Point
        Get
            Dim p = CType(AllPoints()(index).Copy(), PointClass)
            p.SpatialReference = SpatialReference
            Return p
        End Get
    End Property
    Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
        Get
            Return AllPoints().Count
        End Get
    End Property
    Friend Overrides Function AllPoints() As List(Of PointClass)
        Return Parts.SelectMany(Function(p) p).ToList()
    End Function
    Friend Overrides Function Copy() As GeometryBase
        Dim result = CType(MemberwiseClone(), PointCollectionBase)
        result.Parts = Parts.Select(Function(part) part.Select(Function(p) CType(p.Copy(), PointClass)).ToList()).ToList()
        Return result
    End Function
    ''' <summary>Takes the parts of this geometry's own dimension from an NTS result.</summary>
    Friend MustOverride Sub FromNts(g As Nts.Geometry)
End Class

Public Class MultipointClass
    Inherits PointCollectionBase
    Public Overrides ReadOnly Property GeometryType As esriGeometryType
        Get
            Return esriGeometryType.esriGeometryMultipoint
        End Get
    End Property
    Friend Overrides Function ToNts() As Nts.Geometry
        Return NtsOf.Factory.CreateMultiPointFromCoords(AllPoints().Select(Function(p) New Nts.Coordinate(p.X, p.Y)).ToArray())
    End Function
    Friend Overrides Sub FromNts(g As Nts.Geometry)
        Parts = New List(Of List(Of PointClass)) From {NtsOf.Parts(g, Nts.Dimension.Point).SelectMany(Function(p) NtsOf.Points(p.Coordinates)).ToList()}
    End Sub
End Class

Public Class Multipoint
    Inherits MultipointClass
End Class

''' <summary>One part of a polyline; a ring is one part of a polygon.</summary>
Public Class PathClass
    Inherits PointCollectionBase
    Public Overrides ReadOnly Property GeometryType As esriGeometryType
        Get
            Return esriGeometryType.esriGeometryPath
        End Get
    End Property
    Friend Overrides Function ToNts() As Nts.Geometry
        Return NtsOf.Factory.CreateLineString(NtsOf.Coords(AllPoints(), False))
    End Function
    Friend Overrides Sub FromNts(g As Nts.Geometry)
        Parts = New List(Of List(Of PointClass)) From {NtsOf.Points(g.Coordinates)}
    End Sub
End Class

Public Class RingClass
    Inherits PathClass
    Public Overrides ReadOnly Property GeometryType As esriGeometryType
        Get
            Return esriGeometryType.esriGeometryRing
        End Get
    End Property
    Friend Overrides Function ToNts() As Nts.Geometry
        Dim c = NtsOf.Coords(AllPoints(), True)
        Return If(c.Length < 4, NtsOf.Factory.CreatePolygon(), NtsOf.Factory.CreatePolygon(c))
    End Function
End Class

''' <summary>Polylines and polygons: a geometry collection of paths or rings.</summary>
Public MustInherit Class MultipartBase
    Inherits PointCollectionBase
    Implements IGeometryCollection
    Friend MustOverride Function NewPart() As PathClass

    ''' <summary>Copies of every part of the given path, ring, polyline or polygon are added.</summary>
    Public Sub AddGeometry(inGeometry As IGeometry) Implements IGeometryCollection.AddGeometry
        Parts.AddRange(CType(CType(inGeometry, PointCollectionBase).Copy(), PointCollectionBase).Parts)
    End Sub
    ''' <summary>The part itself: changes to it change this geometry.</summary>
    Public ReadOnly Property Geometry(index As Integer) As IGeometry Implements IGeometryCollection.Geometry
        Get
            Dim part = NewPart()
            part.Parts.Add(Parts(index))
            part.SpatialReference = SpatialReference
            Return part
        End Get
    End Property
    Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
        Get
            Return Parts.Count
        End Get
    End Property
End Class

Public Class PolylineClass
    Inherits MultipartBase
    Implements IPolyline
    Friend Overrides Function NewPart() As PathClass
        Return New PathClass()
    End Function
    Public Overrides ReadOnly Property GeometryType As esriGeometryType
        Get
            Return esriGeometryType.esriGeometryPolyline
        End Get
    End Property
    Friend Overrides Function ToNts() As Nts.Geometry
        Return NtsOf.Factory.BuildGeometry(Parts.Where(Function(p) p.Count > 1).Select(Function(p) NtsOf.Factory.CreateLineString(NtsOf.Coords(p, False))).ToArray())
    End Function
    Friend Overrides Sub FromNts(g As Nts.Geometry)
        Parts = NtsOf.Parts(g, Nts.Dimension.Curve).Select(Function(p) NtsOf.Points(p.Coordinates)).ToList()
    End Sub
    ''' <summary>Drops repeated vertices and parts left with fewer than two.</summary>
    Public Overrides Sub Simplify()
        ' Only repeated vertices and short parts are handled. ArcObjects' polyline Simplify also
        ' deals with overlapping segments, which this stub leaves in place.
        Parts = Parts.Select(Function(p) NtsOf.Points(Nts.CoordinateArrays.RemoveRepeatedPoints(NtsOf.Coords(p, False)))).Where(Function(p) p.Count > 1).ToList()
    End Sub
End Class

Public Class Polyline
    Inherits PolylineClass
End Class

''' <summary>Rings run clockwise round an outside and anticlockwise round a hole, as in ArcObjects.</summary>
Public Class PolygonClass
    Inherits MultipartBase
    Implements IPolygon4
    Friend Overrides Function NewPart() As PathClass
        Return New RingClass()
    End Function
    Public Overrides ReadOnly Property GeometryType As esriGeometryType
        Get
            Return esriGeometryType.esriGeometryPolygon
        End Get
    End Property

    ''' <summary>Each ring not yet closed gets its first point again at its end.</summary>
    Public Sub Close() Implements IPolygon.Close
        For Each ring In Parts.Where(Function(r) r.Count > 0)
            If ring(0).X <> ring(ring.Count - 1).X OrElse ring(0).Y <> ring(ring.Count - 1).Y Then ring.Add(CType(ring(0).Copy(), PointClass))
        Next
    End Sub

    ''' <summary>Closes the rings, drops repeated vertices and orients each ring; every ring keeps its start point.</summary>
    Public Sub SimplifyPreserveFromTo() Implements IPolygon.SimplifyPreserveFromTo
        Close()
        ' Rings are only closed, cleared of repeated vertices and oriented below.
        ' Self-intersecting or overlapping rings are not resolved here, as ArcObjects'
        ' SimplifyPreserveFromTo does while it keeps the start points.
        Parts = Parts.Select(Function(r) NtsOf.Points(Nts.CoordinateArrays.RemoveRepeatedPoints(NtsOf.Coords(r, True)))).Where(Function(r) r.Count > 3).ToList()
        Dim areas = Parts.Select(Function(r) NtsOf.Factory.CreatePolygon(NtsOf.Coords(r, True))).ToList()
        For i = 0 To Parts.Count - 1
            Dim hole = Enumerable.Range(0, Parts.Count).Any(Function(j) j <> i AndAlso areas(j).Contains(areas(i)))
            If NetTopologySuite.Algorithm.Orientation.IsCCW(NtsOf.Coords(Parts(i), True)) <> hole Then Parts(i).Reverse()
        Next
    End Sub

    ''' <summary>Rebuilt through NetTopologySuite's fixer: closed, oriented, without self-intersections.</summary>
    Public Overrides Sub Simplify()
        FromNts(NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(ToNts()))
    End Sub

    ''' <summary>A bag of copies of the outer (clockwise) rings.</summary>
    Public ReadOnly Property ExteriorRingBag As IGeometryBag Implements IPolygon4.ExteriorRingBag
        Get
            Dim bag As New GeometryBagClass With {.SpatialReference = SpatialReference}
            For Each ring In Parts.Where(Function(r) NtsOf.Coords(r, True).Length > 3 AndAlso Not NetTopologySuite.Algorithm.Orientation.IsCCW(NtsOf.Coords(r, True)))
                Dim part As New RingClass With {.SpatialReference = SpatialReference}
                part.Parts.Add(ring.Select(Function(p) CType(p.Copy(), PointClass)).ToList())
                bag.AddGeometry(part)
            Next
            Return bag
        End Get
    End Property

    ''' <summary>Clockwise rings are outsides; an anticlockwise ring is a hole of the outside holding it, else an outside too.</summary>
    Friend Overrides Function ToNts() As Nts.Geometry
        Dim shells As New List(Of Nts.LinearRing), holes As New List(Of Nts.LinearRing)
        For Each ring In Parts
            Dim c = NtsOf.Coords(ring, True)
            If c.Length < 4 Then Continue For
            If shells.Count > 0 AndAlso NetTopologySuite.Algorithm.Orientation.IsCCW(c) Then holes.Add(NtsOf.Factory.CreateLinearRing(c)) Else shells.Add(NtsOf.Factory.CreateLinearRing(c))
        Next
        Dim inner = shells.Select(Function(s) New List(Of Nts.LinearRing)).ToList()
        For Each h In holes
            Dim i = shells.FindIndex(Function(s) NtsOf.Factory.CreatePolygon(s).Covers(h))
            If i < 0 Then
                shells.Add(h) : inner.Add(New List(Of Nts.LinearRing))
            Else
                inner(i).Add(h)
            End If
        Next
        Dim polygons = shells.Select(Function(s, i) NtsOf.Factory.CreatePolygon(s, inner(i).ToArray())).ToArray()
        If polygons.Length = 1 Then Return polygons(0)
        Return NtsOf.Factory.CreateMultiPolygon(polygons)
    End Function

    Friend Overrides Sub FromNts(g As Nts.Geometry)
        Parts = New List(Of List(Of PointClass))
        For Each p As Nts.Polygon In NtsOf.Parts(g, Nts.Dimension.Surface).OfType(Of Nts.Polygon)()
            If p.IsEmpty Then Continue For
            Parts.Add(NtsOf.Points(NtsOf.Oriented(p.Shell.Coordinates, False)))
            For Each h In p.Holes
                Parts.Add(NtsOf.Points(NtsOf.Oriented(h.Coordinates, True)))
            Next
        Next
    End Sub
End Class

Public Class Polygon
    Inherits PolygonClass
End Class

''' <summary>A bag holds the geometries themselves, not copies, and enumerates them.</summary>
Public Class GeometryBagClass
    Inherits GeometryBase
    Implements IGeometryBag, IGeometryCollection, IEnumGeometry
    Private Items As New List(Of IGeometry)
    Private Cursor As Integer

    Public Sub AddGeometry(inGeometry As IGeometry) Implements IGeometryCollection.AddGeometry
        Items.Add(inGeometry)
    End Sub
    Public ReadOnly Property Geometry(index As Integer) As IGeometry Implements IGeometryCollection.Geometry
        Get
            Return Items(index)
        End Get
    End Property
    Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount, IEnumGeometry.Count
        Get
            Return Items.Count
        End Get
    End Property
    Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
        If Cursor >= Items.Count Then Return Nothing
        Cursor += 1
        Return Items(Cursor - 1)
    End Function
    Public Sub Reset() Implements IEnumGeometry.Reset
        Cursor = 0
    End Sub
    Public Overrides ReadOnly Property GeometryType As esriGeometryType
        Get
            Return esriGeometryType.esriGeometryBag
        End Get
    End Property
    Friend Overrides Function AllPoints() As List(Of PointClass)
        Return Items.SelectMany(Function(g) CType(g, GeometryBase).AllPoints()).ToList()
    End Function
    Friend Overrides Sub Transform(f As Func(Of Double(), Double()))
        For Each g In Items
            CType(g, GeometryBase).Transform(f)
        Next
    End Sub
    Friend Overrides Function ToNts() As Nts.Geometry
        Return NtsOf.Factory.CreateGeometryCollection(Items.Select(Function(g) CType(g, GeometryBase).ToNts()).ToArray())
    End Function
    Friend Overrides Function Copy() As GeometryBase
        Dim result As New GeometryBagClass()
        result.Items = Items.Select(Function(g) CType(CType(g, GeometryBase).Clone(), IGeometry)).ToList()
        Return result
    End Function
End Class

Public Class GeometryBag
    Inherits GeometryBagClass
End Class

''' <summary>Conversions between stand-in parts and NetTopologySuite.</summary>
Friend Module NtsOf
    Friend ReadOnly Factory As New Nts.GeometryFactory()

    Friend Function Coords(points As List(Of PointClass), close As Boolean) As Nts.Coordinate()
        Dim c = points.Where(Function(p) Not p.IsEmpty).Select(Function(p) New Nts.Coordinate(p.X, p.Y)).ToList()
        If close AndAlso c.Count > 0 AndAlso Not c(0).Equals2D(c(c.Count - 1)) Then c.Add(c(0).Copy())
        Return c.ToArray()
    End Function

    Friend Function Points(coordinates As Nts.Coordinate()) As List(Of PointClass)
        Return coordinates.Select(Function(c)
                                      Dim p As New PointClass()
                                      p.PutCoords(c.X, c.Y)
                                      Return p
                                  End Function).ToList()
    End Function

    Friend Function Oriented(coordinates As Nts.Coordinate(), anticlockwise As Boolean) As Nts.Coordinate()
        Dim c = CType(coordinates.Clone(), Nts.Coordinate())
        If NetTopologySuite.Algorithm.Orientation.IsCCW(c) <> anticlockwise Then Array.Reverse(c)
        Return c
    End Function

    ''' <summary>The simple parts of the given dimension.</summary>
    Friend Function Parts(g As Nts.Geometry, dimension As Nts.Dimension) As List(Of Nts.Geometry)
        Dim result As New List(Of Nts.Geometry)
        For i = 0 To g.NumGeometries - 1
            Dim part = g.GetGeometryN(i)
            If TypeOf part Is Nts.GeometryCollection Then
                result.AddRange(Parts(part, dimension))
            ElseIf part.Dimension = dimension AndAlso Not part.IsEmpty Then
                result.Add(part)
            End If
        Next
        Return result
    End Function
End Module

End Namespace
