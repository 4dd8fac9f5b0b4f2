Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports Galrono.Compass.Map.Arccommon.Layers
Imports Galrono.Compass.Map.Arccommon.Workspace
Imports NetTopologySuite.Features
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.IO.Esri

''' <summary>Input the layer tests make on disk.</summary>
Friend Module LayerData
    Friend Function NewFolder() As String
        ' A GUID in N format, 32 hex digits without hyphens, keeps each test's folder apart; the
        ' folders are not deleted afterwards.
        Dim d As String = Path.Combine(Path.GetTempPath(), "layers-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' These points span the envelope (1, 1) to (3, 5), which the shapefile test compares with the
    ''' layer extent.
    ''' </summary>
    Friend ReadOnly TownPoints As Coordinate() = {New Coordinate(1, 1), New Coordinate(2, 5), New Coordinate(3, 2)}

    Friend Function WriteShapefile(ByVal folder As String, ByVal name As String) As FileInfo
        Dim f As New GeometryFactory()
        Dim features As New List(Of NetTopologySuite.Features.IFeature)
        For i As Integer = 0 To TownPoints.Length - 1
            Dim attributes As New AttributesTable()
            ' Each feature gets an ID attribute equal to its index, 0 to 2.
            attributes.Add("ID", i)
            features.Add(New Feature(f.CreatePoint(TownPoints(i)), attributes))
        Next
        Dim shp As String = Path.Combine(folder, name & ".shp")
        ' NetTopologySuite writes the .shp and its companion files beside it; the returned
        ' FileInfo points at the .shp.
        Shapefile.WriteAllFeatures(features, shp)
        Return New FileInfo(shp)
    End Function

    ''' <summary>3 columns, 2 rows, lower-left corner (100, 200), 10-unit cells.</summary>
    Friend Function WriteAsc(ByVal folder As String, ByVal name As String) As FileInfo
        Dim file As String = Path.Combine(folder, name & ".asc")
        ' ESRI ASCII grid header and then rows from top to bottom; the last cell holds the NODATA
        ' value, so one of six cells has no data, and the extent is 100–130 by 200–220.
        IO.File.WriteAllText(file, "ncols 3" & vbLf & "nrows 2" & vbLf & "xllcorner 100" & vbLf & "yllcorner 200" & vbLf & "cellsize 10" & vbLf & "NODATA_value -9999" & vbLf & "1 2 3" & vbLf & "4.6 5 -9999" & vbLf)
        Return New FileInfo(file)
    End Function

    ''' <summary>Two lines, one closed polyline and one point.</summary>
    Friend Function WriteDxf(ByVal folder As String, ByVal name As String) As FileInfo
        ' Unlike the other writers, the name is used as given, so callers pass the .dxf extension.
        Dim file As String = Path.Combine(folder, name)
        ' DXF group-code and value pairs: 0 starts an entity, 8 names its layer, 10/20 and 11/21
        ' give start and end points, and 70 = 1 closes the LWPOLYLINE over (0,0), (4,0) and (4,4).
        Dim e As String() = {"0", "SECTION", "2", "ENTITIES",
            "0", "LINE", "8", "roads", "10", "0", "20", "0", "11", "10", "21", "0",
            "0", "LINE", "8", "roads", "10", "0", "20", "0", "11", "0", "21", "10",
            "0", "LWPOLYLINE", "8", "parcels", "70", "1", "10", "0", "20", "0", "10", "4", "20", "0", "10", "4", "20", "4",
            "0", "POINT", "8", "wells", "10", "2", "20", "2",
            "0", "ENDSEC", "0", "EOF"}
        IO.File.WriteAllLines(file, e)
        Return New FileInfo(file)
    End Function

    Friend Function Count(ByVal layer As ILayer) As Integer
        ' Works only on feature layers because of the cast; the Nothing filter counts every
        ' feature.
        Return CType(layer, IFeatureLayer).FeatureClass.FeatureCount(Nothing)
    End Function
End Module

Public Class LayersTests

    <Fact>
    Public Sub ShapefileLayerReadsTheFeaturesFromDisk()
        Dim shp As FileInfo = WriteShapefile(NewFolder(), "towns")
        Dim layer As IFeatureLayer = New File().GetShapeFileFeatureLayer(shp)
        ' The layer is named after the file without its .shp extension.
        Assert.Equal("towns", layer.Name)
        Assert.Equal(3, Count(layer))
        Dim env As Envelope = New MultiPoint(TownPoints.Select(Function(c) New Point(c)).ToArray()).EnvelopeInternal
        Dim ext = CType(layer, IGeoDataset).Extent
        ' The layer extent matches the NetTopologySuite envelope of the same points, (1, 1) to (3,
        ' 5).
        Assert.Equal({env.MinX, env.MinY, env.MaxX, env.MaxY}, {ext.XMin, ext.YMin, ext.XMax, ext.YMax})
    End Sub

    <Fact>
    Public Sub ShapefileLayerIsNothingForAMissingFile()
        Dim folder As String = NewFolder()
        WriteShapefile(folder, "towns")
        ' A missing file gives Nothing even though the folder is a valid shapefile workspace.
        Assert.Null(New File().GetShapeFileFeatureLayer(New FileInfo(Path.Combine(folder, "rivers.shp"))))
    End Sub

    <Fact>
    Public Sub CadGroupLayerHasOneCadFeatureLayerPerClass()
        Dim group As ICompositeLayer = New File().GetCadGroupLayer(WriteDxf(NewFolder(), "site.dxf"))
        ' ToDictionary throws on duplicate names, so each feature class must appear once in the
        ' group.
        Dim counts = Enumerable.Range(0, group.Count).ToDictionary(Function(i) group.Layer(i).Name, Function(i) Count(group.Layer(i)))
        Assert.True(Enumerable.Range(0, group.Count).All(Function(i) TypeOf group.Layer(i) Is CadFeatureLayer))
        ' The two LINE entities form the Polyline class, the closed LWPOLYLINE the Polygon class
        ' and the POINT the Point class.
        Assert.Equal(2, counts("Polyline"))
        Assert.Equal(1, counts("Polygon"))
        Assert.Equal(1, counts("Point"))
    End Sub

    <Fact>
    Public Sub CadFeatureClassLayerMatchesTheNameIgnoringCase()
        Dim dxf As FileInfo = WriteDxf(NewFolder(), "site.dxf")
        ' POLYLINE finds the class named Polyline, so matching ignores case; an unknown name gives
        ' Nothing.
        Dim layer As IFeatureLayer = New File().GetCadFeatureClassLayer("POLYLINE", dxf)
        Assert.Equal("Polyline", layer.Name)
        Assert.Equal(2, Count(layer))
        Assert.Null(New File().GetCadFeatureClassLayer("Contours", dxf))
    End Sub

    <Fact>
    Public Sub CadDrawingLayerIsNamedWithTheFileName()
        Dim layer As ICadLayer = New File().GetCADDrawingLayer(WriteDxf(NewFolder(), "site.dxf"))
        ' Unlike the shapefile layer, the CAD drawing layer and its dataset keep the .dxf
        ' extension in their names.
        Assert.Equal("site.dxf", layer.Name)
        Assert.Equal("site.dxf", CType(layer.CadDrawingDataset, IDataset).Name)
    End Sub

    <Fact>
    Public Sub CadLayerAndDatasetsGroupAreNamedAfterTheDrawing()
        Dim dxf As FileInfo = WriteDxf(NewFolder(), "site.dxf")
        Dim viaLoad As ICompositeLayer = New File().GetCADLayer(dxf)
        Dim viaGroup As IGroupLayer = New File().GetCADDatasetsGroupLayer(dxf.DirectoryName, dxf.Name)
        Assert.Equal("site.dxf", CType(viaLoad, ILayer).Name)
        Assert.Equal("site.dxf", viaGroup.Name)
        ' Both routes yield the same four child layers under a layer named after the drawing.
        Assert.Equal(4, viaLoad.Count)
        Assert.Equal(4, CType(viaGroup, ICompositeLayer).Count)
    End Sub

    <Fact>
    Public Sub CadLayerIsNothingWhenTheFolderHoldsNoDrawing()
        ' An empty folder gives Nothing from both loaders rather than an exception.
        Assert.Null(New File().GetCADLayer(New FileInfo(Path.Combine(NewFolder(), "site.dxf"))))
        Assert.Null(New File().GetCadGroupLayer(New FileInfo(Path.Combine(NewFolder(), "site.dxf"))))
    End Sub

    <Fact>
    Public Sub AscLayerIsAGridNamedAfterTheFileWithTheHeaderGeometry()
        Dim asc As FileInfo = WriteAsc(NewFolder(), "dem")
        Dim layer As IRasterLayer = New File().GetASCRasterLayer(asc)
        ' The raster layer drops the .asc extension from its name.
        Assert.Equal("dem", layer.Name)
        Assert.Equal(2, layer.RowCount)
        Assert.Equal(3, layer.ColumnCount)
        Dim ext = CType(layer, IGeoDataset).Extent
        ' The extent follows the header: 100 + 3 × 10 = 130 across and 200 + 2 × 10 = 220 up.
        Assert.Equal({100.0, 200.0, 130.0, 220.0}, {ext.XMin, ext.YMin, ext.XMax, ext.YMax})
        Assert.Equal(10.0, ext.Width / layer.ColumnCount)
        ' Loading leaves a dem grid folder with hdr.adf beside the .asc, so the ASCII file is
        ' written out as a grid on disk.
        Assert.True(IO.File.Exists(Path.Combine(asc.DirectoryName, "dem", "hdr.adf")))
    End Sub

    <Fact>
    Public Sub AscWithTooFewValuesIsRefused()
        Dim asc As FileInfo = WriteAsc(NewFolder(), "dem")
        ' The header promises six cells but only three values follow; any exception type is
        ' accepted.
        IO.File.WriteAllText(asc.FullName, "ncols 3" & vbLf & "nrows 2" & vbLf & "xllcorner 0" & vbLf & "yllcorner 0" & vbLf & "cellsize 1" & vbLf & "1 2 3" & vbLf)
        Assert.ThrowsAny(Of Exception)(Function() New File().GetASCRasterLayer(asc))
    End Sub

    <Fact>
    Public Sub RasterLayerFromAnImageTakesItsSizeAndWorldFile()
        Dim folder As String = NewFolder()
        Using bmp As New Drawing.Bitmap(4, 2)
            bmp.Save(Path.Combine(folder, "photo.png"), Drawing.Imaging.ImageFormat.Png)
        End Using
        ' 0.5-unit cells, upper-left cell centre at (10.25, 20.75).
        IO.File.WriteAllLines(Path.Combine(folder, "photo.pgw"), {"0.5", "0", "0", "-0.5", "10.25", "20.75"})
        Dim layer As IRasterLayer = New File().GetRasterLayer(New FileInfo(Path.Combine(folder, "photo.png")))
        Assert.Equal({2, 4}, {layer.RowCount, layer.ColumnCount})
        Dim ext = CType(layer, IGeoDataset).Extent
        ' Corners are half a cell out from centres: 10.25 − 0.25 = 10 and 20.75 + 0.25 = 21, then
        ' 4 × 0.5 gives XMax 12 and 2 × 0.5 gives YMin 20.
        Assert.Equal({10.0, 20.0, 12.0, 21.0}, {ext.XMin, ext.YMin, ext.XMax, ext.YMax})
    End Sub

    <Fact>
    Public Sub RasterDatasetIsNothingWhenMissing()
        Dim folder As String = NewFolder()
        WriteAsc(folder, "dem")
        Assert.Equal("ASC", New File().GetRasterDataset(folder, "dem.asc").Format)
        ' A file name that does not exist in the folder gives Nothing rather than an exception.
        Assert.Null(New File().GetRasterDataset(folder, "slope.asc"))
    End Sub

    <Fact>
    Public Sub SdcLayerOpensTheClassNamedAfterTheFile()
        Dim folder As String = NewFolder()
        ' A zero-byte .sdc is enough for the layer and its feature class to be named after the
        ' file without its extension.
        IO.File.WriteAllBytes(Path.Combine(folder, "roads.sdc"), New Byte() {})
        Dim layer As IFeatureLayer = New File().GetSDCLayer(New FileInfo(Path.Combine(folder, "roads.sdc")))
        Assert.Equal("roads", layer.Name)
        Assert.Equal("roads", CType(layer.FeatureClass, IDataset).Name)
        ' Without an SDC workspace the layer comes back empty rather than Nothing.
        Dim empty As IFeatureLayer = New File().GetSDCLayer(New FileInfo(Path.Combine(NewFolder(), "roads.sdc")))
        Assert.Null(empty.FeatureClass)
    End Sub

    Private Shared Function MakeGrid(ByVal parent As String, ByVal name As String) As DirectoryInfo
        ' The ASCII grid is written in a separate folder and copied in as hdr.adf, so the target
        ' folder holds just that one file.
        Dim asc As FileInfo = WriteAsc(NewFolder(), "g")
        Dim grid As String = Path.Combine(parent, name)
        IO.Directory.CreateDirectory(grid)
        asc.CopyTo(Path.Combine(grid, "hdr.adf"))
        Return New DirectoryInfo(grid)
    End Function

    <Fact>
    Public Sub GridRasterLayerIsNamedByCompleteName()
        Dim grid As DirectoryInfo = MakeGrid(NewFolder(), "elev")
        Dim layer As IRasterLayer = New Directory().GetGridRasterLayer(grid)
        ' This layer is named by the grid folder's full path, not its short name; the three
        ' columns come from the copied header.
        Assert.Equal(grid.FullName, layer.Name)
        Assert.Equal(3, layer.ColumnCount)
    End Sub

    <Fact>
    Public Sub GridAndRpfLayersTakeTheirNamesFromDatasetAndFolder()
        Dim folder As String = NewFolder()
        MakeGrid(folder, "elev")
        Dim dir As New DirectoryInfo(folder)
        Assert.Equal("elev", New Directory().GetGridLayer(dir, "elev").Name)
        ' GetGridLayer takes the dataset's name, while GetRPFLayer takes the containing folder's
        ' name.
        Assert.Equal(dir.Name, New Directory().GetRPFLayer(dir, "elev").Name)
        ' A grid name with no folder gives Nothing.
        Assert.Null(New Directory().GetGridLayer(dir, "slope"))
    End Sub

    Private Shared Function MakeTin(ByVal parent As String, ByVal name As String) As DirectoryInfo
        Dim tin As String = Path.Combine(parent, name)
        IO.Directory.CreateDirectory(tin)
        ' A folder holding tdenv.adf is what the TIN tests use as a TIN dataset.
        IO.File.WriteAllText(Path.Combine(tin, "tdenv.adf"), "tin")
        Return New DirectoryInfo(tin)
    End Function

    <Fact>
    Public Sub ArcInfoTinsAreListedByName()
        Dim folder As String = NewFolder()
        MakeTin(folder, "terrain")
        MakeTin(folder, "seabed")
        Dim tins As Hashtable = New Directory().GetArcInfoTins(New DirectoryInfo(folder))
        ' Keys are the TIN folder names; table order is not relied on, so they are sorted before
        ' comparing.
        Assert.Equal({"seabed", "terrain"}, tins.Keys.Cast(Of String).OrderBy(Function(k) k).ToArray())
        Assert.Empty(New Directory().GetArcInfoTins(New DirectoryInfo(NewFolder())))
    End Sub

    <Fact>
    Public Sub TinLayerIsNamedAfterItsFolder()
        Dim tin As DirectoryInfo = MakeTin(NewFolder(), "terrain")
        Dim layer As ITinLayer = New Directory().GetTinLayer(tin)
        Assert.Equal("terrain", layer.Name)
        Assert.Equal("terrain", CType(layer.Dataset, IDataset).Name)
        ' A folder holding no TIN gives Nothing.
        Assert.Null(New Directory().GetTinLayer(New DirectoryInfo(NewFolder())))
    End Sub

    <Fact>
    Public Sub DirectoryDatasetsListTheWorkspaceContents()
        Dim folder As String = NewFolder()
        MakeTin(folder, "terrain")
        Dim names As IEnumDatasetName = New Directory().GetDirectoryDatasets(New DirectoryInfo(folder), New TinWorkspaceFactory())
        Assert.Equal("terrain", names.Next().Name)
        ' The enumeration yields the single TIN and then Nothing to mark its end.
        Assert.Null(names.Next())
    End Sub

    Private Shared Function MakeCoverage(ByVal workspace As String, ByVal name As String, ByVal ParamArray files() As String) As DirectoryInfo
        ' Every coverage needs an info folder in its workspace, as
        ' CoverageWorkspaceNeedsAnInfoFolder shows by deleting it.
        IO.Directory.CreateDirectory(Path.Combine(workspace, "info"))
        Dim cover As String = Path.Combine(workspace, name)
        IO.Directory.CreateDirectory(cover)
        For Each f As String In files
            IO.File.WriteAllText(Path.Combine(cover, f), "")
        Next
        Return New DirectoryInfo(cover)
    End Function

    <Fact>
    Public Sub CoverageLayersHaveOneLayerPerFeatureClass()
        Dim cover As DirectoryInfo = MakeCoverage(NewFolder(), "streams", "arc.adf", "pat.adf")
        Dim layers As IList(Of ILayer) = New Directory().GetCoverageLayers(cover)
        ' arc.adf and pat.adf yield the arc and polygon classes.
        Assert.Equal({"arc", "polygon"}, layers.Select(Function(l) l.Name).OrderBy(Function(n) n).ToArray())
        ' A single class is addressed as coverage:class within the workspace folder, the
        ' coverage's parent.
        Assert.Equal("arc", CType(New Directory().GetCoverageFeatureClass("streams:arc", cover.Parent), IDataset).Name)
    End Sub

    <Fact>
    Public Sub CoverageWorkspaceNeedsAnInfoFolder()
        Dim cover As DirectoryInfo = MakeCoverage(NewFolder(), "streams", "arc.adf")
        IO.Directory.Delete(Path.Combine(cover.Parent.FullName, "info"))
        ' Without the info folder the coverage cannot be opened and the call throws.
        Assert.ThrowsAny(Of Exception)(Function() New Directory().GetCoverageLayers(cover))
    End Sub

    <Fact>
    Public Sub VpfLayersHaveOneLayerPerClassOfTheLibrary()
        Dim db As String = NewFolder()
        ' dht marks the database root, cat the noamer library, and hydro holds one .lft and one
        ' .aft table.
        IO.File.WriteAllText(Path.Combine(db, "dht"), "")
        Dim cov As String = Path.Combine(db, "noamer", "hydro")
        IO.Directory.CreateDirectory(cov)
        IO.File.WriteAllText(Path.Combine(db, "noamer", "cat"), "")
        IO.File.WriteAllText(Path.Combine(cov, "watrcrsl.lft"), "")
        IO.File.WriteAllText(Path.Combine(cov, "inwatera.aft"), "")
        Dim layers As IList(Of ILayer) = New Directory().GetVPFLayers(New DirectoryInfo(db), "noamer")
        ' Layer names are the table file names without their extensions.
        Assert.Equal({"inwatera", "watrcrsl"}, layers.Select(Function(l) l.Name).OrderBy(Function(n) n).ToArray())
    End Sub

    <Fact>
    Public Sub WorkspaceFactoriesRecogniseFoldersByTheirFiles()
        Dim folder As String = NewFolder()
        Dim empty As New DirectoryInfo(NewFolder())
        Dim shp As FileInfo = WriteShapefile(folder, "towns")
        Dim dxf As FileInfo = WriteDxf(folder, "site.dxf")
        Assert.True(WorkspaceFactory.IsWorkspace(shp))
        Assert.True(WorkspaceFactory.IsWorkspace(dxf))
        ' A new empty folder is recognised by none of these factories.
        Assert.False(WorkspaceFactory.IsShapefileWorkspaceFactory(empty))
        Assert.False(WorkspaceFactory.IsCADWorkspaceFactory(empty))
        Assert.False(WorkspaceFactory.IsArcInfoWorkspaceFactory(empty))
        IO.Directory.CreateDirectory(Path.Combine(empty.FullName, "info"))
        IO.File.WriteAllText(Path.Combine(empty.FullName, "dht"), "")
        ' Adding an info folder and a dht file makes the same folder pass both the ArcInfo and VPF
        ' checks.
        Assert.True(WorkspaceFactory.IsArcInfoWorkspaceFactory(empty))
        Assert.True(WorkspaceFactory.IsVPFWorkspaceFactory(empty))
        ' A folder that does not exist gives False rather than an exception.
        Assert.False(WorkspaceFactory.IsRasterWorkspaceFactory(New DirectoryInfo(Path.Combine(folder, "missing"))))
    End Sub
End Class
