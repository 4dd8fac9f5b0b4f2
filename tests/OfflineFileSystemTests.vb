Imports Galrono.Compass.Map.Arccommon.Offline

Public Class OfflineFileSystemTests

    Private Shared Function NewFolder() As DirectoryInfo
        Dim folder As New DirectoryInfo(Path.Combine(Path.GetTempPath(), "gc-" & Guid.NewGuid().ToString("N")))
        folder.Create()
        Return folder
    End Function

    <Fact>
    Public Sub ShapeFileCopiesItsSiblingFilesToTheRerootedFolder()
        Dim source As DirectoryInfo = NewFolder().CreateSubdirectory("data")
        For Each name As String In {"roads.shp", "roads.shx", "roads.dbf", "roads.shp.xml", "rivers.shp"}
            File.WriteAllText(Path.Combine(source.FullName, name), name)
        Next
        Dim offline As DirectoryInfo = NewFolder()
        Dim offlinePath As String = Nothing

        Dim copied As Boolean = New FileSystem(offline).ShapeFile(New FileInfo(Path.Combine(source.FullName, "roads.shp")), offlinePath)

        Dim target As String = Galrono.Compass.BusinessLayer.Common.IO.FileSystem.RepathTargetDirectory(source.FullName, offline.FullName)
        Assert.True(copied)
        Assert.Equal(Path.Combine(target, "roads.shp"), offlinePath.Replace("\"c, Path.DirectorySeparatorChar))
        Assert.Equal({"roads.dbf", "roads.shp", "roads.shp.xml", "roads.shx"}, Directory.GetFiles(target).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
    End Sub

    <Fact>
    Public Sub CadDatasetCopiesOnlyTheDrawingToTheRerootedFolder()
        Dim source As DirectoryInfo = NewFolder().CreateSubdirectory("cad")
        File.WriteAllText(Path.Combine(source.FullName, "site.dwg"), "drawing")
        File.WriteAllText(Path.Combine(source.FullName, "site.dwg.xml"), "metadata")
        Dim offline As DirectoryInfo = NewFolder()
        Dim offlinePath As String = Nothing

        Assert.True(New FileSystem(offline).CadDataset(New FileInfo(Path.Combine(source.FullName, "site.dwg")), offlinePath))

        Dim target As String = Galrono.Compass.BusinessLayer.Common.IO.FileSystem.RepathTargetDirectory(source.FullName, offline.FullName)
        Assert.Equal(Path.Combine(target, "site.dwg"), offlinePath)
        Assert.Equal("drawing", File.ReadAllText(offlinePath))
        Assert.Equal({"site.dwg"}, Directory.GetFiles(target).Select(Function(f) Path.GetFileName(f)).ToArray())
    End Sub

End Class
