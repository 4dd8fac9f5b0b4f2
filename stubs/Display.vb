' Stand-in for ESRI.ArcGIS.Display: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Display

Public Interface IDisplay
End Interface

Public Interface IDisplayTransformation
    Property DeviceFrame As Object
End Interface

Public Interface ILineSymbol
End Interface

Public Interface INewEnvelopeFeedback
End Interface

Public Interface IOutputRasterSettings
    Property ResampleRatio As Object
End Interface

Public Interface IRgbColor
    Property Red As Object
End Interface

Public Interface ISimpleFillSymbol
    Property Color As Object
    Property Outline As Object
    Property Style As Object
End Interface

Public Interface ISimpleLineSymbol
    Property Color As Object
    Property Style As Object
    Property Width As Object
End Interface

Public Interface ISimpleMarkerSymbol
    Property Color As Object
    Property Outline As Object
    Property OutlineColor As Object
    Property OutlineSize As Object
    Property Size As Object
    Property Style As Object
End Interface

Public Interface ISimpleTextSymbol
    Property Angle As Object
    Property Color As Object
    Property Font As Object
    Property HorizontalAlignment As Object
    Property RightToLeft As Object
    Property Size As Object
    Property VerticalAlignment As Object
End Interface

Public Interface ISymbolCollection
    Property Symbol As Object
End Interface

Public Interface ITextSymbol
End Interface

Public Class RgbColor
    Inherits RgbColorClass
End Class

Public Class RgbColorClass
    Implements IRgbColor
    Public Property Red As Object Implements IRgbColor.Red
End Class

Public Class SimpleFillSymbol
End Class

Public Class SimpleLineSymbol
End Class

Public Class SimpleMarkerSymbol
End Class

Public Class SymbolCollection
End Class

Public Class TextSymbol
End Class

Public Enum esriSimpleFillStyle
    esriSFSForwardDiagonal = 0
End Enum

Public Enum esriSimpleLineStyle
    esriSLSSolid = 0
End Enum

Public Enum esriSimpleMarkerStyle
    esriSMSCircle = 0
End Enum

Public Enum esriTextHorizontalAlignment
    esriTHALeft = 0
End Enum

Public Enum esriTextVerticalAlignment
    esriTVABottom = 0
End Enum

End Namespace
