' Opens personal geodatabases, which are single database files, through the Access workspace
' factory obtained from ArcObjectsFactory. Paths travel in an IPropertySet under the DATABASE key,
' and CreateWorkspace only opens the file named there, so it never makes a new database. Most open
' methods catch failures and return Nothing.
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Namespace Workspace
    Public Class PersonalWorkspace
        Inherits Workspace

        Public Function SetPropertySet(ByVal databasePath As String) As IPropertySet
            ' Create a propertySet to pass as a parameter in the
            ' CreateWorkspaceName() method.
            Dim propertySet As IPropertySet = New PropertySet()
            propertySet.SetProperty("DATABASE", databasePath)

            Return propertySet
        End Function
        Public Function CreateWorkspaceName(ByVal geodatabaseFilePath As String) As IWorkspaceName

            ' Use the workspace factory to create an IWorkspaceName object.
            Dim workspaceName As IWorkspaceName = New WorkspaceName()
            Dim workspaceFactoryProgID As String = "esriDataSourcesGDB.AccessWorkspaceFactory.1"
            Dim filePath As FileInfo = New FileInfo(geodatabaseFilePath)
            ' When the file does not exist, the WorkspaceName is returned with none of its
            ' properties set.
            If filePath.Exists Then
                workspaceName.WorkspaceFactoryProgID = workspaceFactoryProgID
                workspaceName.PathName = geodatabaseFilePath
                ' The last four characters are cut off as the extension, so parcels.mdb gives
                ' parcels, and a file name shorter than four characters makes Substring throw.
                workspaceName.BrowseName = filePath.Name.Substring(0, filePath.Name.Length - 4)
            End If

            Return workspaceName
        End Function

        Public Function GetFeatureWorkspace(ByVal filePath As String) As IFeatureWorkspace
            Dim workspace As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace = Nothing
            Dim arcFactory As ArcObjectsFactory
            Dim factory As IWorkspaceFactory
            arcFactory = New ArcObjectsFactory()
            Try
                factory = arcFactory.AccessFactory
                Dim wspace As IWorkspace = factory.OpenFromFile(filePath, 0)
                ' The opened workspace is converted by the base class's GetFeatureWorkspace, and
                ' any failure along the way returns Nothing.
                workspace = MyBase.GetFeatureWorkspace(wspace)
            Catch ex As Exception
                workspace = Nothing
            End Try

            Return workspace
        End Function

        Public Overloads Function GetWorkspace(ByVal geodatabasePath As String) As IWorkspace
            Dim workspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
            Dim arcFactory As ArcObjectsFactory = New ArcObjectsFactory()
            Dim factory As IWorkspaceFactory = arcFactory.AccessFactory
            Try
                ' Exceptions are swallowed, so a bad path returns Nothing.
                workspace = factory.OpenFromFile(geodatabasePath, 0)
            Catch ex As Exception
            End Try
            Return workspace
        End Function
        ''' <summary>
        ''' Creates a new instance of a workspace (For File Type connections)
        ''' </summary>
        Public Overrides Function CreateWorkspace(ByVal propertySet As IPropertySet) As IWorkspace
            Dim arcFactory As ArcObjectsFactory = New ArcObjectsFactory()
            Try
                Dim factory As IWorkspaceFactory = arcFactory.AccessFactory
                ' The DATABASE value set by SetPropertySet is opened as an existing file, and a
                ' missing file or key lands in the Catch and returns Nothing.
                Return factory.OpenFromFile(propertySet.GetProperty("DATABASE").ToString, 0)
            Catch ex As Exception
                Return Nothing
            Finally
                arcFactory = Nothing
            End Try
        End Function

        Public Overrides Function GetWorkspace(ByVal datasetName As IDatasetName) As IWorkspace
            Dim arcFactory As ArcObjectsFactory = New ArcObjectsFactory()
            Try
                Dim factory As IWorkspaceFactory = arcFactory.AccessFactory
                ' Only the DATABASE path is taken from the name's connection properties and opened
                ' from file, so other connection properties play no part.
                Return factory.OpenFromFile(datasetName.WorkspaceName.ConnectionProperties.GetProperty("DATABASE").ToString, 0)
            Catch ex As Exception
                Return Nothing
            Finally
                arcFactory = Nothing
            End Try
        End Function

        Public Overrides Function GetWorkspaceName(ByVal sourceWorkspace As IWorkspace) As IWorkspaceName
            Dim workspaceName As IWorkspaceName
            workspaceName = New WorkspaceName()
            With workspaceName
                .ConnectionProperties = sourceWorkspace.ConnectionProperties
                ' The ProgID is fixed to the Access factory one regardless of the source
                ' workspace's kind.
                .WorkspaceFactoryProgID = "esriDataSourcesGDB.AccessWorkspaceFactory.1"
            End With
            Return workspaceName
        End Function

        Public Overrides Function GetRasterWorkspaceEx(ByVal workspace As IWorkspace) As IRasterWorkspaceEx
            Dim arcFactory As ArcObjectsFactory = New ArcObjectsFactory()
            Dim factory As IWorkspaceFactory = Nothing
            factory = arcFactory.AccessFactory

            ' There is no Catch here, so an open failure, or a workspace without
            ' IRasterWorkspaceEx at the implicit conversion, propagates to the caller.
            Return factory.Open(workspace.ConnectionProperties, 0)
        End Function


    End Class
End Namespace
