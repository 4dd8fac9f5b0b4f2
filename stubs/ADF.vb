' Stand-in for ESRI.ArcGIS.ADF: the releaser of COM objects the library's Using blocks make, not the real library.
Imports System.Runtime.InteropServices

Namespace ESRI.ArcGIS.ADF

    ''' <summary>
    ''' Keeps the objects handed to ManageLifetime and releases the COM ones among them on Dispose.
    ''' </summary>
    Public Class ComReleaser
        Implements IDisposable

        Private ReadOnly managed As New List(Of Object)

        Public Sub ManageLifetime(ByVal o As Object)
            If o IsNot Nothing Then managed.Add(o)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each o As Object In managed
                If Marshal.IsComObject(o) Then Marshal.FinalReleaseComObject(o)
            Next
            managed.Clear()
        End Sub

    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.Connection.Local
End Namespace
