' Stand-in for ESRI.ArcGIS.Carto (map, active views, graphics containers, page layout): a plain replacement, not the real library.
' Rules of the stand-in: a view keeps its extent and graphics in memory; nothing is drawn, but every refresh is
' recorded in Refreshes (phase, data, envelope) so callers can see it happened.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

Public Enum esriViewDrawPhase
    esriNoPhase = 0
    esriViewBackground = 1
    esriViewGeography = 2
    esriViewGeoSelection = 4
    esriViewGraphics = 8
    esriViewGraphicSelection = 16
    esriViewForeground = 32
    esriViewAll = 255
End Enum

Public Interface IActiveView
    ReadOnly Property ExportFrame As ESRI.ArcGIS.esriSystem.tagRECT
    Property Extent As IEnvelope
    ReadOnly Property FocusMap As IMap
    Property FullExtent As IEnvelope
    Sub Output(hDC As Integer, dpi As Integer, ByRef pixelBounds As ESRI.ArcGIS.esriSystem.tagRECT, visibleBounds As IEnvelope, trackCancel As Object)
    Sub PartialRefresh(phase As esriViewDrawPhase, data As Object, envelope As IEnvelope)
    Sub Refresh()
    ReadOnly Property ScreenDisplay As IScreenDisplay
End Interface

Public Interface IGraphicsContainer
    Sub AddElement(element As IElement, zorder As Integer)
    Sub DeleteElement(element As IElement)
    Function [Next]() As IElement
    Sub Reset()
End Interface

Public Interface IGraphicsContainerSelect
    ReadOnly Property ElementSelectionCount As Integer
    ReadOnly Property SelectedElements As IEnumElement
    Sub SelectElement(element As IElement)
    Sub UnselectAllElements()
    Sub UnselectElement(element As IElement)
End Interface

Public Interface IEnumElement
    Function [Next]() As IElement
    Sub Reset()
End Interface

Public Interface IEnumLayer
    Function [Next]() As ILayer
    Sub Reset()
End Interface

Public Interface IMap
    Property ActiveGraphicsLayer As ILayer
    Sub AddLayer(layer As ILayer)
    ReadOnly Property Layer(index As Integer) As ILayer
    ReadOnly Property LayerCount As Integer
    ReadOnly Property Layers(uid As ESRI.ArcGIS.esriSystem.IUID, recursive As Boolean) As IEnumLayer
    Sub MoveLayer(layer As ILayer, toIndex As Integer)
    Property Name As String
    Property SpatialReference As ISpatialReference
End Interface

Public Interface IPage
    Property Units As ESRI.ArcGIS.esriSystem.esriUnits
End Interface

Public Interface IPageLayout
    ReadOnly Property Page As IPage
End Interface

Public Interface IMapFrame
    Property Map As IMap
End Interface

''' <summary>What a map and a page layout share: extent, display, graphics with their selection, refreshes.</summary>
Public MustInherit Class GraphicsView
    Implements IActiveView, IGraphicsContainer, IGraphicsContainerSelect
    Private ReadOnly graphics As New List(Of IElement)
    Private ReadOnly selection As New List(Of IElement)
    Private cursor As Integer
    Private fullExt As IEnvelope
    Public ReadOnly Property Refreshes As New List(Of Tuple(Of esriViewDrawPhase, Object, IEnvelope))

    Public ReadOnly Property ScreenDisplay As IScreenDisplay = New ScreenDisplay() Implements IActiveView.ScreenDisplay
    Public Property Extent As IEnvelope = New EnvelopeClass() Implements IActiveView.Extent
    ' Until set, the full extent is the current extent.
    Public Property FullExtent As IEnvelope Implements IActiveView.FullExtent
        Get
            Return If(fullExt, Extent)
        End Get
        Set(value As IEnvelope)
            fullExt = value
        End Set
    End Property
    Public MustOverride ReadOnly Property FocusMap As IMap Implements IActiveView.FocusMap
    Public ReadOnly Property ExportFrame As ESRI.ArcGIS.esriSystem.tagRECT Implements IActiveView.ExportFrame
        Get
            Return ScreenDisplay.DisplayTransformation.DeviceFrame
        End Get
    End Property
    ' The renderer is not rebuilt: nothing is drawn into the device context.
    Public Sub Output(hDC As Integer, dpi As Integer, ByRef pixelBounds As ESRI.ArcGIS.esriSystem.tagRECT, visibleBounds As IEnvelope, trackCancel As Object) Implements IActiveView.Output
    End Sub
    Public Sub PartialRefresh(phase As esriViewDrawPhase, data As Object, envelope As IEnvelope) Implements IActiveView.PartialRefresh
        Refreshes.Add(Tuple.Create(phase, data, envelope))
    End Sub
    Public Sub Refresh() Implements IActiveView.Refresh
        PartialRefresh(esriViewDrawPhase.esriViewAll, Nothing, Nothing)
    End Sub

    Public Sub AddElement(element As IElement, zorder As Integer) Implements IGraphicsContainer.AddElement
        graphics.Add(element)
    End Sub
    Public Sub DeleteElement(element As IElement) Implements IGraphicsContainer.DeleteElement
        Dim i = graphics.IndexOf(element)
        If i < 0 Then Throw New ArgumentException("The element is not in the container.")
        graphics.RemoveAt(i)
        selection.Remove(element)
        If i < cursor Then cursor -= 1
    End Sub
    Public Function [Next]() As IElement Implements IGraphicsContainer.Next
        If cursor >= graphics.Count Then Return Nothing
        cursor += 1
        Return graphics(cursor - 1)
    End Function
    Public Sub Reset() Implements IGraphicsContainer.Reset
        cursor = 0
    End Sub

    Public ReadOnly Property ElementSelectionCount As Integer Implements IGraphicsContainerSelect.ElementSelectionCount
        Get
            Return selection.Count
        End Get
    End Property
    Public ReadOnly Property SelectedElements As IEnumElement Implements IGraphicsContainerSelect.SelectedElements
        Get
            Return New ESRI.ArcGIS.Geodatabase.ListEnum(selection)
        End Get
    End Property
    Public Sub SelectElement(element As IElement) Implements IGraphicsContainerSelect.SelectElement
        If graphics.Contains(element) AndAlso Not selection.Contains(element) Then selection.Add(element)
    End Sub
    Public Sub UnselectAllElements() Implements IGraphicsContainerSelect.UnselectAllElements
        selection.Clear()
    End Sub
    Public Sub UnselectElement(element As IElement) Implements IGraphicsContainerSelect.UnselectElement
        selection.Remove(element)
    End Sub
End Class

''' <summary>The map's basic graphics layer; it keeps the spatial reference given to it.</summary>
Public Class CompositeGraphicsLayer
    Implements ILayer
    Public Property Name As String = "Basic Graphics" Implements ILayer.Name
    Public ReadOnly Property Valid As Boolean = True Implements ILayer.Valid
    Public Property SpatialReference As ISpatialReference Implements ILayer.SpatialReference
End Class

''' <summary>
''' A map: its layers (index 0 draws on top), spatial reference, graphics and extent. The first layer
''' that is a geodataset gives an empty map its spatial reference and extent, as ArcMap does.
''' </summary>
Public Class MapClass
    Inherits GraphicsView
    Implements IMap
    Private ReadOnly items As New List(Of ILayer)
    Public Property ActiveGraphicsLayer As ILayer = New CompositeGraphicsLayer() Implements IMap.ActiveGraphicsLayer
    Public Property Name As String = "Layers" Implements IMap.Name
    Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
    Public Overrides ReadOnly Property FocusMap As IMap
        Get
            Return Me
        End Get
    End Property
    Public Sub AddLayer(layer As ILayer) Implements IMap.AddLayer
        items.Insert(0, layer)
        If TypeOf layer Is ESRI.ArcGIS.Geodatabase.IGeoDataset Then
            Dim ds As ESRI.ArcGIS.Geodatabase.IGeoDataset = layer
            If SpatialReference Is Nothing Then SpatialReference = ds.SpatialReference
            If items.Count = 1 AndAlso ds.Extent IsNot Nothing Then Extent = ds.Extent
        End If
    End Sub
    Public ReadOnly Property Layer(index As Integer) As ILayer Implements IMap.Layer
        Get
            Return items(index)
        End Get
    End Property
    Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
        Get
            Return items.Count
        End Get
    End Property
    ' Only uid Nothing (every kind of layer) is used here; recursive also lists the members of group layers after them.
    Public ReadOnly Property Layers(uid As ESRI.ArcGIS.esriSystem.IUID, recursive As Boolean) As IEnumLayer Implements IMap.Layers
        Get
            ' The uid argument is ignored, so every layer is listed whatever UID is passed, unlike
            ' ArcObjects, where IMap.Layers lists only the layers that implement the interface the
            ' UID names.
            Dim all As New List(Of ILayer)
            For Each l In items
                Collect(l, recursive, all)
            Next
            Return New ESRI.ArcGIS.Geodatabase.ListEnum(all)
        End Get
    End Property
    Private Shared Sub Collect(l As ILayer, recursive As Boolean, all As List(Of ILayer))
        all.Add(l)
        If recursive AndAlso TypeOf l Is ICompositeLayer Then
            Dim c As ICompositeLayer = l
            For i As Integer = 0 To c.Count - 1
                Collect(c.Layer(i), True, all)
            Next
        End If
    End Sub
    Public Sub MoveLayer(layer As ILayer, toIndex As Integer) Implements IMap.MoveLayer
        If Not items.Remove(layer) Then Throw New ArgumentException("The layer is not in the map.")
        items.Insert(Math.Min(toIndex, items.Count), layer)
    End Sub
End Class

Public Class Map
    Inherits MapClass
End Class

Public Class Page
    Implements IPage
    Public Property Units As ESRI.ArcGIS.esriSystem.esriUnits = ESRI.ArcGIS.esriSystem.esriUnits.esriInches Implements IPage.Units
End Class

''' <summary>A page layout: its graphics hold the map frames; the focus map is the first frame's map.</summary>
Public Class PageLayoutClass
    Inherits GraphicsView
    Implements IPageLayout
    Public ReadOnly Property Page As IPage = New Page() Implements IPageLayout.Page
    Public Overrides ReadOnly Property FocusMap As IMap
        Get
            ' Finding the frame moves the container's own Next cursor, so a caller part-way
            ' through Reset and Next over this layout's graphics loses its place when it reads
            ' FocusMap. In ArcObjects, the focus map is the map of the frame that has focus, and
            ' it is not found by walking the graphics.
            Reset()
            Dim e = [Next]()
            Do Until e Is Nothing OrElse TypeOf e Is IMapFrame
                e = [Next]()
            Loop
            Return If(e Is Nothing, Nothing, CType(e, IMapFrame).Map)
        End Get
    End Property
End Class

Public Class PageLayout
    Inherits PageLayoutClass
End Class

End Namespace
