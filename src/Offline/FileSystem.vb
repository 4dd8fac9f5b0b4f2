Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesFile

Imports Galrono.Compass.BusinessLayer.Common
Imports Galrono.Compass.Map.Arccommon.Workspace

Namespace Offline

#Region "FileSystemDataset"

    ''' <summary>
    ''' Each method copies one kind of file-based dataset under ToDirectory. Failures are caught and
    ''' reported as False, and offlinePath is written ByRef only on the paths that reach it.
    ''' </summary>
    Public Class FileSystem

        Inherits Repath


        Sub New()
        End Sub

        Sub New(ByVal ToDirectory As DirectoryInfo)
            MyBase.New(ToDirectory)
        End Sub

        ' Copies file based datasets to the offline path.
        Public Function CadDataset(ByVal fromFileName As FileInfo, ByRef offlinePath As String) As Boolean
            ' A CAD drawing is copied as a single file through CopyFile, while shapefiles and SDC
            ' data go through CopyFiles.
            Dim result As Boolean = True
            Try
                result = CopyFile(fromFileName, offlinePath)

            Catch ex As Exception
                result = False
            End Try

            Return result
        End Function

        ''' <summary>
        ''' offlinePath comes from CopyFiles, so it is built from the target directory and file name
        ''' rather than read back from the copy.
        ''' </summary>
        Public Function SdcDataset(ByVal fromFileName As FileInfo, ByRef offlinePath As String) As Boolean
            Dim result As Boolean = True

            Try
                result = CopyFiles(fromFileName, offlinePath)
            Catch ex As Exception
                result = False
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Function to copy file from the SDC service path to the offline path.
        ''' </summary>
        ''' <param name="fromFileName"></param>
        ''' <param name="offlinePath">Set to the offline path of the file.</param>
        ''' <returns>True if successful, false otherwise.</returns>
        ''' <remarks></remarks>
        Private Function CopyFile(ByVal fromFileName As FileInfo, ByRef offlinePath As String) As Boolean
            ' offlinePath is set only after the copy returns, from the FileInfo it returns. On
            ' failure the caller's value is left as it was.
            Dim toDirectoryString As String = String.Empty

            Dim result As Boolean = True
            Try
                ' The source file's directory is re-rooted under ToDirectory, and the copy goes
                ' there.
                toDirectoryString = BusinessLayer.Common.IO.FileSystem.GetCombinedPath(fromFileName.Directory, Me.ToDirectory)

                Dim fiNewFile As FileInfo = BusinessLayer.Common.IO.FileSystem.CopyFileTo(fromFileName, New DirectoryInfo(toDirectoryString))
                offlinePath = fiNewFile.FullName

            Catch ex As Exception
                result = False
            End Try

            Return result
        End Function

        Public Function CopyFiles(ByVal fromFileName As FileInfo, ByRef offlinePath As String) As Boolean
            Dim result As Boolean = True
            Try
                Dim newDirectoryString As String
                newDirectoryString = BusinessLayer.Common.IO.FileSystem.GetCombinedPath(fromFileName.Directory, Me.ToDirectory)

                BusinessLayer.Common.IO.FileSystem.CopyFiles(fromFileName, New DirectoryInfo(newDirectoryString))

                ' Only reached if CopyFiles did not throw. The path is composed from names, so it
                ' does not prove that the file exists.
                offlinePath = newDirectoryString + "\" + fromFileName.Name

            Catch ex As Exception
                result = False
            End Try

            Return result
        End Function

        Public Function ShapeFile(ByVal fromFileName As FileInfo, ByRef offlinePath As String) As Boolean
            Dim result As Boolean = False
            Try
                result = CopyFiles(fromFileName, offlinePath)
            Catch ex As Exception
                result = False
            End Try

            Return result
        End Function

        ''' <summary>
        ''' A TIN is a folder. Its workspace is the parent folder, and the TIN is opened by the
        ''' folder's name.
        ''' </summary>
        Public Function TinDirectory(ByVal directory As DirectoryInfo, ByRef offlinePath As String) As Boolean
            Dim success As Boolean = True
            Dim awf As New ArcObjectsFactory()
            Dim tinDirectoryInfo As DirectoryInfo

            Try
                ' Get the tin workspace factory.
                Dim tinwf As IWorkspaceFactory = awf.TinWorkspaceFactory

                ' A tin workspace is the parent directory.
                Dim tinws As IWorkspace = tinwf.OpenFromFile(directory.Parent.FullName, 0)

                ' The tin workspace is part of the itininworkspace interface.
                Dim itinweIn As ITinWorkspace = tinws

                ' From the tin workspace, open the tin based on its name.
                Dim itinIn As ITin = itinweIn.OpenTin(directory.Name)

                ' Construct the output path.
                Dim combinedPath As String = BusinessLayer.Common.IO.FileSystem.GetCombinedPath(directory, Me.ToDirectory)

                tinDirectoryInfo = New DirectoryInfo(combinedPath)

                ' SaveAs writes the TIN folder itself, so only its parent has to exist beforehand.
                If Not tinDirectoryInfo.Parent.Exists Then tinDirectoryInfo.Parent.Create()
                ' An existing target TIN is skipped, and offlinePath still names it.
                If Not tinDirectoryInfo.Exists Then
                    itinIn.SaveAs(combinedPath)
                End If
                offlinePath = combinedPath
            Catch ex As Exception
                success = False
            Finally
                awf = Nothing
            End Try

            Return success
        End Function

        ''' <summary>
        ''' A grid is a folder inside a raster workspace, which is its parent folder. Like
        ''' TinDirectory, this method reports offlinePath even when the grid is already there.
        ''' </summary>
        Public Function Grid(ByVal sourceDirectory As DirectoryInfo, ByRef offlinePath As String) As Boolean

            Dim success As Boolean = True
            Dim toDirectoryInfo As DirectoryInfo = Nothing
            Dim awf As New ArcObjectsFactory()

            Try
                Dim rwf As IWorkspaceFactory = awf.RasterWorkspaceFactory
                Dim ws As IWorkspace = rwf.OpenFromFile(sourceDirectory.Parent.FullName, 0)
                Dim rws As IRasterWorkspace = ws

                ' The target path comes from RepathTargetDirectory here, while TIN and file copies
                ' use GetCombinedPath.
                Dim newDirectoryString As String = BusinessLayer.Common.IO.FileSystem.RepathTargetDirectory(sourceDirectory.FullName, Me.ToDirectory.FullName)
                toDirectoryInfo = New DirectoryInfo(newDirectoryString)

                If Not toDirectoryInfo.Parent.Exists Then toDirectoryInfo.Parent.Create()

                Dim inputRasterDataset As IRasterDataset = rws.OpenRasterDataset(sourceDirectory.Name)
                ' The destination workspace is opened on the target parent, which therefore has to
                ' be created first, as done above.
                Dim workspace As IWorkspace = rwf.OpenFromFile(toDirectoryInfo.Parent.FullName, 0)
                If Not toDirectoryInfo.Exists Then inputRasterDataset.Copy(sourceDirectory.Name, workspace)
                offlinePath = toDirectoryInfo.FullName
            Catch ex As Exception
                success = False
            End Try

            Return success
        End Function

        ''' <summary>
        '''     Copies raster product format dataset (such as CADRG) from launch path into
        '''     package path.
        ''' </summary>
        ''' <param name="sourceDirectory">Cadrg Directory.</param>
        ''' <param name="sourceDatasetName">Cadrg Dataset Name.</param>
        ''' <param name="offlinePath">Cadrg Directory Offline path.</param>
        ''' <returns>True on successful copy.</returns>
        Public Function RPFDataset(ByVal sourceDirectory As String, ByVal sourceDatasetName As String, ByRef offlinePath As String) As Boolean

            ' Existing RPF data is detected through a raster workspace opened on the target
            ' folder.
            Dim success As Boolean = True
            Dim cadrgDatasetExists As Boolean = False

            Dim ws As IWorkspace = Nothing
            Dim awf As New ArcObjectsFactory()

            Dim rwf As IWorkspaceFactory = awf.RasterWorkspaceFactory

            Try
                Dim newDirectory As String = BusinessLayer.Common.IO.FileSystem.RepathTargetDirectory(sourceDirectory, Me.ToDirectory.FullName)
                Dim newDirectoryExists As Boolean = System.IO.Directory.Exists(newDirectory)

                ' The target workspace is opened only when the folder is present. Otherwise the
                ' dataset counts as absent and is copied.
                If newDirectoryExists Then
                    ws = rwf.OpenFromFile(newDirectory, 0)
                    cadrgDatasetExists = Dataset.Geodatabase.DatasetExists(ws, sourceDatasetName, esriDatasetType.esriDTRasterDataset)
                End If

                If Not cadrgDatasetExists Then
                    ' Dataset.
                    BusinessLayer.Common.IO.FileSystem.CopyDirectoryContents(New DirectoryInfo(sourceDirectory), Me.ToDirectory)
                End If

                ' This is set whether the data was copied or skipped as already present.
                offlinePath = newDirectory

            Catch ex As Exception
                success = False
            End Try

            Return success

        End Function

        ''' <summary>
        '''     Copies Vector Product Format (vpf) coverage and directory (tile) from launch path to 
        '''     package path.
        ''' </summary>
        ''' <param name="sourceDirectory">VPF Coverage Path.</param>
        ''' <param name="sourceDatasetName">VPF Coverage Name.</param>
        ''' <param name="offlinePath">VPF Coverage Parent Directory - Offline path.</param>
        ''' <returns>True on successful copy.</returns>
        Public Function VPFCoverage(ByVal sourceDirectory As String, ByVal sourceDatasetName As String, ByRef offlinePath As String) As Boolean

            ' A VPF coverage is checked as a feature dataset in a VPF workspace at the target
            ' folder before the source folder is copied.
            Dim success As Boolean = True
            Dim vpfDatasetExists As Boolean = False

            Dim awf As New ArcObjectsFactory()
            Dim ws As IWorkspace
            Dim vwf As IWorkspaceFactory = awf.VPFFactory

            ws = Nothing

            Try
                Dim newDirectory As String = BusinessLayer.Common.IO.FileSystem.RepathTargetDirectory(sourceDirectory, Me.ToDirectory.FullName)
                Dim newDirectoryExists As Boolean = System.IO.Directory.Exists(newDirectory)

                ' An existing folder that is not recognised as a VPF workspace is not opened, so
                ' its contents are copied.
                If newDirectoryExists AndAlso WorkspaceFactory.IsVPFWorkspaceFactory(New DirectoryInfo(newDirectory)) Then
                    ws = vwf.OpenFromFile(newDirectory, 0)
                    vpfDatasetExists = Dataset.Geodatabase.DatasetExists(ws, sourceDatasetName, esriDatasetType.esriDTFeatureDataset)
                End If

                If Not vpfDatasetExists Then
                    ' Coverage.
                    BusinessLayer.Common.IO.FileSystem.CopyDirectoryContents(New DirectoryInfo(sourceDirectory), New DirectoryInfo(Me.ToDirectory.FullName))
                End If

                offlinePath = newDirectory
            Catch ex As Exception
                success = False
            End Try

            Return success

        End Function

    End Class

#End Region

End Namespace
