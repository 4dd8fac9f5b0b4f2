' Builds ArcObjects map layers (feature, annotation, group, raster and raster catalog layers) from
' geodatabase workspaces and datasets. Every layer object comes from the ArcFactory property. When
' no factory was injected, that property creates a default one, so a single factory instance
' serves all calls on an object. Workspaces are reached through implicit interface casts to
' IFeatureWorkspace or IRasterWorkspaceEx. GetFeatureClassLayer hands off to the three-argument
' GetFeatureLayer, and GetRasterLayer hands off to CreateRasterLayer. Depending on the method, a
' failure ends in Nothing, in a message box followed by Nothing, or in an exception for the
' caller.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports System.Windows.Forms
Imports Galrono.Compass.Map.Arccommon.Workspace

Namespace Layers
Public Class Geodatabase


    ''' <summary>
    ''' Injects the factory used for every layer this object creates; passing Nothing defers to the
    ''' default factory that ArcFactory creates on first read.
    ''' </summary>
    Public Sub New(ByVal arcFactory As IArcObjectsFactory)
        m_ArcFactory = arcFactory
    End Sub

    Public Sub New()
    End Sub

    Private m_ArcFactory As IArcObjectsFactory

    Public Property ArcFactory() As IArcObjectsFactory
        Get
            ' The first read with no factory set creates the default factory and keeps it, so
            ' later reads return the same instance; setting Nothing brings this fallback back on
            ' the next read.
            If (m_ArcFactory Is Nothing) Then
                m_ArcFactory = New Galrono.Compass.Map.Arccommon.Workspace.ArcObjectsFactory
            End If
            Return m_ArcFactory
        End Get

        Set(ByVal value As IArcObjectsFactory)
            m_ArcFactory = value
        End Set
    End Property

    Public Function GetRasterCatalogLayer(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal catalogName As String) As ILayer
        ' Implicit cast: a workspace that does not implement IRasterWorkspaceEx throws here, and
        ' this method catches nothing.
        Dim rasterWorkspace As IRasterWorkspaceEx = workspace
        Dim rasterCatalog As IRasterCatalog = rasterWorkspace.OpenRasterCatalog(catalogName)
        Dim RasterCatLayer As IGdbRasterCatalogLayer = ArcFactory.GdbRasterCatalogLayer
        RasterCatLayer.Setup(rasterCatalog)
        Return RasterCatLayer
    End Function

    ''' <summary>
    ''' Opens the named feature dataset and returns a group layer named after it, with one feature
    ''' layer per feature class; a Nothing workspace yields Nothing, and any exception is swallowed
    ''' and Nothing returned.
    ''' </summary>
    Public Function GetGroupLayerDatasets(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal name As String) As ESRI.ArcGIS.Carto.IGroupLayer

        Dim groupLayer As ESRI.ArcGIS.Carto.IGroupLayer = Nothing
        Try
            If Not workspace Is Nothing Then

                Dim featureWorkspace As IFeatureWorkspace
                Dim datasetList As IEnumDataset
                Dim featureDataset As IFeatureDataset
                Dim maplayer As ESRI.ArcGIS.Carto.IFeatureLayer


                featureWorkspace = workspace
                featureDataset = featureWorkspace.OpenFeatureDataset(name)
                groupLayer = ArcFactory.GroupLayer
                groupLayer.Name = name
                datasetList = featureDataset.Subsets
                ' Reset places the enumerator at the first subset so the Next/While loop visits
                ' each member once.
                datasetList.Reset()
                Dim dataset As IDataset
                dataset = datasetList.Next
                While Not dataset Is Nothing
                    ' Only feature classes get layers and other subset types are skipped; for
                    ' dataset "Roads" holding classes Lanes and Signs plus a topology, the result
                    ' is group "Roads" with layers Lanes and Signs, in enumeration order.
                    If TypeOf dataset Is IFeatureClass Then
                        maplayer = ArcFactory.FeatureLayer
                        maplayer.FeatureClass = dataset
                        maplayer.Name = dataset.Name
                        groupLayer.Add(maplayer)
                    End If
                    dataset = datasetList.Next
                End While
            End If


        Catch ex As Exception
            groupLayer = Nothing
        End Try
        Return groupLayer
    End Function

    Public Function GetFeatureLayer(ByVal dataset As ESRI.ArcGIS.Geodatabase.IDataset) As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim layer As IFeatureLayer = Nothing
        ' Only feature-class datasets produce a layer and any other type returns Nothing; a
        ' Nothing dataset throws on the Type read.
        If dataset.Type = esriDatasetType.esriDTFeatureClass Then

            layer = ArcFactory.FeatureLayer
            With layer

                .Name = dataset.Name
                .FeatureClass = CType(dataset, ESRI.ArcGIS.Geodatabase.IFeatureClass)

            End With
        End If
        Return layer
    End Function

    Public Function GetRasterLayer(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal layerName As String) As ILayer
        Dim rasterWorkspace As IWorkspaceFactory2 = workspace.WorkspaceFactory
        Return CreateRasterLayer(workspace, layerName)
    End Function


    Public Function GetFeatureClassLayer(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal featureClassName As String, ByVal graphicsLayerName As String) As ILayer
        Dim featureWorkspace As IFeatureWorkspace = workspace
        Dim _layer As ILayer = Nothing
        ' A Nothing workspace casts to Nothing, so the method returns Nothing without trying to
        ' open anything.
        If Not featureWorkspace Is Nothing Then
            _layer = GetFeatureLayer(workspace, featureClassName, graphicsLayerName)
        End If

        Return _layer
    End Function

    ''' <summary>
    ''' Builds the group exactly as GetGroupLayerDatasets does, except that a failure shows a
    ''' message box before returning Nothing.
    ''' </summary>
    Public Function GetFeatureDatasetLayer(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal name As String) As ILayer

        Dim groupLayer As IGroupLayer = Nothing
        Try
            If Not workspace Is Nothing Then

                Dim featureWorkspace As IFeatureWorkspace
                Dim datasetList As IEnumDataset
                Dim featureDataset As IFeatureDataset
                Dim maplayer As IFeatureLayer


                featureWorkspace = workspace
                featureDataset = featureWorkspace.OpenFeatureDataset(name)
                groupLayer = ArcFactory.GroupLayer
                groupLayer.Name = name
                datasetList = featureDataset.Subsets
                datasetList.Reset()
                Dim dataset As IDataset
                dataset = datasetList.Next
                While Not dataset Is Nothing
                    If TypeOf dataset Is IFeatureClass Then
                        maplayer = ArcFactory.FeatureLayer
                        maplayer.FeatureClass = dataset
                        maplayer.Name = dataset.Name
                        groupLayer.Add(maplayer)
                    End If
                    dataset = datasetList.Next
                End While
            End If


        Catch ex As Exception
            MessageBox.Show("Error opening feature dataset")
            groupLayer = Nothing
        End Try


        Return groupLayer

    End Function

    ''' <summary>
    ''' Annotation classes are opened through the FDO graphics layer factory by featureClassName
    ''' rather than as plain feature layers. Other classes use graphicsLayerName as their display
    ''' name.
    ''' </summary>
    Public Function GetFeatureLayer(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal featureClassName As String, ByVal graphicsLayerName As String) As IFeatureLayer
        Dim featureClass As IFeatureClass

        Dim featureLayer As IFeatureLayer = Nothing
        ' This cast lies outside the Try, so a workspace without IFeatureWorkspace throws to the
        ' caller instead of reaching the message box.
        Dim featureWorkspace As IFeatureWorkspace = workspace
        Try
            featureClass = featureWorkspace.OpenFeatureClass(featureClassName)

        Catch ex As Exception
            ' A failed open shows the error text and leaves featureClass Nothing, so the method
            ' returns Nothing.
            featureClass = Nothing
            MessageBox.Show("Feature class error in Geodatabase:GetFeatureLayer: " & ex.Message)
        End Try
        If Not featureClass Is Nothing Then
            ' The factory layer is kept only for non-annotation classes; the annotation branch
            ' replaces it with the layer returned by OpenGraphicsLayer.
            featureLayer = ArcFactory.FeatureLayer
            If featureClass.FeatureType = esriFeatureType.esriFTAnnotation Then
                Dim GraphFac As IFDOGraphicsLayerFactory = New FDOGraphicsLayerFactoryClass

                ' Nothing is passed as the feature dataset, so the annotation class is opened by
                ' name directly in the workspace; the graphics layer is then assigned as an
                ' IFeatureLayer.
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

    Public Function CreateRasterLayer(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace, ByVal datasetName As String) As IRasterLayer
        Dim rasterLayer As IRasterLayer = Nothing

        Try
            Dim rasterWorkspace As IRasterWorkspaceEx = workspace

            Dim rasterDataset As IRasterDataset = rasterWorkspace.OpenRasterDataset(datasetName)
            ' A dataset that opens as Nothing leaves the result Nothing without a message, while
            ' thrown errors show a message box and also return Nothing.
            If Not rasterDataset Is Nothing Then
                rasterLayer = ArcFactory.RasterLayer
                rasterLayer.CreateFromDataset(rasterDataset)

            End If

        Catch ex As System.Exception
            rasterLayer = Nothing
            MessageBox.Show("Error opening raster dataset in Geodatabase:CreateRasterLayer: " & ex.Message)
        End Try
        Return rasterLayer
    End Function


    ''' <summary>
    ''' Builds the same layer as GetFeatureLayer(IDataset): a named feature layer for a
    ''' feature-class dataset, and Nothing otherwise.
    ''' </summary>
    Public Function SetMapFeatureLayer(ByVal dataset As ESRI.ArcGIS.Geodatabase.IDataset) As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim layer As IFeatureLayer = Nothing
        If dataset.Type = esriDatasetType.esriDTFeatureClass Then

            layer = ArcFactory.FeatureLayer
            With layer

                .Name = dataset.Name
                .FeatureClass = CType(dataset, ESRI.ArcGIS.Geodatabase.IFeatureClass)

            End With
        End If
        Return layer
    End Function


End Class
End Namespace
