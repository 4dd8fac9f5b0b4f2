' Stand-in for the ArcObjects licence manager (ESRI.ArcGIS.esriSystem AoInitialize): no product is available here and no
' licence is ever checked out; it keeps only whether it was shut down. Not the real library.
Namespace ESRI.ArcGIS.esriSystem

Public Interface IAoInitialize
    Function Initialize(ProductCode As esriLicenseProductCode) As esriLicenseStatus
    Function IsProductCodeAvailable(ProductCode As esriLicenseProductCode) As esriLicenseStatus
    Sub Shutdown()
End Interface

Public Class AoInitializeClass
    Implements IAoInitialize
    Private IsShutDown As Boolean
    ' Nothing can be checked out: not licensed, or not initialized once shut down.
    Public Function Initialize(ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.Initialize
        Return If(IsShutDown, esriLicenseStatus.esriLicenseNotInitialized, esriLicenseStatus.esriLicenseNotLicensed)
    End Function
    Public Function IsProductCodeAvailable(ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.IsProductCodeAvailable
        Return esriLicenseStatus.esriLicenseUnavailable
    End Function
    Public Sub Shutdown() Implements IAoInitialize.Shutdown
        IsShutDown = True
    End Sub
End Class

Public Enum esriLicenseProductCode
    esriLicenseProductCodeEngine = 10
    esriLicenseProductCodeEngineGeoDB = 20
    esriLicenseProductCodeArcServer = 30
    esriLicenseProductCodeBasic = 40
    esriLicenseProductCodeStandard = 50
    esriLicenseProductCodeAdvanced = 60
End Enum

Public Enum esriLicenseStatus
    esriLicenseAvailable = 10
    esriLicenseNotLicensed = 20
    esriLicenseUnavailable = 30
    esriLicenseFailure = 40
    esriLicenseAlreadyInitialized = 50
    esriLicenseNotInitialized = 60
    esriLicenseCheckedOut = 70
    esriLicenseCheckedIn = 80
End Enum

End Namespace
