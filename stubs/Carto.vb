' Stand-in for ESRI.ArcGIS.Carto: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Carto

Public Class AnnotationFeatureClassDescription
End Class

Public Class GraphicsLayerScale
End Class

Public Interface IAnnoClass
    Property ReferenceScale As Object
End Interface

Public Interface IAnnotationFeature
    Property Annotation As Object
End Interface


Public Interface IFeatureWorkspaceAnno
    Property CreateAnnotationClass As Object
End Interface

Public Interface IGraphicsLayerScale
    Property ReferenceScale As Object
    Property Units As Object
End Interface

End Namespace
