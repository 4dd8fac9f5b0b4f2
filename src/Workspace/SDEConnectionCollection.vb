Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports Galrono.Compass.BusinessLayer.Common

Namespace Workspace

    ''' <summary>
    ''' Shared cache of open geodatabase workspaces, keyed by connection details. The lookup and add
    ''' paths in this class all go through the shared Connections instance, so every caller sees one
    ''' list of live connections.
    ''' </summary>
    Public Class SDEConnectionCollection
        Inherits Dictionary(Of Connection.EsriGeodatabaseConnection, ESRI.ArcGIS.Geodatabase.IWorkspace)
        Private Shared m_SDECollectionItems As SDEConnectionCollection
        Private m_ArcFactory As IArcObjectsFactory

        Public Sub New(ByVal arcFactory As IArcObjectsFactory)
            m_ArcFactory = arcFactory
        End Sub

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Falls back to a default ArcObjectsFactory when none was injected, so objects built with
        ''' the parameterless constructor, including the shared one, still have a factory.
        ''' </summary>
        Public Property ArcFactory() As IArcObjectsFactory
            Get
                If m_ArcFactory Is Nothing Then
                    m_ArcFactory = New ArcObjectsFactory()
                End If
                Return m_ArcFactory
            End Get
            Set(ByVal value As IArcObjectsFactory)
                m_ArcFactory = value
            End Set
        End Property

        ''' <summary>
        ''' Matches on ID alone and always searches the shared collection, not this instance.
        ''' Callers reach it through Connections, whose getter creates the shared instance before
        ''' this loop runs.
        ''' </summary>
        Public Overloads Function Contains(ByVal key As Connection.EsriGeodatabaseConnection) As Boolean
            Dim bContains As Boolean = False
            For Each item As KeyValuePair(Of Connection.EsriGeodatabaseConnection, IWorkspace) In m_SDECollectionItems
                If item.Key.ID = key.ID Then
                    bContains = True
                    Exit For
                End If
            Next

            Return bContains
        End Function

        ''' <summary>
        ''' Returns Nothing when no workspace could be opened, including when the login dialog ends
        ''' without one. The returned key is rebuilt from the opened workspace's own properties and
        ''' never carries a password.
        ''' </summary>
        Public Function GetConnection(ByVal propertySet As IPropertySet) As Connection.EsriGeodatabaseConnection
            ' Get SDE From PropertySet

            Dim workspace As IWorkspace
            Dim workspaceKey As Connection.EsriGeodatabaseConnection

            workspaceKey = Nothing

            workspace = GetWorkspace(propertySet)

            If Not workspace Is Nothing Then
                workspaceKey = GetConnectionKey(workspace)

                ' If this workspace was not in the collection of workspaces
                ' then add it
                If Not Connections.Contains(workspaceKey) Then
                    Connections.Add(workspaceKey, workspace)
                End If

            End If
            Return workspaceKey
        End Function

        ''' <summary>
        ''' Wrapper method.  Creates the workspace that has been called
        ''' and stores in the SDEConnection collection
        ''' </summary>
        ''' <remarks>
        ''' As the collection may be updated I've decided to allow
        ''' the collection to handle all additions and manipulations.
        ''' 
        ''' There is a store (Collection) of active connected
        ''' workspaces.
        ''' 
        ''' When a new connection is established, a new item is
        ''' added to the collection
        ''' </remarks>
        Public Function GetWorkspace(ByVal serverName As String, _
                                    ByVal serviceName As String, _
                                    ByVal databaseName As String, _
                                    ByVal userName As String, _
                                    ByVal password As String, _
                                    ByVal version As String) As IWorkspace
            Dim workSpace As IWorkspace
            workSpace = Nothing

            Dim newWorkspaceConn As SDELoginChecker
            Dim workspaceKey As Connection.EsriGeodatabaseConnection

            Try
                newWorkspaceConn = New SDELoginChecker(serverName, serviceName, databaseName, userName, password, version)
                newWorkspaceConn.ArcFactory = ArcFactory

                ' The login dialog is shown only when the checker holds no workspace yet.
                ' Workspace is read again afterwards because the dialog can supply one.
                If newWorkspaceConn.Workspace Is Nothing Then
                    newWorkspaceConn.ShowDialog()
                End If

                If Not newWorkspaceConn.Workspace Is Nothing Then
                    workSpace = newWorkspaceConn.Workspace
                    workspaceKey = GetConnectionKey(workSpace)
                    If Not Connections.Contains(workspaceKey) Then
                        Connections.Add(workspaceKey, workSpace)
                    End If
                End If
            Catch ex As Exception
                ' Failures are shown to the user rather than thrown. The caller gets Nothing
                ' unless a workspace was already obtained before the error.
                MessageBox.Show("An error has occurred in ArcCommon:SDEConnectionCollection:GetWorkspace..." & ex.Message)
            End Try
            Return workSpace
        End Function

        ''' <summary>
        ''' Takes an instance of a workspace and returns a connection object
        ''' </summary>
        Private Function GetConnectionKey(ByVal workspace As IWorkspace) As Connection.EsriGeodatabaseConnection
            Dim keys As Object = Nothing
            Dim values As Object = Nothing

            ' Lets add all the properties for the workspace
            ' to the arraylists
            Dim connectionKey As New Connection.EsriGeodatabaseConnection

            Try
                ' Only remote server workspaces are read. For file and personal geodatabases the
                ' key comes back with default values.
                If workspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                    ' Keys and values arrive as parallel arrays, so index i in one belongs to
                    ' index i in the other.
                    workspace.ConnectionProperties.GetAllProperties(keys, values)
                    Dim wsKeys() As String = CType(keys, String())
                    Dim wsValues() As Object = CType(values, Object())
                    For i As Integer = 0 To wsKeys.Length - 1
                        ' Names are compared in upper case, so "server" and "SERVER" both match.
                        Select Case wsKeys(i).ToString.ToUpper
                            Case "SERVER"
                                connectionKey.ServerName = wsValues(i)
                            Case "INSTANCE"
                                connectionKey.InstanceName = wsValues(i)
                            Case "DATABASE"
                                connectionKey.DatabaseName = wsValues(i)
                            Case "VERSION"
                                connectionKey.Version = wsValues(i)
                            Case "AUTHENTICATION_MODE"
                                connectionKey.Mode = wsValues(i)
                                ' OSA is assigned only when a mode is present. An empty mode
                                ' leaves it at its default.
                                If Not String.IsNullOrEmpty(connectionKey.Mode) Then
                                    If connectionKey.Mode = "OSA" Then
                                        connectionKey.OSA = True
                                    Else
                                        connectionKey.OSA = False
                                    End If
                                End If
                            Case "USER"
                                connectionKey.UserName = wsValues(i)
                            ' PASSWORD is matched but not copied, so keys built here never hold a
                            ' password.
                            Case "PASSWORD"
                        End Select
                    Next
                End If
            Catch ex As Exception
                MessageBox.Show("An error has occurred in SDEConnectionCollection:GetWorkspace: " & ex.Message)
            End Try

            Return connectionKey

        End Function


        ''' <summary>
        ''' Licensing has to be in place before ArcObjects work starts. It runs once, just before
        ''' the shared collection is first created.
        ''' </summary>
        Public Shared ReadOnly Property Connections() As SDEConnectionCollection
            Get
                If m_SDECollectionItems Is Nothing Then
                    LicenseSingleton.LicenseApplication()

                    m_SDECollectionItems = New SDEConnectionCollection()
                End If
                Return m_SDECollectionItems
            End Get
        End Property

        ''' <summary>
        ''' Registers a workspace opened elsewhere so later lookups by ID find it. An ID that is
        ''' already known keeps its existing entry.
        ''' </summary>
        Public Function GetWorkspaceKey(ByVal workspace As IWorkspace) As Connection.EsriGeodatabaseConnection
            Dim workspaceKey As Connection.EsriGeodatabaseConnection
            workspaceKey = GetConnectionKey(workspace)
            If Not Connections.Contains(workspaceKey) Then
                Connections.Add(workspaceKey, workspace)
            End If
            Return workspaceKey
        End Function

        Public Function GetWorkspace(ByVal sdeFileLocation As String) As ESRI.ArcGIS.Geodatabase.IWorkspace
            ' To eliminate duplication we have applied the following approach

            ' Check if the workspace can be found in the 
            ' collection of connections if it exists we get the workspace
            ' from the collection. If the workspace is not in the
            ' collection then create a new workspace or try and get a workspace
            ' store the workspace and Connection in the Connection collection
            ' and return the workspace.

            Dim returnWorkspace As IWorkspace = Nothing

            Dim connectionKey As New Connection.EsriGeodatabaseConnection
            Dim fInfo As New FileInfo(sdeFileLocation)
            ' A missing connection file returns Nothing without prompting.
            If fInfo.Exists Then

                ' The key holds only the full path, so relative and absolute paths to the same
                ' file share one cached entry.
                connectionKey.SDEConnectionFilePath = fInfo.FullName

                ' Lets see if the connection already exists in the collection
                ' if it does we will have a pointer to the workspace and keep
                ' on swimming
                If Connections.Contains(connectionKey) Then
                    returnWorkspace = Connections(connectionKey)
                Else
                    ' If it does not exist lets create it (on the assumption
                    ' that we have not destroyed the collection.
                    Dim sdeLogin As New SDELoginChecker(fInfo)
                    sdeLogin.ArcFactory = ArcFactory
                    If sdeLogin.Workspace Is Nothing Then
                        ' We will get asked for the username and password here
                        ' This method cleans up the CREATE WORKSPACE method
                        ' by checking the conditions and prompting if required
                        ' providing we have a valid SDE connection path we will
                        ' cruise to SDE bliss
                        sdeLogin.ShowDialog()
                    End If
                    ' Only successful connections are cached, so an abandoned login prompts again
                    ' on the next call.
                    returnWorkspace = sdeLogin.Workspace

                    If Not returnWorkspace Is Nothing Then
                        Connections.Add(connectionKey, returnWorkspace)
                    End If
                End If
            End If
            Return returnWorkspace
        End Function

        Public Function GetWorkspace(ByVal dbConnection As IPropertySet) As IWorkspace
            ' Assign a new Connection
            Dim returnWorkspace As IWorkspace = Nothing

            ' Each property read here must be present, because a Nothing value makes ToString
            ' throw. USER and PASSWORD are read only when the mode is not OSA.
            Dim connectionKey As New Connection.EsriGeodatabaseConnection
            With connectionKey
                .ServerName = dbConnection.GetProperty("SERVER").ToString
                .InstanceName = dbConnection.GetProperty("INSTANCE").ToString
                .DatabaseName = dbConnection.GetProperty("DATABASE").ToString
                .Version = dbConnection.GetProperty("VERSION").ToString
                .Mode = dbConnection.GetProperty("AUTHENTICATION_MODE").ToString
                ' With operating-system authentication the credentials are blanked. OSA keys
                ' therefore match whatever user and password the property set held.
                If .Mode = "OSA" Then
                    .OSA = True
                    .UserName = String.Empty
                    .Password = String.Empty
                Else
                    .OSA = False
                    .UserName = dbConnection.GetProperty("USER").ToString
                    .Password = dbConnection.GetProperty("PASSWORD").ToString
                End If
            End With

            ' ContainsKey uses the key type's own equality, not the ID comparison in Contains.
            If Connections.ContainsKey(connectionKey) Then
                ' If we already have a Connection with all of the parameters
                ' grab the Workspace.
                returnWorkspace = Connections(connectionKey)
            Else
                ' This method is called by the interface

                Dim dbConn As New SDELoginChecker(dbConnection)
                dbConn.ArcFactory = ArcFactory
                If dbConn.Workspace Is Nothing Then
                    dbConn.ShowDialog()
                End If
                returnWorkspace = dbConn.Workspace

                ' Save the detail (as connections are expensive)
                If Not returnWorkspace Is Nothing Then
                    ' Caching avoids reconnecting, since each open is a round trip to the server.
                    Connections.Add(connectionKey, returnWorkspace)
                End If
            End If
            Return returnWorkspace
        End Function

    End Class
End Namespace
