' Stand-in for ESRI.ArcGIS.DataSourcesFile: the rules by which the stand-in's file-based workspaces find their data on disk; not the real library.
' Rules (a "workspace" is always a folder):
'   Shapefile  folder holding at least one *.shp; one feature class per *.shp (read with NetTopologySuite.IO.Esri.Shapefile).
'   CAD        folder holding at least one *.dxf, *.dwg or *.dgn; one feature dataset per drawing, named with its file
'              name, holding the classes Point, Polyline, Polygon, Annotation (DXF entities read: POINT, LINE,
'              LWPOLYLINE (closed gives Polygon), TEXT/MTEXT; DWG and DGN give empty classes).
'   Raster     any existing folder; its datasets are the image files (*.tif *.tiff *.jpg *.jp2 *.png *.bmp *.gif *.img *.ecw
'              *.sid *.bil *.asc) and the grids (sub-folders holding hdr.adf, which the stand-in writes as ESRI ASCII grid text).
'   TIN        folder holding at least one TIN: a sub-folder holding tdenv.adf.
'   ArcInfo    folder holding an "info" sub-folder; its coverages (feature datasets) are the sub-folders holding any of
'              arc.adf (class "arc"), pat.adf ("polygon"), lab.adf ("label"), pnt.adf ("point"), tic.adf ("tic").
'   VPF        folder holding a "dht" file; its libraries (feature datasets) are the sub-folders holding "cat"; each
'              *.aft/*.lft/*.pft/*.tft file in a library's coverage sub-folders is a polygon/line/point/text class named
'              after the file.
'   SDC        folder holding at least one *.sdc; one feature dataset per file, named with its file name, holding one class named
'              after the file without extension.
' Names are matched ignoring case. Copying a file-based dataset copies its files (same base name) or its folder.
' Categories: "Shapefile/CAD/SDC/VPF Feature Class" ("... Feature Dataset"), "Coverage Feature Class" in a "Coverage".
Namespace ESRI.ArcGIS.DataSourcesFile

Friend Module FileRules
    Friend ReadOnly RasterExtensions As String() = {".tif", ".tiff", ".jpg", ".jp2", ".png", ".bmp", ".gif", ".img", ".ecw", ".sid", ".bil", ".asc"}
    Friend ReadOnly CadExtensions As String() = {".dxf", ".dwg", ".dgn"}
    Friend ReadOnly CoverageFiles As String(,) = {{"arc.adf", "arc"}, {"pat.adf", "polygon"}, {"lab.adf", "label"}, {"pnt.adf", "point"}, {"tic.adf", "tic"}}

    Friend Function FilesWith(ByVal folder As String, ByVal ParamArray extensions() As String) As String()
        If Not System.IO.Directory.Exists(folder) Then Return New String() {}
        Return System.IO.Directory.GetFiles(folder).Where(Function(f) extensions.Contains(Path.GetExtension(f).ToLowerInvariant())).OrderBy(Function(f) f).ToArray()
    End Function

    Friend Function FoldersHolding(ByVal folder As String, ByVal fileName As String) As String()
        If Not System.IO.Directory.Exists(folder) Then Return New String() {}
        Return System.IO.Directory.GetDirectories(folder).Where(Function(d) System.IO.File.Exists(Path.Combine(d, fileName))).OrderBy(Function(d) d).ToArray()
    End Function

    Friend Function IsShapefileWorkspace(ByVal folder As String) As Boolean
        Return FilesWith(folder, ".shp").Length > 0
    End Function
    Friend Function IsCadWorkspace(ByVal folder As String) As Boolean
        Return FilesWith(folder, CadExtensions).Length > 0
    End Function
    Friend Function IsRasterWorkspace(ByVal folder As String) As Boolean
        Return System.IO.Directory.Exists(folder)
    End Function
    Friend Function TinFolders(ByVal folder As String) As String()
        Return FoldersHolding(folder, "tdenv.adf")
    End Function
    Friend Function IsArcInfoWorkspace(ByVal folder As String) As Boolean
        Return System.IO.Directory.Exists(Path.Combine(folder, "info"))
    End Function
    Friend Function CoverageFolders(ByVal folder As String) As String()
        If Not System.IO.Directory.Exists(folder) Then Return New String() {}
        Return System.IO.Directory.GetDirectories(folder).Where(Function(d) CoverageClasses(d).Count > 0).OrderBy(Function(d) d).ToArray()
    End Function
    ''' <summary>Class name and geometry kind ("arc" lines, "polygon", "label"/"point"/"tic" points) of a coverage folder.</summary>
    Friend Function CoverageClasses(ByVal coverage As String) As List(Of String)
        Dim result As New List(Of String)
        For i As Integer = 0 To CoverageFiles.GetLength(0) - 1
            If System.IO.File.Exists(Path.Combine(coverage, CoverageFiles(i, 0))) Then result.Add(CoverageFiles(i, 1))
        Next
        Return result
    End Function
    Friend Function IsVpfWorkspace(ByVal folder As String) As Boolean
        Return System.IO.File.Exists(Path.Combine(folder, "dht"))
    End Function
    Friend Function VpfClassFiles(ByVal library As String) As String()
        Return System.IO.Directory.GetDirectories(library).SelectMany(Function(c) FilesWith(c, ".aft", ".lft", ".pft", ".tft")).ToArray()
    End Function
    Friend Function IsSdcWorkspace(ByVal folder As String) As Boolean
        Return FilesWith(folder, ".sdc").Length > 0
    End Function

    ''' <summary>The file of a dataset named with or without its extension, or Nothing.</summary>
    Friend Function FindFile(ByVal folder As String, ByVal name As String, ByVal extensions() As String) As String
        Return FilesWith(folder, extensions).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Path.GetFileNameWithoutExtension(f), name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>Copies a dataset's files: its folder when it is one, else every file with its base name.</summary>
    Friend Sub CopyDataset(ByVal source As String, ByVal targetFolder As String, ByVal targetName As String)
        System.IO.Directory.CreateDirectory(targetFolder)
        If System.IO.Directory.Exists(source) Then
            CopyFolder(source, Path.Combine(targetFolder, targetName))
            Return
        End If
        Dim baseName As String = Path.GetFileNameWithoutExtension(source)
        Dim newBase As String = Path.GetFileNameWithoutExtension(targetName)
        For Each f As String In System.IO.Directory.GetFiles(Path.GetDirectoryName(source))
            Dim n As String = Path.GetFileName(f)
            If n.StartsWith(baseName & ".", StringComparison.OrdinalIgnoreCase) Then
                System.IO.File.Copy(f, Path.Combine(targetFolder, newBase & n.Substring(baseName.Length)), True)
            End If
        Next
    End Sub

    Friend Sub CopyFolder(ByVal source As String, ByVal target As String)
        System.IO.Directory.CreateDirectory(target)
        For Each f As String In System.IO.Directory.GetFiles(source)
            System.IO.File.Copy(f, Path.Combine(target, Path.GetFileName(f)), True)
        Next
        For Each d As String In System.IO.Directory.GetDirectories(source)
            CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub
End Module

End Namespace
