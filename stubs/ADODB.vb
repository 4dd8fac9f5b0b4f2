' Stand-in for ADODB (ActiveX Data Objects): no database can be reached here, so a connection never opens: Open fails
' as a refused connection (COMException) and the connection stays closed. Not the real library.
Imports System.Runtime.InteropServices
Namespace ADODB

Public Class Connection
    Public Property ConnectionString As String = ""
    Public ReadOnly Property State As ObjectStateEnum = ObjectStateEnum.adStateClosed
    Public Sub Open(Optional ConnectionString As String = "", Optional UserID As String = "", Optional Password As String = "", Optional Options As Integer = -1)
        If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
        Throw New COMException("[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied.", &H80004005)
    End Sub
    Public Function Execute(CommandText As String) As Recordset
        Throw New COMException("Operation is not allowed when the object is closed.", &H800A0E78)
    End Function
    Public Sub Close()
        If State <> ObjectStateEnum.adStateOpen Then Throw New COMException("Operation is not allowed when the object is closed.", &H800A0E78)
    End Sub
End Class

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

' Rows of a query result; only a Connection.Execute makes one, and no connection opens here.
Public Class Recordset
    Private ReadOnly Rows As New List(Of Dictionary(Of String, Object))
    Private Pos As Integer
    Public ReadOnly Property EOF As Boolean
        Get
            Return Pos >= Rows.Count
        End Get
    End Property
    Public ReadOnly Property Fields(Index As Object) As Field
        Get
            Dim row = Rows(Pos)
            Return New Field With {.Value = If(TypeOf Index Is String, row(CStr(Index)), row.Values(CInt(Index)))}
        End Get
    End Property
    Public Sub MoveFirst()
        Pos = 0
    End Sub
    Public Sub MoveNext()
        Pos += 1
    End Sub
End Class

Public Class Field
    Public Property Value As Object
End Class

End Namespace
