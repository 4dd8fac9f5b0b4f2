' Stand-in for ESRI.ArcGIS.esriSystem: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.esriSystem

Public Interface IClone
    Function Clone() As IClone
End Interface

Public Interface IName
    Function Open() As Object
End Interface

Public Interface IEnumName
    Function [Next]() As IName
    Sub Reset()
End Interface

Public Interface IEnumNameEdit
    Sub Add(name As IName)
End Interface

Public Interface IPropertySet
    ReadOnly Property Count As Integer
    Sub GetAllProperties(ByRef names As Object, ByRef values As Object)
    Function GetProperty(name As String) As Object
    Sub SetProperty(name As String, value As Object)
End Interface

Public Interface ISet
    Sub Add(unk As Object)
    ReadOnly Property Count As Integer
    Function [Next]() As Object
    Sub Reset()
End Interface

Public Interface IUID
    Property Value As Object
End Interface

Public Interface IUnitConverter
    Function ConvertUnits(dValue As Double, inUnits As esriUnits, outUnits As esriUnits) As Double
End Interface

Public Class NamesEnumerator
    Implements IEnumName, IEnumNameEdit
    Private ReadOnly Names As New List(Of IName)
    Private Cursor As Integer
    Public Sub Add(name As IName) Implements IEnumNameEdit.Add
        Names.Add(name)
    End Sub
    Public Function [Next]() As IName Implements IEnumName.Next
        If Cursor >= Names.Count Then Return Nothing
        Cursor += 1
        Return Names(Cursor - 1)
    End Function
    Public Sub Reset() Implements IEnumName.Reset
        Cursor = 0
    End Sub
End Class

''' <summary>Names are matched ignoring case and keep the order they were first set in; a missing name gives Nothing.</summary>
Public Class PropertySetClass
    Implements IPropertySet
    Private ReadOnly Names As New List(Of String), Values As New List(Of Object)
    Public ReadOnly Property Count As Integer Implements IPropertySet.Count
        Get
            Return Names.Count
        End Get
    End Property
    Public Sub GetAllProperties(ByRef names As Object, ByRef values As Object) Implements IPropertySet.GetAllProperties
        names = Me.Names.ToArray()
        values = Me.Values.ToArray()
    End Sub
    ''' <summary>
    ''' A missing name gives Nothing in this stub, unlike the ArcObjects property set, whose
    ''' GetProperty throws for a name that was never set.
    ''' </summary>
    Public Function GetProperty(name As String) As Object Implements IPropertySet.GetProperty
        Dim i = Names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        Return If(i < 0, Nothing, Values(i))
    End Function
    Public Sub SetProperty(name As String, value As Object) Implements IPropertySet.SetProperty
        Dim i = Names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
        If i < 0 Then
            Names.Add(name) : Values.Add(value)
        Else
            Values(i) = value
        End If
    End Sub
End Class

Public Class PropertySet
    Inherits PropertySetClass
End Class

Public Class SetClass
    Implements ISet
    Private ReadOnly Items As New List(Of Object)
    Private Cursor As Integer
    Public Sub Add(unk As Object) Implements ISet.Add
        Items.Add(unk)
    End Sub
    Public ReadOnly Property Count As Integer Implements ISet.Count
        Get
            Return Items.Count
        End Get
    End Property
    Public Function [Next]() As Object Implements ISet.Next
        If Cursor >= Items.Count Then Return Nothing
        Cursor += 1
        Return Items(Cursor - 1)
    End Function
    Public Sub Reset() Implements ISet.Reset
        Cursor = 0
    End Sub
End Class

Public Class UIDClass
    Implements IUID
    Public Property Value As Object Implements IUID.Value
End Class

Public Class UID
    Inherits UIDClass
End Class

''' <summary>Linear units through their length in metres.</summary>
Public Class UnitConverterClass
    Implements IUnitConverter
    Private Shared Function Metres(units As esriUnits) As Double
        Select Case units
            Case esriUnits.esriInches : Return 0.0254
            Case esriUnits.esriPoints : Return 0.0254 / 72
            Case esriUnits.esriFeet : Return 0.3048
            Case esriUnits.esriYards : Return 0.9144
            Case esriUnits.esriMiles : Return 1609.344
            Case esriUnits.esriNauticalMiles : Return 1852
            Case esriUnits.esriMillimeters : Return 0.001
            Case esriUnits.esriCentimeters : Return 0.01
            Case esriUnits.esriMeters : Return 1
            Case esriUnits.esriKilometers : Return 1000
            Case esriUnits.esriDecimeters : Return 0.1
        End Select
        Throw New ArgumentException("Not a linear unit: " & units.ToString())
    End Function
    Public Function ConvertUnits(dValue As Double, inUnits As esriUnits, outUnits As esriUnits) As Double Implements IUnitConverter.ConvertUnits
        Return dValue * Metres(inUnits) / Metres(outUnits)
    End Function
End Class

Public Class UnitConverter
    Inherits UnitConverterClass
End Class

Public Enum esriUnits
    esriUnknownUnits = 0
    esriInches = 1
    esriPoints = 2
    esriFeet = 3
    esriYards = 4
    esriMiles = 5
    esriNauticalMiles = 6
    esriMillimeters = 7
    esriCentimeters = 8
    esriMeters = 9
    esriKilometers = 10
    esriDecimalDegrees = 11
    esriDecimeters = 12
End Enum

Public Structure tagRECT
    Public left As Integer
    Public top As Integer
    Public right As Integer
    Public bottom As Integer
End Structure

End Namespace
