' Stand-in for ESRI.ArcGIS.Output: the exporters, not the real library.
' Rules of the stand-in: the renderer is not rebuilt, so FinishExporting writes a blank white page of the
' pixel bounds (width XMax-XMin, height YMax-YMin) in the exporter's format: raster formats through
' System.Drawing, EMF/PDF/SVG/PostScript/Illustrator as the plainest valid file of that format.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Text
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Output

Public Interface IExport
    Sub Cleanup()
    Property ExportFileName As String
    ReadOnly Property Filter As String
    Sub FinishExporting()
    Property PixelBounds As IEnvelope
    Property Resolution As Double
    Function StartExporting() As Integer
End Interface

Public Interface IExportImage
    Property Width As Integer
    Property Height As Integer
End Interface

Public MustInherit Class ExportBase
    Implements IExport
    Private started As Boolean
    Public Property ExportFileName As String Implements IExport.ExportFileName
    Public MustOverride ReadOnly Property Filter As String Implements IExport.Filter
    Public Property PixelBounds As IEnvelope Implements IExport.PixelBounds
    Public Property Resolution As Double = 96 Implements IExport.Resolution
    Protected ReadOnly Property PixelWidth As Integer
        Get
            Return Math.Max(1, CInt(Math.Round(PixelBounds.XMax - PixelBounds.XMin)))
        End Get
    End Property
    Protected ReadOnly Property PixelHeight As Integer
        Get
            Return Math.Max(1, CInt(Math.Round(PixelBounds.YMax - PixelBounds.YMin)))
        End Get
    End Property
    ' Page size in points (1/72 in) at the export resolution.
    Protected Function Points(pixels As Integer) As Double
        Return pixels * 72.0 / Resolution
    End Function
    ''' <summary>Returns the device context the view draws into (a handle of the stand-in's own).</summary>
    Public Function StartExporting() As Integer Implements IExport.StartExporting
        If String.IsNullOrEmpty(ExportFileName) OrElse PixelBounds Is Nothing Then Throw New InvalidOperationException("Export file name and pixel bounds must be set first.")
        started = True
        ' In ArcObjects this value is a Windows device context that the view draws into. Here it
        ' is no GDI handle, so nothing drawn to it reaches the written file.
        Return Me.GetHashCode() Or 1
    End Function
    Public Sub FinishExporting() Implements IExport.FinishExporting
        If Not started Then Throw New InvalidOperationException("StartExporting was not called.")
        WritePage(ExportFileName)
        started = False
    End Sub
    Public Sub Cleanup() Implements IExport.Cleanup
        started = False
    End Sub
    Protected MustOverride Sub WritePage(path As String)
End Class

''' <summary>Raster formats written by System.Drawing.</summary>
Public MustInherit Class ExportImageBase
    Inherits ExportBase
    Implements IExportImage
    Protected MustOverride ReadOnly Property Format As ImageFormat
    Public Property Width As Integer Implements IExportImage.Width
        Get
            Return PixelWidth
        End Get
        Set(value As Integer)
            PixelBounds.XMax = PixelBounds.XMin + value
        End Set
    End Property
    Public Property Height As Integer Implements IExportImage.Height
        Get
            Return PixelHeight
        End Get
        Set(value As Integer)
            PixelBounds.YMax = PixelBounds.YMin + value
        End Set
    End Property
    Protected Overrides Sub WritePage(path As String)
        Using bmp As New Bitmap(PixelWidth, PixelHeight)
            bmp.SetResolution(CSng(Resolution), CSng(Resolution))
            Using g = Graphics.FromImage(bmp)
                g.Clear(Color.White)
            End Using
            Using fs = File.Create(path)
                bmp.Save(fs, Format)
            End Using
        End Using
    End Sub
End Class

''' <summary>Vector formats: the view's rasters are resampled by ResampleRatio.</summary>
Public MustInherit Class ExportVectorBase
    Inherits ExportBase
    Implements ESRI.ArcGIS.Display.IOutputRasterSettings
    ''' <summary>
    ''' The ratio is stored but no raster is ever drawn, so it changes nothing in the file. In
    ''' ArcObjects it sets how coarsely the view's rasters are resampled in vector output.
    ''' </summary>
    Public Property ResampleRatio As Integer = 1 Implements ESRI.ArcGIS.Display.IOutputRasterSettings.ResampleRatio
    Protected Overrides Sub WritePage(path As String)
        File.WriteAllBytes(path, Page())
    End Sub
    Protected MustOverride Function Page() As Byte()
End Class

Public Class ExportBMP
    Inherits ExportImageBase
    Public Overrides ReadOnly Property Filter As String = "BMP (*.bmp)|*.bmp"
    Protected Overrides ReadOnly Property Format As ImageFormat = ImageFormat.Bmp
End Class

Public Class ExportPNG
    Inherits ExportImageBase
    Public Overrides ReadOnly Property Filter As String = "PNG (*.png)|*.png"
    Protected Overrides ReadOnly Property Format As ImageFormat = ImageFormat.Png
End Class

Public Class ExportJPEG
    Inherits ExportImageBase
    Public Overrides ReadOnly Property Filter As String = "JPEG (*.jpg)|*.jpg"
    Protected Overrides ReadOnly Property Format As ImageFormat = ImageFormat.Jpeg
End Class

Public Class ExportGIF
    Inherits ExportImageBase
    Public Overrides ReadOnly Property Filter As String = "GIF (*.gif)|*.gif"
    Protected Overrides ReadOnly Property Format As ImageFormat = ImageFormat.Gif
End Class

Public Class ExportTIFF
    Inherits ExportImageBase
    Public Overrides ReadOnly Property Filter As String = "TIFF (*.tif)|*.tif"
    Protected Overrides ReadOnly Property Format As ImageFormat = ImageFormat.Tiff
End Class

''' <summary>An enhanced metafile of a header and an end record; frame in 0.01 mm at the resolution.</summary>
Public Class ExportEMF
    Inherits ExportVectorBase
    Public Overrides ReadOnly Property Filter As String = "EMF (*.emf)|*.emf"
    Protected Overrides Function Page() As Byte()
        Dim w = PixelWidth, h = PixelHeight
        Dim ms As New MemoryStream()
        Dim bw As New BinaryWriter(ms)
        Dim mm = Function(px As Integer) CInt(Math.Round(px * 2540.0 / Resolution))
        For Each v In New Integer() {1, 88, 0, 0, w - 1, h - 1, 0, 0, mm(w) - 1, mm(h) - 1, &H464D4520, &H10000, 108, 2}
            bw.Write(v)
        Next
        bw.Write(CShort(0)) : bw.Write(CShort(0))
        For Each v In New Integer() {0, 0, 0, w, h, CInt(Math.Round(w * 25.4 / Resolution)), CInt(Math.Round(h * 25.4 / Resolution))}
            bw.Write(v)
        Next
        For Each v In New Integer() {14, 20, 0, 16, 20}
            bw.Write(v)
        Next
        Return ms.ToArray()
    End Function
End Class

''' <summary>A one-page PDF whose media box is the page in points, with its cross-reference table.</summary>
Public Class ExportPDF
    Inherits ExportVectorBase
    Public Overrides ReadOnly Property Filter As String = "PDF (*.pdf)|*.pdf"
    Protected Overrides Function Page() As Byte()
        Dim inv = Globalization.CultureInfo.InvariantCulture
        Dim objs = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                    String.Format(inv, "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0:0.##} {1:0.##}] >>", Points(PixelWidth), Points(PixelHeight))}
        Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objs.Length - 1
            offsets.Add(sb.Length)
            sb.Append(i + 1).Append(" 0 obj" & vbLf).Append(objs(i)).Append(vbLf & "endobj" & vbLf)
        Next
        Dim xref = sb.Length
        sb.Append("xref" & vbLf & "0 " & (objs.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each o In offsets
            sb.Append(o.ToString("0000000000")).Append(" 00000 n " & vbLf)
        Next
        sb.Append("trailer" & vbLf & "<< /Size " & (objs.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.ASCII.GetBytes(sb.ToString())
    End Function
End Class

Public Class ExportSVG
    Inherits ExportVectorBase
    Public Overrides ReadOnly Property Filter As String = "SVG (*.svg)|*.svg"
    Protected Overrides Function Page() As Byte()
        Return Encoding.UTF8.GetBytes(String.Format("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbLf &
            "<svg xmlns=""http://www.w3.org/2000/svg"" width=""{0}"" height=""{1}"" viewBox=""0 0 {0} {1}""><rect width=""{0}"" height=""{1}"" fill=""white""/></svg>" & vbLf, PixelWidth, PixelHeight))
    End Function
End Class

''' <summary>Encapsulated PostScript: a bounding box in points and an empty page.</summary>
Public Class ExportPS
    Inherits ExportVectorBase
    Public Overrides ReadOnly Property Filter As String = "EPS (*.eps)|*.eps"
    Protected Overridable ReadOnly Property Creator As String = "stand-in"
    Protected Overrides Function Page() As Byte()
        Dim w = CInt(Math.Ceiling(Points(PixelWidth))), h = CInt(Math.Ceiling(Points(PixelHeight)))
        Return Encoding.ASCII.GetBytes("%!PS-Adobe-3.0 EPSF-3.0" & vbLf & "%%Creator: " & Creator & vbLf & "%%BoundingBox: 0 0 " & w & " " & h & vbLf &
            "%%Pages: 1" & vbLf & "%%EndComments" & vbLf & "%%Page: 1 1" & vbLf & "showpage" & vbLf & "%%EOF" & vbLf)
    End Function
End Class

''' <summary>Illustrator files of this kind are PostScript with Illustrator's creator line.</summary>
Public Class ExportAI
    Inherits ExportPS
    Public Overrides ReadOnly Property Filter As String = "AI (*.ai)|*.ai"
    Protected Overrides ReadOnly Property Creator As String = "Adobe Illustrator(R) 8.0"
End Class

End Namespace
