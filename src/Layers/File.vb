' Turns single files into ArcObjects layers: CAD drawings, shapefiles, raster images, ASCII grids
' and SDC files. Each method opens the file's directory as a workspace and the file as a dataset
' inside it. Instance methods get factories and new layers from ArcFactory, which builds a default
' ArcObjectsFactory on first use; the shared LoadFile and DatasetLayer take the factory as an
' argument instead. Error handling differs per method: several return Nothing or an empty layer,
' while GetCADDrawingLayer and GetASCRasterLayer let exceptions reach the caller.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.IO
Imports Galrono.Compass.Map.Arccommon.Workspace
Imports Galrono.Compass.Map.Arccommon.Dataset
Imports ESRI.ArcGIS.GeoAnalyst

Namespace Layers
    Public Class File

        Private m_ArcFactory As IArcObjectsFactory

        Public Sub New(ByVal arcFactory As IArcObjectsFactory)
            m_ArcFactory = arcFactory
        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Same lazy default as in Layers.Directory: the first read creates an ArcObjectsFactory
        ''' when none was passed or set.
        ''' </summary>
        Public Property ArcFactory() As IArcObjectsFactory
            Get
                If m_ArcFactory Is Nothing Then
                    m_ArcFactory = New ArcObjectsFactory
                End If

                Return m_ArcFactory
            End Get
            Set(ByVal value As IArcObjectsFactory)
                m_ArcFactory = value
            End Set
        End Property

        ''' <summary>
        ''' Opens the drawing as a feature dataset named after the file, in a CAD workspace on its
        ''' directory. Returns a CadFeatureLayer for the first feature-class subset whose name
        ''' matches featureClassName, ignoring case. The result is Nothing if the workspace cannot
        ''' be opened or nothing matches; an error opening the feature dataset itself is not caught.
        ''' </summary>
        Public Function GetCadFeatureClassLayer(ByVal featureClassName As String, ByVal file As FileInfo) As IFeatureLayer

            Dim featureLayer As IFeatureLayer = Nothing

            Dim workspace As IWorkspace
            Dim featureWorkspace As IFeatureWorkspace
            Dim featureDataset As IFeatureDataset
            Dim enumDataset As IEnumDataset
            Dim dataset As IDataset

            Try
                workspace = ArcFactory.CADFactory.OpenFromFile(file.DirectoryName, 0)
            Catch
                workspace = Nothing
            End Try

            If workspace IsNot Nothing Then
                featureWorkspace = DirectCast(workspace, IFeatureWorkspace)
                featureDataset = featureWorkspace.OpenFeatureDataset(file.Name)

                enumDataset = featureDataset.Subsets
                ' Reset puts the enumerator on its first subset before the walk starts.
                enumDataset.Reset()
                dataset = enumDataset.Next

                While dataset IsNot Nothing
                    ' ToLower on both sides makes the match case-insensitive, so "Polyline"
                    ' matches "polyline"; Exit While keeps the first match.
                    If TypeOf (dataset) Is IFeatureClass AndAlso dataset.Name.ToLower() = featureClassName.ToLower Then
                        featureLayer = New CadFeatureLayer()
                        featureLayer.FeatureClass = DirectCast(dataset, IFeatureClass)
                        featureLayer.Name = dataset.Name
                        Exit While
                    End If
                    dataset = enumDataset.Next()
                End While
            End If

            Return featureLayer
        End Function

        ''' <summary>
        ''' Works like GetCadFeatureClassLayer but collects every feature-class subset into a new,
        ''' unnamed GroupLayer. Returns Nothing when the CAD workspace cannot be opened, and an
        ''' empty group when the drawing has no feature classes.
        ''' </summary>
        Public Function GetCadGroupLayer(ByVal file As FileInfo) As IGroupLayer


            Dim groupLayer As IGroupLayer = Nothing
            Dim featureLayer As IFeatureLayer

            Dim workspace As IWorkspace
            Dim featureWorkspace As IFeatureWorkspace
            Dim featureDataset As IFeatureDataset
            Dim enumDataset As IEnumDataset
            Dim dataset As IDataset

            Try
                workspace = ArcFactory.CADFactory.OpenFromFile(file.DirectoryName, 0)
            Catch
                workspace = Nothing
            End Try

            If workspace IsNot Nothing Then
                featureWorkspace = DirectCast(workspace, IFeatureWorkspace)
                featureDataset = featureWorkspace.OpenFeatureDataset(file.Name)

                groupLayer = New GroupLayer

                enumDataset = featureDataset.Subsets
                enumDataset.Reset()
                dataset = enumDataset.Next


                While dataset IsNot Nothing
                    ' Subsets that are not feature classes get no layer.
                    If TypeOf (dataset) Is IFeatureClass Then
                        featureLayer = New CadFeatureLayer()
                        featureLayer.FeatureClass = DirectCast(dataset, IFeatureClass)
                        featureLayer.Name = dataset.Name

                        groupLayer.Add(featureLayer)
                    End If
                    dataset = enumDataset.Next()
                End While
            End If

            Return groupLayer
        End Function

        ''' <summary>
        ''' Loads the whole drawing as one CadLayer named after the file, rather than splitting it
        ''' into feature classes. Nothing is caught and the workspace is cast directly, so a failed
        ''' open, or a workspace that is not an ICadDrawingWorkspace, throws.
        ''' </summary>
        Public Function GetCADDrawingLayer(ByVal file As FileInfo) As ICadLayer
            Dim passed As Boolean = False
            Dim workspace As ESRI.ArcGIS.Geodatabase.IWorkspace
            Dim cadDrawingDataset As ESRI.ArcGIS.DataSourcesFile.ICadDrawingDataset
            Dim cadDrawingWorkspace As ESRI.ArcGIS.DataSourcesFile.ICadDrawingWorkspace
            Dim cadLayer As ESRI.ArcGIS.Carto.ICadLayer

            workspace = Me.ArcFactory.CADFactory.OpenFromFile(file.DirectoryName, 0)
            cadDrawingWorkspace = DirectCast(workspace, ESRI.ArcGIS.DataSourcesFile.ICadDrawingWorkspace)

            cadDrawingDataset = cadDrawingWorkspace.OpenCadDrawingDataset(file.Name)

            cadLayer = New ESRI.ArcGIS.Carto.CadLayer
            cadLayer.CadDrawingDataset = cadDrawingDataset
            cadLayer.Name = file.Name

            If cadLayer IsNot Nothing Then
                passed = True
            End If

            Return cadLayer

        End Function


        ''' <summary>
        ''' Delegates to the shared LoadFile with the CAD factory, so any failure comes back as
        ''' Nothing.
        ''' </summary>
        Public Function GetCADLayer(ByVal file As FileInfo) As ILayer
            Return LoadFile(ArcFactory.CADFactory, file.DirectoryName, file.Name)
        End Function

        ''' <summary>
        ''' Takes a directory and dataset name instead of a FileInfo and builds factory-made
        ''' FeatureLayers rather than CadFeatureLayers; the group is named after the dataset. The
        ''' workspace open on the next line sits outside the Try, so its errors reach the caller.
        ''' </summary>
        Public Function GetCADDatasetsGroupLayer(ByVal directoryName As String, ByVal name As String) As IGroupLayer

            Dim passed As Boolean
            Dim groupLayer As IGroupLayer = Nothing
            Dim featureLayer As IFeatureLayer

            Dim workspace As IWorkspace = ArcFactory.CADFactory.OpenFromFile(directoryName, 0)
            Dim featureWorkspace As IFeatureWorkspace
            Dim featureDataset As IFeatureDataset
            Dim enumDataset As IEnumDataset
            Dim dataset As IDataset
            ' Errors after the group is created are caught, and the group is returned holding the
            ' layers added up to that point; errors before that return Nothing.
            Try
                If workspace IsNot Nothing Then
                    featureWorkspace = DirectCast(workspace, IFeatureWorkspace)
                    featureDataset = featureWorkspace.OpenFeatureDataset(name)

                    groupLayer = ArcFactory.GroupLayer
                    groupLayer.Name = name

                    enumDataset = featureDataset.Subsets
                    enumDataset.Reset()
                    dataset = enumDataset.Next

                    While dataset IsNot Nothing
                        If TypeOf (dataset) Is IFeatureClass Then
                            featureLayer = ArcFactory.FeatureLayer
                            featureLayer.FeatureClass = DirectCast(dataset, IFeatureClass)
                            featureLayer.Name = dataset.Name

                            groupLayer.Add(featureLayer)
                        End If
                        dataset = enumDataset.Next()
                    End While
                End If

                If groupLayer IsNot Nothing Then
                    passed = True
                End If
            Catch ex As Exception
                passed = False
            End Try

            Return groupLayer
        End Function

        ''' <summary>
        ''' Opens the directory as a shapefile workspace and the feature class by the file's full
        ''' name, and names the layer after the feature class alias. A failure before the factory
        ''' layer is created returns Nothing; a later failure returns that layer as it stands.
        ''' </summary>
        Public Function GetShapeFileFeatureLayer(ByVal file As FileInfo) As IFeatureLayer
            Dim featureWorkspace As IFeatureWorkspace
            Dim featureLayer As IFeatureLayer
            Dim featureClass As IFeatureClass
            Dim passed As Boolean = True
            featureLayer = Nothing
            Try
                featureWorkspace = ArcFactory.ShapefileFactory.OpenFromFile(file.DirectoryName, 0)
                featureClass = featureWorkspace.OpenFeatureClass(file.Name)

                featureLayer = ArcFactory.FeatureLayer
                With featureLayer
                    .FeatureClass = featureWorkspace.OpenFeatureClass(file.Name)
                    .Name = featureLayer.FeatureClass.AliasName
                End With
            Catch ex As Exception
                passed = False
            End Try

            Return featureLayer
        End Function


        ''' <summary>
        ''' The layer is created before the file is read. If CreateFromFilePath throws, Nothing is
        ''' returned.
        ''' </summary>
        Public Function GetRasterLayer(ByVal file As FileInfo) As IRasterLayer
            Dim rasterLayer As IRasterLayer = Nothing

            Try
                rasterLayer = ArcFactory.RasterLayer
                rasterLayer.CreateFromFilePath(file.FullName)
            Catch ex As Exception
                rasterLayer = Nothing
            End Try

            Return rasterLayer
        End Function

        ''' <summary>
        ''' Converts an ASCII grid file into a GRID dataset written into the same directory under
        ''' the file name without its extension (dem.asc becomes GRID dem), then wraps it in a
        ''' raster layer. Nothing is caught, so a failed open or import throws, and the layer gets
        ''' no explicit name.
        ''' </summary>
        Public Function GetASCRasterLayer(ByVal file As FileInfo) As IRasterLayer
            Dim result As IRasterLayer = Nothing

            Dim rasterConversion As IRasterImportOp
            Dim rasterDataset As IRasterDataset

            rasterConversion = New RasterConversionOp
            ' The raster workspace on the file's directory is the destination passed to
            ' ImportFromASCII for the new GRID.
            Dim workspace As IWorkspace = ArcFactory.RasterWorkspaceFactory.OpenFromFile(file.DirectoryName, 0)
            rasterDataset = rasterConversion.ImportFromASCII(file.FullName, workspace, System.IO.Path.GetFileNameWithoutExtension(file.Name), "GRID", True)

            If rasterDataset IsNot Nothing Then
                result = ArcFactory.RasterLayer
                result.CreateFromDataset(rasterDataset)
            End If

            Return result
        End Function

        ''' <summary>
        ''' If opening the SDC file's directory fails, the Nothing workspace still goes to
        ''' CreateFeatureLayer, which then returns an empty feature layer rather than Nothing.
        ''' </summary>
        Public Function GetSDCLayer(ByVal file As FileInfo) As ILayer

            Dim sdcWorkspace As IWorkspace

            Try
                sdcWorkspace = ArcFactory.SDCFactory.OpenFromFile(file.DirectoryName, 0)
            Catch
                sdcWorkspace = Nothing
            End Try

            Return CreateFeatureLayer(sdcWorkspace, file)
        End Function

        ''' <summary>
        ''' Returns the factory feature layer, and fills in its feature class and name only when a
        ''' workspace is passed. The class is looked up by file name without extension, so roads.sdc
        ''' opens class roads. The implicit conversion to IFeatureWorkspace throws if the workspace
        ''' does not support it, and nothing here is caught.
        ''' </summary>
        Private Function CreateFeatureLayer(ByVal workspace As IWorkspace, ByVal file As FileInfo) As ILayer
            Dim featureClass As IFeatureClass
            Dim featureWorkspace As IFeatureWorkspace

            Dim result As IFeatureLayer = ArcFactory.FeatureLayer

            If workspace IsNot Nothing Then
                featureWorkspace = workspace
                featureClass = featureWorkspace.OpenFeatureClass(Path.GetFileNameWithoutExtension(file.Name))
                result.FeatureClass = featureClass
                result.Name = Path.GetFileNameWithoutExtension(file.Name)
            End If

            Return result
        End Function

        ''' <summary>
        ''' A shared entry point, so callers without a File instance can load a layer; the workspace
        ''' factory decides the format, path is the directory and name is the dataset.
        ''' </summary>
        Public Shared Function LoadFile(ByVal workspaceFactory As IWorkspaceFactory, ByVal path As String, ByVal name As String) As ILayer
            Return DatasetLayer(workspaceFactory, path, name)
        End Function

        ''' <summary>
        ''' Builds Geodatabase with its parameterless constructor, because a shared method has no
        ''' ArcFactory. Any failure opening the workspace or building the layer returns Nothing.
        ''' </summary>
        Private Shared Function DatasetLayer(ByVal workspaceFactory As IWorkspaceFactory, ByVal path As String, ByVal name As String) As ILayer
            Dim geodb As New Geodatabase
            Try
                Dim fws As IWorkspace = workspaceFactory.OpenFromFile(path, 0)
                Return geodb.GetFeatureDatasetLayer(fws, name)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Opens path as a raster workspace and datasetName inside it; exceptions are swallowed and
        ''' reported as Nothing. Unlike the private GetRasterDataset in Layers.Directory, this one
        ''' is public and takes a plain path string.
        ''' </summary>
        Public Function GetRasterDataset(ByVal path As String, ByVal datasetName As String) As IRasterDataset
            Dim result As IRasterDataset
            Dim rasterWorkspace As IRasterWorkspace
            Dim passed As Boolean = False
            result = Nothing
            Try
                rasterWorkspace = ArcFactory.RasterWorkspaceFactory.OpenFromFile(path, 0)
                result = rasterWorkspace.OpenRasterDataset(datasetName)
                If result IsNot Nothing Then
                    passed = True
                End If
            Catch ex As Exception

            End Try

            Return result
        End Function
    End Class
End Namespace
