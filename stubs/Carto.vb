' Stand-in for ESRI.ArcGIS.Carto: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Carto

Public Class AnnotationFeatureClassDescription
End Class

Public Class CadFeatureLayer
End Class

Public Class CadLayer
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

Public Class FDOGraphicsLayerFactory
    Inherits FDOGraphicsLayerFactoryClass
End Class

Public Class FDOGraphicsLayerFactoryClass
    Implements IFDOGraphicsLayerFactory
    Public Property OpenGraphicsLayer As Object Implements IFDOGraphicsLayerFactory.OpenGraphicsLayer
End Class

Public Class FeatureLayerClass
    Implements IFeatureLayer
    Public Property FeatureClass As Object Implements IFeatureLayer.FeatureClass
    Public Property Name As Object Implements IFeatureLayer.Name
End Class

Public Class GraphicsLayerScale
End Class

Public Class GroupLayer
    Inherits GroupLayerClass
End Class

Public Class GroupLayerClass
    Implements IGroupLayer
    Public Function Add(ParamArray args() As Object) As Object Implements IGroupLayer.Add
        Throw New NotImplementedException()
    End Function
    Public Property Name As Object Implements IGroupLayer.Name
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

Public Interface ICadLayer
    Property CadDrawingDataset As Object
    Property Name As Object
End Interface

Public Interface ICompositeLayer
    Property Count As Object
    Property Layer As Object
End Interface

Public Interface IDataLayer
    Property DataSourceName As Object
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

Public Interface IFDOAttributeConversion
    Function SetupAttributeConversion2(ParamArray args() As Object) As Object
End Interface

Public Interface IFDOGraphicsLayer2
    Function BeginAddElements(ParamArray args() As Object) As Object
    Function DoAddFeature(ParamArray args() As Object) As Object
    Function EndAddElements(ParamArray args() As Object) As Object
End Interface

Public Interface IFDOGraphicsLayerFactory
    Property OpenGraphicsLayer As Object
End Interface

Public Interface IFeatureLayer
    Property FeatureClass As Object
    Property Name As Object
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

Public Interface IGdbRasterCatalogLayer
    Function Setup(ParamArray args() As Object) As Object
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

Public Interface IGroupLayer
    Function Add(ParamArray args() As Object) As Object
    Property Name As Object
End Interface

Public Interface ILayer
    Property Name As Object
    Property Valid As Object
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

Public Interface IMapDocument
    Function Close(ParamArray args() As Object) As Object
    Property Map As Object
    Property MapCount As Object
    Function Open(ParamArray args() As Object) As Object
    Function SaveAs(ParamArray args() As Object) As Object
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

Public Interface IRasterLayer
    Function CreateFromDataset(ParamArray args() As Object) As Object
    Function CreateFromFilePath(ParamArray args() As Object) As Object
    Property Name As Object
End Interface

Public Interface ITinLayer
    Property Dataset As Object
    Property Name As Object
End Interface

Public Class LineElement
End Class

Public Class MapDocument
End Class

Public Class MarkerElement
End Class

Public Class PolygonElement
End Class

Public Class RasterLayer
    Inherits RasterLayerClass
End Class

Public Class RasterLayerClass
    Implements IRasterLayer
    Public Function CreateFromDataset(ParamArray args() As Object) As Object Implements IRasterLayer.CreateFromDataset
        Throw New NotImplementedException()
    End Function
    Public Function CreateFromFilePath(ParamArray args() As Object) As Object Implements IRasterLayer.CreateFromFilePath
        Throw New NotImplementedException()
    End Function
    Public Property Name As Object Implements IRasterLayer.Name
End Class

Public Class TinLayerClass
    Implements ITinLayer
    Public Property Dataset As Object Implements ITinLayer.Dataset
    Public Property Name As Object Implements ITinLayer.Name
End Class

Public Enum esriViewDrawPhase
    esriViewAll = 0
    esriViewForeground = 1
    esriViewGeoSelection = 2
    esriViewGraphicSelection = 3
    esriViewGraphics = 4
End Enum

End Namespace
