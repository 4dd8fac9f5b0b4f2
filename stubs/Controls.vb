' Stand-in for ESRI.ArcGIS.Controls: the map control (and its ActiveX wrapper) and the hook helper, not the real library.
' Rules of the stand-in: the control shows one map; its extent, spatial reference and refreshes are the map's.
' Map documents and layer files are opened through the Carto MapDocument stand-in.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Controls

Public Interface IMapControl2
    ReadOnly Property ActiveView As IActiveView
    Sub AddLayer(layer As ILayer, Optional toIndex As Integer = 0)
    Sub AddLayerFromFile(lyrPath As String, Optional toIndex As Integer = 0)
    Sub CenterAt(centerPoint As IPoint)
    Property Extent As IEnvelope
    Property FullExtent As IEnvelope
    Sub LoadMxFile(mxPath As String, Optional mapNameOrIndex As Object = Nothing, Optional password As Object = Nothing)
    Property Map As IMap
    Sub Refresh(Optional phase As esriViewDrawPhase = esriViewDrawPhase.esriViewAll, Optional layerOrElement As Object = Nothing, Optional envelope As Object = Nothing)
    Property SpatialReference As ISpatialReference
End Interface

''' <summary>
''' The control object. As in ArcObjects it is not itself an active view: its ActiveView is its map's.
''' </summary>
Public Class MapControlClass
    Implements IMapControl2
    Public Property Map As IMap = New MapClass() Implements IMapControl2.Map
    Public ReadOnly Property ActiveView As IActiveView Implements IMapControl2.ActiveView
        Get
            Return CType(Map, IActiveView)
        End Get
    End Property
    Public Sub AddLayer(layer As ILayer, Optional toIndex As Integer = 0) Implements IMapControl2.AddLayer
        Map.AddLayer(layer)
        Map.MoveLayer(layer, toIndex)
    End Sub
    Public Sub AddLayerFromFile(lyrPath As String, Optional toIndex As Integer = 0) Implements IMapControl2.AddLayerFromFile
        Dim doc As IMapDocument = New MapDocument()
        doc.Open(lyrPath, "")
        Dim m As IMap = doc.Map(0)
        For i As Integer = m.LayerCount - 1 To 0 Step -1
            AddLayer(m.Layer(i), toIndex)
        Next
    End Sub
    Public Sub LoadMxFile(mxPath As String, Optional mapNameOrIndex As Object = Nothing, Optional password As Object = Nothing) Implements IMapControl2.LoadMxFile
        Dim doc As IMapDocument = New MapDocument()
        doc.Open(mxPath, If(password, ""))
        Map = doc.Map(If(TypeOf mapNameOrIndex Is Integer, mapNameOrIndex, 0))
    End Sub
    ' The extent keeps its size and moves its centre to the point.
    Public Sub CenterAt(centerPoint As IPoint) Implements IMapControl2.CenterAt
        Dim e = Extent
        Dim moved As IEnvelope = New EnvelopeClass()
        moved.PutCoords(centerPoint.X - e.Width / 2, centerPoint.Y - e.Height / 2, centerPoint.X + e.Width / 2, centerPoint.Y + e.Height / 2)
        moved.SpatialReference = e.SpatialReference
        Extent = moved
    End Sub
    Public Property Extent As IEnvelope Implements IMapControl2.Extent
        Get
            Return ActiveView.Extent
        End Get
        Set(value As IEnvelope)
            ActiveView.Extent = value
        End Set
    End Property
    Public Property FullExtent As IEnvelope Implements IMapControl2.FullExtent
        Get
            Return ActiveView.FullExtent
        End Get
        Set(value As IEnvelope)
            ActiveView.FullExtent = value
        End Set
    End Property
    Public Sub Refresh(Optional phase As esriViewDrawPhase = esriViewDrawPhase.esriViewAll, Optional layerOrElement As Object = Nothing, Optional envelope As Object = Nothing) Implements IMapControl2.Refresh
        ActiveView.PartialRefresh(phase, If(layerOrElement Is Type.Missing, Nothing, layerOrElement), TryCast(envelope, IEnvelope))
    End Sub
    Public Property SpatialReference As ISpatialReference Implements IMapControl2.SpatialReference
        Get
            Return Map.SpatialReference
        End Get
        Set(value As ISpatialReference)
            Map.SpatialReference = value
        End Set
    End Property
End Class

''' <summary>The ActiveX wrapper of the map control; Object is the control object itself.</summary>
Public Class AxMapControl
    Public ReadOnly Property [Object] As Object = New MapControlClass()
End Class

Public Interface IHookHelper
    ReadOnly Property ActiveView As IActiveView
    ReadOnly Property FocusMap As IMap
    Property Hook As Object
End Interface

''' <summary>Gives the active view of its hook: a map control's view, or the hook itself when it is a view.</summary>
Public Class HookHelperClass
    Implements IHookHelper
    Public Property Hook As Object Implements IHookHelper.Hook
    Public ReadOnly Property ActiveView As IActiveView Implements IHookHelper.ActiveView
        Get
            If TypeOf Hook Is IMapControl2 Then Return CType(Hook, IMapControl2).ActiveView
            Return TryCast(Hook, IActiveView)
        End Get
    End Property
    Public ReadOnly Property FocusMap As IMap Implements IHookHelper.FocusMap
        Get
            Return If(ActiveView Is Nothing, Nothing, ActiveView.FocusMap)
        End Get
    End Property
End Class

Public Class HookHelper
    Inherits HookHelperClass
End Class

End Namespace
