Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports Galrono.Compass.Map.Arccommon.Offline
Imports OfflineLayer = Galrono.Compass.Map.Arccommon.Offline.Layer

Public Class OfflineLayerTests

    Private Shared Function NewFolder() As DirectoryInfo
        Return OfflineFileSystemTests.NewFolder()
    End Function

    Private Shared Function Touch(ByVal root As DirectoryInfo, ByVal relative As String, Optional ByVal text As String = "x") As String
        Return OfflineFileSystemTests.Touch(root, relative, text)
    End Function

    Private Shared Function Target(ByVal source As String, ByVal offline As DirectoryInfo) As String
        Return OfflineFileSystemTests.Target(source, offline)
    End Function

    ''' <summary>The workspace path and dataset name the layer's data source name gives, with "\" read as a separator.</summary>
    Friend Shared Function Source(ByVal layer As ILayer) As String()
        Dim n As IDatasetName = CType(CType(layer, IDataLayer).DataSourceName, IDatasetName)
        Return {n.WorkspaceName.PathName.Replace("\"c, Path.DirectorySeparatorChar), n.Name}
    End Function

    Friend Shared Function FeatureLayer(ByVal factory As IWorkspaceFactory, ByVal folder As String, ByVal name As String) As ILayer
        Dim fc As IFeatureClass = CType(factory.OpenFromFile(folder, 0), IFeatureWorkspace).OpenFeatureClass(name)
        Return New FeatureLayerClass With {.FeatureClass = fc, .Name = name}
    End Function

    <Fact>
    Public Sub RepathCopiesAShapefileAndPointsTheLayerAtTheCopy()
        Dim folder As DirectoryInfo = NewFolder().CreateSubdirectory("data")
        LayerData.WriteShapefile(folder.FullName, "towns")
        Dim layer As ILayer = FeatureLayer(New ShapefileWorkspaceFactory(), folder.FullName, "towns")
        Dim offline As DirectoryInfo = NewFolder()

        Call New OfflineLayer(offline).Repath(layer, Nothing)

        Dim copy As String = Path.Combine(Target(folder.FullName, offline), "towns.shp")
        Assert.True(File.Exists(copy))
        Assert.Equal(copy, Source(layer)(0))
    End Sub

    <Fact>
    Public Sub RepathCopiesTheDrawingOfACadFeatureClass()
        Dim root As DirectoryInfo = NewFolder()
        Dim folder As String = Path.GetDirectoryName(Touch(root, "cad/site.dxf", "0" & vbLf & "EOF"))
        Dim layer As ILayer = FeatureLayer(New CadWorkspaceFactory(), folder, "site.dxf:Polyline")
        Dim offline As DirectoryInfo = NewFolder()

        Call New OfflineLayer(offline).Repath(layer, Nothing)

        Assert.True(File.Exists(Path.Combine(Target(folder, offline), "site.dxf")))
        Assert.Equal(Target(folder, offline), Source(layer)(0))
    End Sub

    <Fact>
    Public Sub RepathCopiesTheFilesOfAnSdcFeatureClass()
        Dim root As DirectoryInfo = NewFolder()
        Dim folder As String = Path.GetDirectoryName(Touch(root, "sdc/roads.sdc"))
        Touch(root, "sdc/roads.sdc.xml")
        Dim layer As ILayer = FeatureLayer(New SDCWorkspaceFactory(), folder, "roads")
        Dim offline As DirectoryInfo = NewFolder()

        Call New OfflineLayer(offline).Repath(layer, Nothing)

        Assert.True(File.Exists(Path.Combine(Target(folder, offline), "roads.sdc.xml")))
        Assert.Equal(Target(folder, offline), Source(layer)(0))
    End Sub

    <Fact>
    Public Sub RepathCopiesTheCoverageOfACoverageFeatureClass()
        Dim root As DirectoryInfo = NewFolder()
        Dim workspace As String = Path.Combine(root.FullName, "cover")
        IO.Directory.CreateDirectory(Path.Combine(workspace, "info"))
        Touch(root, "cover/streams/arc.adf", "arcs")
        Dim layer As ILayer = FeatureLayer(New ArcInfoWorkspaceFactory(), workspace, "streams:arc")
        Dim offline As DirectoryInfo = NewFolder()

        Call New OfflineLayer(offline).Repath(layer, Nothing)

        Assert.Equal("arcs", File.ReadAllText(Path.Combine(Target(workspace, offline), "streams", "arc.adf")))
        Assert.Equal(Target(workspace, offline), Source(layer)(0))
    End Sub

    <Fact>
    Public Sub FileBasedRasterDatasetCopiesTheRasterAndRepointsTheLayer()
        Dim root As DirectoryInfo = NewFolder()
        Dim file As String = Touch(root, "images/dem.asc", "cells")
        Dim layer As New RasterLayerClass()
        layer.CreateFromFilePath(file)
        Dim offline As DirectoryInfo = NewFolder()

        Dim dataset As IDataset = layer
        Call New OfflineLayer(offline).FileBasedRasterDataset(dataset, CType(dataset.FullName, IDatasetName))

        Dim folder As String = Target(Path.GetDirectoryName(file), offline)
        Assert.Equal("cells", IO.File.ReadAllText(Path.Combine(folder, "dem.asc")))
        Assert.Equal({folder, "dem.asc"}, Source(layer))
    End Sub

    <Fact>
    Public Sub RepathKeepsARasterAlreadyOffline()
        Dim root As DirectoryInfo = NewFolder()
        Dim file As String = Touch(root, "images/dem.asc", "new")
        Dim layer As New RasterLayerClass()
        layer.CreateFromFilePath(file)
        Dim offline As DirectoryInfo = NewFolder()
        Dim kept As String = Touch(New DirectoryInfo(Target(Path.GetDirectoryName(file), offline)), "dem.asc", "old")

        Call New OfflineLayer(offline).Repath(layer, Nothing)

        Assert.Equal("old", IO.File.ReadAllText(kept))
        Assert.Equal(Path.GetDirectoryName(kept), Source(layer)(0))
    End Sub

    <Fact>
    Public Sub RepathCopiesTheDrawingOfACadLayerAndReopensItThere()
        Dim root As DirectoryInfo = NewFolder()
        Dim folder As String = Path.GetDirectoryName(Touch(root, "cad/site.dwg", "drawing"))
        Dim ws As ICadDrawingWorkspace = New CadWorkspaceFactory().OpenFromFile(folder, 0)
        Dim layer As New CadLayer With {.CadDrawingDataset = ws.OpenCadDrawingDataset("site.dwg")}
        Dim offline As DirectoryInfo = NewFolder()

        Call New OfflineLayer(offline).Repath(layer, Nothing)

        Assert.Equal("drawing", File.ReadAllText(Path.Combine(Target(folder, offline), "site.dwg")))
        Assert.Equal(Target(folder, offline), CType(layer.CadDrawingDataset, IDataset).Workspace.PathName)
    End Sub

    <Fact>
    Public Sub RepathSavesTheTinOfATinLayerAndPointsTheLayerAtIt()
        Dim root As DirectoryInfo = NewFolder()
        Dim tin As String = Path.GetDirectoryName(Touch(root, "tins/ground/tdenv.adf", "env"))
        Dim ws As ITinWorkspace = New TinWorkspaceFactory().OpenFromFile(Path.GetDirectoryName(tin), 0)
        Dim layer As New TinLayerClass With {.Dataset = ws.OpenTin("ground")}
        Dim offline As DirectoryInfo = NewFolder()

        Call New OfflineLayer(offline).Repath(layer, Nothing)

        Assert.Equal("env", File.ReadAllText(Path.Combine(Target(tin, offline), "tdenv.adf")))
        Assert.Equal({Path.GetDirectoryName(Target(tin, offline)), "ground"}, Source(layer))
    End Sub

    ' RepathDatasetWorkspace: the four ways a layer's data source name is repointed.

    <Fact>
    Public Sub SetDatasetWorkspaceNameKeepsTheFactoryAndSetsPathAndBrowseName()
        Dim folder As DirectoryInfo = NewFolder()
        LayerData.WriteShapefile(folder.FullName, "towns")
        Dim layer As ILayer = FeatureLayer(New ShapefileWorkspaceFactory(), folder.FullName, "towns")

        RepathDatasetWorkspace.SetDatasetWorkspaceName(CType(layer, IDataset), "/elsewhere")

        Dim n As IWorkspaceName = CType(CType(layer, IDataLayer).DataSourceName, IDatasetName).WorkspaceName
        Assert.Equal({"esriDataSourcesFile.ShapefileWorkspaceFactory", "towns", "/elsewhere"}, {n.WorkspaceFactoryProgID, n.BrowseName, n.PathName})
    End Sub

    <Fact>
    Public Sub SetDatasetWorkspaceNameOfATargetFileTakesItsNameWithoutExtension()
        Dim folder As DirectoryInfo = NewFolder()
        LayerData.WriteShapefile(folder.FullName, "towns")
        Dim layer As ILayer = FeatureLayer(New ShapefileWorkspaceFactory(), folder.FullName, "towns")
        Dim name As IDatasetName = CType(CType(layer, IDataLayer).DataSourceName, IDatasetName)

        RepathDatasetWorkspace.SetDatasetWorkspaceName(name, CType(layer, IDataset), "/out/roads.mdb", "towns2", "esriDataSourcesGDB.AccessWorkspaceFactory")

        Assert.Equal({"esriDataSourcesGDB.AccessWorkspaceFactory", "roads", folder.FullName, "towns2"}, {name.WorkspaceName.WorkspaceFactoryProgID, name.WorkspaceName.BrowseName, name.WorkspaceName.PathName, name.Name})
    End Sub

    <Fact>
    Public Sub SetDatasetWorkspaceNameWithANewWorkspaceNameRenamesTheDataset()
        Dim folder As DirectoryInfo = NewFolder()
        LayerData.WriteShapefile(folder.FullName, "towns")
        Dim layer As ILayer = FeatureLayer(New ShapefileWorkspaceFactory(), folder.FullName, "towns")
        Dim workspaceName As IWorkspaceName = New WorkspaceNameClass With {.WorkspaceFactoryProgID = "esriDataSourcesGDB.FileGDBWorkspaceFactory"}

        RepathDatasetWorkspace.SetDatasetWorkspaceName(CType(layer, IDataset), "/out/data.gdb", workspaceName, "places")

        Dim n As IDatasetName = CType(CType(layer, IDataLayer).DataSourceName, IDatasetName)
        Assert.Same(workspaceName, n.WorkspaceName)
        Assert.Equal({"/out/data.gdb", "places", "places"}, {n.WorkspaceName.PathName, n.WorkspaceName.BrowseName, n.Name})
    End Sub

    <Fact>
    Public Sub SetDatasetWorkspaceNameOfADirectoryReRootsTheWorkspacePath()
        Dim folder As DirectoryInfo = NewFolder()
        LayerData.WriteShapefile(folder.FullName, "towns")
        Dim layer As ILayer = FeatureLayer(New ShapefileWorkspaceFactory(), folder.FullName, "towns")
        Dim offline As DirectoryInfo = NewFolder()

        RepathDatasetWorkspace.SetDatasetWorkspaceName(CType(layer, IDataset), offline)

        Assert.Equal({Target(folder.FullName, offline), "towns"}, Source(layer))
    End Sub

End Class
