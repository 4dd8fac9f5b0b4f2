' Stand-in for ESRI.ArcGIS.GeoAnalyst: a plain replacement for the ArcObjects types the library calls, not the real library.
' ImportFromASCII reads an ESRI ASCII grid and writes it as a grid: a folder named outName in the workspace folder,
' holding hdr.adf (the grid as ASCII grid text, values rounded when asked for integers).
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.ArcGIS.GeoAnalyst

Public Interface IRasterImportOp
    Function ImportFromASCII(ByVal inAsciiFile As String, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal outFormat As String, ByVal isInteger As Boolean) As IRasterDataset
End Interface

<ProgId("esriGeoAnalyst.RasterConversionOp")>
Public Class RasterConversionOp
    Implements IRasterImportOp
    Public Function ImportFromASCII(ByVal inAsciiFile As String, ByVal outWorkspace As IWorkspace, ByVal outName As String, ByVal outFormat As String, ByVal isInteger As Boolean) As IRasterDataset Implements IRasterImportOp.ImportFromASCII
        If Not String.Equals(outFormat, "GRID", StringComparison.OrdinalIgnoreCase) Then Throw New COMException("Unsupported output format: " & outFormat)
        Dim grid As AsciiGrid = AsciiGrid.Read(inAsciiFile)
        Dim folder As String = Path.Combine(outWorkspace.PathName, outName)
        If System.IO.Directory.Exists(folder) Then Throw New COMException("Output raster already exists: " & folder)
        System.IO.Directory.CreateDirectory(folder)
        grid.Write(Path.Combine(folder, "hdr.adf"), isInteger)
        Return CType(outWorkspace, IRasterWorkspace).OpenRasterDataset(outName)
    End Function
End Class

End Namespace
