' Opens and creates file geodatabase workspaces, treating a geodatabase as a folder path. A path
' becomes an IPropertySet holding a DATABASE entry through SetPropertySet. The string and
' DirectoryInfo overloads of CreateWorkspace funnel into the property-set override, which makes
' any missing parent folder, creates the geodatabase if needed and opens it through the file
' geodatabase factory. Other members open workspaces from connection properties, list dataset
' names into a Hashtable or build workspace names, and most failures are caught and turned into
' Nothing or an empty result rather than thrown.
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Namespace Workspace
    Public Class FileWorkspace
        Inherits Workspace

        Public Function SetPropertySet(ByVal databasePath As String) As IPropertySet
            ' Create a propertySet to pass as a parameter in the
            ' CreateWorkspaceName() method.
            Dim propertySet As IPropertySet = New PropertySet()
            ' CreateWorkspace reads this same DATABASE key back, so the key text must match on
            ' both sides.
            propertySet.SetProperty("DATABASE", databasePath)
            Return propertySet
        End Function

        Public Function CreateWorkspaceName(ByVal fileGDB As String) As IWorkspaceName
            ' Use the workspace factory to create an IWorkspaceName object.
            Dim workspaceName As IWorkspaceName = New WorkspaceName()
            ' DirectoryInfo resolves the path: for C:\data\roads.gdb, PathName becomes
            ' C:\data\roads.gdb and BrowseName becomes roads.gdb.
            Dim fileGDBInfo As New DirectoryInfo(fileGDB)

            Dim workspaceFactoryProgID As String = "esriDataSourcesGDB.FileGDBWorkspaceFactory.1"
            workspaceName.WorkspaceFactoryProgID = workspaceFactoryProgID
            workspaceName.PathName = fileGDBInfo.FullName
            workspaceName.BrowseName = fileGDBInfo.Name
            Return workspaceName
        End Function
        ''' <summary>
        ''' Creates a new instance of a workspace (For File Type connections)
        ''' </summary>
        Public Overrides Function CreateWorkspace(ByVal propertySet As IPropertySet) As IWorkspace
            Dim arcFactory As ArcObjectsFactory = New ArcObjectsFactory()
            Dim workspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
            Try

                Dim directory As DirectoryInfo = New DirectoryInfo(propertySet.GetProperty("DATABASE").ToString)

                Dim factory As IWorkspaceFactory
                If Not directory.Exists Then
                    ' Only the parent folder is made here because factory.Create below makes the
                    ' geodatabase folder itself. A path at a drive root has no parent, so this
                    ' throws and the method returns Nothing.
                    directory.Parent.Create()
                End If

                factory = arcFactory.FileFactory
                If Not WorkspaceFactory.IsFileDatabaseWorkspaceFactory(directory) Then
                    ' The new geodatabase is created inside the parent folder and named after the
                    ' last path segment, so the path opened below matches directory.FullName.
                    factory.Create(directory.Parent.FullName, directory.Name, Nothing, 0)

                End If
                workspace = factory.OpenFromFile(directory.FullName, 0)
                arcFactory = Nothing
            Catch ex As Exception
                ' Any failure, including a missing DATABASE property or a failed create or open,
                ' yields Nothing, so callers must test the result.
                workspace = Nothing

            Finally
                arcFactory = Nothing
            End Try
            Return workspace
        End Function

        Public Overloads Function CreateWorkspace(ByVal destinationPath As String) As IWorkspace
            Dim fileworkspace As New FileWorkspace()
            ' A separate FileWorkspace only builds the property set, and the open itself runs
            ' through this instance's CreateWorkspace override.
            Return CreateWorkspace(fileworkspace.SetPropertySet(destinationPath))
        End Function

        Private Function GetGeodatabaseWorkspace(ByVal dataset As IDataset) As ESRI.ArcGIS.Geodatabase.IWorkspace
            Dim localWorkspace As IWorkspace
            Dim arcFactory As ArcObjectsFactory = New ArcObjectsFactory()

            localWorkspace = arcFactory.FileFactory.Open(dataset.Workspace.ConnectionProperties, 0)
            Return localWorkspace
        End Function

        Public Overrides Function GetRasterWorkspaceEx(ByVal workspace As IWorkspace) As IRasterWorkspaceEx
            Dim arcFactory As ArcObjectsFactory = New ArcObjectsFactory()
            Dim factory As IWorkspaceFactory = Nothing
            factory = arcFactory.FileFactory

            ' The workspace is reopened from its connection properties through the file
            ' geodatabase factory. The result is converted to IRasterWorkspaceEx on return, which
            ' throws InvalidCastException if the opened workspace lacks that interface.
            Return factory.Open(workspace.ConnectionProperties, 0)
        End Function

        Public Function GetDataSetNamesInWorkspace(ByVal WorkspaceFactory As IWorkspaceFactory, ByVal directory As DirectoryInfo, ByVal datasettype As esriDatasetType) As Hashtable
            ' Where a datasetname of type (datasettype) exists it is added to the hashtable
            ' with its key being its name.
            Dim dataSetNameHashtable As New Hashtable
            Dim workspace As IWorkspace

            Try
                workspace = WorkspaceFactory.OpenFromFile(directory.FullName, 0)
            Catch
                ' An unopenable folder is treated as having no datasets, so the method returns an
                ' empty Hashtable instead of failing.
                workspace = Nothing
            End Try

            If Not workspace Is Nothing Then
                ' Look for the dataset names in the specified workspace
                ' and add each one into the hashtable.
                Dim datasetNames As IEnumDatasetName = workspace.DatasetNames(datasettype)
                Dim datasetName As IDatasetName = datasetNames.Next()

                While Not datasetName Is Nothing
                    ' Hashtable.Add throws ArgumentException on a repeated key, so two datasets
                    ' reporting the same name end the method with an exception.
                    dataSetNameHashtable.Add(datasetName.Name, datasetName)
                    datasetName = datasetNames.Next()
                End While
            End If

            Return dataSetNameHashtable
        End Function

        Public Overloads Function CreateWorkspace(ByVal directory As DirectoryInfo) As IWorkspace
            Dim propertySet As IPropertySet = SetPropertySet(directory.FullName)
            Dim workspace As IWorkspace = CreateWorkspace(propertySet)
            Return workspace
        End Function
        Public Overrides Function GetWorkspace(ByVal datasetName As IDatasetName) As IWorkspace
            Dim arcFactory As ArcObjectsFactory = New ArcObjectsFactory()
            Try
                Dim factory As IWorkspaceFactory = arcFactory.FileFactory
                Return factory.Open(datasetName.WorkspaceName.ConnectionProperties, 0)
            Catch ex As Exception
                Return Nothing
            Finally
                arcFactory = Nothing
            End Try
        End Function
        Public Overloads Function GetWorkspace(ByVal geodatabasePath As String) As IWorkspace
            Dim workspace As ESRI.ArcGIS.Geodatabase.IWorkspace = Nothing
            Dim arcFactory As ArcObjectsFactory = New ArcObjectsFactory()
            Dim factory As IWorkspaceFactory = arcFactory.FileFactory
            Try
                workspace = factory.OpenFromFile(geodatabasePath, 0)
            Catch ex As Exception
            End Try
            Return workspace
        End Function


        Public Overrides Function GetWorkspaceName(ByVal sourceWorkspace As IWorkspace) As IWorkspaceName
            Dim workspaceName As IWorkspaceName
            workspaceName = New WorkspaceName()
            With workspaceName
                .ConnectionProperties = sourceWorkspace.ConnectionProperties
                ' The factory ProgID is fixed to the file geodatabase one whatever kind of
                ' workspace is passed in, and only the connection properties come from the source.
                .WorkspaceFactoryProgID = "esriDataSourcesGDB.FileGDBWorkspaceFactory.1"
            End With
            Return workspaceName
        End Function
    End Class
End Namespace
