' Stand-in for ESRI.ArcGIS.Display: colours, simple symbols, the screen display and its transformation, not the real library.
Namespace ESRI.ArcGIS.Display

Public Interface IColor
    Property RGB As Integer
End Interface

Public Interface IRgbColor
    Inherits IColor
    Property Red As Integer
    Property Green As Integer
    Property Blue As Integer
End Interface

' RGB packs the channels as Windows does: red in the low byte.
Public Class RgbColorClass
    Implements IRgbColor
    Public Property Red As Integer Implements IRgbColor.Red
    Public Property Green As Integer Implements IRgbColor.Green
    Public Property Blue As Integer Implements IRgbColor.Blue
    Public Property RGB As Integer Implements IColor.RGB
        Get
            Return Red Or (Green << 8) Or (Blue << 16)
        End Get
        Set(value As Integer)
            Red = value And 255 : Green = (value >> 8) And 255 : Blue = (value >> 16) And 255
        End Set
    End Property
End Class

Public Class RgbColor
    Inherits RgbColorClass
End Class

Public Interface ISymbol
End Interface

Public Interface IMarkerSymbol
    Inherits ISymbol
    Property Color As IColor
    Property Size As Double
End Interface

Public Interface ILineSymbol
    Inherits ISymbol
    Property Color As IColor
    Property Width As Double
End Interface

Public Interface IFillSymbol
    Inherits ISymbol
    Property Color As IColor
    Property Outline As ILineSymbol
End Interface

Public Interface ITextSymbol
    Inherits ISymbol
    Property Angle As Double
    Property Color As IColor
    Property Font As stdole.IFontDisp
    Property HorizontalAlignment As esriTextHorizontalAlignment
    Property RightToLeft As Boolean
    Property Size As Double
    Property VerticalAlignment As esriTextVerticalAlignment
End Interface

Public Interface ISimpleMarkerSymbol
    Inherits IMarkerSymbol
    Property Outline As Boolean
    Property OutlineColor As IColor
    Property OutlineSize As Double
    Property Style As esriSimpleMarkerStyle
End Interface

Public Interface ISimpleLineSymbol
    Inherits ILineSymbol
    Property Style As esriSimpleLineStyle
End Interface

Public Interface ISimpleFillSymbol
    Inherits IFillSymbol
    Property Style As esriSimpleFillStyle
End Interface

Public Interface ISimpleTextSymbol
    Inherits ITextSymbol
End Interface

Public Class SimpleMarkerSymbol
    Implements ISimpleMarkerSymbol
    Public Property Color As IColor Implements IMarkerSymbol.Color
    Public Property Size As Double = 8 Implements IMarkerSymbol.Size
    Public Property Outline As Boolean Implements ISimpleMarkerSymbol.Outline
    Public Property OutlineColor As IColor Implements ISimpleMarkerSymbol.OutlineColor
    Public Property OutlineSize As Double Implements ISimpleMarkerSymbol.OutlineSize
    Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
End Class

Public Class SimpleLineSymbol
    Implements ISimpleLineSymbol
    Public Property Color As IColor Implements ILineSymbol.Color
    Public Property Width As Double = 1 Implements ILineSymbol.Width
    Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
End Class

Public Class SimpleFillSymbol
    Implements ISimpleFillSymbol
    Public Property Color As IColor Implements IFillSymbol.Color
    Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
    Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
End Class

Public Class TextSymbol
    Implements ISimpleTextSymbol
    Public Property Angle As Double Implements ITextSymbol.Angle
    Public Property Color As IColor Implements ITextSymbol.Color
    Public Property Font As stdole.IFontDisp Implements ITextSymbol.Font
    Public Property HorizontalAlignment As esriTextHorizontalAlignment Implements ITextSymbol.HorizontalAlignment
    Public Property RightToLeft As Boolean Implements ITextSymbol.RightToLeft
    Public Property Size As Double Implements ITextSymbol.Size
    Public Property VerticalAlignment As esriTextVerticalAlignment Implements ITextSymbol.VerticalAlignment
End Class

Public Interface ISymbolCollection
    Property Symbol(index As Integer) As ISymbol
End Interface

Public Class SymbolCollection
    Implements ISymbolCollection
    Private ReadOnly items As New Dictionary(Of Integer, ISymbol)
    Public Property Symbol(index As Integer) As ISymbol Implements ISymbolCollection.Symbol
        Get
            Dim s As ISymbol = Nothing
            items.TryGetValue(index, s)
            Return s
        End Get
        Set(value As ISymbol)
            items(index) = value
        End Set
    End Property
End Class

Public Interface IDisplayTransformation
    Property DeviceFrame As ESRI.ArcGIS.esriSystem.tagRECT
End Interface

Public Interface IOutputRasterSettings
    Property ResampleRatio As Integer
End Interface

' A display keeps the device frame of the window it draws into and the raster resample ratio.
Public Class DisplayTransformation
    Implements IDisplayTransformation, IOutputRasterSettings
    Public Property DeviceFrame As ESRI.ArcGIS.esriSystem.tagRECT Implements IDisplayTransformation.DeviceFrame
    Public Property ResampleRatio As Integer = 1 Implements IOutputRasterSettings.ResampleRatio
    Public Sub New(width As Integer, height As Integer)
        DeviceFrame = New ESRI.ArcGIS.esriSystem.tagRECT With {.right = width, .bottom = height}
    End Sub
End Class

Public Interface IDisplay
    ReadOnly Property DisplayTransformation As IDisplayTransformation
End Interface

Public Interface IScreenDisplay
    Inherits IDisplay
End Interface

Public Class ScreenDisplay
    Implements IScreenDisplay
    ''' <summary>
    ''' The device frame is fixed at 400 by 300 pixels in this stub, whereas an ArcObjects screen
    ''' display takes its frame from the window it draws into.
    ''' </summary>
    Public ReadOnly Property DisplayTransformation As IDisplayTransformation = New DisplayTransformation(400, 300) Implements IDisplay.DisplayTransformation
End Class

Public Interface INewEnvelopeFeedback
End Interface

''' <summary>
''' This stub has fewer hatch styles than ArcObjects, which also has backward diagonal, cross and
''' diagonal cross fills (5 to 7).
''' </summary>
Public Enum esriSimpleFillStyle
    esriSFSSolid = 0
    esriSFSNull = 1
    esriSFSHollow = 1
    esriSFSHorizontal = 2
    esriSFSVertical = 3
    esriSFSForwardDiagonal = 4
End Enum

''' <summary>
''' This stub has only solid and dash, while ArcObjects also has dot, dash-dot, dash-dot-dot, null
''' and inside-frame lines (2 to 6).
''' </summary>
Public Enum esriSimpleLineStyle
    esriSLSSolid = 0
    esriSLSDash = 1
End Enum

''' <summary>
''' This stub has only circle and square, while ArcObjects also has cross, X and diamond markers (2
''' to 4).
''' </summary>
Public Enum esriSimpleMarkerStyle
    esriSMSCircle = 0
    esriSMSSquare = 1
End Enum

''' <summary>
''' This stub has only left and center, while ArcObjects also has right and full alignment.
''' </summary>
Public Enum esriTextHorizontalAlignment
    esriTHALeft = 0
    esriTHACenter = 1
End Enum

Public Enum esriTextVerticalAlignment
    esriTVATop = 0
    esriTVACenter = 1
    esriTVABaseline = 2
    esriTVABottom = 3
End Enum

End Namespace
