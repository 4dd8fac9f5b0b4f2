' Opens raster, TIN, grid, coverage and VPF data stored in folders and wraps it in ArcObjects
' layers. Workspace factories and new layer objects come from the ArcFactory property, which
' creates a default ArcObjectsFactory on first use unless one was supplied. Some methods treat the
' folder itself as the dataset and open its parent as the workspace; others open the folder as the
' workspace and take a dataset name. GetRPFLayer, GetTinLayer, GetTinDataset and GetGridLayer
' return Nothing on failure. GetGridRasterLayer, GetCoverageFeatureClass and the methods built on
' GetDirectoryWorkspace let open errors reach the caller.
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports Galrono.Compass.Map.Arccommon.Workspace
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Collections.Generic
Imports Galrono.Compass.Map.Arccommon.Dataset

Namespace Layers
    Public Class Directory
        Private m_ArcFactory As IArcObjectsFactory

        Public Sub New(ByVal arcFactory As IArcObjectsFactory)
            m_ArcFactory = arcFactory
        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Creates an ArcObjectsFactory on the first read if none was passed or set, so the
        ''' parameterless constructor still works; setting Nothing makes the next read create a
        ''' fresh default.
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
        ''' The folder itself is the dataset: its parent becomes the raster workspace and its own
        ''' name the dataset name, e.g. ...\data\elev opens workspace ...\data and dataset elev. No
        ''' errors are caught, and the layer takes the dataset's CompleteName rather than the folder
        ''' name.
        ''' </summary>
        Public Function GetGridRasterLayer(ByVal sourceDirectory As DirectoryInfo) As IRasterLayer

            Dim rasterWorkspace As IRasterWorkspace
            Dim rasterDataset As IRasterDataset
            Dim rasterLayer As IRasterLayer

            rasterWorkspace = ArcFactory.RasterWorkspaceFactory.OpenFromFile(sourceDirectory.Parent.FullName, 0)
            rasterDataset = rasterWorkspace.OpenRasterDataset(sourceDirectory.Name)

            rasterLayer = ArcFactory.RasterLayer
            rasterLayer.CreateFromDataset(rasterDataset)
            rasterLayer.Name = rasterDataset.CompleteName

            Return rasterLayer
        End Function

        ''' <summary>
        ''' Returns an empty Hashtable when WorkspaceFactory.IsTinWorkspaceFactory rejects the
        ''' folder; otherwise returns whatever FileWorkspace.GetDataSetNamesInWorkspace builds for
        ''' the TIN datasets in it.
        ''' </summary>
        Public Function GetArcInfoTins(ByVal sourceDirectory As DirectoryInfo) As Hashtable
            Dim result As New Hashtable
            Dim FileWs As New FileWorkspace

            If WorkspaceFactory.IsTinWorkspaceFactory(sourceDirectory) Then
                result = FileWs.GetDataSetNamesInWorkspace(ArcFactory.TinWorkspaceFactory, sourceDirectory, esriDatasetType.esriDTTin)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Unlike GetGridRasterLayer, this opens the folder itself as the workspace and looks the
        ''' dataset up by the given name. Any failure in either step yields Nothing, which callers
        ''' test for instead of catching.
        ''' </summary>
        Private Function GetRasterDataset(ByVal sourceDirectory As DirectoryInfo, ByVal workspaceFactory As IWorkspaceFactory, ByVal datasetName As String) As IRasterDataset

            Dim rasterWorkspace As IRasterWorkspace
            Dim rasterDataset As IRasterDataset
            Dim result As IRasterDataset

            Try
                rasterWorkspace = workspaceFactory.OpenFromFile(sourceDirectory.FullName, 0)
                rasterDataset = rasterWorkspace.OpenRasterDataset(datasetName)
                result = rasterDataset
            Catch ex As Exception
                result = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Builds a raster layer from datasetName inside the folder and names it after the folder,
        ''' not the dataset; returns Nothing when the dataset cannot be opened or layer creation
        ''' throws.
        ''' </summary>
        Public Function GetRPFLayer(ByVal sourceDirectory As DirectoryInfo, ByVal datasetName As String) As ILayer
            Dim result As IRasterLayer = Nothing
            Try
                Dim rasterDataset As IRasterDataset = GetRasterDataset(sourceDirectory, ArcFactory.RasterWorkspaceFactory, datasetName)
                If rasterDataset IsNot Nothing Then
                    result = ArcFactory.RasterLayer
                    result.CreateFromDataset(rasterDataset)
                    result.Name = sourceDirectory.Name
                End If
            Catch ex As Exception
                result = Nothing
            End Try

            Return result
        End Function

        ''' <summary>
        ''' The layer is named after the folder; the result is Nothing when GetTinDataset fails or
        ''' setting up the layer throws.
        ''' </summary>
        Public Function GetTinLayer(ByVal sourceDirectory As DirectoryInfo) As ITinLayer

            Dim tin As ITin
            Dim tinLayer As ITinLayer = Nothing

            Try
                tin = GetTinDataset(sourceDirectory)
                If tin IsNot Nothing Then
                    tinLayer = ArcFactory.TinLayer
                    tinLayer.Dataset = tin
                    tinLayer.Name = sourceDirectory.Name
                End If
            Catch ex As Exception
                tinLayer = Nothing
            End Try

            Return tinLayer
        End Function

        ''' <summary>
        ''' Uses the same parent/name split as GetGridRasterLayer: the folder is the TIN and its
        ''' parent the workspace. Errors are swallowed and reported as Nothing.
        ''' </summary>
        Public Function GetTinDataset(ByVal sourceDirectory As DirectoryInfo) As ITin
            Try
                Dim tinWorkspace As ITinWorkspace
                Dim tinDataset As ITin

                tinWorkspace = ArcFactory.TinWorkspaceFactory.OpenFromFile(sourceDirectory.Parent.FullName, 0)
                tinDataset = tinWorkspace.OpenTin(sourceDirectory.Name)

                Return tinDataset
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing only when the workspace open itself returns Nothing; open errors from
        ''' GetDirectoryWorkspace are not caught here either.
        ''' </summary>
        Public Function GetDirectoryDatasets(ByVal sourceDirectory As DirectoryInfo, ByVal wsFactory As IWorkspaceFactory) As IEnumDatasetName
            Dim enumDatasetNames As IEnumDatasetName = Nothing
            Dim workspace As IWorkspace = GetDirectoryWorkspace(sourceDirectory, wsFactory)
            If workspace IsNot Nothing Then
                enumDatasetNames = Dataset.Geodatabase.GetDatasets(workspace)
            End If
            Return enumDatasetNames
        End Function

        ''' <summary>
        ''' Same shape as GetRPFLayer but goes through the grid workspace factory, and the layer is
        ''' named after the dataset rather than the folder.
        ''' </summary>
        Public Function GetGridLayer(ByVal sourceDirectory As DirectoryInfo, ByVal datasetName As String) As ILayer

            Dim rasterDataset As IRasterDataset
            Dim rasterLayer As IRasterLayer = Nothing

            Try
                rasterDataset = GetRasterDataset(sourceDirectory, ArcFactory.GridWorkspaceFactory, datasetName)

                If rasterDataset IsNot Nothing Then
                    rasterLayer = ArcFactory.RasterLayer
                    rasterLayer.CreateFromDataset(rasterDataset)
                    rasterLayer.Name = datasetName
                End If
            Catch ex As Exception
                rasterLayer = Nothing
            End Try

            Return rasterLayer
        End Function

        ''' <summary>
        ''' Opens the folder as an ArcInfo workspace through a DATABASE property set and returns the
        ''' named feature class; nothing is caught, so a missing workspace or class surfaces as an
        ''' exception.
        ''' </summary>
        Public Function GetCoverageFeatureClass(ByVal coverageFeatureClassName As String, ByVal directory As DirectoryInfo) As IFeatureClass

            Dim propertySet As IPropertySet = New PropertySet
            propertySet.SetProperty("DATABASE", directory.FullName)

            Dim fwf As IWorkspaceFactory = ArcFactory.ArcInfoWorkspaceFactory
            Dim fws As IFeatureWorkspace = DirectCast(fwf.Open(propertySet, 0), IFeatureWorkspace)

            Dim featureClass As IFeatureClass = fws.OpenFeatureClass(coverageFeatureClassName)

            Return featureClass
        End Function

        ''' <summary>
        ''' The folder is one coverage: its parent is opened as the ArcInfo workspace and the folder
        ''' name as the feature dataset. Geodatabase.GetFeatureLayer turns each subset into a layer,
        ''' and subsets for which it returns Nothing are skipped, so the list can be empty.
        ''' </summary>
        Public Function GetCoverageLayers(ByVal directory As DirectoryInfo) As IList(Of ILayer)
            Dim result As IList(Of ILayer) = New List(Of ILayer)
            Dim geodb As New Geodatabase(ArcFactory)

            Dim workspace As IWorkspace = GetDirectoryWorkspace(directory.Parent, ArcFactory.ArcInfoWorkspaceFactory)

            If workspace IsNot Nothing Then
                Dim fws As IFeatureWorkspace = DirectCast(workspace, IFeatureWorkspace)
                Dim fds As IFeatureDataset = fws.OpenFeatureDataset(directory.Name)

                Dim enumSubset As IEnumDataset = fds.Subsets
                Dim dataset As IDataset = enumSubset.Next
                While dataset IsNot Nothing
                    Dim coverageLayer As ILayer = geodb.GetFeatureLayer(dataset)
                    If coverageLayer IsNot Nothing Then
                        result.Add(coverageLayer)
                    End If
                    ' The next subset is fetched at the end of each pass; the loop ends when Next
                    ' returns Nothing.
                    dataset = enumSubset.Next()
                End While
            End If

            Return result
        End Function

        ''' <summary>
        ''' Open errors are not caught.
        ''' </summary>
        Public Function GetDirectoryWorkspace(ByVal directory As DirectoryInfo, ByVal workspaceFactory As IWorkspaceFactory) As IWorkspace
            ' Shared by the coverage, VPF and directory-dataset methods; the passed factory
            ' decides what kind of workspace DATABASE set to the folder path opens.
            Dim propertySet As IPropertySet = New PropertySet

            propertySet.SetProperty("DATABASE", directory.FullName)
            Return workspaceFactory.Open(propertySet, 0)
        End Function

        ''' <summary>
        ''' Opens the folder as a VPF workspace and then the named feature dataset inside it.
        ''' Nothing comes back only when the workspace open returns Nothing, since errors are not
        ''' caught.
        ''' </summary>
        Public Function GetVPFDataset(ByVal directory As DirectoryInfo, ByVal datasetName As String) As IFeatureDataset
            Dim workspace As IWorkspace = GetDirectoryWorkspace(directory, ArcFactory.VPFFactory)
            Dim featureDataset As IFeatureDataset = Nothing

            If workspace IsNot Nothing Then
                Dim fws As IFeatureWorkspace = DirectCast(workspace, IFeatureWorkspace)
                featureDataset = fws.OpenFeatureDataset(datasetName)
            End If

            Return featureDataset
        End Function

        ''' <summary>
        ''' Uses the same subset walk as GetCoverageLayers, but a Nothing dataset from GetVPFDataset
        ''' gives an empty list rather than an exception.
        ''' </summary>
        Public Function GetVPFLayers(ByVal directory As DirectoryInfo, ByVal datasetName As String) As IList(Of ILayer)
            Dim result As IList(Of ILayer) = New List(Of ILayer)
            Dim fds As IFeatureDataset = GetVPFDataset(directory, datasetName)

            If fds IsNot Nothing Then
                Dim enumSubset As IEnumDataset = fds.Subsets
                Dim dataset As IDataset = enumSubset.Next()

                Dim geodb As Geodatabase = New Geodatabase(ArcFactory)
                While dataset IsNot Nothing
                    Dim vpfLayer As ILayer = geodb.GetFeatureLayer(dataset)
                    If vpfLayer IsNot Nothing Then
                        result.Add(vpfLayer)
                    End If

                    dataset = enumSubset.Next()
                End While
            End If

            Return result
        End Function
    End Class

End Namespace
