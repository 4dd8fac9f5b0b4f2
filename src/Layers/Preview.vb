' Adds preview layers for files, directories and geodatabase datasets to an ArcObjects map control
' or to a given map. File picks a loader by file extension. Each loader builds its layer through a
' fresh Directory, File or Geodatabase helper and inserts it at index 0, the top of the layer
' list. The Geodatabase helpers are made with the parameterless constructor, so they use their
' default layer factory.
Imports System.Collections.Generic
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Geodatabase

Namespace Layers
Public Class Preview

#Region " Public Methods: VPF, LayerFile, File"

    Private m_MapControl As IMapControl2
    Public Sub New(ByVal mapcontrol As IMapControl2)
        m_MapControl = mapcontrol
    End Sub
    ''' <summary>
    ''' Each returned layer is moved to the top in turn, so the last one in the list ends up
    ''' topmost: layers A, B, C show top-down as C, B, A.
    ''' </summary>
    Public Sub VPF(ByVal directory As DirectoryInfo, ByVal map As ESRI.ArcGIS.Carto.IMap, ByVal datasetName As String)

        Dim dir As New Directory
        Dim layers As IList(Of ILayer)
        layers = dir.GetVPFLayers(directory, datasetName)

        For Each layer As ILayer In layers
            Addlayer(map, layer)
        Next
    End Sub

    Public Function LayerFile(ByVal file As FileInfo) As Boolean

        ' Index 0 puts the layer file's contents at the top of the control's layers.
        m_MapControl.AddLayerFromFile(file.FullName, 0)

    End Function

    Private Sub Addlayer(ByVal layer As ILayer)
        m_MapControl.AddLayer(layer, 0)
    End Sub

    ''' <summary>
    ''' AddLayer followed by MoveLayer(layer, 0) places the layer at the top of the given map, which
    ''' need not be the control's own map.
    ''' </summary>
    Protected Sub Addlayer(ByVal map As ESRI.ArcGIS.Carto.IMap, ByVal layer As ESRI.ArcGIS.Carto.ILayer)

        map.AddLayer(layer)
        map.MoveLayer(layer, 0)
    End Sub


    Public Sub File(ByVal file As FileInfo)
        ' The extension is upper-cased and its leading dot trimmed, so "roads.shp" matches "SHP";
        ' a file with no extension or an unlisted one matches no case, and nothing is loaded.
        Select Case Path.GetExtension(file.FullName).ToUpper().TrimStart(New Char() {"."c})

            Case "LYR"
                LayerFile(file)

            Case "MXD"
                ' An MXD replaces the control's whole map document instead of adding a layer.
                m_MapControl.LoadMxFile(file.FullName)

            Case "SHP"
                ShapeFile(file)

            Case "SDC"
                SDC(file)

            Case "ASC"
                ASC(file)

            Case "DXF", "DWG", "DGN"
                CadDatasetLayer(file)

            Case "ECW", "TIF", "JPG", "SID", "BIL", "IMG", "JP2"
                RasterFile(file)


        End Select


    End Sub

    Public Sub RasterFile(ByVal file As FileInfo)

        ' This layer is built directly from the file path, not through a helper class.
        Dim raster As IRasterLayer = New RasterLayer
        raster.CreateFromFilePath(file.FullName)
        Addlayer(raster)

    End Sub

    Public Sub ASC(ByVal file As FileInfo)
        Dim f As New File
        Dim raster As IRasterLayer = f.GetASCRasterLayer(file)
        Addlayer(raster)
    End Sub

    Public Sub CadDatasetLayer(ByVal file As FileInfo)
        Dim f As New File
        Dim CadFile As ILayer = f.GetCadGroupLayer(file)
        Addlayer(CadFile)
    End Sub


    Public Sub CadDrawingFile(ByVal file As FileInfo)

        Dim f As New File
        Dim CadFile As ILayer = f.GetCADDrawingLayer(file)
        Addlayer(CadFile)

    End Sub

    Public Sub ShapeFile(ByVal file As FileInfo)

        Dim f As New File
        Dim shapeFeatureLayer As IFeatureLayer = f.GetShapeFileFeatureLayer(file)
        Addlayer(shapeFeatureLayer)

    End Sub

    Private Sub SDC(ByVal file As FileInfo)

        Dim f As New File
        Dim sdcLayer As ILayer = f.GetSDCLayer(file)
        Addlayer(sdcLayer)

    End Sub

#End Region

#Region " Public Methods: Directory"


    Public Sub Grid(ByVal directory As DirectoryInfo)

        Dim dir As New Directory
        Dim RasterLayer As IRasterLayer = dir.GetGridRasterLayer(directory)
        Addlayer(RasterLayer)


    End Sub
    Public Sub Tin(ByVal directory As DirectoryInfo)


        Dim dir As New Directory
        Dim TinLayer As ITinLayer = dir.GetTinLayer(directory)
        Addlayer(TinLayer)

    End Sub

    Public Sub CoverageFeatureDataset(ByVal directory As DirectoryInfo, ByVal map As ESRI.ArcGIS.Carto.IMap)

        Dim dir As New Directory
        Dim layers As IList(Of ILayer) = dir.GetCoverageLayers(directory)

        ' Uses the same top insertion as VPF, so coverage layers end up in reverse list order.
        For Each layer As ILayer In layers
            Addlayer(map, layer)
        Next
    End Sub

    Public Sub RpfDataset(ByVal directory As DirectoryInfo, ByVal datasetName As String)

        Dim dir As New Directory
        Dim layer As ILayer = dir.GetRPFLayer(directory, datasetName)
        Addlayer(layer)
    End Sub

#End Region

#Region " Public Methods: Geodatabase"

    Public Sub RasterCatalog(ByVal workspace As IWorkspace, ByVal datasetName As String)
        Dim gdb As New Geodatabase
        Dim layer As ILayer = gdb.GetRasterCatalogLayer(workspace, datasetName)
        Addlayer(layer)
    End Sub
    Public Sub RasterDataset(ByVal workspace As IWorkspace, ByVal datasetName As String)

        Dim gdb As New Geodatabase
        Dim layer As ILayer = gdb.GetRasterLayer(workspace, datasetName)
        Addlayer(layer)
    End Sub

    Public Sub FeatureDataset(ByVal workspace As IWorkspace, ByVal datasetName As String)

        Dim gdb As New Geodatabase
        Dim layer As ILayer = gdb.GetFeatureDatasetLayer(workspace, datasetName)
        Addlayer(layer)

    End Sub


    ''' <summary>
    ''' graphicsLayerName becomes the display name of a plain feature layer; an annotation class
    ''' opens as a graphics layer by datasetName.
    ''' </summary>
    Public Sub FeatureClass(ByVal workspace As IWorkspace, ByVal datasetName As String, ByVal graphicsLayerName As String)

        Dim gdb As New Geodatabase
        Dim layer As ILayer = gdb.GetFeatureClassLayer(workspace, datasetName, graphicsLayerName)
        Addlayer(layer)

    End Sub

#End Region
End Class
End Namespace
