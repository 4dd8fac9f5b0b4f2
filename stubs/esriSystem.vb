' Stand-in for ESRI.ArcGIS.esriSystem: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.esriSystem

Public Class AoInitializeClass
    Implements IAoInitialize
    Public Property Initialize As Object Implements IAoInitialize.Initialize
    Public Property IsProductCodeAvailable As Object Implements IAoInitialize.IsProductCodeAvailable
    Public Function Shutdown(ParamArray args() As Object) As Object Implements IAoInitialize.Shutdown
        Throw New NotImplementedException()
    End Function
End Class

Public Interface IAoInitialize
    Property Initialize As Object
    Property IsProductCodeAvailable As Object
    Function Shutdown(ParamArray args() As Object) As Object
End Interface

Public Interface IClone
    Property Clone As Object
End Interface

Public Interface IEnumName
End Interface

Public Interface IEnumNameEdit
    Function Add(ParamArray args() As Object) As Object
End Interface

Public Interface IName
    Function Open(ParamArray args() As Object) As Object
End Interface

Public Interface IPropertySet
    Property Count As Object
    Function GetAllProperties(ParamArray args() As Object) As Object
    Property GetProperty As Object
    Function SetProperty(ParamArray args() As Object) As Object
End Interface

Public Interface ISet
    Property Count As Object
    Property [Next] As Object
    Function Reset(ParamArray args() As Object) As Object
End Interface

Public Interface IUID
End Interface

Public Interface IUnitConverter
    Function ConvertUnits(value As Double, inUnits As esriUnits, outUnits As esriUnits) As Double
End Interface

Public Class NamesEnumerator
    Implements IEnumName
    Implements IEnumNameEdit
    Public Function Add(ParamArray args() As Object) As Object Implements IEnumNameEdit.Add
        Throw New NotImplementedException()
    End Function
End Class

Public Class PropertySet
    Inherits PropertySetClass
End Class

Public Class PropertySetClass
    Implements IPropertySet
    Public Property Count As Object Implements IPropertySet.Count
    Public Function GetAllProperties(ParamArray args() As Object) As Object Implements IPropertySet.GetAllProperties
        Throw New NotImplementedException()
    End Function
    Public Property GetProperty As Object Implements IPropertySet.GetProperty
    Public Function SetProperty(ParamArray args() As Object) As Object Implements IPropertySet.SetProperty
        Throw New NotImplementedException()
    End Function
End Class

' Converts lengths through metres per unit.
Public Class UnitConverter
    Implements IUnitConverter
    Private Shared ReadOnly Metres As New Dictionary(Of esriUnits, Double) From {
        {esriUnits.esriInches, 0.0254}, {esriUnits.esriPoints, 0.0254 / 72}, {esriUnits.esriFeet, 0.3048},
        {esriUnits.esriMillimeters, 0.001}, {esriUnits.esriCentimeters, 0.01}, {esriUnits.esriMeters, 1}, {esriUnits.esriKilometers, 1000}}
    Public Function ConvertUnits(value As Double, inUnits As esriUnits, outUnits As esriUnits) As Double Implements IUnitConverter.ConvertUnits
        Return value * Metres(inUnits) / Metres(outUnits)
    End Function
End Class

Public Enum esriLicenseProductCode
    esriLicenseProductCodeAdvanced = 0
    esriLicenseProductCodeArcServer = 1
    esriLicenseProductCodeBasic = 2
    esriLicenseProductCodeEngine = 3
    esriLicenseProductCodeEngineGeoDB = 4
    esriLicenseProductCodeStandard = 5
End Enum

Public Enum esriLicenseStatus
    esriLicenseAvailable = 0
    esriLicenseCheckedOut = 1
End Enum

Public Enum esriUnits
    esriUnknownUnits = 0
    esriInches = 1
    esriPoints = 2
    esriFeet = 3
    esriMillimeters = 7
    esriCentimeters = 8
    esriMeters = 9
    esriKilometers = 10
End Enum

Public Structure tagRECT
    Public left As Integer
    Public top As Integer
    Public right As Integer
    Public bottom As Integer
End Structure

End Namespace
