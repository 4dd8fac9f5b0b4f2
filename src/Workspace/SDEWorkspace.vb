' Opens and inspects ArcSDE connections. Connection property sets are built by SetPropertySet or
' read from a .sde file by GetPropertySet, and are then passed to the open methods, each of which
' goes through SDEFactory on a lazily created IArcObjectsFactory. Most open methods swallow
' failures and return Nothing; CreateWorkspace also shows a message box, and GetRasterWorkspaceEx
' lets exceptions through. WorkspaceProperties reads single values back by enum name, and
' IsRunning pings a live workspace.
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace Workspace


#Region "SDEWorkspace"
    Public Class SDEWorkspace
        Inherits Workspace


        ''' <summary>
        ''' Backing field for ArcFactory. It stays Nothing after the parameterless constructor until
        ''' the property getter first fills it.
        ''' </summary>
        Private m_ArcFactory As IArcObjectsFactory

#Region "COnstructors"

        Public Sub New(ByVal arcFactory As IArcObjectsFactory)
            m_ArcFactory = arcFactory
        End Sub

        ''' <summary>
        ''' Leaves the factory unset, so the ArcFactory getter creates a default ArcObjectsFactory
        ''' on first use.
        ''' </summary>
        Public Sub New()
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' The open methods read the factory through this property rather than the field, so the
        ''' lazy default applies to them. Setting Nothing makes the next read build a fresh default.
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

#End Region

        ''' <summary>
        ''' The member names matter more than the numbers. WorkspaceProperties looks keys up by
        ''' Enum.GetName and compares them case-insensitively, so Authentication_Mode matches
        ''' AUTHENTICATION_MODE and Server matches SERVER.
        ''' </summary>
        Public Enum WorkspacePropertyEnum
            Server = 0
            Database = 1
            Instance = 2
            Service = 3
            User = 4
            Password = 5
            Version = 6
            Authentication_Mode = 7
        End Enum

        ''' <summary>
        ''' When osa is True, AUTHENTICATION_MODE is set to OSA and user and password are never
        ''' stored. Otherwise USER and PASSWORD are set and no mode key is written.
        ''' </summary>
        Public Function SetPropertySet(ByVal server As String, ByVal instance As String, ByVal database As String, ByVal version As String, ByVal osa As Boolean, ByVal user As String, ByVal password As String) As IPropertySet
            Dim connection As New PropertySet()
            connection.SetProperty("SERVER", server)
            connection.SetProperty("INSTANCE", instance)
            connection.SetProperty("DATABASE", database)
            connection.SetProperty("VERSION", version)
            If osa = True Then
                connection.SetProperty("AUTHENTICATION_MODE", "OSA")
            Else
                connection.SetProperty("USER", user)
                connection.SetProperty("PASSWORD", password)
            End If
            Return connection
        End Function

        ''' <summary>
        ''' Writes only the SERVER, INSTANCE and DATABASE keys, with no VERSION or credentials.
        ''' </summary>
        Public Function SetPropertySet(ByVal server As String, ByVal instance As String, ByVal database As String) As IPropertySet
            Dim connection As New PropertySet()
            connection.SetProperty("SERVER", server)
            connection.SetProperty("INSTANCE", instance)
            connection.SetProperty("DATABASE", database)
            Return connection
        End Function

        ''' <summary>
        ''' Opens the connection and casts it to IFeatureWorkspace through the base class. Any
        ''' failure in opening or casting gives Nothing rather than an exception.
        ''' </summary>
        Public Function GetFeatureWorkspace(ByVal dbConnectionProperties As IPropertySet) As IFeatureWorkspace
            Dim featureWorkspace As IFeatureWorkspace = Nothing

            Try
                Dim featureWorkspaceFactory As IWorkspaceFactory = ArcFactory.SDEFactory

                Dim workspace As IWorkspace = featureWorkspaceFactory.Open(dbConnectionProperties, 0)
                featureWorkspace = MyBase.GetFeatureWorkspace(workspace)

            Catch ex As Exception
                featureWorkspace = Nothing
            End Try

            Return featureWorkspace

        End Function

        ''' <summary>
        ''' Returns True only when the last ping reports Up. Any other status gives False, and so
        ''' does an exception from a Nothing workspace or from a factory that lacks
        ''' IWorkspaceFactoryStatus, because the catch handles it.
        ''' </summary>
        Public Function IsRunning(ByVal Workspace As IWorkspace) As Boolean

            Dim running As Boolean = False

            Try

                Dim factoryStatus As IWorkspaceFactoryStatus = Workspace.WorkspaceFactory

                Dim workspaceStatus As IWorkspaceStatus = factoryStatus.PingWorkspaceStatus(Workspace)

                ' A lost connection gets one reconnect attempt, and is pinged again before the Up check.
                If workspaceStatus.ConnectionStatus = esriWorkspaceConnectionStatus.esriWCSLost Then
                    ' The result of the reconnect is not kept; only the ping that follows decides
                    ' the outcome.
                    factoryStatus.OpenAvailableWorkspace(workspaceStatus)
                    workspaceStatus = factoryStatus.PingWorkspaceStatus(Workspace)
                End If

                If workspaceStatus.ConnectionStatus = esriWorkspaceConnectionStatus.esriWCSUp Then
                    running = True
                End If

            Catch ex As Exception
                'An exception implies that the SDE is not running
                running = False
            End Try

            Return running

        End Function

        ''' <summary>
        ''' Only Sde3Workspace instances are read; Nothing or any other workspace type returns
        ''' Nothing. The value is cut at its first colon, so a stored "sde:sqlserver" comes back as
        ''' "sde".
        ''' </summary>
        Public Function WorkspaceProperties(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal workspaceProperty As WorkspacePropertyEnum) As String
            Dim PropName As String
            PropName = System.Enum.GetName(GetType(WorkspacePropertyEnum), workspaceProperty)

            'Empty the PropValue
            Dim PropValue As String = Nothing


            If Not workspace Is Nothing Then

                If TypeOf workspace Is ESRI.ArcGIS.DataSourcesGDB.Sde3Workspace Then

                    PropValue = WorkspaceProperties(workspace.ConnectionProperties, workspaceProperty)
                    ' The If substitutes an empty string so a missing key does not throw here; it
                    ' returns Nothing. A value with no colon is returned whole.
                    Dim colonIndex As Integer = If(PropValue, String.Empty).IndexOf(":")
                    If colonIndex >= 0 Then
                        PropValue = PropValue.Substring(0, colonIndex)
                    End If

                End If
            End If

            Return PropValue

        End Function

        ''' <summary>
        ''' Fetches all names and values in one call and scans them in order, comparing lower-cased
        ''' names. It returns the first match as a String, or Nothing when no key matches or the
        ''' property set is Nothing.
        ''' </summary>
        Public Function WorkspaceProperties(ByVal propertyset As ESRI.ArcGIS.esriSystem.IPropertySet, ByVal workspaceProperty As WorkspacePropertyEnum) As String
            Dim propname As String
            propname = System.Enum.GetName(GetType(WorkspacePropertyEnum), workspaceProperty)

            Dim propvalue As String = Nothing

            If Not propertyset Is Nothing Then

                Dim names As Object = Nothing
                Dim values As Object = Nothing
                propertyset.GetAllProperties(names, values)


                ' There is no Try here, so arrays of any other shape fail in the casts or at
                ' Length and the error reaches the caller.
                Dim actualnames As String() = CType(names, String())
                Dim actualvalues As Object() = CType(values, Object())


                Dim i As Integer = 0
                While i <= actualnames.Length - 1
                    If propname.ToLower() = actualnames(i).ToString().ToLower() Then
                        ' CType converts non-string values, so a boxed 5151 comes back as "5151".
                        propvalue = CType(actualvalues(i), String)
                        Exit While
                    End If
                    i += 1
                End While


            End If
            Return propvalue

        End Function

        ''' <summary>
        ''' Overloads the base GetWorkspace with a property-set form. A failed open returns Nothing.
        ''' </summary>
        Public Overloads Function GetWorkspace(ByVal connection As IPropertySet) As IWorkspace

            Dim sdeWorkspace As IWorkspace

            Try
                Dim sdeWorkspaceFactory As IWorkspaceFactory = ArcFactory.SDEFactory

                sdeWorkspace = sdeWorkspaceFactory.Open(connection, 0)
            Catch ex As Exception
                sdeWorkspace = Nothing
            Finally
            End Try

            Return sdeWorkspace


        End Function

        ''' <summary>
        ''' Reopens the workspace from the connection properties stored in the dataset name. A
        ''' Nothing datasetName or WorkspaceName also ends in Nothing through the catch.
        ''' </summary>
        Public Overrides Function GetWorkspace(ByVal datasetName As IDatasetName) As IWorkspace

            Dim workspace As IWorkspace

            Try
                Dim sdeWorkspaceFactory As IWorkspaceFactory = ArcFactory.SDEFactory
                workspace = sdeWorkspaceFactory.Open(datasetName.WorkspaceName.ConnectionProperties, 0)

            Catch ex As Exception
                workspace = Nothing
            Finally
            End Try

            Return workspace

        End Function

        ''' <summary>
        ''' Returns Nothing unless the file exists and has a .sde extension in any letter case.
        ''' Errors are swallowed, and whatever property set was read by then is returned.
        ''' </summary>
        Public Function GetPropertySet(ByVal sdeFile As FileInfo) As IPropertySet

            Dim workspaceFactory As IWorkspaceFactory = Nothing
            Dim propertySet As IPropertySet = Nothing

            Try

                workspaceFactory = ArcFactory.SDEFactory

                If ((sdeFile.Exists) AndAlso (sdeFile.Extension.ToLower() = ".sde")) Then
                    propertySet = workspaceFactory.ReadConnectionPropertiesFromFile(sdeFile.FullName)
                End If


                ' Property sets with one property or none skip the credential rewrite.
                If (Not propertySet Is Nothing) AndAlso (propertySet.Count > 1) Then
                    Dim usr As String = Me.WorkspaceProperties(propertySet, WorkspacePropertyEnum.User)


                    If usr = "\" Then
                        propertySet.SetProperty("USER", System.Environment.UserDomainName + "\" + System.Environment.UserName)
                        propertySet.SetProperty("PASSWORD", "\")
                    End If
                End If
            Catch ex As Exception
            Finally
            End Try

            Return propertySet
        End Function


        ''' <summary>
        ''' Unlike the GetWorkspace overloads, a failed open shows a message box before returning
        ''' Nothing.
        ''' </summary>
        Public Overrides Function CreateWorkspace(ByVal propertySet As ESRI.ArcGIS.esriSystem.IPropertySet) As ESRI.ArcGIS.Geodatabase.IWorkspace

            Dim sdeWorkspace As IWorkspace

            Try
                Dim sdeWorkspaceFactory As IWorkspaceFactory = ArcFactory.SDEFactory

                sdeWorkspace = sdeWorkspaceFactory.Open(propertySet, 0)
            Catch ex As Exception
                MessageBox.Show("An error occurred opening the workspace parameters in SDEWorkspace:CreateWorkspace " & ex.Message)
                sdeWorkspace = Nothing
            Finally
            End Try

            Return sdeWorkspace

        End Function

        ''' <summary>
        ''' Builds a name object without opening anything. It copies the source's connection
        ''' properties and tags the name with the SDE factory ProgID so the name can be opened
        ''' through that factory later. A Nothing sourceWorkspace throws, because there is no Try.
        ''' </summary>
        Public Overrides Function GetWorkspaceName(ByVal sourceWorkspace As IWorkspace) As IWorkspaceName

            Dim sdeWorkspaceName As IWorkspaceName = New WorkspaceNameClass()
            sdeWorkspaceName.ConnectionProperties = sourceWorkspace.ConnectionProperties
            sdeWorkspaceName.WorkspaceFactoryProgID = "esriDataSourcesGDB.SdeWorkspaceFactory.1"
            Return sdeWorkspaceName

        End Function

        ''' <summary>
        ''' Opens through the factory from the given workspace's connection properties and casts the
        ''' result to IRasterWorkspaceEx. There is no Try, so failures to open or cast reach the
        ''' caller.
        ''' </summary>
        Public Overrides Function GetRasterWorkspaceEx(ByVal workspace As IWorkspace) As IRasterWorkspaceEx

            Dim sdeWorkspaceFactory As IWorkspaceFactory = Nothing
            Dim sdeRasterWorkspaceEx As IRasterWorkspaceEx = Nothing

            sdeWorkspaceFactory = ArcFactory.SDEFactory
            sdeRasterWorkspaceEx = CType(sdeWorkspaceFactory.Open(workspace.ConnectionProperties, 0), IRasterWorkspaceEx)
            Return sdeRasterWorkspaceEx
        End Function

    End Class

#End Region

End Namespace
