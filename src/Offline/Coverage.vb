' Copies an ArcInfo coverage into the offline output tree and reports the path of the target
' workspace. The source workspace is the parent folder of the coverage directory. The target
' coverage path comes from repathing that directory under ToDirectory. Its parent folder is opened
' as an ArcInfo workspace, or created as one, to receive the copy.
Imports Galrono.Compass.Map.Arccommon.Workspace

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesFile

Imports dw = Galrono.Compass.Map.Arccommon.Dataset

Imports Galrono.Compass.BusinessLayer.Common

Imports System.IO

Namespace Offline

#Region "Raster"
    Public Class Coverage
        Inherits Repath

        Sub New(ByVal ToDirectory As DirectoryInfo)
            MyBase.New(ToDirectory)
        End Sub

        ''' <summary>
        ''' Returns True after a copy, or when the target already holds the coverage. offlinePath is
        ''' set to the target workspace path, not to the coverage folder. Every exception is caught
        ''' and reported as False.
        ''' </summary>
        Public Function CopyCovererage(ByVal sourceDirectory As DirectoryInfo, ByRef offlinePath As String) As Boolean
            Dim success As Boolean = True
            Dim afwFactory As New ArcObjectsFactory()
            Dim toDirectoryInfo As DirectoryInfo = Nothing

            Try
                Dim targetCoveragePath As String = BusinessLayer.Common.IO.FileSystem.GetCombinedPath(sourceDirectory, Me.ToDirectory)
                Dim targetCoverageDirectoryInfo As New DirectoryInfo(targetCoveragePath)

                toDirectoryInfo = New DirectoryInfo(targetCoverageDirectoryInfo.Parent.FullName)
                If Not toDirectoryInfo.Exists Then toDirectoryInfo.Create()

                Dim factory As IWorkspaceFactory = afwFactory.ArcInfoWorkspaceFactory

                Dim fromFeatureWorkspace As IFeatureWorkspace = factory.OpenFromFile(sourceDirectory.Parent.FullName, 0)
                Dim toFeatureWorkspace As IFeatureWorkspace = Nothing

                Try
                    ' The target folder is opened only if it already looks like an ArcInfo
                    ' workspace. A failed open falls through to creating one below.
                    If WorkspaceFactory.IsArcInfoWorkspaceFactory(toDirectoryInfo) Then toFeatureWorkspace = factory.OpenFromFile(toDirectoryInfo.FullName, 0)
                Catch ex As Exception
                    toFeatureWorkspace = Nothing
                End Try

                If toFeatureWorkspace Is Nothing Then
                    ' Creates the workspace in place of the target folder, named after it inside
                    ' its parent, so the open on the next line finds it.
                    factory.Create(toDirectoryInfo.Parent.FullName, toDirectoryInfo.Name, Nothing, 0)
                    toFeatureWorkspace = factory.OpenFromFile(toDirectoryInfo.FullName, 0)
                End If

                ' Already exists, skip: the copy already there is reported.
                If dw.Geodatabase.DatasetExists(toFeatureWorkspace, targetCoverageDirectoryInfo.Name, esriDatasetType.esriDTFeatureDataset) Then
                    offlinePath = CType(toFeatureWorkspace, IWorkspace).PathName
                    Return True
                End If

                ' The source is looked up by the target folder's name, so repathing must keep the
                ' coverage folder name unchanged.
                Dim fromFeatureDataset As IDataset = fromFeatureWorkspace.OpenFeatureDataset(targetCoverageDirectoryInfo.Name)

                ' Returning Nothing from this Boolean function yields False, so a missing or
                ' non-copyable source reports failure and leaves offlinePath unset.
                If fromFeatureDataset Is Nothing Then Return Nothing
                If Not fromFeatureDataset.CanCopy Then Return Nothing

                Dim toFeatureDataset As IDataset = fromFeatureDataset.Copy(targetCoverageDirectoryInfo.Name, toFeatureWorkspace)

                success = Not toFeatureDataset Is Nothing
                offlinePath = CType(toFeatureWorkspace, IWorkspace).PathName

            Catch ex As Exception
                success = False
            Finally
                afwFactory = Nothing
            End Try

            Return success
        End Function

    End Class
#End Region

End Namespace
