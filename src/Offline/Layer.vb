' Moves the data behind one map layer into an offline folder tree and points the layer at the
' copy. Repath is the entry point: it picks a handler from the layer's interfaces, and for dataset
' layers RepathDataset picks again by dataset type and workspace type. Each handler copies the
' source through a geodatabase, file-system, coverage or ArcObjects helper. It then rewrites the
' layer's data source name, mostly through the shared RepathDatasetWorkspace methods. The search
' geometry given to Repath is kept in a field, reaches only the geodatabase feature class copy,
' and must be set before any handler runs.
Imports System.IO

Imports Galrono.Compass.BusinessLayer
Imports Galrono.Compass.Map.Arccommon.Workspace


Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace Offline
	''' <summary>
	''' Repaths an ILayer to the ToDirectory specified in the constructor.
	''' </summary>
	Public Class Layer

		Inherits Offline.Repath

#Region " Constructor "

		Public Sub New(ByVal toDirectory As DirectoryInfo)
			MyBase.New(toDirectory)
		End Sub

#End Region

#Region " Repath Dataset "

		''' <summary>
		''' Holds the geometry from the latest Repath call until GeodatabaseFeatureClass hands it to
		''' the copier; it can be Nothing, as when MXDFile repaths without a spatial reference.
		''' </summary>
		Private m_SearchGeometry As IGeometry
		''' <summary>
		''' Repaths an ILayer that has an IDataset to the ToDirectory specified in the constructor.
		''' </summary>
		''' <param name="layer"></param>
		''' <remarks></remarks>
		Public Sub Repath(ByVal layer As ILayer, ByVal searchgeometry As IGeometry)
			m_SearchGeometry = searchgeometry
			' IDataset is tested first, so a layer that also exposes ICadLayer or ITinLayer takes
			' the dataset path; a layer matching none of the three is left unchanged.
			If TypeOf layer Is IDataset Then
				' The layer object itself is passed on as the dataset, which is why later steps
				' can cast that same object back to IDataLayer to change its data source.
				Dim lDataset As IDataset = DirectCast(layer, IDataset)
				Me.RepathDataset(layer, lDataset)
			ElseIf TypeOf layer Is ICadLayer Then
				Me.CAD(DirectCast(layer, ICadLayer))
			ElseIf TypeOf layer Is ITinLayer Then
				Me.TinLayer(DirectCast(layer, ITinLayer))
			End If
		End Sub

		Private Sub RepathDataset(ByVal layer As ILayer, ByVal dataset As IDataset)
			Dim datasetName As IDatasetName = dataset.FullName
			' Only feature classes, raster datasets and raster catalogs are copied; any other
			' dataset type falls through and the layer keeps its source. Raster catalogs always
			' take the geodatabase route, with no workspace type check.
			Select Case datasetName.Type
				Case esriDatasetType.esriDTFeatureClass
					Select Case datasetName.WorkspaceName.Type
						' File-system workspaces are copied as files; every other workspace type
						' goes to a file or personal geodatabase copier.
						Case esriWorkspaceType.esriFileSystemWorkspace
							Me.FileBasedFeatureClass(dataset, datasetName)
						Case Else
							Me.GeodatabaseFeatureClass(dataset, datasetName)
					End Select
				Case esriDatasetType.esriDTRasterDataset
					Select Case datasetName.WorkspaceName.Type
						Case esriWorkspaceType.esriFileSystemWorkspace
							Me.FileBasedRasterDataset(dataset, datasetName)
						Case Else
							Me.GeodatabaseRasterDataset(dataset, datasetName)
					End Select
				Case esriDatasetType.esriDTRasterCatalog
					Me.GeodatabaseRasterCatalog(dataset, datasetName)
			End Select

		End Sub

		''' <summary>
		''' Copies a raster catalog through a geodatabase copier, then repoints the layer using the
		''' target path, workspace name and dataset name that the copier exposes.
		''' </summary>
		Private Sub GeodatabaseRasterCatalog(ByVal dataset As IDataset, ByVal datasetName As IDatasetName)
			Dim targetGeodatabase As Geodatabase = Nothing

			' The workspace factory description picks the copier: if its lowercased text contains
			' "personal" (IndexOf 0 or more) a personal geodatabase copier is used, for any other
			' description a file geodatabase copier; "Personal Geodatabase" gives index 0 and so
			' the personal branch.
			If datasetName.WorkspaceName.WorkspaceFactory.WorkspaceDescription(False).ToLower().IndexOf("personal") < 0 Then
				targetGeodatabase = New Galrono.Compass.Map.Arccommon.Offline.FileGeodatabase(dataset, datasetName, Me.ToDirectory)
			Else
				targetGeodatabase = New Galrono.Compass.Map.Arccommon.Offline.PersonalGeodatabase(dataset, datasetName, Me.ToDirectory)
			End If

			targetGeodatabase.CopyRasterCatalog()

			'assign the new dataset workspace name information to the layer
			RepathDatasetWorkspace.SetDatasetWorkspaceName(dataset, targetGeodatabase.TargetPath, targetGeodatabase.ToWorkspaceName, targetGeodatabase.ToDatasetNameString)
		End Sub

		Private Sub GeodatabaseFeatureClass(ByVal dataset As IDataset, ByVal datasetName As IDatasetName)

			Dim targetGeodatabase As IGeodatabase = Nothing
			If datasetName.WorkspaceName.WorkspaceFactory.WorkspaceDescription(False).ToLower().IndexOf("personal") < 0 Then
				targetGeodatabase = New Galrono.Compass.Map.Arccommon.Offline.FileGeodatabase(dataset, datasetName, Me.ToDirectory)
			Else
				targetGeodatabase = New Galrono.Compass.Map.Arccommon.Offline.PersonalGeodatabase(dataset, datasetName, Me.ToDirectory)
			End If

			' The search geometry must be assigned before CopyFeatureClass runs; feature classes
			' are the only copies that receive it.
			targetGeodatabase.SearchGeometry = m_SearchGeometry
			targetGeodatabase.CopyFeatureClass()

			'assign the new dataset workspace name information to the layer
			RepathDatasetWorkspace.SetDatasetWorkspaceName(dataset, targetGeodatabase.TargetPath, targetGeodatabase.ToWorkspaceName, targetGeodatabase.ToDatasetNameString)
		End Sub

		''' <summary>
		''' Copies a file-based raster into the mirrored folder under ToDirectory unless a file of
		''' the same name is already there, then reopens it from the target so the layer's data
		''' source points at the copy.
		''' </summary>
		Public Sub FileBasedRasterDataset(ByVal dataset As IDataset, ByVal datasetName As IDatasetName)
			Dim factory As New ArcObjectsFactory()
			'We found out that the code does not copy 
			'rasters correctly of they are in their own folder...
			'We reasoned that if the offline/online files had all the related files together
			' regardless of how much nesting there was, then copying single files rather 
			'than whole folders would solve the problem

			Dim rasterFactory As IWorkspaceFactory = factory.RasterWorkspaceFactory
			Dim _data As IDataLayer = dataset
			Dim _theFile As System.IO.FileInfo
			Dim rasterWorkspace As IRasterWorkspace
			Dim datasetAlreadyExists As Boolean = False

			' Recorded on the base class; the target folder below is derived from this source
			' workspace path.
			Me.FromFilePath = dataset.Workspace.PathName
			Dim fromWorkspace As IRasterWorkspace = _
				rasterFactory.OpenFromFile(dataset.Workspace.PathName, 0)


			' The source raster is opened by BrowseName, while the existence check, the copy and
			' the reopen all use Name.
			Dim fromDataset As IRasterDataset = fromWorkspace.OpenRasterDataset(dataset.BrowseName)

			_theFile = New System.IO.FileInfo(Me.FromFilePath & "\" & dataset.Name)

			Dim targetDirectory As String = Common.IO.FileSystem.GetCombinedPath( _
				 New IO.DirectoryInfo(Me.FromFilePath), Me.ToDirectory _
			 )

			'1.Check if the raster already exists, then it doesnt need to be created again
			If System.IO.File.Exists(targetDirectory & "\" & dataset.Name) Then
				datasetAlreadyExists = True
			Else
				If Not System.IO.Directory.Exists(targetDirectory) Then
					System.IO.Directory.CreateDirectory(targetDirectory)
				End If
			End If
			rasterWorkspace = _
				rasterFactory.OpenFromFile(targetDirectory, 0)

			If Not datasetAlreadyExists Then
				fromDataset.Copy(dataset.Name, rasterWorkspace)
			End If

			' Reopening from the target workspace gives a name object for the copy; its FullName
			' becomes the layer's DataSourceName, and the workspace path is then set again through
			' the shared helper.
			Dim _rasterDataset As IRasterDataset = rasterWorkspace.OpenRasterDataset(dataset.Name)
			Dim _dataset As IDataset = _rasterDataset
			_data.DataSourceName = _dataset.FullName

			RepathDatasetWorkspace.SetDatasetWorkspaceName(dataset, _dataset.Workspace.PathName)
		End Sub

		''' <summary>
		''' Uses the same personal/file test, but reads the description from the open workspace
		''' rather than the name object. The file branch calls CopyRasterDatasetSDE; the personal
		''' branch calls CopyRasterDataset and then repoints the layer with the copier's path and
		''' names.
		''' </summary>
		Private Sub GeodatabaseRasterDataset(ByVal dataset As IDataset, ByVal datasetName As IDatasetName)
			Dim targetGeodatabase As Geodatabase = Nothing

			If dataset.Workspace.WorkspaceFactory.WorkspaceDescription(False).ToLower().IndexOf("personal") < 0 Then
				targetGeodatabase = New Galrono.Compass.Map.Arccommon.Offline.FileGeodatabase(dataset, datasetName, Me.ToDirectory)
				targetGeodatabase.CopyRasterDatasetSDE()
			Else
				targetGeodatabase = New Galrono.Compass.Map.Arccommon.Offline.PersonalGeodatabase(dataset, _
						datasetName, Me.ToDirectory)
				targetGeodatabase.CopyRasterDataset()
				RepathDatasetWorkspace.SetDatasetWorkspaceName(dataset, targetGeodatabase.TargetPath, targetGeodatabase.ToWorkspaceName, targetGeodatabase.ToDatasetNameString)
			End If

		End Sub
#End Region

		''' <summary>
		''' Names that are not IFeatureClassName are skipped. Select Case True runs the first
		''' matching branch: shapefile category on the name, then CAD or SDC category on the
		''' dataset, then a feature dataset whose category is exactly "coverage"; anything else is
		''' left alone.
		''' </summary>
		Private Sub FileBasedFeatureClass(ByVal dataset As IDataset, ByVal datasetName As IDatasetName)
			Dim featureClassName As IFeatureClassName
			Dim featureDatasetName As IDatasetName
			Dim exportPath As String = String.Empty
			featureDatasetName = Nothing

			If TypeOf datasetName Is IFeatureClassName Then
				featureClassName = datasetName
				featureDatasetName = featureClassName.FeatureDatasetName

				Dim _fileInfo As System.IO.FileSystemInfo
				Select Case True
					Case datasetName.Category.ToLower.IndexOf("shapefile feature class") >= 0
						Me.ShapeFile(dataset, datasetName)
					Case dataset.Category.ToLower().IndexOf("cad") >= 0 OrElse dataset.Category.ToLower().IndexOf("sdc") >= 0
						' The CAD or SDC file is located as the workspace path plus the feature
						' dataset name. exportPath starts empty, and the layer is repointed to the
						' folder of exportPath only when that path exists as a file afterwards.
						Dim fileSystemCopier As New Offline.FileSystem(Me.ToDirectory)
						If (dataset.Category.ToLower().IndexOf("cad") >= 0) Then
							fileSystemCopier.CadDataset(New FileInfo(dataset.Workspace.PathName & "\" & featureDatasetName.Name), exportPath)
						Else
							fileSystemCopier.SdcDataset(New FileInfo(dataset.Workspace.PathName & "\" & featureDatasetName.Name), exportPath)
						End If
						_fileInfo = New FileInfo(exportPath)
						If _fileInfo.Exists Then
							' A string path selects the SetDatasetWorkspaceName overload that
							' keeps the factory ProgID and replaces only the path.
							RepathDatasetWorkspace.SetDatasetWorkspaceName(dataset, CType(_fileInfo, System.IO.FileInfo).Directory.FullName)
						End If

					Case featureDatasetName.Category.ToLower() = "coverage"
						Dim coverageCopier As New Offline.Coverage(Me.ToDirectory)
						' The coverage is copied as a folder; the check below looks for a
						' subfolder named after the feature dataset under exportPath.
						Call coverageCopier.CopyCovererage(New DirectoryInfo(dataset.Workspace.PathName & "\" & featureDatasetName.Name), exportPath)
						_fileInfo = New DirectoryInfo(exportPath & "\" & featureDatasetName.Name)
						If _fileInfo.Exists Then
							' Passing a DirectoryInfo selects the overload that recomputes the
							' path from the dataset's current workspace folder combined with
							' ToDirectory.
							RepathDatasetWorkspace.SetDatasetWorkspaceName(dataset, Me.ToDirectory)

						End If
					Case Else
				End Select
			End If
		End Sub

#Region " Copy Layers "


		''' <summary>
		''' Copies the layer's CAD drawing file into the mirrored folder under ToDirectory unless a
		''' file of that name is already there, then opens the drawing from the target folder and
		''' assigns it to the layer, so the layer reads the copy.
		''' </summary>
		Public Sub CAD(ByRef cadLayer As ICadLayer)
			Dim factory As New ArcObjectsFactory()
			Dim _cadDrawingWorkspace As ICadDrawingWorkspace = Nothing
			Dim _cadDrawingDataset As ICadDrawingDataset
			Dim _cadDrawingWorkspaceFactory As IWorkspaceFactory = Nothing


			Dim _sourceDataset As IDataset = cadLayer.CadDrawingDataset

			Dim _sourceFileInfo As New FileInfo( _
												_sourceDataset.Workspace.PathName & "\" & _
												_sourceDataset.BrowseName)

			Dim _targetDirectory As New DirectoryInfo(Common.IO.FileSystem.GetCombinedPath( _
												_sourceFileInfo.Directory, Me.ToDirectory))

			If Not File.Exists(_targetDirectory.FullName & "\" & _sourceFileInfo.Name) Then
				If Not Directory.Exists(_targetDirectory.FullName) Then
					Directory.CreateDirectory(_targetDirectory.FullName)
				End If

				_sourceFileInfo.CopyTo(_targetDirectory.FullName & "\" & _sourceFileInfo.Name)
			End If


			_cadDrawingWorkspaceFactory = factory.CADFactory
			_cadDrawingWorkspace = _
				_cadDrawingWorkspaceFactory.OpenFromFile(_targetDirectory.FullName, 0)

			' The dataset is opened by file name from the target workspace, so the copy step above
			' must have left the file there.
			_cadDrawingDataset = _cadDrawingWorkspace.OpenCadDrawingDataset(_sourceFileInfo.Name)
			cadLayer.CadDrawingDataset = _cadDrawingDataset

			factory = Nothing
		End Sub


		''' <summary>
		''' Copies the tin to the ToDirectory specified in the constructor.
		''' </summary>
		''' <param name="tinLayer">The reference to the tin layer is only to get the properties of the tin layer.</param>
		''' <remarks>ITinLayer is not a IDataset.  This is why the dataset is retrieved seperately.</remarks>
		Public Sub TinLayer(ByRef tinLayer As ITinLayer)
			Dim factory As New Galrono.Compass.Map.Arccommon.Workspace.ArcObjectsFactory()
			' A TIN is stored as a folder, so its source is the workspace path plus the dataset
			' name as a directory; if that folder is absent the layer is left unchanged.
			Dim dataset As IDataset = tinLayer.Dataset
			Dim source As New DirectoryInfo(dataset.Workspace.PathName & "\" & dataset.Name)
			If source.Exists Then

				Dim tin As ITin
				Dim tinWorkspace As ITinWorkspace
				Dim target As New DirectoryInfo(Common.IO.FileSystem.GetCombinedPath(source, Me.ToDirectory))

				If source.Parent IsNot Nothing Then
					Dim layerDirectory As New Layers.Directory()
					' The TIN is copied only when the parent folder's listing from GetArcInfoTins
					' contains the dataset name as a key.
					Dim tinsInDirectory As Hashtable = layerDirectory.GetArcInfoTins(source.Parent)

					If tinsInDirectory IsNot Nothing AndAlso tinsInDirectory.Contains(dataset.Name) Then
						'Copy the tin.
						Dim tinFactory As IWorkspaceFactory = factory.TinWorkspaceFactory
						' The source workspace is the parent folder, and the TIN is opened there
						' by its folder name.
						Dim tinSourceWorkspace As IWorkspace = tinFactory.OpenFromFile(source.Parent.FullName, 0)
						tinWorkspace = CType(tinSourceWorkspace, ITinWorkspace)

						Dim fromTIN As ITin = tinWorkspace.OpenTin(source.Name)

						' SaveAs writes the TIN folder itself, so only the parent needs to exist;
						' the True argument lets it overwrite an existing TIN.
						If Not target.Parent.Exists Then
							target.Parent.Create()
						End If

						fromTIN.SaveAs(target.FullName, True)

						Dim dataLayer As IDataLayer
						Dim datasetName As IDatasetName
						Dim tinWorkspaceName As IWorkspaceName

						tinFactory = factory.TinWorkspaceFactory
						' The target parent is opened as a TIN workspace to get the saved copy,
						' opened by the original dataset name.
						tinSourceWorkspace = tinFactory.OpenFromFile(target.Parent.FullName, 0)
						tinWorkspace = CType(tinSourceWorkspace, ITinWorkspace)
						tin = tinWorkspace.OpenTin(dataset.Name)

						'change the datasource
						dataLayer = CType(tinLayer, IDataLayer)
						datasetName = dataLayer.DataSourceName

						' A fresh workspace name with the TIN factory ProgID and the target path
						' is stored on the layer's data source name before the layer's Dataset is
						' swapped to the copied TIN.
						tinWorkspaceName = New WorkspaceNameClass()
						tinWorkspaceName.PathName = tinSourceWorkspace.PathName
						tinWorkspaceName.BrowseName = dataset.BrowseName

						tinWorkspaceName.WorkspaceFactoryProgID = "esriDataSourcesFile.TinWorkspaceFactory.1"
						datasetName.WorkspaceName = tinWorkspaceName

						'change the dataset of the tin layer to the new tin.
						tinLayer.Dataset = tin

					End If
				End If
			End If

			factory = Nothing
		End Sub


		''' <summary>
		''' Using the ToDirectory member copies the shapefile from the FromDirectory
		''' </summary>
		''' <param name="dataset"></param>
		''' <param name="datasetName"></param>
		''' <remarks></remarks>
		Public Sub ShapeFile(ByVal dataset As IDataset, ByVal datasetName As IDatasetName)
			' The shapefile's workspace folder is mirrored under ToDirectory to give the folder
			' the layer is repointed to.
			Dim _fromDirectory As New DirectoryInfo(dataset.Workspace.PathName)
			Dim _toDirectory As New DirectoryInfo(Common.IO.FileSystem.GetCombinedPath(_fromDirectory, Me.ToDirectory))
			Dim _fileSystem As New Galrono.Compass.Map.Arccommon.Offline.FileSystem(Me.ToDirectory)
			Dim exportPath As String = String.Empty
			' The source is found as BrowseName plus ".shp" in the workspace folder. The layer is
			' repointed to the folder CopyFiles copies into, as a shapefile workspace is its folder.
			_fileSystem.CopyFiles(New System.IO.FileInfo( _
					dataset.Workspace.PathName & "\" & _
					dataset.BrowseName & ".shp" _
				), exportPath)

			RepathDatasetWorkspace.SetDatasetWorkspaceName(dataset, _toDirectory.FullName)
		End Sub
#End Region
	End Class
End Namespace
