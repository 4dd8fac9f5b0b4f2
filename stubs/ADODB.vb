' Stand-in for ADODB: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ADODB

Public Class Connection
    Public Function Close(ParamArray args() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Public Property Execute As Object
    Public Function Open(ParamArray args() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Public Property State As Object
End Class

Public Enum ObjectStateEnum
    adStateClosed = 0
    adStateOpen = 1
End Enum

Public Class Recordset
    Public Property EOF As Object
    Public Property Fields As Object
    Public Function MoveFirst(ParamArray args() As Object) As Object
        Throw New NotImplementedException()
    End Function
    Public Function MoveNext(ParamArray args() As Object) As Object
        Throw New NotImplementedException()
    End Function
End Class

End Namespace
