' Stand-in for ESRI.ArcGIS.Carto: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Carto

Public Class AnnotationFeatureClassDescription
End Class

Public Class CadFeatureLayer
End Class

Public Class CadLayer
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

Public Interface IGdbRasterCatalogLayer
    Function Setup(ParamArray args() As Object) As Object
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
    Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
    Property Valid As Object
End Interface

Public Interface IMapDocument
    Function Close(ParamArray args() As Object) As Object
    Property Map As Object
    Property MapCount As Object
    Function Open(ParamArray args() As Object) As Object
    Function SaveAs(ParamArray args() As Object) As Object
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

Public Class MapDocument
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

End Namespace
