' Holds the destination root shared by the offline copiers and provides shared helpers that
' repoint a layer's data source name after a copy. Subclasses set ToDirectory through the base
' constructor and may record FromFilePath. The RepathDatasetWorkspace overloads are chosen by
' argument types. Callers in Layer pass the layer object itself as the dataset, which is why each
' overload can cast it to IDataLayer.
Imports Galrono.Compass.BusinessLayer

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace Offline
	Public MustInherit Class Repath

#Region " Fields "

		Protected m_ToDirectory As System.IO.DirectoryInfo
		Protected m_FromFilePath As String
		Protected m_CombinedPath As IO.DirectoryInfo

#End Region

#Region " Constructors "
		Protected Sub New()
		End Sub

		Protected Sub New(ByVal toDirectory As IO.DirectoryInfo)
			Me.ToDirectory = toDirectory
		End Sub

#End Region

		''' <summary>
		''' The path that the data is copied from.
		''' </summary>
		Public Property FromFilePath() As String
			Get
				Return Me.m_FromFilePath
			End Get
			Set(ByVal value As String)
				Me.m_FromFilePath = value
			End Set
		End Property

		Protected Function GetCombinedPath(ByVal sourceDirectory As IO.DirectoryInfo, ByVal ToDirectory As IO.DirectoryInfo) As String
			Return Common.IO.FileSystem.GetCombinedPath(sourceDirectory, ToDirectory)
		End Function


		Public Property ToDirectory() As System.IO.DirectoryInfo
			Get
				Return Me.m_ToDirectory
			End Get
			Set(ByVal value As System.IO.DirectoryInfo)
				Me.m_ToDirectory = value
			End Set
		End Property

	End Class

	Public Class RepathDatasetWorkspace

		''' <summary>
		''' Keeps the existing factory ProgID, sets BrowseName from the dataset and PathName to
		''' targetPath. If the layer has no data source name nothing changes, and any exception is
		''' swallowed, so a failure leaves the layer's source as it was.
		''' </summary>
		Public Shared Sub SetDatasetWorkspaceName(ByVal dataset As IDataset, ByVal targetPath As String)
			Dim dataLayer As IDataLayer = DirectCast(dataset, IDataLayer)
			Dim datasetName As IDatasetName = dataLayer.DataSourceName
			Dim newWorkspaceName As IWorkspaceName

			Try
				If datasetName IsNot Nothing Then
					'create a new workspace name object
					newWorkspaceName = New WorkspaceName()
					newWorkspaceName.WorkspaceFactoryProgID = datasetName.WorkspaceName.WorkspaceFactoryProgID
					newWorkspaceName.BrowseName = dataset.BrowseName 'i.e. parcel
					newWorkspaceName.PathName = targetPath

					'assign the new workspace name information to the dataset object
					datasetName.WorkspaceName = newWorkspaceName
				End If
			Catch ex As Exception
				'exceptions are not thrown back up the chain
			Finally
				newWorkspaceName = Nothing
			End Try

		End Sub

		''' <summary>
		''' PathName comes from the dataset's current workspace, and BrowseName is targetPath's file
		''' name minus its last four characters: "parcels.mdb" (11 characters) gives "parcels".
		''' Names shorter than four characters make Substring throw.
		''' </summary>
		Public Shared Sub SetDatasetWorkspaceName(ByVal datasetName As IDatasetName, ByVal dataset As IDataset, ByVal targetPath As String, ByVal toDatasetNameString As String, ByVal workspaceFactoryID As String)
			Dim targetFileInfo As New System.IO.FileInfo(targetPath)
			Dim destinationWorkspaceName As IWorkspaceName = New WorkspaceName()
			destinationWorkspaceName.WorkspaceFactoryProgID = workspaceFactoryID
			destinationWorkspaceName.PathName = dataset.Workspace.PathName
			destinationWorkspaceName.BrowseName = targetFileInfo.Name.Substring(0, targetFileInfo.Name.Length - 4)
			datasetName.WorkspaceName = destinationWorkspaceName
			datasetName.Name = toDatasetNameString
		End Sub

		''' <summary>
		''' The supplied workspace name is attached first, and then its PathName and BrowseName are
		''' set through the data source name; newDatasetName becomes both the workspace BrowseName
		''' and the dataset Name.
		''' </summary>
		Public Shared Sub SetDatasetWorkspaceName(ByVal dataset As IDataset, ByVal targetPath As String, ByVal newWorkspaceName As IWorkspaceName, ByVal newDatasetName As String)
			Dim lData As IDataLayer = CType(dataset, IDataLayer)
			Dim datasetName As IDatasetName = CType(lData.DataSourceName, IDatasetName)
			datasetName.WorkspaceName = newWorkspaceName ' sets name objects workspacename to equal that of the input name objects workspacename
			datasetName.WorkspaceName.PathName = targetPath ' sets name object path and browsename to new values
			datasetName.WorkspaceName.BrowseName = newDatasetName
			datasetName.Name = newDatasetName
		End Sub

		''' <summary>
		''' Only PathName changes, recomputed as the dataset's current workspace folder mirrored
		''' under toDirectory; the factory ProgID and browse name stay as they were.
		''' </summary>
		Public Shared Sub SetDatasetWorkspaceName(ByVal dataset As IDataset, ByVal toDirectory As IO.DirectoryInfo)
			Dim dataLayer As IDataLayer = CType(dataset, IDataLayer)
			Dim datasetName As IDatasetName = CType(dataLayer.DataSourceName, IDatasetName)

			datasetName.WorkspaceName.PathName = Common.IO.FileSystem.GetCombinedPath( _
				 New IO.DirectoryInfo(dataset.Workspace.PathName), toDirectory)
		End Sub
	End Class
End Namespace
