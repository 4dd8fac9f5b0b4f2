Imports Galrono.Compass.BusinessLayer.Common.Connection, Galrono.Compass.Map.Arccommon.Workspace, Galrono.Compass.BusinessLayer.Common
Imports ESRI.ArcGIS.Geodatabase, ESRI.ArcGIS.esriSystem, ESRI.ArcGIS.DataSourcesOleDB

Namespace SpatialSearch
''' <summary>
''' Looks up the SQL Server data source name behind each SDE workspace and caches it by workspace
''' key in a hashtable that is persisted to user settings through SDEInstances.
''' </summary>
Public Class SDEInstance

#Region "Constructor"
    Public Sub New()
        LicenseSingleton.LicenseApplication()
        m_SDEConnections = SDEConnectionCollection.Connections
        ' Replaces the empty field initializer with the live hashtable read from settings, so
        ' entries persisted by earlier sessions are found without querying the database.
        Instances = ReadConfigSettings()
    End Sub

    ''' <summary>
    ''' The given collection is used only to find an open workspace by server, service and database;
    ''' the cache key in InstanceName(IWorkspace) still comes from the shared
    ''' SDEConnectionCollection.Connections.
    ''' </summary>
    Public Sub New(ByVal workspaceConnections As SDEConnectionCollection)
        m_SDEConnections = workspaceConnections
        Instances = ReadConfigSettings()
    End Sub
#End Region

#Region "Instance Data"
    ' the various SDE instances, keyed on machine name and database instance
    Private Instances As New Hashtable
#End Region

#Region "Connection Data"
    Private m_SDEConnections As SDEConnectionCollection

#End Region

#Region "SDE Database Types"
    Enum SDEDatabaseType
        Unknown
        SQLServer
        Oracle
    End Enum
#End Region

#Region "Public Properties and Methods"
    ''' <summary>
    ''' Given the Server, Service and Database instance, find the SDE Process ID
    ''' </summary>
    ''' <param name="server"></param>
    ''' <param name="service"></param>
    ''' <param name="database"></param>
    ''' <returns>Machine Name and SDE SPID</returns>
    ''' <remarks>We search for the SDE connection in our dictionary of open
    ''' workspaces. If it already exists we probe the database to get the SDE SPID
    ''' otherwise we open the connection.</remarks>
    Public Function InstanceName(ByVal server As String, ByVal service As String, ByVal database As String) As String
        ' Initialize
        Dim strInstanceName As String = String.Empty
        ' Any exception, including one from the login dialog, yields an empty string, so callers
        ' must treat empty as "no instance found".
        Try
            Dim esriWorkspace As IWorkspace
            Dim key As New EsriGeodatabaseConnection
            key.ServerName = server
            key.InstanceName = service
            key.DatabaseName = database

            ' does the SDE workspace key exist ?
            m_SDEConnections.TryGetValue(key, esriWorkspace)
            ' An already open workspace is reused, so no login prompt is shown.
            If Not esriWorkspace Is Nothing Then

                strInstanceName = InstanceName(esriWorkspace)

            Else
                'not cached, create it with a loginchecker event cache it
                Dim PropSet As IPropertySet
                Dim newWorkspace As New SDEWorkspace()

                'get the db connectionset
                PropSet = newWorkspace.SetPropertySet(server, service, database)

                PropSet.SetProperty("SERVER", server)
                PropSet.SetProperty("INSTANCE", service)
                PropSet.SetProperty("DATABASE", database)

                ' The checker tries to connect first; the dialog appears only when that attempt
                ' gave no workspace.
                Dim checkWorkspace As New SDELoginChecker(server, service, database)

                '    Connect a workspace invoking login ID and password prompt
                If checkWorkspace.Workspace Is Nothing Then
                    ' ShowDialog is modal and blocks until the user closes it. If the user cancels
                    ' and no workspace results, the method returns an empty string.
                    checkWorkspace.ShowDialog()
                End If

                If Not checkWorkspace.Workspace Is Nothing Then
                    strInstanceName = InstanceName(checkWorkspace.Workspace)
                End If
            End If

        Catch ex As Exception
            strInstanceName = String.Empty
        End Try
        Return strInstanceName
    End Function
    ''' <summary>
    ''' Given a workspace, find the key
    ''' </summary>
    ''' <param name="workspace"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function InstanceName(ByVal workspace As IWorkspace) As String
        Dim strInstanceName As String = String.Empty
        Dim instanceKey As String

        If Not workspace Is Nothing Then
            ' Keyed by the connection's ID text, as the entries read from the settings are.
            instanceKey = SDEConnectionCollection.Connections.GetWorkspaceKey(workspace)

            ' try and get the instance name from the connection cache
            If Not Instances.Contains(instanceKey) Then
                strInstanceName = GetInstanceName(workspace)
                ' Empty or Nothing results are not cached, so a later call for the same workspace
                ' queries the database again.
                If Not String.IsNullOrEmpty(strInstanceName) Then
                    ' add instance to configuraiton
                    Instances.Add(instanceKey, strInstanceName)
                    SaveConfigSettings()
                End If
            Else
                strInstanceName = Instances.Item(instanceKey).ToString()
            End If
        End If
        Return strInstanceName
    End Function

#End Region

#Region "Transaction Data"
    ''' <summary>
    ''' All fields start at zero, Nothing and Date.MinValue. GetInstanceName relies on Date.MinValue
    ''' as the starting point for finding the latest row.
    ''' </summary>
    Private Structure SDEProcess
        Public SDE_ID As Double
        Public SPID As Double
        Public SERVER_ID As Double
        Public START_TIME As Date
        Public MachineName As String
    End Structure
#End Region

#Region "Database Type and Version"
    ''' <summary>
    ''' Finds out if we are using an Oracle or SQL Server connection.
    ''' </summary>
    ''' <param name="Workspace"></param>
    ''' <returns></returns>
    ''' <remarks>Opens a connection to the underlying Adodb object, then 
    ''' uses an SQL command to get the type from the version table.</remarks>
    Public Function DatabaseType(ByVal Workspace As IWorkspace) As SDEDatabaseType
        Dim connection As ADODB.Connection = Nothing
        Dim db As SDEDatabaseType
        db = SDEDatabaseType.Unknown
        Try
            If Not Workspace Is Nothing Then
                ' get an adodb connection
                Dim pFdoAdo As IFDOToADOConnection
                pFdoAdo = New FdoAdoConnection
                connection = pFdoAdo.CreateADOConnection(Workspace)
                If connection.State <> ADODB.ObjectStateEnum.adStateOpen Then
                    ' The options value -1 is adConnectUnspecified, which gives a synchronous
                    ' open. The credentials come from the workspace's own connection.
                    connection.Open("", "", "", -1)
                End If

                ' Get database type
                If GetDatabaseType(connection, "SELECT description from sde.sde_version", "sql server") Then
                    db = SDEDatabaseType.SQLServer
                ElseIf GetDatabaseType(connection, "SELECT description from sde.version", "oracle") Then
                    db = SDEDatabaseType.Oracle
                End If
            End If
        Catch ex As Exception
        Finally
            ' close the connection 
            If connection IsNot Nothing Then
                If connection.State = ADODB.ObjectStateEnum.adStateOpen Then
                    connection.Close()
                End If
            End If
        End Try
        Return db
    End Function

    ''' <summary>
    ''' Uses a SQL command on the connection to get the database type
    ''' </summary>
    ''' <param name="connection"></param>
    ''' <param name="sqlstring"></param>
    ''' <param name="token"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDatabaseType(ByVal connection As ADODB.Connection, ByVal sqlstring As String, ByVal token As String) As Boolean
        Try
            Dim rs As ADODB.Recordset
            If Not connection Is Nothing Then
                rs = connection.Execute(sqlstring)
                'look for a known entry in sde_version
                If Not rs.EOF Then
                    rs.MoveFirst()
                    While (Not rs.EOF)
                        If rs.Fields(0).Value.ToString.ToLower.IndexOf(token) > -1 Then
                            Return True
                        End If
                        rs.MoveNext()
                    End While
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#Region "Instance Data"
    ''' <summary>
    ''' Read the configuration settings
    ''' </summary>
    ''' <remarks></remarks>
    Private Function ReadConfigSettings() As System.Collections.Hashtable

        'whenever new item i.e. instance name is added we need to save called so that we will restore that when we come back in the app.
        'They are saved in the user.config file in the local application data folder.

        Dim sdeInstances As New SDEInstances()
        ' Returns the DictionaryBase inner hashtable itself, so Instances and the SDEInstances
        ' storage are the same object.
        Return sdeInstances.Items
    End Function
    ''' <summary>
    ''' Save the configuration settings
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SaveConfigSettings()
        ' A fresh SDEInstances reloads the persisted string. The in-memory entries are merged over
        ' it, with the same key replacing the old value, and the whole setting is then rewritten.
        Dim sdeInstances As New SDEInstances()
        sdeInstances.Add(Instances)
        sdeInstances.Save(True)
    End Sub
    ''' <summary>
    ''' Find the Machine name and process ID
    ''' </summary>
    ''' <param name="Workspace">An ESRI arcsde workspace</param>
    ''' <returns></returns>
    ''' <remarks>Run an Adodb command on the connection to get the Machine name and SPID</remarks>
    Private Function GetInstanceName(ByVal Workspace As IWorkspace) As String
        Dim latestProcess As SDEProcess
        Dim connection As ADODB.Connection = Nothing
        Dim strInstanceName As String = Nothing
        Dim adoConDatabase As String = Nothing
        Dim adoConServer As String = Nothing

        Try
            ' Get an adodb connection
            Dim pFdoAdo As IFDOToADOConnection
            pFdoAdo = New FdoAdoConnection
            connection = pFdoAdo.CreateADOConnection(Workspace)
            ' Open the connection if state closed
            If connection.State <> ADODB.ObjectStateEnum.adStateOpen Then
                connection.Open("", "", "", -1)
            End If

            ' Get the latest SDE process associated with this Machine 
            If Not connection Is Nothing Then
                Dim rs As ADODB.Recordset

                ' Doubling single quotes keeps the machine name a single string literal in the
                ' query.
                rs = connection.Execute("SELECT sde_id, spid, server_id, start_time from sde.sde_process_information where nodename ='" + System.Environment.MachineName.Replace("'", "''") + "'")
                If Not rs.EOF Then
                    rs.MoveFirst()
                    While (Not rs.EOF)
                        ' Starting from Date.MinValue, this keeps the row with the latest
                        ' start_time; on equal times the first row read wins. With no rows,
                        ' latestProcess keeps its defaults and MachineName stays Nothing.
                        If CDate(rs.Fields("start_time").Value) > latestProcess.START_TIME Then
                            latestProcess.SDE_ID = Double.Parse(rs.Fields("sde_id").Value.ToString())
                            latestProcess.SERVER_ID = Double.Parse(rs.Fields("server_id").Value.ToString())
                            latestProcess.SPID = Double.Parse(rs.Fields("spid").Value.ToString())
                            latestProcess.START_TIME = CDate(rs.Fields("start_time").Value)
                            latestProcess.MachineName = System.Environment.MachineName

                        End If
                        rs.MoveNext()
                    End While
                End If

                adoConServer = Workspace.ConnectionProperties.GetProperty("SERVER").ToString()
                adoConDatabase = Workspace.ConnectionProperties.GetProperty("DATABASE").ToString()

                ' find the associated Machine name and process ID
                strInstanceName = GetInstanceName(adoConServer, adoConDatabase, latestProcess)
            End If
        Catch ex As Exception
            strInstanceName = Nothing
        Finally
            ' Closing the connection also closes its recordset.
            If connection IsNot Nothing AndAlso connection.State = ADODB.ObjectStateEnum.adStateOpen Then
                connection.Close()
            End If
        End Try
        Return strInstanceName
    End Function
    ''' <summary>
    ''' Uses the Microsoft SqlDataSourceEnumerator to discover SQL Server instances on the network.
    ''' </summary>
    ''' <param name="SDEProcess"></param>
    ''' <returns></returns>
    ''' <remarks>Opens a command against the connection to find the SPID</remarks>
    Private Function GetInstanceName(ByVal serverName As String, ByVal databaseName As String, ByVal SDEProcess As SDEProcess) As String
        Dim connectionString As String

        Dim SQL_CONNECT_SUCCESSFUL As Boolean = False
        Dim str_InstanceName As String = Nothing

        Dim sqlEnumerator As System.Data.Sql.SqlDataSourceEnumerator = System.Data.Sql.SqlDataSourceEnumerator.Instance
        Dim table As DataTable = sqlEnumerator.GetDataSources()

        For Each row As DataRow In table.Rows

            ' Exact match on the enumerated ServerName, so a serverName that already includes an
            ' instance suffix does not match.
            If row("ServerName").ToString.ToLower.Equals(serverName.ToLower) Then
                str_InstanceName = row("ServerName").ToString()
                ' A default instance has no instance name and keeps the bare server name; a named
                ' instance gives "server\instance".
                If Not row("instancename") Is System.DBNull.Value Then
                    str_InstanceName = str_InstanceName + "\" + row("InstanceName").ToString()
                End If

                ' database connection
                connectionString = "Data Source=" + str_InstanceName + ";Initial Catalog=" + databaseName + ";Integrated Security=SSPI;"
                Dim myConnection As New SqlClient.SqlConnection(connectionString)
                Dim myCommand As SqlClient.SqlCommand
                Try
                    myConnection.Open()
                    SQL_CONNECT_SUCCESSFUL = True
                Catch e As Exception
                    SQL_CONNECT_SUCCESSFUL = False
                End Try
                ' An instance is kept only when its process query matches; otherwise the search
                ' goes on with the next server.
                If Not SQL_CONNECT_SUCCESSFUL Then
                    str_InstanceName = Nothing
                Else
                    myCommand = myConnection.CreateCommand()
                    myCommand.CommandText = "SELECT sde_id, start_time from sde.sde_process_information where nodename = @nodename and sde_id = @sde_id and spid = @spid and  server_id = @server_id and start_time = @start_time"
                    ' The empty string is sent when no process row was found and MachineName is
                    ' still Nothing.
                    myCommand.Parameters.AddWithValue("@nodename", If(SDEProcess.MachineName, String.Empty))
                    myCommand.Parameters.AddWithValue("@sde_id", SDEProcess.SDE_ID)
                    myCommand.Parameters.AddWithValue("@spid", SDEProcess.SPID)
                    myCommand.Parameters.AddWithValue("@server_id", SDEProcess.SERVER_ID)
                    ' Sent as a date value, so sub-second parts are kept and the server's date
                    ' language plays no part.
                    myCommand.Parameters.AddWithValue("@start_time", SDEProcess.START_TIME)

                    Dim r As SqlClient.SqlDataReader = myCommand.ExecuteReader()
                    If r.HasRows Then
                        myConnection.Close()
                        Exit For
                    End If
                    str_InstanceName = Nothing

                End If
                ' Closing the connection also closes its reader.
                myConnection.Close()
            End If
        Next

        Return str_InstanceName
    End Function

#End Region

End Class 'SDEInstance

''' <summary>
''' This is a simple list of valued pairs that we persist in the user settings.
''' It holds the SDE instances found for the workspaces.
''' </summary>
''' <remarks></remarks>
<Serializable()> _
Friend Class SDEInstances
    Inherits DictionaryBase

#Region "Constructor"
    ''' <summary>
    ''' The constructor invokes the base class DictionaryBase and
    ''' attempts to load our data source.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        ' Persisted as one string "key:value,key:value". Keys and values must not contain ',' or
        ' ':', because parsing splits on both.
        MyBase.New()
        ' parse the string into the collection
        ParseString(My.Settings.SDEInstances)
    End Sub

#End Region

#Region "Public methods"

    ''' <summary>
    ''' Save the configuration
    ''' </summary>
    ''' <param name="save"></param>
    ''' <remarks></remarks>
    Public Sub Save(ByVal save As Boolean)
        ' False leaves the stored setting untouched.
        If save Then
            ' save intelligent properties to the appropriate subsystem
            My.Settings.SDEInstances = DelimitedValue()
            My.Settings.Save()
        End If
    End Sub

    ''' <summary>
    ''' Add an instance
    ''' </summary>
    ''' <param name="key">The SDE key machine:database type of string</param>
    ''' <param name="value">machine name : SDE Process</param>
    ''' <remarks></remarks>
    Public Sub Add(ByVal key As String, ByVal value As String)
        ' Replace semantics: the latest value for a key wins.
        If Dictionary.Contains(key) Then
            Dictionary.Remove(key)
        End If
        ' add the new one
        Dictionary.Add(key, value)
    End Sub

    ''' <summary>
    ''' Add new instances in hashtable
    ''' </summary>
    ''' <param name="hashtable"></param>
    ''' <remarks>Hashtable contains workspace name and value as instance</remarks>
    Public Sub Add(ByVal hashtable As Hashtable)
        For Each key As String In hashtable.Keys
            Add(key, hashtable.Item(key).ToString)
        Next
    End Sub

    ''' <summary>
    ''' Get the value from a given key
    ''' </summary>
    ''' <param name="key">machine:database instance key</param>
    ''' <returns>A string containing machine name and SDE Process</returns>
    ''' <remarks></remarks>
    Public Function Item(ByVal key As String) As String
        ' A missing key returns an empty string, not Nothing.
        Dim instance As String = String.Empty

        If Dictionary.Contains(key) Then
            instance = Dictionary.Item(key).ToString()
        End If
        Return instance
    End Function

    ''' <summary>
    ''' Get the hashtable stored in global variable Dictionary for instances
    ''' </summary>
    ''' <returns>Collection of instances of workspaces in hashtable</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Items() As System.Collections.Hashtable
        Get
            ' Returns the live storage, not a copy, so changes made through it are what Save
            ' writes.
            Return Me.InnerHashtable
        End Get
    End Property
#End Region

#Region "Private methods"

    ''' <summary>
    ''' Parse the string setting value 
    ''' </summary>
    ''' <param name="settingValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ParseString(ByVal settingValue As String) As Boolean
        Dim parts() As String
        Dim keyvalue() As String
        ' An empty setting gives one empty piece, which the Length check skips.
        keyvalue = settingValue.Split(","c)

        ' Parsing replaces the contents; earlier entries are not kept.
        Dictionary.Clear()
        For Each key As String In keyvalue
            ' parse the string to get key/value
            parts = key.Split(":"c)
            ' The first occurrence of a duplicate key wins. Every non-empty piece must contain
            ' ':', or parts(1) throws. Text after a second ':' is dropped.
            If parts(0).Length > 0 AndAlso (Not Dictionary.Contains(parts(0))) Then
                Dictionary.Add(parts(0), parts(1))
            End If
        Next

    End Function

    ''' <summary>
    ''' Create the value string from the collection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>String
    ''' Setting value format is machine name:MachineNameSDESpid
    ''' </remarks>
    Private Function DelimitedValue() As String

        Dim settingValue As String = String.Empty
        For Each key As String In Dictionary.Keys
            ' For example, {a:x, b:y} gives "a:x,b:y,". The order follows hashtable enumeration,
            ' not insertion order.
            settingValue = settingValue & key & ":" & Dictionary.Item(key).ToString & ","
        Next

        ' delete any last comma on the string
        settingValue = settingValue.Trim(","c)
        ' An empty dictionary yields an empty string.
        Return settingValue

    End Function
#End Region

End Class
End Namespace
