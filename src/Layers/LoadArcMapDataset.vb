' Abstract base that opens a feature class through a workspace factory and a property set, then
' wraps it in a map layer. Derived classes supply the layer factory and the current map.
' GetFeatureClassLayer opens the workspace and passes it to GetFeatureLayer, which treats
' annotation classes and plain classes differently.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports Galrono.Compass.Map.Arccommon.Workspace

Namespace Layers
Public MustInherit Class LoadArcMapDataset
    Protected MustOverride ReadOnly Property ArcObjectsFactory() As IArcObjectsFactory
    Protected MustOverride ReadOnly Property CurrentMap() As ESRI.ArcGIS.Carto.IMap

    Public Function GetFeatureClassLayer(ByVal factory As IWorkspaceFactory, ByVal propertySet As ESRI.ArcGIS.esriSystem.IPropertySet, ByVal featureClassName As String, ByVal graphicsLayerName As String) As ESRI.ArcGIS.Carto.ILayer

        ' The 0 is Open's parent window handle argument; an Open failure throws to the caller,
        ' because this method catches nothing.
        Dim workspace As IWorkspace = factory.Open(propertySet, 0)
        Return GetFeatureLayer(factory, workspace, featureClassName, graphicsLayerName)
    End Function

    ''' <summary>
    ''' Returns Nothing silently when the class cannot be opened. Annotation classes are opened as
    ''' graphics layers by featureClassName; other classes get graphicsLayerName as display name.
    ''' </summary>
    Public Function GetFeatureLayer(ByVal factory As IWorkspaceFactory, ByVal workspace As IWorkspace, ByVal featureClassName As String, ByVal graphicsLayerName As String) As IFeatureLayer
        Dim featureClass As IFeatureClass

        Dim featureLayer As IFeatureLayer = Nothing
        ' This implicit cast sits outside the Try, so a workspace lacking IFeatureWorkspace throws
        ' rather than returning Nothing.
        Dim featureWorkspace As IFeatureWorkspace = workspace
        Try
            featureClass = featureWorkspace.OpenFeatureClass(featureClassName)

        Catch ex As System.Exception
            featureClass = Nothing
        End Try
        If Not featureClass Is Nothing Then
            ' Created from the derived class's factory, and discarded in favour of the graphics
            ' layer when the class holds annotation.
            featureLayer = ArcObjectsFactory.FeatureLayer
            If featureClass.FeatureType = esriFeatureType.esriFTAnnotation Then
                Dim GraphFac As IFDOGraphicsLayerFactory = New FDOGraphicsLayerFactoryClass

                featureLayer = GraphFac.OpenGraphicsLayer(featureWorkspace, Nothing, featureClassName)
            Else
                With featureLayer
                    .Name = graphicsLayerName
                    .FeatureClass = featureClass

                End With
            End If
        End If
        Return featureLayer
    End Function

End Class
End Namespace
