' Checks out an ArcObjects license once and releases it on request. LicenseApplication creates the
' private License object only when none is held. Its constructor binds the Engine runtime, picks
' the first available product code, initializes it and records success in Valid. ReleaseLicense
' shuts the license down and clears the shared field, so a later LicenseApplication initializes
' again.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS

Public Class LicenseSingleton

    Private Class License
        Private ValidValue As Boolean


        Public Sub New()
            Try

                ' The runtime is bound before AoInitializeClass is created; the returned flag is
                ' not read.
                Dim value As Boolean = RuntimeManager.Bind(ProductCode.Engine)
                Dim status As esriLicenseStatus
                AoInitializevalue = New AoInitializeClass()
                With AoInitializevalue

                    ' Codes are tried in a fixed order (Basic, Standard, Engine, Advanced,
                    ' EngineGeoDB, ArcServer), and the first one reported available wins.
                    If .IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeBasic) = esriLicenseStatus.esriLicenseAvailable Then
                        AOProductCodeValue = esriLicenseProductCode.esriLicenseProductCodeBasic
                    ElseIf .IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeStandard) = esriLicenseStatus.esriLicenseAvailable Then
                        AOProductCodeValue = esriLicenseProductCode.esriLicenseProductCodeStandard
                    ElseIf .IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeEngine) = esriLicenseStatus.esriLicenseAvailable Then
                        AOProductCodeValue = esriLicenseProductCode.esriLicenseProductCodeEngine
                    ElseIf .IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeAdvanced) = esriLicenseStatus.esriLicenseAvailable Then
                        AOProductCodeValue = esriLicenseProductCode.esriLicenseProductCodeAdvanced
                    ElseIf .IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeEngineGeoDB) = esriLicenseStatus.esriLicenseAvailable Then
                        AOProductCodeValue = esriLicenseProductCode.esriLicenseProductCodeEngineGeoDB
                    ElseIf .IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeArcServer) = esriLicenseStatus.esriLicenseAvailable Then
                        AOProductCodeValue = esriLicenseProductCode.esriLicenseProductCodeArcServer
                    Else
                        ' When no code reports available, Basic is still passed to Initialize, and
                        ' the returned status decides validity below.
                        AOProductCodeValue = esriLicenseProductCode.esriLicenseProductCodeBasic
                    End If


                    status = AoInitializevalue.Initialize(AOProductCodeValue)

                End With
                ' Any status other than esriLicenseCheckedOut marks the license invalid; an
                ' exception anywhere in the constructor also leaves ValidValue at its default
                ' False.
                If status <> esriLicenseStatus.esriLicenseCheckedOut Then
                    ValidValue = False
                    Exit Sub

                End If
                Me.ValidValue = True


            Catch ex As Exception

            End Try

        End Sub


        Public ReadOnly Property Valid() As Boolean
            Get
                Return Me.ValidValue
            End Get
        End Property

        Private AoInitializevalue As esriSystem.IAoInitialize


        Public Sub ReleaseLicense()

            Try
                ' If the constructor failed before AoInitializevalue was set, this call throws and
                ' the empty Catch absorbs it.
                AoInitializevalue.Shutdown()
            Catch ex As Exception

            End Try
        End Sub


        Private ProductCodeValue As ESRI.ArcGIS.ProductCode


        Private AOProductCodeValue As esriLicenseProductCode
    End Class

    ''' <summary>
    ''' Holds the single License instance shared by LicenseApplication and ReleaseLicense; it is
    ''' Nothing before the first call and after a release.
    ''' </summary>
    Private Shared AOLicense As License


    Public Shared Sub LicenseApplication()
        If (AOLicense Is Nothing) Then
            AOLicense = New License
        End If

    End Sub


    Public Shared Sub ReleaseLicense()

        If (AOLicense IsNot Nothing) Then
            AOLicense.ReleaseLicense()
            AOLicense = Nothing

        End If

    End Sub

    Public Sub New()

    End Sub

End Class
