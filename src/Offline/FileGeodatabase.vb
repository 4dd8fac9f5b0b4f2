' Prepares a copy from an enterprise or file geodatabase into a file geodatabase under the output
' directory. Each constructor sets the target dataset name and fixes the source workspace. It then
' creates the target geodatabase with CreateFileGeodatabase and fills the workspace names through
' SetupWorkspaceValues, after which the inherited copy methods can run. FromWorkspace must be set
' before CreateFileGeodatabase, because that method picks the naming scheme from the workspace
' type. The Shadows copy methods wrap the base ones so that each reports a Boolean.
Imports System.Reflection
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO

Imports Galrono.Compass.BusinessLayer.Common
Imports Galrono.Compass.BusinessLayer.Common.String
Imports Galrono.Compass.Map.Arccommon.Dataset
Imports Galrono.Compass.Map.Arccommon.Workspace

Namespace Offline

#Region "FileGeodatabase"

    Public Class FileGeodatabase
        Inherits Geodatabase

        Public Sub New(ByVal dataset As IDataset, ByVal datasetName As IDatasetName, ByVal toDirectory As DirectoryInfo)
            MyBase.New(toDirectory, dataset, datasetName)

            ' The source workspace is the dataset's own. DatasetName and DatasetNameString are
            ' already set by the base constructor.
            ToDatasetNameString = StringFunctions.StripSDE(dataset.BrowseName, "."c)

            FromWorkspace = dataset.Workspace

            ' Creates reference to output filegeodatabase (FileGeodatabase.gdb or SDE.gdb)
            TargetPath = CreateFileGeodatabase(dataset.Workspace.ConnectionProperties, Me.ToDirectory)

            SetupWorkspaceValues(FromWorkspace, TargetPath)
        End Sub

        ''' <summary>
        ''' Opens the source as a file workspace at fromDirectory. Only the dataset's name is known
        ''' here, so Dataset and DatasetName stay unset.
        ''' </summary>
        Public Sub New(ByVal fromDirectory As DirectoryInfo, ByVal datasetName As String, ByVal toDirectory As DirectoryInfo)
            MyBase.New(toDirectory, datasetName)
            ToDatasetNameString = StringFunctions.StripSDE(datasetName, "."c)

            Dim wsf As New FileWorkspace()

            FromWorkspace = wsf.GetWorkspace(fromDirectory.FullName)

            ' Creates reference to output filegeodatabase (FileGeodatabase.gdb or SDE.gdb)
            TargetPath = CreateFileGeodatabase(FromWorkspace.ConnectionProperties, Me.ToDirectory)

            SetupWorkspaceValues(FromWorkspace, TargetPath)
        End Sub

        Public Sub New(ByVal fromConnection As IWorkspace, ByVal datasetName As String, ByVal toDirectory As DirectoryInfo)
            MyBase.New(toDirectory, datasetName)
            ToDatasetNameString = StringFunctions.StripSDE(datasetName, "."c)

            FromWorkspace = fromConnection

            ' Creates reference to the output filegeodatabase (FileGeodatabase.gdb)
            TargetPath = CreateFileGeodatabase(FromWorkspace.ConnectionProperties, Me.ToDirectory)

            SetupWorkspaceValues(fromConnection, TargetPath)
        End Sub

        ''' <summary>
        ''' The source name is built with the enterprise helper for remote database workspaces and
        ''' with the file helper otherwise. The target is always opened as a file workspace at
        ''' targetPath, which must already exist.
        ''' </summary>
        Public Sub SetupWorkspaceValues(ByVal fromWorkspace As IWorkspace, ByVal targetPath As String)
            Dim sdews As New SDEWorkspace()
            Dim fws As New FileWorkspace()

            If fromWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                FromWorkspaceName = sdews.GetWorkspaceName(fromWorkspace)
            Else
                FromWorkspaceName = fws.GetWorkspaceName(fromWorkspace)
            End If

            ToWorkspace = fws.GetWorkspace(targetPath)
            ToWorkspaceName = fws.GetWorkspaceName(ToWorkspace)
        End Sub

        Enum SourceGeodatabase
            ArcSDE
            File
        End Enum

        Private m_WorkspaceConnections As SDEConnectionCollection

        Property WorkspaceConnections() As SDEConnectionCollection
            Get
                Return m_WorkspaceConnections
            End Get
            Set(ByVal Value As SDEConnectionCollection)
                m_WorkspaceConnections = Value
            End Set
        End Property


        ''' <summary>
        ''' Builds the target path from the connection properties, lower-cased and with colons
        ''' turned into underscores; a property that is missing or throws is skipped. Example:
        ''' toDirectory C:\out with DATABASE Gis, SERVER Host:1 and INSTANCE 5151 gives
        ''' C:\out\sde\gis_host_1_5151.gdb. Without INSTANCE it gives C:\out\sde\gis_host_1_.gdb,
        ''' because an underscore always follows SERVER.
        ''' </summary>
        Public Function GetSDEDatabaseName(ByVal dbConnection As IPropertySet, ByVal toDirectory As DirectoryInfo) As String
            Dim sdeDbName As String = String.Empty
            Dim slash As String = "\"
            Dim sdePartialPath1 As String = "\sde\"
            Dim sdePartialPath2 As String = "sde\"

            '<Output Path>\sde\<database>_<server>_<instance>.gdb
            sdeDbName &= toDirectory.FullName

            ' A folder path that already ends in a backslash, such as a drive root, gets no second
            ' separator.
            If toDirectory.FullName.EndsWith(slash) Then sdeDbName &= sdePartialPath2 Else sdeDbName &= sdePartialPath1

            Dim dbObj As Object = Nothing

            Try
                dbObj = dbConnection.GetProperty("DATABASE")

                If Not (dbObj Is Nothing) Then
                    sdeDbName &= dbConnection.GetProperty("DATABASE").ToString().ToLower().Replace(":", "_")
                    sdeDbName &= "_"
                    dbObj = Nothing
                End If

            Catch ex As Exception

            End Try

            Try
                dbObj = dbConnection.GetProperty("SERVER")
                If Not (dbObj Is Nothing) Then
                    sdeDbName &= dbConnection.GetProperty("SERVER").ToString().ToLower().Replace(":", "_")
                    sdeDbName &= "_"
                    dbObj = Nothing
                End If

            Catch ex As Exception

            End Try


            Try
                dbObj = dbConnection.GetProperty("INSTANCE")
                If Not (dbObj Is Nothing) Then
                    sdeDbName &= dbConnection.GetProperty("INSTANCE").ToString().ToLower().Replace(":", "_")
                    dbObj = Nothing
                End If

            Catch ex As Exception

            End Try


            sdeDbName &= ".gdb"
            Return sdeDbName
        End Function


        ''' <summary>
        ''' Enterprise sources are named by their connection properties, and file sources by
        ''' repathing their DATABASE folder under toDirectory. An empty workspace is then created at
        ''' that path, and the path is returned to become TargetPath.
        ''' </summary>
        Private Function CreateFileGeodatabase(ByVal connection As IPropertySet, ByVal toDirectory As DirectoryInfo) As String
            Dim geodatabaseName As String = String.Empty
            Dim fws As New FileWorkspace()

            ' Creates reference to output geodatabase (SDE.gdb or FileGeodatabase.gdb)
            ' Prepares to copy data to output directory.
            If FromWorkspace.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
                geodatabaseName = GetSDEDatabaseName(connection, toDirectory)
            Else
                geodatabaseName = GetFileGeodatabaseName(connection.GetProperty("DATABASE").ToString(), toDirectory)
            End If

            ' Creates empty workspace target geodatabase output.
            Dim newConnection As IPropertySet = New PropertySetClass()

            ' The new workspace is described by its DATABASE path alone.
            newConnection.SetProperty("DATABASE", geodatabaseName)
            fws.CreateWorkspace(newConnection)

            Return geodatabaseName
        End Function

        Private Function GetFileGeodatabaseName(ByVal fromConnectionPath As String, ByVal toDirectory As DirectoryInfo) As String
            Return GetCombinedPath(New DirectoryInfo(fromConnectionPath), toDirectory)
        End Function


        ''' <summary>
        ''' These return the base result, for a raster dataset whether a copy came back. As Shadows
        ''' members, they are reached only through a FileGeodatabase-typed reference.
        ''' </summary>
        Public Shadows Function CopyRasterDataset() As Boolean
            ' The base method has no exception handling, so a failed lookup or copy throws to the
            ' caller instead of returning False.
            Return Not MyBase.CopyRasterDataset() Is Nothing
        End Function

        ''' <summary>
        ''' The base method traps exceptions from its lookup and copy and returns False for them.
        ''' </summary>
        Public Shadows Function CopyFeatureClass() As Boolean

            Return MyBase.CopyFeatureClass()
        End Function

        ''' <summary>
        ''' Whatever the raster catalog helper returns is passed through unchanged.
        ''' </summary>
        Public Shadows Function CopyRasterCatalog() As Boolean
            Return MyBase.CopyRasterCatalog()
        End Function


        Public Shadows Function CopyFeaturedataset() As Boolean
            Return MyBase.CopyFeaturedataset()
        End Function
    End Class
#End Region

End Namespace
