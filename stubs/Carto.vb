' Stand-in for ESRI.ArcGIS.Carto: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Carto

Public Class AnnotationFeatureClassDescription
End Class

Public Class ElementCollection
    Inherits ElementCollectionClass
End Class

Public Class ElementCollectionClass
    Implements IElementCollection
    Public Function Add(ParamArray args() As Object) As Object Implements IElementCollection.Add
        Throw New NotImplementedException()
    End Function
    Public Property Count As Integer Implements IElementCollection.Count
    Public Function QueryItem(ParamArray args() As Object) As Object Implements IElementCollection.QueryItem
        Throw New NotImplementedException()
    End Function
End Class

Public Class GraphicsLayerScale
End Class

Public Interface IActiveView
    Property ExportFrame As Object
    Property Extent As Object
    Property FocusMap As Object
    Property FullExtent As Object
    Function Output(ParamArray args() As Object) As Object
    Function PartialRefresh(ParamArray args() As Object) As Object
    Function Refresh(ParamArray args() As Object) As Object
    Property ScreenDisplay As Object
End Interface

Public Interface IAnnoClass
    Property ReferenceScale As Object
End Interface

Public Interface IAnnotationFeature
    Property Annotation As Object
End Interface

Public Interface IElement
    Property Geometry As ESRI.ArcGIS.Geometry.IGeometry
    Function QueryBounds(ParamArray args() As Object) As Object
End Interface

Public Interface IElementCollection
    Function Add(ParamArray args() As Object) As Object
    Property Count As Integer
    Function QueryItem(ParamArray args() As Object) As Object
End Interface

Public Interface IElementProperties
    Property Name As Object
End Interface

Public Interface IEnumElement
    Property [Next] As Object
    Function Reset(ParamArray args() As Object) As Object
End Interface

Public Interface IEnumLayer
    Property [Next] As Object
End Interface

Public Interface IFeatureSelection
    Property SelectionSet As Object
End Interface

Public Interface IFeatureWorkspaceAnno
    Property CreateAnnotationClass As Object
End Interface

Public Interface IFillShapeElement
    Property Symbol As Object
End Interface

Public Interface IGraphicElement
    Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
End Interface

Public Interface IGraphicsContainer
    Function AddElement(ParamArray args() As Object) As Object
    Function DeleteElement(ParamArray args() As Object) As Object
    Property [Next] As Object
    Function Reset(ParamArray args() As Object) As Object
End Interface

Public Interface IGraphicsContainerSelect
    Property SelectedElements As Object
    Function UnselectAllElements(ParamArray args() As Object) As Object
    Function UnselectElement(ParamArray args() As Object) As Object
End Interface

Public Interface IGraphicsLayerScale
    Property ReferenceScale As Object
    Property Units As Object
End Interface

Public Interface ILineElement
    Property Symbol As Object
End Interface

Public Interface IMap
    Property ActiveGraphicsLayer As Object
    Function AddLayer(ParamArray args() As Object) As Object
    Property Layer As Object
    Property LayerCount As Object
    Property Layers As Object
    Function MoveLayer(ParamArray args() As Object) As Object
    Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
End Interface

Public Interface IMapFrame
    Property Map As Object
End Interface

Public Interface IMarkerElement
    Property Symbol As Object
End Interface

Public Interface IPageLayout
    Property Page As Object
End Interface

Public Interface IPolygonElement
End Interface

Public Class LineElement
End Class

Public Class MarkerElement
End Class

Public Class PolygonElement
End Class

Public Enum esriViewDrawPhase
    esriViewAll = 0
    esriViewForeground = 1
    esriViewGeoSelection = 2
    esriViewGraphicSelection = 3
    esriViewGraphics = 4
End Enum

End Namespace
