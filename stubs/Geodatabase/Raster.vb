' Stand-in for ESRI.ArcGIS.Geodatabase: raster datasets kept in the in-memory geodatabase, full rasters that save
' themselves, raster values and the rasters of raster catalog rows; not the real library.
'
' Rules of the stand-in:
'   A raster is a grid of cells (columns, rows, lower-left corner, cell size, cell values as text) with a format name.
'   ISaveAs.SaveAs(name, workspace, format) stores a copy of the cells as a new raster dataset of a geodatabase workspace,
'   under that name and format; any other workspace, or a name already taken, fails. The full raster of a file raster
'   (see DataSourcesFile/FolderDatasets.vb) reads its ASCII grid or grid folder; of another image it has the image's
'   size and extent and no cell values.
'   A raster catalog row keeps an IRasterValue (or a raster dataset) in its raster field; IRasterCatalogItem reads the
'   raster dataset from there. A raster value stored into a catalog row is loaded into the catalog: the row keeps a copy
'   of the raster (same name and format) in the catalog's workspace, and a row without a shape gets the raster's extent
'   as its footprint.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Namespace ESRI.ArcGIS.Geodatabase

Public Interface IRaster
End Interface

Public Interface IRasterDataset2
    Inherits IRasterDataset
    Function CreateFullRaster() As IRaster
End Interface

Public Interface ISaveAs
    Function SaveAs(fileName As String, Workspace As IWorkspace, Format As String) As IDataset
End Interface

Public Interface IRasterStorageDef
End Interface

Public Interface IRasterValue
    Property RasterDataset As IRasterDataset
    Property RasterStorageDef As IRasterStorageDef
End Interface

Public Interface IRasterCatalogItem
    Property RasterDataset As IRasterDataset
End Interface

Public Class RasterStorageDefClass
    Implements IRasterStorageDef
End Class

Public Class RasterValueClass
    Implements IRasterValue
    Public Property RasterDataset As IRasterDataset Implements IRasterValue.RasterDataset
    Public Property RasterStorageDef As IRasterStorageDef Implements IRasterValue.RasterStorageDef
End Class

' A full raster: a snapshot of a dataset's cells that can be saved as a new dataset.
Public Class RasterClass
    Implements IRaster, ISaveAs
    Friend Grid As AsciiGrid
    Public Function SaveAs(fileName As String, Workspace As IWorkspace, Format As String) As IDataset Implements ISaveAs.SaveAs
        Dim ws As GdbWorkspace = TryCast(Workspace, GdbWorkspace)
        If ws Is Nothing Then Throw GdbWorkspace.Fail("The stand-in saves rasters into geodatabases only.")
        If ws.Item(fileName) IsNot Nothing Then Throw GdbWorkspace.Fail("The dataset " & fileName & " already exists.")
        Dim r As New GdbRasterDataset With {.DsName = fileName, .Ws = ws, .Grid = GdbRasterDataset.CopyOf(Grid), .RasterFormat = Format}
        ws.All.Add(r)
        Return r
    End Function
End Class

' The name of a raster dataset of a geodatabase.
Public Class GdbRasterDatasetName
    Inherits GdbName
    Implements IRasterDatasetName
    Public Overrides ReadOnly Property Type As esriDatasetType
        Get
            Return esriDatasetType.esriDTRasterDataset
        End Get
    End Property
End Class

Public Class GdbRasterDataset
    Inherits GdbDataset
    Implements IRasterDataset2, IGeoDataset, IRasterProps
    Friend Grid As AsciiGrid
    Friend RasterFormat As String
    Friend SR As ISpatialReference
    Friend Shared Function CopyOf(g As AsciiGrid) As AsciiGrid
        Return New AsciiGrid With {.Columns = g.Columns, .Rows = g.Rows, .XMin = g.XMin, .YMin = g.YMin, .CellSize = g.CellSize, .NoData = g.NoData, .Values = If(g.Values Is Nothing, Nothing, CType(g.Values.Clone(), String()))}
    End Function
    Friend Overrides ReadOnly Property Kind As esriDatasetType
        Get
            Return esriDatasetType.esriDTRasterDataset
        End Get
    End Property
    Friend Overrides Sub CopyInto(target As GdbWorkspace, name As String, fd As GdbFeatureDataset)
        CType(CreateFullRaster(), ISaveAs).SaveAs(name, target, RasterFormat)
    End Sub
    Public ReadOnly Property CompleteName As String Implements IRasterDataset.CompleteName
        Get
            Return Ws.Path & "\" & DsName
        End Get
    End Property
    Public ReadOnly Property Format As String Implements IRasterDataset.Format
        Get
            Return RasterFormat
        End Get
    End Property
    Private Function CopyRaster(copyName As String, copyWorkspace As IWorkspace) As IDataset Implements IRasterDataset.Copy
        Return Copy(copyName, copyWorkspace)
    End Function
    Public Function CreateFullRaster() As IRaster Implements IRasterDataset2.CreateFullRaster
        Return New RasterClass With {.Grid = CopyOf(Grid)}
    End Function
    Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
        Get
            Dim e As IEnvelope = New EnvelopeClass
            e.PutCoords(Grid.XMin, Grid.YMin, Grid.XMin + Grid.Columns * Grid.CellSize, Grid.YMin + Grid.Rows * Grid.CellSize)
            Return e
        End Get
    End Property
    Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
        Get
            Return SR
        End Get
    End Property
    Public ReadOnly Property Width As Integer Implements IRasterProps.Width
        Get
            Return Grid.Columns
        End Get
    End Property
    Public ReadOnly Property Height As Integer Implements IRasterProps.Height
        Get
            Return Grid.Rows
        End Get
    End Property
End Class

Partial Public Class GdbTable
    Friend Sub LoadRaster(r As GdbRow)
        If RasterField Is Nothing Then Return
        Dim i As Integer = FindField(RasterField)
        Dim v As IRasterValue = TryCast(r.Values(i), IRasterValue)
        If v Is Nothing OrElse TypeOf v.RasterDataset IsNot IRasterDataset2 Then Return
        Dim full As RasterClass = CType(CType(v.RasterDataset, IRasterDataset2).CreateFullRaster(), RasterClass)
        Dim name As String = If(TypeOf v.RasterDataset Is IDataset, CType(v.RasterDataset, IDataset).Name, DsName)
        Dim copy As New GdbRasterDataset With {.DsName = name, .Ws = Ws, .Grid = full.Grid, .RasterFormat = v.RasterDataset.Format, .SR = SpatialReference}
        r.Values(i) = New RasterValueClass With {.RasterDataset = copy, .RasterStorageDef = v.RasterStorageDef}
        If ShapeIndex < 0 OrElse r.Values(ShapeIndex) IsNot Nothing Then Return
        Dim e As IEnvelope = copy.Extent
        Dim footprint As New PolygonClass With {.SpatialReference = SpatialReference}
        For Each xy In {New Double() {e.XMin, e.YMin}, New Double() {e.XMin, e.YMax}, New Double() {e.XMax, e.YMax}, New Double() {e.XMax, e.YMin}}
            Dim p As New PointClass
            p.PutCoords(xy(0), xy(1))
            footprint.AddPoint(p)
        Next
        footprint.Close()
        r.Values(ShapeIndex) = footprint
    End Sub
End Class

' The raster of a raster catalog row.
Partial Public Class GdbRow
    Implements IRasterCatalogItem
    Public Property RasterDataset As IRasterDataset Implements IRasterCatalogItem.RasterDataset
        Get
            Dim v As Object = Values(RasterIndex())
            Return If(TypeOf v Is IRasterValue, CType(v, IRasterValue).RasterDataset, TryCast(v, IRasterDataset))
        End Get
        Set(value As IRasterDataset)
            Values(RasterIndex()) = New RasterValueClass With {.RasterDataset = value, .RasterStorageDef = New RasterStorageDefClass}
        End Set
    End Property
    Private Function RasterIndex() As Integer
        If Owner.RasterField Is Nothing Then Throw GdbWorkspace.Fail("The row is not one of a raster catalog.")
        Return Owner.FindField(Owner.RasterField)
    End Function
End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

' A raster file's full raster: its ASCII grid cells, or for an image its size and extent only.
Partial Friend Class RasterFileDataset
    Implements ESRI.ArcGIS.Geodatabase.IRasterDataset2
    Public Function CreateFullRaster() As ESRI.ArcGIS.Geodatabase.IRaster Implements ESRI.ArcGIS.Geodatabase.IRasterDataset2.CreateFullRaster
        Dim g As AsciiGrid
        If Format = "ASC" OrElse Format = "GRID" Then
            g = AsciiGrid.Read(If(Format = "GRID", Path.Combine(FilePath, "hdr.adf"), FilePath))
        Else
            Dim e As IEnvelope = Extent
            g = New AsciiGrid With {.Columns = Width, .Rows = Height, .XMin = e.XMin, .YMin = e.YMin, .CellSize = If(Width = 0, 0, e.Width / Width)}
        End If
        Return New ESRI.ArcGIS.Geodatabase.RasterClass With {.Grid = g}
    End Function
End Class

End Namespace
