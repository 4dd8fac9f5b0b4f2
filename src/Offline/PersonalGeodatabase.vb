' Prepares a personal (MDB) geodatabase as a copy target. The source MDB is opened, and an MDB of
' the same file name is created in the folder that mirrors its source folder under ToDirectory.
' Both workspaces and their names are stored on the Geodatabase base class for its copy methods.
' The Copy functions delegate to the base class; CopyRasterDataset turns the base result into True
' when it is not Nothing.
Imports System.IO

Imports Galrono.Compass.BusinessLayer

Imports ESRI.ArcGIS.Geodatabase

Namespace Offline
	Public Class PersonalGeodatabase

		Inherits Offline.Geodatabase

#Region " Constructor "
		''' <summary>
		''' Creates a destination MDB to copy to.
		''' </summary>
		''' <param name="dataset">The dataset in the personal geodatabase to copy.</param>
		''' <param name="datasetName"></param>
		''' <param name="toDirectory"></param>
		''' <remarks></remarks>
		Public Sub New(ByVal dataset As IDataset, ByVal datasetName As IDatasetName, ByVal toDirectory As DirectoryInfo)
			MyBase.New(toDirectory, dataset, datasetName)
			Me.ToDatasetNameString = Me.Dataset.BrowseName
			' The source MDB path comes from the DATABASE connection property of the dataset's
			' open workspace.
			SetupWorkspaces(dataset.Workspace.ConnectionProperties.GetProperty("DATABASE").ToString(), toDirectory)
		End Sub

		Public Sub New(ByVal fromFilePath As String, ByVal toDirectory As DirectoryInfo, ByVal datasetNameString As String)
			MyBase.New(toDirectory, datasetNameString)

			Me.ToDatasetNameString = datasetNameString
			SetupWorkspaces(fromFilePath, toDirectory)
		End Sub

		''' <summary>
		''' Order matters: FromFilePath feeds FromWorkspace, and TargetPath must be created before
		''' ToWorkspace is opened on it.
		''' </summary>
		Private Sub SetupWorkspaces(ByVal sourceFilePath As String, ByVal targetDirectory As DirectoryInfo)
			'Workspaces
			Dim personalWorkspace As New Workspace.PersonalWorkspace()

			Me.FromFilePath = sourceFilePath
			Me.FromWorkspace = personalWorkspace.GetWorkspace(Me.FromFilePath)
			Me.FromWorkspaceName = personalWorkspace.GetWorkspaceName(Me.FromWorkspace)

			Me.TargetPath = Me.CreateDestinationGeodatabase(New System.IO.FileInfo(Me.FromFilePath), targetDirectory)

			Me.ToWorkspace = personalWorkspace.GetWorkspace(Me.TargetPath)
			Me.ToWorkspaceName = personalWorkspace.GetWorkspaceName(Me.ToWorkspace)
		End Sub

		Private Function CreateDestinationGeodatabase(ByVal sourceFile As FileInfo, ByVal targetDirectory As DirectoryInfo) As String
			Return Me.CreateMDB(Me.GetPersonalDatabaseFileName(sourceFile))
		End Function

		Private Function GetPersonalDatabaseFileName(ByVal sourceFile As FileInfo) As String
			Dim lDirectoryInfo As New DirectoryInfo(sourceFile.DirectoryName)
			' For example, a source C:\Data\city.mdb yields the combined path for C:\Data and
			' ToDirectory followed by \city.mdb.
			Return Common.IO.FileSystem.GetCombinedPath(lDirectoryInfo, Me.ToDirectory) & "\" & sourceFile.Name
		End Function


		Protected Function CreateMDB(ByVal newPath As String) As String
			'Create a geodatabase workspace factory. 
			Dim factory As New Workspace.ArcObjectsFactory()
			Dim targetFile As FileInfo = New FileInfo(newPath)
			Dim workspaceFactory As IWorkspaceFactory = factory.AccessFactory

			If Not targetFile.Directory.Exists Then targetFile.Directory.Create()
			' An existing MDB at the target is reused, so several datasets from one source MDB
			' share the same copy; the factory gets the folder with a trailing backslash plus the
			' file name.
			If Not targetFile.Exists Then
				workspaceFactory.Create(targetFile.DirectoryName & "\", targetFile.Name, Nothing, 0)
			End If

			workspaceFactory = Nothing

			factory = Nothing
			Return targetFile.FullName
		End Function


#End Region

#Region "Copy Datasets"

		Public Overloads Function CopyRasterDataset() As Boolean
			Return Not MyBase.CopyRasterDataset() Is Nothing
		End Function

		Public Overloads Function CopyFeatureClass() As Boolean
			Return MyBase.CopyFeatureClass()
		End Function

		Public Overloads Function CopyRasterCatalog() As Boolean
			Return MyBase.CopyRasterCatalog()
		End Function

		Public Overloads Function CopyFeaturedataset() As Boolean
			Return MyBase.CopyFeaturedataset()
		End Function

#End Region

	End Class
End Namespace
