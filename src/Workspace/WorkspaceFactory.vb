' Decides whether a file or folder is a recognised data source by creating the matching ArcObjects
' workspace factory from its ProgID and asking that factory. IsWorkspace routes a file by its
' extension. SDE and LYR files are accepted without probing, the other listed types are probed,
' and unknown extensions return False. Most FileInfo probes pass the file's folder, while the
' Access probes pass the file itself.
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase

Namespace Workspace

#Region "IsWorkspace"
    Public Class WorkspaceFactory
        Public Shared Function IsWorkspace(ByVal file As FileInfo) As Boolean
            Dim result As Boolean

            ' Matching ignores case and the leading dot. For example, "roads.Shp" yields "SHP",
            ' which sends the file's folder to the shapefile factory.
            Select Case (System.IO.Path.GetExtension(file.FullName).ToUpper().TrimStart("."c))
                ' SDE and LYR files are accepted without checking their contents or whether they
                ' exist.
                Case "SDE"
                    result = True

                Case "LYR"
                    result = True

                Case "MDB"
                    result = IsAccessWorkspaceFactory(file)

                ' The CAD, raster, SDC and shapefile probes test the folder that contains the
                ' file, so the answer depends on that folder rather than on this particular file.
                Case "DXF", _
                     "DWG", _
                     "DGN"
                    result = IsCADWorkspaceFactory(file)

                Case "ECW", _
                     "TIF", _
                     "SID", _
                     "IMG", _
                     "JPG", _
                     "JP2"
                    result = IsRasterWorkspaceFactory(file)

                Case "SDC"
                    result = IsSDCWorkspaceFactory(file)

                Case "SHP"
                    result = IsShapefileWorkspaceFactory(file)
            End Select


            ' An extension that matches no Case leaves result at its default, False.
            Return result

        End Function


        ''' <summary>
        ''' Licensing is initialised before every probe, and a fresh factory is created for the
        ''' ProgID each time. The result is the factory's own IsWorkspace answer, or False when no
        ''' factory is created.
        ''' </summary>
        Private Shared Function IsWorkspaceFactory(ByVal fileName As String, ByVal progID As String) As Boolean

            LicenseSingleton.LicenseApplication()
            Dim isWorkspace As Boolean = False


            Dim workspaceFactory As IWorkspaceFactory = Activator.CreateInstance(Of IWorkspaceFactory)(progID)

            If workspaceFactory IsNot Nothing Then
                isWorkspace = workspaceFactory.IsWorkspace(fileName)
            End If

            Return isWorkspace
        End Function


        ''' <summary>
        ''' This runs the same probe as IsAccessWorkspaceFactory, on the full file path.
        ''' </summary>
        Public Shared Function IsPersonalWorkspaceFactory(ByVal filePath As FileInfo) As Boolean
            Return IsWorkspaceFactory(filePath.FullName, "esriDataSourcesGDB.AccessWorkspaceFactory")
        End Function


        Public Shared Function IsSDCWorkspaceFactory(ByVal directory As DirectoryInfo) As Boolean
            Return IsWorkspaceFactory(directory.FullName, "esriDataSourcesFile.SDCWorkspaceFactory.1")
        End Function


        Public Shared Function IsCADWorkspaceFactory(ByVal directory As DirectoryInfo) As Boolean
            Return IsWorkspaceFactory(directory.FullName, "esriDataSourcesFile.CadWorkspaceFactory")
        End Function


        Public Shared Function IsShapefileWorkspaceFactory(ByVal directory As DirectoryInfo) As Boolean
            Return IsWorkspaceFactory(directory.FullName, "esriDataSourcesFile.ShapefileWorkspaceFactory")
        End Function


        ''' <summary>
        ''' Like the other FileInfo overloads except the Access ones, this passes the file's folder
        ''' to the factory, not the file.
        ''' </summary>
        Public Shared Function IsShapefileWorkspaceFactory(ByVal file As FileInfo) As Boolean
            Return IsWorkspaceFactory(file.DirectoryName, "esriDataSourcesFile.ShapefileWorkspaceFactory")
        End Function


        Public Shared Function IsCADWorkspaceFactory(ByVal file As FileInfo) As Boolean
            Return IsWorkspaceFactory(file.DirectoryName, "esriDataSourcesFile.CadWorkspaceFactory")
        End Function


        Public Shared Function IsAccessWorkspaceFactory(ByVal file As FileInfo) As Boolean
            Return IsWorkspaceFactory(file.FullName, "esriDataSourcesGDB.AccessWorkspaceFactory")
        End Function


        ''' <summary>
        ''' The ArcInfo, file geodatabase, TIN and VPF probes take folders only, and IsWorkspace
        ''' never reaches them.
        ''' </summary>
        Public Shared Function IsArcInfoWorkspaceFactory(ByVal directory As DirectoryInfo) As Boolean
            Return IsWorkspaceFactory(directory.FullName, "esriDataSourcesFile.ArcInfoWorkspaceFactory")
        End Function


        Public Shared Function IsFileDatabaseWorkspaceFactory(ByVal directory As DirectoryInfo) As Boolean
            Return IsWorkspaceFactory(directory.FullName, "esriDataSourcesGDB.FileGDBWorkspaceFactory")
        End Function


        Public Shared Function IsTinWorkspaceFactory(ByVal directory As DirectoryInfo) As Boolean
            Return IsWorkspaceFactory(directory.FullName, "esriDataSourcesFile.TinWorkspaceFactory")
        End Function


        Public Shared Function IsRasterWorkspaceFactory(ByVal file As FileInfo) As Boolean
            Return IsWorkspaceFactory(file.DirectoryName, "esriDataSourcesRaster.RasterWorkspaceFactory")
        End Function

        Public Shared Function IsRasterWorkspaceFactory(ByVal directory As DirectoryInfo) As Boolean
            Return IsWorkspaceFactory(directory.FullName, "esriDataSourcesRaster.RasterWorkspaceFactory")
        End Function


        ''' <summary>
        ''' This uses the same ProgID, with its .1 suffix, as the DirectoryInfo overload, applied to
        ''' the file's folder.
        ''' </summary>
        Public Shared Function IsSDCWorkspaceFactory(ByVal file As FileInfo) As Boolean
            Return IsWorkspaceFactory(file.DirectoryName, "esriDataSourcesFile.SDCWorkspaceFactory.1")
        End Function


        Public Shared Function IsVPFWorkspaceFactory(ByVal directory As DirectoryInfo) As Boolean
            Return IsWorkspaceFactory(directory.FullName, "esriDataSourcesFile.VPFWorkspaceFactory")
        End Function

    End Class

#End Region

End Namespace
