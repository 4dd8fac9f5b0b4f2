' Stand-in for ESRI.ArcGIS.DataSourcesRaster: the ESRI ASCII grid text the stand-in reads and writes grids in; not the real library.
Namespace ESRI.ArcGIS.DataSourcesRaster

''' <summary>An ESRI ASCII grid: header (ncols, nrows, xllcorner/xllcenter, yllcorner/yllcenter, cellsize, NODATA_value) and values.</summary>
Friend Class AsciiGrid
    Friend Columns As Integer
    Friend Rows As Integer
    Friend XMin As Double
    Friend YMin As Double
    Friend CellSize As Double
    Friend NoData As String
    Friend Values As String()

    Friend Shared Function Read(ByVal fileName As String) As AsciiGrid
        Dim g As New AsciiGrid
        Dim tokens As String() = System.IO.File.ReadAllText(fileName).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Dim header As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim i As Integer = 0
        While i + 1 < tokens.Length AndAlso Char.IsLetter(tokens(i)(0))
            header(tokens(i)) = tokens(i + 1)
            i += 2
        End While
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        For Each key As String In {"ncols", "nrows", "cellsize"}
            If Not header.ContainsKey(key) Then Throw New InvalidDataException("ASCII grid header lacks " & key & ": " & fileName)
        Next
        g.Columns = Integer.Parse(header("ncols"), inv)
        g.Rows = Integer.Parse(header("nrows"), inv)
        g.CellSize = Double.Parse(header("cellsize"), inv)
        ' A centre reference lies half a cell inside the lower-left corner.
        g.XMin = If(header.ContainsKey("xllcorner"), Double.Parse(header("xllcorner"), inv), Double.Parse(header("xllcenter"), inv) - g.CellSize / 2)
        g.YMin = If(header.ContainsKey("yllcorner"), Double.Parse(header("yllcorner"), inv), Double.Parse(header("yllcenter"), inv) - g.CellSize / 2)
        g.NoData = If(header.ContainsKey("NODATA_value"), header("NODATA_value"), Nothing)
        g.Values = tokens.Skip(i).ToArray()
        If g.Values.Length <> g.Columns * g.Rows Then Throw New InvalidDataException(String.Format("ASCII grid holds {0} values, its header {1} x {2}: {3}", g.Values.Length, g.Rows, g.Columns, fileName))
        Return g
    End Function

    ''' <summary>Writes the grid as ESRI ASCII grid text, values rounded to integers when asked.</summary>
    Friend Sub Write(ByVal fileName As String, ByVal asInteger As Boolean)
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("ncols " & Columns).AppendLine("nrows " & Rows)
        sb.AppendLine("xllcorner " & XMin.ToString("R", inv)).AppendLine("yllcorner " & YMin.ToString("R", inv))
        sb.AppendLine("cellsize " & CellSize.ToString("R", inv))
        If NoData IsNot Nothing Then sb.AppendLine("NODATA_value " & NoData)
        For r As Integer = 0 To Rows - 1
            sb.AppendLine(String.Join(" ", Values.Skip(r * Columns).Take(Columns).Select(Function(v) If(asInteger AndAlso v <> NoData, Math.Round(Double.Parse(v, inv)).ToString(inv), v))))
        Next
        System.IO.File.WriteAllText(fileName, sb.ToString())
    End Sub
End Class

End Namespace
