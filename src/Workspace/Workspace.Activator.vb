Namespace Workspace
''' <summary>
''' A generic activator class to overcome strongly typed Com programs in ArcGIS
''' </summary>
''' <remarks></remarks>
Public Class Activator
    Shared Sub New()
    End Sub

    ''' <summary>
    ''' Creates a COM object from a ProgID and casts it to T. Any failure, such as an unknown ProgID
    ''' or an object not castable to T, returns the default of T.
    ''' </summary>
    Public Shared Function CreateInstance(Of T)(ByVal prog_id As String) As T

        Dim result As T
        Dim obj As Object
        Try

            obj = CreateObject(prog_id)
            If Not obj Is Nothing Then
                result = CType(obj, T)
            End If
        Catch ex As Exception
            result = Nothing
        End Try

        Return result
    End Function
End Class
End Namespace
