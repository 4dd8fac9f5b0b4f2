' Stand-in for ESRI.ArcGIS.Geometry (spatial references, the spatial reference environment, geographic
' transformations): not the real library. A reference keeps its WKT (read by ProjNET) and its factory code, the
' EPSG code of its authority or 0 when it has none. The environment knows a few EPSG codes (4326, 4269, 4277, 3857,
' 27700, 326xx/327xx UTM) and lists its own predefined geographic transformations (TOWGS84 parameters).
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace ESRI.ArcGIS.Geometry

Public Interface ISpatialReference
    ReadOnly Property FactoryCode As Integer
    ReadOnly Property Name As String
End Interface

Public Interface IGeographicCoordinateSystem
    Inherits ISpatialReference
End Interface

Public Interface IProjectedCoordinateSystem
    Inherits ISpatialReference
    ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem
End Interface

Public Interface IControlPrecision2
    Property IsHighPrecision As Boolean
    Property UsePrecision As Boolean
End Interface

Public Interface ISpatialReferenceResolution
    Sub ConstructFromHorizon()
    Property XYResolution(bStandardUnits As Boolean) As Double
End Interface

Public Interface ISpatialReferenceTolerance
    Sub SetDefaultXYTolerance()
    Property XYTolerance As Double
End Interface

Public Interface ISpatialReferenceFactory
    Sub CreateESRISpatialReference(spatialReferenceInfo As String, ByRef spatialReference As ISpatialReference, ByRef bytesRead As Integer)
    Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference
    Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem
    Function CreateProjectedCoordinateSystem(pcsType As Integer) As IProjectedCoordinateSystem
End Interface

Public Interface ISpatialReferenceFactory2
    Inherits ISpatialReferenceFactory
    Function CreatePredefinedGeographicTransformations() As ESRI.ArcGIS.esriSystem.ISet
End Interface

Public Interface ITransformation
End Interface

Public Interface IGeoTransformation
    Inherits ITransformation
    Sub GetSpatialReferences(ByRef fromSpatialReference As ISpatialReference, ByRef toSpatialReference As ISpatialReference)
    ReadOnly Property Name As String
End Interface

''' <summary>What geographic and projected references share: WKT, precision, resolution, tolerance, clone.</summary>
Public MustInherit Class SpatialReferenceBase
    Implements ISpatialReference, ESRI.ArcGIS.esriSystem.IClone, IControlPrecision2, ISpatialReferenceResolution, ISpatialReferenceTolerance
    Friend ReadOnly System As CoordinateSystem
    Private Resolution As Double

    Friend Sub New(system As CoordinateSystem)
        Me.System = system
        ConstructFromHorizon()
        SetDefaultXYTolerance()
    End Sub
    Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode
        Get
            Return If(String.Equals(System.Authority, "EPSG", StringComparison.OrdinalIgnoreCase) AndAlso System.AuthorityCode > 0, CInt(System.AuthorityCode), 0)
        End Get
    End Property
    Public ReadOnly Property Name As String Implements ISpatialReference.Name
        Get
            Return System.Name
        End Get
    End Property
    Public Property IsHighPrecision As Boolean Implements IControlPrecision2.IsHighPrecision
    Public Property UsePrecision As Boolean Implements IControlPrecision2.UsePrecision

    ''' <summary>The horizon (360 degrees, or the earth's circumference in metres) split into 2^53 steps at high
    ''' precision and 2^31 at low precision.</summary>
    Public Sub ConstructFromHorizon() Implements ISpatialReferenceResolution.ConstructFromHorizon
        Dim horizon = If(TypeOf Me Is IProjectedCoordinateSystem, 40075016.68557849, 360.0)
        Resolution = horizon / If(IsHighPrecision, 2.0 ^ 53, 2.0 ^ 31)
    End Sub
    Public Property XYResolution(bStandardUnits As Boolean) As Double Implements ISpatialReferenceResolution.XYResolution
        Get
            Return Resolution
        End Get
        Set(value As Double)
            Resolution = value
        End Set
    End Property
    ''' <summary>Ten times the resolution, ArcGIS's default.</summary>
    Public Sub SetDefaultXYTolerance() Implements ISpatialReferenceTolerance.SetDefaultXYTolerance
        XYTolerance = 10 * Resolution
    End Sub
    Public Property XYTolerance As Double Implements ISpatialReferenceTolerance.XYTolerance
    Public Function Clone() As ESRI.ArcGIS.esriSystem.IClone Implements ESRI.ArcGIS.esriSystem.IClone.Clone
        Return CType(MemberwiseClone(), SpatialReferenceBase)
    End Function
End Class

Public Class GeographicCoordinateSystemClass
    Inherits SpatialReferenceBase
    Implements IGeographicCoordinateSystem
    Friend Sub New(system As GeographicCoordinateSystem)
        MyBase.New(system)
    End Sub
End Class

Public Class ProjectedCoordinateSystemClass
    Inherits SpatialReferenceBase
    Implements IProjectedCoordinateSystem
    Friend Sub New(system As ProjectedCoordinateSystem)
        MyBase.New(system)
    End Sub
    Public ReadOnly Property GeographicCoordinateSystem As IGeographicCoordinateSystem Implements IProjectedCoordinateSystem.GeographicCoordinateSystem
        Get
            Return New GeographicCoordinateSystemClass(CType(System, ProjectedCoordinateSystem).GeographicCoordinateSystem)
        End Get
    End Property
End Class

''' <summary>A predefined datum shift from one named geographic system to another, as TOWGS84 parameters.</summary>
Friend Class GeoTransformationClass
    Implements IGeoTransformation
    Friend FromCode, ToCode As Integer
    Friend Shift As Double()
    Public ReadOnly Property Name As String Implements IGeoTransformation.Name
    Friend Sub New(name As String, fromCode As Integer, toCode As Integer, ParamArray shift As Double())
        Me.Name = name : Me.FromCode = fromCode : Me.ToCode = toCode : Me.Shift = shift
    End Sub
    Public Sub GetSpatialReferences(ByRef fromSpatialReference As ISpatialReference, ByRef toSpatialReference As ISpatialReference) Implements IGeoTransformation.GetSpatialReferences
        Dim factory As New SpatialReferenceEnvironmentClass()
        fromSpatialReference = factory.CreateGeographicCoordinateSystem(FromCode)
        toSpatialReference = factory.CreateGeographicCoordinateSystem(ToCode)
    End Sub
End Class

Public Class SpatialReferenceEnvironmentClass
    Implements ISpatialReferenceFactory2

    Private Const Degree As String = "PRIMEM[""Greenwich"",0,AUTHORITY[""EPSG"",""8901""]],UNIT[""degree"",0.0174532925199433,AUTHORITY[""EPSG"",""9122""]]"
    Private Shared ReadOnly Osgb As String = "GEOGCS[""OSGB 1936"",DATUM[""OSGB_1936"",SPHEROID[""Airy 1830"",6377563.396,299.3249646,AUTHORITY[""EPSG"",""7001""]],AUTHORITY[""EPSG"",""6277""]]," & Degree & ",AUTHORITY[""EPSG"",""4277""]]"
    Private Shared ReadOnly Known As New Dictionary(Of Integer, String) From {
        {4326, GeographicCoordinateSystem.WGS84.WKT},
        {4269, "GEOGCS[""NAD83"",DATUM[""North_American_Datum_1983"",SPHEROID[""GRS 1980"",6378137,298.257222101,AUTHORITY[""EPSG"",""7019""]],AUTHORITY[""EPSG"",""6269""]]," & Degree & ",AUTHORITY[""EPSG"",""4269""]]"},
        {4277, Osgb},
        {3857, ProjectedCoordinateSystem.WebMercator.WKT},
        {27700, "PROJCS[""OSGB 1936 / British National Grid""," & Osgb & ",PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",49],PARAMETER[""central_meridian"",-2],PARAMETER[""scale_factor"",0.9996012717],PARAMETER[""false_easting"",400000],PARAMETER[""false_northing"",-100000],UNIT[""metre"",1,AUTHORITY[""EPSG"",""9001""]],AUTHORITY[""EPSG"",""27700""]]"}}

    ''' <summary>The environment's own predefined transformations, in this order.</summary>
    Private Shared ReadOnly Predefined As GeoTransformationClass() = {
        New GeoTransformationClass("OSGB_1936_To_WGS_1984_Petroleum", 4277, 4326, 446.448, -125.157, 542.06, 0.15, 0.247, 0.842, -20.489),
        New GeoTransformationClass("OSGB_1936_To_WGS_1984_1", 4277, 4326, 375, -111, 431, 0, 0, 0, 0),
        New GeoTransformationClass("NAD_1983_To_WGS_1984_1", 4269, 4326, 0, 0, 0, 0, 0, 0, 0)}

    Friend Shared Function Read(wkt As String) As ISpatialReference
        Dim system = New CoordinateSystemFactory().CreateFromWkt(wkt)
        If TypeOf system Is ProjectedCoordinateSystem Then Return New ProjectedCoordinateSystemClass(CType(system, ProjectedCoordinateSystem))
        If TypeOf system Is GeographicCoordinateSystem Then Return New GeographicCoordinateSystemClass(CType(system, GeographicCoordinateSystem))
        Throw New ArgumentException("Not a geographic or projected coordinate system.")
    End Function

    ''' <summary>
    ''' Only the EPSG codes in Known and the WGS 84 UTM zones 32601 to 32660 and 32701 to 32760
    ''' resolve here, and any other code throws ArgumentException. ArcObjects builds references for
    ''' a far larger catalogue of factory codes.
    ''' </summary>
    Private Shared Function Create(code As Integer) As ISpatialReference
        Dim wkt As String = Nothing
        If Known.TryGetValue(code, wkt) Then Return Read(wkt)
        If (code > 32600 AndAlso code <= 32660) OrElse (code > 32700 AndAlso code <= 32760) Then
            Dim zone As Integer = code Mod 100
            Return Read(String.Format(Globalization.CultureInfo.InvariantCulture, "PROJCS[""WGS 84 / UTM zone {0}{1}"",{2},PROJECTION[""Transverse_Mercator""],PARAMETER[""latitude_of_origin"",0],PARAMETER[""central_meridian"",{3}],PARAMETER[""scale_factor"",0.9996],PARAMETER[""false_easting"",500000],PARAMETER[""false_northing"",{4}],UNIT[""metre"",1],AUTHORITY[""EPSG"",""{5}""]]",
                zone, If(code < 32700, "N", "S"), GeographicCoordinateSystem.WGS84.WKT, zone * 6 - 183, If(code < 32700, 0, 10000000), code))
        End If
        Throw New ArgumentException("Unknown factory code " & code & ".")
    End Function

    Public Function CreateGeographicCoordinateSystem(gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
        Return CType(Create(gcsType), IGeographicCoordinateSystem)
    End Function
    Public Function CreateProjectedCoordinateSystem(pcsType As Integer) As IProjectedCoordinateSystem Implements ISpatialReferenceFactory.CreateProjectedCoordinateSystem
        Return CType(Create(pcsType), IProjectedCoordinateSystem)
    End Function
    Public Sub CreateESRISpatialReference(spatialReferenceInfo As String, ByRef spatialReference As ISpatialReference, ByRef bytesRead As Integer) Implements ISpatialReferenceFactory.CreateESRISpatialReference
        spatialReference = Read(spatialReferenceInfo)
        bytesRead = spatialReferenceInfo.Length
    End Sub
    Public Function CreateESRISpatialReferenceFromPRJFile(prjFile As String) As ISpatialReference Implements ISpatialReferenceFactory.CreateESRISpatialReferenceFromPRJFile
        Return Read(File.ReadAllText(prjFile).Trim())
    End Function
    ''' <summary>
    ''' Gives only the three transformations in Predefined, while ArcObjects lists its whole
    ''' catalogue of predefined geographic transformations.
    ''' </summary>
    Public Function CreatePredefinedGeographicTransformations() As ESRI.ArcGIS.esriSystem.ISet Implements ISpatialReferenceFactory2.CreatePredefinedGeographicTransformations
        Dim result As New ESRI.ArcGIS.esriSystem.SetClass()
        For Each t In Predefined
            result.Add(t)
        Next
        Return result
    End Function
End Class

Public Class SpatialReferenceEnvironment
    Inherits SpatialReferenceEnvironmentClass
End Class

''' <summary>Projection between two references through their geographic systems with ProjNET. Between different
''' geographic systems the datum shift is the given transformation's; with none, latitude and longitude are kept,
''' as ArcObjects does.</summary>
Friend Module Projection
    Private ReadOnly Factory As New CoordinateTransformationFactory()

    Friend Function Transformer(source As ISpatialReference, target As ISpatialReference, shift As IGeoTransformation) As Func(Of Double(), Double())
        Dim s = CType(source, SpatialReferenceBase).System, t = CType(target, SpatialReferenceBase).System
        Dim steps As New List(Of MathTransform)
        If s.EqualParams(t) Then Return Function(p) p
        Dim sg = Geographic(s), tg = Geographic(t)
        If TypeOf s Is ProjectedCoordinateSystem Then steps.Add(Factory.CreateFromCoordinateSystems(s, sg).MathTransform)
        Dim datum = TryCast(shift, GeoTransformationClass)
        If datum IsNot Nothing Then
            sg = WithShift(sg, datum) : tg = WithShift(tg, datum)
            steps.Add(Factory.CreateFromCoordinateSystems(sg, tg).MathTransform)
        End If
        ' From the target's own geographic system, as a shifted copy would undo the shift.
        If TypeOf t Is ProjectedCoordinateSystem Then steps.Add(Factory.CreateFromCoordinateSystems(Geographic(t), t).MathTransform)
        Return Function(p) steps.Aggregate(p, Function(q, m) m.Transform(q))
    End Function

    Private Function Geographic(system As CoordinateSystem) As GeographicCoordinateSystem
        If TypeOf system Is ProjectedCoordinateSystem Then Return CType(system, ProjectedCoordinateSystem).GeographicCoordinateSystem
        Return CType(system, GeographicCoordinateSystem)
    End Function

    ''' <summary>A fresh copy of the system whose datum carries the shift to WGS 84 when it is the transformation's source.</summary>
    Private Function WithShift(system As GeographicCoordinateSystem, datum As GeoTransformationClass) As GeographicCoordinateSystem
        Dim copy = CType(New CoordinateSystemFactory().CreateFromWkt(system.WKT), GeographicCoordinateSystem)
        Dim p = If(system.AuthorityCode = datum.FromCode, datum.Shift, New Double(6) {})
        copy.HorizontalDatum.Wgs84Parameters = New Wgs84ConversionInfo(p(0), p(1), p(2), p(3), p(4), p(5), p(6))
        Return copy
    End Function
End Module

End Namespace
