' Stand-in for ESRI.ArcGIS.Carto (graphic elements and element collections): a plain replacement, not the real library.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

''' <summary>
''' The real IElement also has members such as Activate, Draw, HitTest, Locked and QueryOutline;
''' this stub declares only Geometry and QueryBounds.
''' </summary>
Public Interface IElement
    Property Geometry As IGeometry
    Sub QueryBounds(display As IDisplay, bounds As IEnvelope)
End Interface

Public Interface IElementProperties
    Property Name As String
End Interface

Public Interface IGraphicElement
    Property SpatialReference As ISpatialReference
End Interface

Public Interface IMarkerElement
    Property Symbol As IMarkerSymbol
End Interface

Public Interface ILineElement
    Property Symbol As ILineSymbol
End Interface

Public Interface IFillShapeElement
    Property Symbol As IFillSymbol
End Interface

Public Interface IPolygonElement
End Interface

Public Interface IElementCollection
    Sub Add(element As IElement, Optional zorder As Integer = -1)
    ReadOnly Property Count As Integer
    Sub QueryItem(index As Integer, ByRef element As IElement, ByRef zorder As Integer)
End Interface

''' <summary>An element keeps its geometry and name; its bounds are its geometry's envelope.</summary>
Public MustInherit Class ElementBase
    Implements IElement, IElementProperties
    Public Property Geometry As IGeometry Implements IElement.Geometry
    Public Property Name As String = "" Implements IElementProperties.Name
    ''' <summary>
    ''' This stub ignores display, so the drawn symbol's size is never added to the bounds.
    ''' ArcObjects computes element bounds on the display, which takes in the symbol.
    ''' </summary>
    Public Sub QueryBounds(display As IDisplay, bounds As IEnvelope) Implements IElement.QueryBounds
        Dim e = Geometry.Envelope
        bounds.PutCoords(e.XMin, e.YMin, e.XMax, e.YMax)
    End Sub
End Class

Public MustInherit Class GraphicElementBase
    Inherits ElementBase
    Implements IGraphicElement
    Public Property SpatialReference As ISpatialReference Implements IGraphicElement.SpatialReference
End Class

Public Class MarkerElementClass
    Inherits GraphicElementBase
    Implements IMarkerElement
    Public Property Symbol As IMarkerSymbol = New SimpleMarkerSymbol() Implements IMarkerElement.Symbol
End Class

Public Class MarkerElement
    Inherits MarkerElementClass
End Class

Public Class LineElementClass
    Inherits GraphicElementBase
    Implements ILineElement
    Public Property Symbol As ILineSymbol = New SimpleLineSymbol() Implements ILineElement.Symbol
End Class

Public Class LineElement
    Inherits LineElementClass
End Class

Public Class PolygonElementClass
    Inherits GraphicElementBase
    Implements IFillShapeElement, IPolygonElement
    Public Property Symbol As IFillSymbol = New SimpleFillSymbol() Implements IFillShapeElement.Symbol
End Class

Public Class PolygonElement
    Inherits PolygonElementClass
End Class

''' <summary>A page layout's frame holding a map; its geometry is its place on the page.</summary>
Public Class MapFrame
    Inherits ElementBase
    Implements IMapFrame
    Public Property Map As IMap Implements IMapFrame.Map
End Class

''' <summary>Elements with their z-order; -1 (or no z-order) appends, in order.</summary>
Public Class ElementCollectionClass
    Implements IElementCollection
    Private ReadOnly items As New List(Of Tuple(Of IElement, Integer))
    Public Sub Add(element As IElement, Optional zorder As Integer = -1) Implements IElementCollection.Add
        items.Add(Tuple.Create(element, zorder))
    End Sub
    Public ReadOnly Property Count As Integer Implements IElementCollection.Count
        Get
            Return items.Count
        End Get
    End Property
    Public Sub QueryItem(index As Integer, ByRef element As IElement, ByRef zorder As Integer) Implements IElementCollection.QueryItem
        element = items(index).Item1
        zorder = items(index).Item2
    End Sub
End Class

Public Class ElementCollection
    Inherits ElementCollectionClass
End Class

End Namespace
