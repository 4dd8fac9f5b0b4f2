' Stand-in for ESRI.ArcGIS.DataSourcesOleDB: makes the ADO connection of a workspace (see stubs/ADODB.vb: it never opens here). Not the real library.
Imports ESRI.ArcGIS.Geodatabase
Namespace ESRI.ArcGIS.DataSourcesOleDB

Public Interface IFDOToADOConnection
    Function CreateADOConnection(Workspace As IWorkspace) As ADODB.Connection
End Interface

Public Class FdoAdoConnection
    Implements IFDOToADOConnection
    ' A closed connection naming the workspace's server and database.
    Public Function CreateADOConnection(Workspace As IWorkspace) As ADODB.Connection Implements IFDOToADOConnection.CreateADOConnection
        Dim p As ESRI.ArcGIS.esriSystem.IPropertySet = Workspace.ConnectionProperties
        Return New ADODB.Connection With {.ConnectionString = "Provider=ESRI.GeoDB.OLEDB.1;Data Source=" & CStr(p.GetProperty("SERVER")) & ";Location=" & CStr(p.GetProperty("DATABASE"))}
    End Function
End Class

End Namespace
