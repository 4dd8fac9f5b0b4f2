' Stand-in for ESRI.ArcGIS.DataSourcesGDB: workspace factories of file and personal geodatabases (in memory, one store per
' full path, see stubs/Geodatabase/Engine.vb) and of ArcSDE (the in-process server stand-in SdeServer below), not the real library.
'
' Rules of the stand-in:
'   File geodatabase: a folder whose name ends in ".gdb". Create makes the folder (".gdb" added to a name without it).
'   Personal geodatabase: a file whose name ends in ".mdb". Create makes an empty file (".mdb" added likewise).
'   Opening one that exists on disk but not in this process gives an empty geodatabase kept from then on.
'   ArcSDE: only SdeServer.Register makes a geodatabase (server, instance, database) known; Open succeeds only for a
'   property set naming a registered, running geodatabase with a valid account (AUTHENTICATION_MODE=OSA where OSA is
'   allowed, else USER and PASSWORD of an account) and an existing VERSION (none given: SDE.DEFAULT); any other
'   property set fails as a refused connection: a COMException.
'   .sde connection files (written by the SDE factory's Create, read by ReadConnectionPropertiesFromFile and OpenFromFile):
'   plain text, one property a line as NAME=value (e.g. SERVER=gis1), blank lines and lines starting with # ignored.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Namespace ESRI.ArcGIS.DataSourcesGDB

' Shared by the file and personal geodatabase factories.
Public MustInherit Class LocalGdbWorkspaceFactory
    Implements IWorkspaceFactory, IWorkspaceFactory2
    Private ReadOnly Extension As String, Description As String
    Friend Sub New(extension As String, description As String)
        Me.Extension = extension : Me.Description = description
    End Sub
    Public ReadOnly Property WorkspaceDescription(plural As Boolean) As String Implements IWorkspaceFactory.WorkspaceDescription
        Get
            Return Description & If(plural, "s", "")
        End Get
    End Property
    Public ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
        Get
            Return esriWorkspaceType.esriLocalDatabaseWorkspace
        End Get
    End Property
    ' A file geodatabase is a folder, a personal one a file.
    Private Function OnDisk(path As String) As Boolean
        Return If(Extension = ".gdb", Directory.Exists(path), File.Exists(path))
    End Function

    Private Function Full(path As String) As String
        Return GdbWorkspace.Normal(path)
    End Function

    Public Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
        If Not Name.EndsWith(Extension, StringComparison.OrdinalIgnoreCase) Then Name &= Extension
        Dim p As String = Full(Path.Combine(WorkspaceDirectory, Name))
        If Not Directory.Exists(Full(WorkspaceDirectory)) Then Throw GdbWorkspace.Fail("The folder " & WorkspaceDirectory & " does not exist.")
        If OnDisk(p) Then Throw GdbWorkspace.Fail("The workspace " & p & " already exists.")
        If Extension = ".gdb" Then Directory.CreateDirectory(p) Else File.WriteAllBytes(p, New Byte() {})
        Return GdbName.OfWorkspace(GdbWorkspace.ForPath(p, esriWorkspaceType.esriLocalDatabaseWorkspace, Me))
    End Function
    Public Function IsWorkspace(FileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
        Return Not String.IsNullOrEmpty(FileName) AndAlso FileName.EndsWith(Extension, StringComparison.OrdinalIgnoreCase) AndAlso OnDisk(Full(FileName))
    End Function
    Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
        Dim db As Object = If(ConnectionProperties Is Nothing, Nothing, ConnectionProperties.GetProperty("DATABASE"))
        If db Is Nothing Then Throw GdbWorkspace.Fail("The connection properties name no DATABASE.")
        Return OpenFromFile(CStr(db), hWnd)
    End Function
    Public Function OpenFromFile(FileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
        If String.IsNullOrEmpty(FileName) OrElse Not IsWorkspace(FileName) Then Throw GdbWorkspace.Fail("The workspace " & FileName & " was not found.")
        Return GdbWorkspace.ForPath(Full(FileName), esriWorkspaceType.esriLocalDatabaseWorkspace, Me)
    End Function
    Public Function ReadConnectionPropertiesFromFile(FileName As String) As IPropertySet Implements IWorkspaceFactory.ReadConnectionPropertiesFromFile
        Return OpenFromFile(FileName, 0).ConnectionProperties
    End Function
End Class

<ProgId("esriDataSourcesGDB.FileGDBWorkspaceFactory")>
Public Class FileGDBWorkspaceFactoryClass
    Inherits LocalGdbWorkspaceFactory
    Public Sub New()
        MyBase.New(".gdb", "File Geodatabase")
    End Sub
End Class

<ProgId("esriDataSourcesGDB.AccessWorkspaceFactory")>
Public Class AccessWorkspaceFactoryClass
    Inherits LocalGdbWorkspaceFactory
    Public Sub New()
        MyBase.New(".mdb", "Personal Geodatabase")
    End Sub
End Class

' A connection to an ArcSDE geodatabase: its own connection properties, the geodatabase's datasets and domains.
Public Class Sde3Workspace
    Inherits GdbWorkspace
    Friend Geodatabase As SdeGeodatabase
    Friend Lost As Boolean
End Class

Friend Class SdeWorkspaceStatus
    Implements IWorkspaceStatus
    Friend Status As esriWorkspaceConnectionStatus
    Friend Ws As Sde3Workspace
    Public ReadOnly Property ConnectionStatus As esriWorkspaceConnectionStatus Implements IWorkspaceStatus.ConnectionStatus
        Get
            Return Status
        End Get
    End Property
    Public ReadOnly Property Workspace As IWorkspace Implements IWorkspaceStatus.Workspace
        Get
            Return Ws
        End Get
    End Property
End Class

<ProgId("esriDataSourcesGDB.SdeWorkspaceFactory")>
Public Class SdeWorkspaceFactoryClass
    Implements IWorkspaceFactory, IWorkspaceFactory2, IWorkspaceFactoryStatus, ISetDefaultConnectionInfo
    ' The default connection parameters a login dialog offers next time (kept for the process, as the one real factory does).
    Friend Shared DefaultParameters As String()
    Public Sub SetParameters(Server As String, Instance As String, User As String, Password As String, Version As String) Implements ISetDefaultConnectionInfo.SetParameters
        DefaultParameters = {Server, Instance, User, Password, Version}
    End Sub
    Public ReadOnly Property WorkspaceDescription(plural As Boolean) As String Implements IWorkspaceFactory.WorkspaceDescription
        Get
            Return "Spatial Database Connection" & If(plural, "s", "")
        End Get
    End Property
    Public ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
        Get
            Return esriWorkspaceType.esriRemoteDatabaseWorkspace
        End Get
    End Property

    ' Writes the connection file Name (".sde" added) in WorkspaceDirectory; the properties are not checked.
    Public Function Create(WorkspaceDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
        If Not Name.EndsWith(".sde", StringComparison.OrdinalIgnoreCase) Then Name &= ".sde"
        Dim names As Object = Nothing, values As Object = Nothing
        ConnectionProperties.GetAllProperties(names, values)
        Dim lines As New List(Of String)
        For i As Integer = 0 To CType(names, Object()).Length - 1
            lines.Add(CStr(names(i)) & "=" & CStr(values(i)))
        Next
        Dim p As String = GdbWorkspace.Normal(Path.Combine(WorkspaceDirectory, Name))
        File.WriteAllLines(p, lines)
        Return New WorkspaceNameClass With {.PathName = p, .BrowseName = Path.GetFileNameWithoutExtension(Name), .ConnectionProperties = ConnectionProperties, .WorkspaceFactoryProgID = "esriDataSourcesGDB.SdeWorkspaceFactory"}
    End Function
    Public Function IsWorkspace(FileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
        If String.IsNullOrEmpty(FileName) OrElse Not FileName.EndsWith(".sde", StringComparison.OrdinalIgnoreCase) OrElse Not File.Exists(FileName) Then Return False
        Dim ps As IPropertySet = ReadConnectionPropertiesFromFile(FileName)
        Return ps.GetProperty("SERVER") IsNot Nothing OrElse ps.GetProperty("INSTANCE") IsNot Nothing
    End Function
    Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
        Dim g As SdeGeodatabase = SdeServer.Connect(ConnectionProperties)
        Dim ws As New Sde3Workspace With {.Path = "", .Kind = esriWorkspaceType.esriRemoteDatabaseWorkspace, .Factory = Me, .Geodatabase = g}
        ws.All = g.Store.All : ws.DomainList = g.Store.DomainList
        ' The connection keeps its own copy of the properties it was opened with.
        Dim names As Object = Nothing, values As Object = Nothing
        ConnectionProperties.GetAllProperties(names, values)
        ws.Props = New PropertySetClass
        For i As Integer = 0 To CType(names, Object()).Length - 1
            ws.Props.SetProperty(CStr(names(i)), values(i))
        Next
        g.Connections.Add(ws)
        Return ws
    End Function
    Public Function OpenFromFile(FileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
        Return Open(ReadConnectionPropertiesFromFile(FileName), hWnd)
    End Function
    Public Function ReadConnectionPropertiesFromFile(FileName As String) As IPropertySet Implements IWorkspaceFactory.ReadConnectionPropertiesFromFile
        If Not File.Exists(FileName) Then Throw GdbWorkspace.Fail("The connection file " & FileName & " was not found.")
        Dim ps As IPropertySet = New PropertySetClass
        For Each line As String In File.ReadAllLines(FileName)
            Dim t As String = line.Trim()
            If t = "" OrElse t.StartsWith("#") Then Continue For
            Dim k As Integer = t.IndexOf("="c)
            If k <= 0 Then Throw GdbWorkspace.Fail("The connection file " & FileName & " is not valid.")
            ps.SetProperty(t.Substring(0, k).Trim(), t.Substring(k + 1).Trim())
        Next
        Return ps
    End Function

    ' Up while the geodatabase runs and the connection holds; Lost when the connection was dropped; Down when it stopped.
    Public Function PingWorkspaceStatus(Workspace As IWorkspace) As IWorkspaceStatus Implements IWorkspaceFactoryStatus.PingWorkspaceStatus
        Dim ws As Sde3Workspace = CType(Workspace, Sde3Workspace)
        Dim s As esriWorkspaceConnectionStatus = If(Not ws.Geodatabase.Running, esriWorkspaceConnectionStatus.esriWCSDown, If(ws.Lost, esriWorkspaceConnectionStatus.esriWCSLost, esriWorkspaceConnectionStatus.esriWCSUp))
        Return New SdeWorkspaceStatus With {.Ws = ws, .Status = s}
    End Function
    ' Reconnects a lost connection when the geodatabase runs; the status then reads Up.
    Public Function OpenAvailableWorkspace(WorkspaceStatus As IWorkspaceStatus) As IWorkspace Implements IWorkspaceFactoryStatus.OpenAvailableWorkspace
        Dim st As SdeWorkspaceStatus = CType(WorkspaceStatus, SdeWorkspaceStatus)
        If Not st.Ws.Geodatabase.Running Then Throw SdeServer.Refused("The ArcSDE server is not running.")
        st.Ws.Lost = False
        st.Status = esriWorkspaceConnectionStatus.esriWCSUp
        Return st.Ws
    End Function
End Class

' The in-process ArcSDE server stand-in: a test registers each geodatabase it wants to open.
Public NotInheritable Class SdeServer
    Private Shared ReadOnly Known As New Dictionary(Of String, SdeGeodatabase)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function Register(server As String, instance As String, database As String) As SdeGeodatabase
        Dim g As New SdeGeodatabase With {.Key = server & "|" & instance & "|" & database}
        SyncLock Known
            Known(g.Key) = g
        End SyncLock
        Return g
    End Function

    Friend Shared Function Refused(message As String) As COMException
        Return New COMException(message, &H80041068)
    End Function

    Friend Shared Function Connect(ps As IPropertySet) As SdeGeodatabase
        If ps Is Nothing Then Throw Refused("Failed to connect to the specified server. No connection properties.")
        Dim p As Func(Of String, String) = Function(n) If(ps.GetProperty(n) Is Nothing, Nothing, CStr(ps.GetProperty(n)))
        Dim g As SdeGeodatabase = Nothing
        SyncLock Known
            Known.TryGetValue(p("SERVER") & "|" & p("INSTANCE") & "|" & p("DATABASE"), g)
        End SyncLock
        If g Is Nothing OrElse Not g.Running Then Throw Refused("Failed to connect to the specified server. Server: " & p("SERVER") & ", instance: " & p("INSTANCE") & ".")
        If String.Equals(p("AUTHENTICATION_MODE"), "OSA", StringComparison.OrdinalIgnoreCase) Then
            If Not g.AllowsOSA Then Throw Refused("Failed to connect to the database. Operating system authentication is not allowed.")
        ElseIf p("USER") Is Nothing OrElse Not g.Accounts.ContainsKey(p("USER")) OrElse g.Accounts(p("USER")) <> p("PASSWORD") Then
            Throw Refused("Failed to connect to the database. Bad login user.")
        End If
        Dim v As String = If(p("VERSION"), "SDE.DEFAULT")
        If Not g.Versions.Contains(v, StringComparer.OrdinalIgnoreCase) Then Throw Refused("Version not found [" & v & "].")
        Return g
    End Function
End Class

' One registered ArcSDE geodatabase: accounts, versions, whether it runs, its datasets (Store) and open connections.
Public Class SdeGeodatabase
    Friend Key As String
    Friend ReadOnly Store As New GdbWorkspace
    Friend ReadOnly Connections As New List(Of Sde3Workspace)
    Friend ReadOnly Accounts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Public Property Running As Boolean = True
    Public Property AllowsOSA As Boolean
    Public ReadOnly Property Versions As New List(Of String) From {"SDE.DEFAULT"}
    Public Sub AddAccount(user As String, password As String)
        Accounts(user) = password
    End Sub
    ' Every open connection is lost (as after a network break); the geodatabase itself keeps running.
    Public Sub DropConnections()
        For Each c As Sde3Workspace In Connections
            c.Lost = True
        Next
    End Sub
End Class

End Namespace
