' Looks up localized strings by numeric ID from this assembly's MultiLang resources, in the UI
' culture of the calling thread.
Imports System.Threading
Imports System.Globalization
Imports System.Resources
Imports System.Reflection

Friend Module MLString

    ' Configurable portion
    Private RootNamespace As String = "Galrono.Compass.Map.Arccommon"
    Public ResMgr As New ResourceManager(RootNamespace & ".MultiLang", _
                Assembly.GetExecutingAssembly())
    ' Change as required.
    Public SupportedCultures() As String = {"en", "de", "fr", "es", "zh-CHS", "en-AU", "de-DE"}

    ' Non-configurable portion
    Public Sub ml_UseCulture(ByVal ci As CultureInfo)
        ' Affects only lookups made later on the current thread.
        Thread.CurrentThread.CurrentUICulture = ci
    End Sub

    Public Function ml_string(ByVal StringID As Integer, _
                     Optional ByVal Text As String = "") As String
        ' The key is "_" plus the ID, so 42 reads entry "_42"; a missing entry yields Nothing.
        Return ResMgr.GetString("_" & StringID.ToString)
    End Function
    Public Function ml_resource(ByVal StringID As Integer) As String
        Return ResMgr.GetString("_" & StringID.ToString)
    End Function

End Module
