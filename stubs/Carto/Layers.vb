' Stand-in for ESRI.ArcGIS.Carto layers: a plain replacement for the ArcObjects layer types the library calls, not the real library.
' A layer keeps its name and its data (feature class, raster dataset, TIN, CAD drawing, raster catalog).
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile

Namespace ESRI.ArcGIS.Carto

''' <summary>
''' Imitates the ArcObjects layer interfaces and classes the library calls. Each concrete layer
''' keeps its dataset in the overridden Data property. LayerBase reads Data for Valid, Extent,
''' SpatialReference and DataSourceName, and DatasetLayerBase forwards the IDataset members to it.
''' GroupLayerClass merges its members' extents. FDOGraphicsLayerClass writes annotation features
''' only between BeginAddElements and EndAddElements, with field pairs set up by
''' SetupAttributeConversion2.
''' </summary>
Public Interface ILayer
    Property Name As String
    ReadOnly Property Valid As Boolean
    ''' <summary>The spatial reference the layer is drawn in.</summary>
    Property SpatialReference As ISpatialReference
End Interface

Public Interface IDataLayer
    Property DataSourceName As IName
End Interface

Public Interface IFeatureLayer
    Inherits ILayer
    Property FeatureClass As IFeatureClass
End Interface

Public Interface IRasterLayer
    Inherits ILayer
    Sub CreateFromDataset(ByVal rasterDataset As IRasterDataset)
    Sub CreateFromFilePath(ByVal filePath As String)
    ReadOnly Property RowCount As Integer
    ReadOnly Property ColumnCount As Integer
End Interface

Public Interface ITinLayer
    Inherits ILayer
    Property Dataset As ITin
End Interface

Public Interface ICadLayer
    Inherits ILayer
    Property CadDrawingDataset As ICadDrawingDataset
End Interface

Public Interface ICompositeLayer
    ReadOnly Property Count As Integer
    ReadOnly Property Layer(ByVal index As Integer) As ILayer
End Interface

Public Interface IGroupLayer
    Inherits ILayer
    Sub Add(ByVal layer As ILayer)
    Sub Clear()
End Interface

Public Interface IGdbRasterCatalogLayer
    Sub Setup(ByVal table As ITable)
End Interface

Public Interface IFDOGraphicsLayerFactory
    Function OpenGraphicsLayer(ByVal featureWorkspace As IFeatureWorkspace, ByVal featureDataset As IFeatureDataset, ByVal layerName As String) As ILayer
End Interface

Public Interface IFDOGraphicsLayer
    Sub BeginAddElements()
    Sub DoAddFeature(ByVal feature As IFeature, ByVal element As IElement, ByVal allowOverlap As Boolean)
    Sub EndAddElements()
End Interface

Public Interface IFDOGraphicsLayer2
    Inherits IFDOGraphicsLayer
End Interface

Public Interface IFDOAttributeConversion
    Sub SetupAttributeConversion2(ByVal count As Integer, ByVal sourceIndexes As Object, ByVal targetIndexes As Object)
End Interface

''' <summary>Shared part of every layer: its name, its data, the data's extent and spatial reference, and its source name.</summary>
Public MustInherit Class LayerBase
    Implements ILayer, IGeoDataset, IDataLayer
    Private m_SourceName As IName
    Private m_SourceData As Object
    ''' <summary>The layer-file record a layer was read with (see MapDocument.vb).</summary>
    Friend Record As String()
    Public Property Name As String Implements ILayer.Name
    Public Property DisplaySpatialReference As ISpatialReference Implements ILayer.SpatialReference
    ''' <summary>The dataset the layer draws; Nothing when its source is missing.</summary>
    Friend MustOverride Property Data As Object
    Public Overridable ReadOnly Property Valid As Boolean Implements ILayer.Valid
        Get
            Return Data IsNot Nothing
        End Get
    End Property
    Public Overridable ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
        Get
            Return If(TypeOf Data Is IGeoDataset, CType(Data, IGeoDataset).Extent, Nothing)
        End Get
    End Property
    Public Overridable ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
        Get
            Return If(TypeOf Data Is IGeoDataset, CType(Data, IGeoDataset).SpatialReference, Nothing)
        End Get
    End Property
    Public Property DataSourceName As IName Implements IDataLayer.DataSourceName
        Get
            ' One name object while the layer keeps its data: changing it in place repoints the layer in a saved document.
            If (m_SourceName Is Nothing OrElse m_SourceData IsNot Data) AndAlso TypeOf Data Is IDataset Then
                m_SourceName = CType(Data, IDataset).FullName
                m_SourceData = Data
            End If
            Return m_SourceName
        End Get
        Set(ByVal value As IName)
            ' Setting the name reconnects the layer to what it names, as far as that opens.
            m_SourceName = value
            Try
                Data = value.Open()
            Catch
                Data = Nothing
            End Try
            m_SourceData = Data
        End Set
    End Property
End Class

''' <summary>A layer that is also the dataset it draws (feature, raster and raster catalog layers), as in ArcObjects.</summary>
Public MustInherit Class DatasetLayerBase
    Inherits LayerBase
    Implements IDataset
    Private ReadOnly Property Dataset As IDataset
        Get
            If Data Is Nothing Then Throw New InvalidOperationException("The layer has no data source: " & Name)
            Return CType(Data, IDataset)
        End Get
    End Property
    Private ReadOnly Property DatasetBrowseName As String Implements IDataset.BrowseName
        Get
            Return Dataset.BrowseName
        End Get
    End Property
    Private Function DatasetCanCopy() As Boolean Implements IDataset.CanCopy
        Return Dataset.CanCopy()
    End Function
    Private ReadOnly Property DatasetCategory As String Implements IDataset.Category
        Get
            Return Dataset.Category
        End Get
    End Property
    Private Function DatasetCopy(ByVal copyName As String, ByVal copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
        Return Dataset.Copy(copyName, copyWorkspace)
    End Function
    Private ReadOnly Property DatasetFullName As IName Implements IDataset.FullName
        Get
            Return DataSourceName
        End Get
    End Property
    Private ReadOnly Property DatasetName As String Implements IDataset.Name
        Get
            Return Dataset.Name
        End Get
    End Property
    Private ReadOnly Property DatasetSubsets As IEnumDataset Implements IDataset.Subsets
        Get
            Return Dataset.Subsets
        End Get
    End Property
    Private ReadOnly Property DatasetType As esriDatasetType Implements IDataset.Type
        Get
            Return Dataset.Type
        End Get
    End Property
    Private ReadOnly Property DatasetWorkspace As IWorkspace Implements IDataset.Workspace
        Get
            Return Dataset.Workspace
        End Get
    End Property
End Class

Public Class FeatureLayerClass
    Inherits DatasetLayerBase
    Implements IFeatureLayer
    Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
    Friend Overrides Property Data As Object
        Get
            Return FeatureClass
        End Get
        Set(ByVal value As Object)
            FeatureClass = value
        End Set
    End Property
End Class

Public Class FeatureLayer
    Inherits FeatureLayerClass
End Class

''' <summary>A feature layer over one feature class of a CAD drawing.</summary>
Public Class CadFeatureLayer
    Inherits FeatureLayerClass
End Class

Public Class CadLayer
    Inherits LayerBase
    Implements ICadLayer
    Public Property CadDrawingDataset As ICadDrawingDataset Implements ICadLayer.CadDrawingDataset
    Friend Overrides Property Data As Object
        Get
            Return CadDrawingDataset
        End Get
        Set(ByVal value As Object)
            CadDrawingDataset = value
        End Set
    End Property
End Class

Public Class TinLayerClass
    Inherits LayerBase
    Implements ITinLayer
    Public Property Dataset As ITin Implements ITinLayer.Dataset
    Friend Overrides Property Data As Object
        Get
            Return Dataset
        End Get
        Set(ByVal value As Object)
            Dataset = value
        End Set
    End Property
End Class

Public Class RasterLayerClass
    Inherits DatasetLayerBase
    Implements IRasterLayer
    Private m_Dataset As IRasterDataset
    Friend Overrides Property Data As Object
        Get
            Return m_Dataset
        End Get
        Set(ByVal value As Object)
            m_Dataset = value
        End Set
    End Property
    ''' <summary>The layer takes the dataset and is named after it.</summary>
    Public Sub CreateFromDataset(ByVal rasterDataset As IRasterDataset) Implements IRasterLayer.CreateFromDataset
        If rasterDataset Is Nothing Then Throw New ArgumentNullException("rasterDataset")
        m_Dataset = rasterDataset
        Name = CType(rasterDataset, IDataset).Name
    End Sub
    ''' <summary>Opens the file through the raster workspace of its folder.</summary>
    Public Sub CreateFromFilePath(ByVal filePath As String) Implements IRasterLayer.CreateFromFilePath
        Dim file As New FileInfo(filePath)
        Dim ws As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory().OpenFromFile(file.DirectoryName, 0)
        CreateFromDataset(ws.OpenRasterDataset(file.Name))
    End Sub
    Public ReadOnly Property RowCount As Integer Implements IRasterLayer.RowCount
        Get
            Return CType(m_Dataset, ESRI.ArcGIS.DataSourcesRaster.IRasterProps).Height
        End Get
    End Property
    Public ReadOnly Property ColumnCount As Integer Implements IRasterLayer.ColumnCount
        Get
            Return CType(m_Dataset, ESRI.ArcGIS.DataSourcesRaster.IRasterProps).Width
        End Get
    End Property
End Class

Public Class RasterLayer
    Inherits RasterLayerClass
End Class

''' <summary>A group of layers; its extent is the union of its members' extents.</summary>
Public Class GroupLayerClass
    Inherits LayerBase
    Implements IGroupLayer, ICompositeLayer
    Private ReadOnly m_Layers As New List(Of ILayer)
    Public Sub New()
        Name = "New Group Layer"
    End Sub
    Friend Overrides Property Data As Object
        Get
            Return m_Layers
        End Get
        Set(ByVal value As Object)
        End Set
    End Property
    Public Sub Add(ByVal layer As ILayer) Implements IGroupLayer.Add
        m_Layers.Add(layer)
    End Sub
    Public Sub Clear() Implements IGroupLayer.Clear
        m_Layers.Clear()
    End Sub
    Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
        Get
            Return m_Layers.Count
        End Get
    End Property
    Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements ICompositeLayer.Layer
        Get
            Return m_Layers(index)
        End Get
    End Property
    Public Overrides ReadOnly Property Extent As IEnvelope
        Get
            Dim result As IEnvelope = Nothing
            For Each l As ILayer In m_Layers
                Dim e As IEnvelope = If(TypeOf l Is IGeoDataset, CType(l, IGeoDataset).Extent, Nothing)
                If e Is Nothing OrElse e.IsEmpty Then Continue For
                If result Is Nothing Then
                    result = New EnvelopeClass()
                    result.PutCoords(e.XMin, e.YMin, e.XMax, e.YMax)
                Else
                    result.Union(e)
                End If
            Next
            Return result
        End Get
    End Property
    Public Overrides ReadOnly Property SpatialReference As ISpatialReference
        Get
            Return m_Layers.OfType(Of IGeoDataset)().Select(Function(g) g.SpatialReference).FirstOrDefault(Function(s) s IsNot Nothing)
        End Get
    End Property
End Class

Public Class GroupLayer
    Inherits GroupLayerClass
End Class

''' <summary>A layer over a raster catalog of a geodatabase, named after the catalog.</summary>
<System.Runtime.InteropServices.ProgId("esriCarto.GdbRasterCatalogLayer")>
Public Class GdbRasterCatalogLayerClass
    Inherits DatasetLayerBase
    Implements IGdbRasterCatalogLayer
    Private m_Catalog As ITable
    Friend Overrides Property Data As Object
        Get
            Return m_Catalog
        End Get
        Set(ByVal value As Object)
            m_Catalog = value
        End Set
    End Property
    Public Sub Setup(ByVal table As ITable) Implements IGdbRasterCatalogLayer.Setup
        If table Is Nothing Then Throw New ArgumentNullException("table")
        m_Catalog = table
        Name = CType(table, IDataset).Name
    End Sub
End Class

''' <summary>Opens an annotation class of a workspace as a graphics layer named after the class.</summary>
Public Class FDOGraphicsLayerFactoryClass
    Implements IFDOGraphicsLayerFactory
    ''' <summary>
    ''' The featureDataset argument is ignored in this stub, and the annotation class is opened from
    ''' the workspace by name alone. In ArcObjects the method is given the feature dataset that
    ''' holds the annotation class.
    ''' </summary>
    Public Function OpenGraphicsLayer(ByVal featureWorkspace As IFeatureWorkspace, ByVal featureDataset As IFeatureDataset, ByVal layerName As String) As ILayer Implements IFDOGraphicsLayerFactory.OpenGraphicsLayer
        Dim fc As IFeatureClass = featureWorkspace.OpenFeatureClass(layerName)
        If fc.FeatureType <> esriFeatureType.esriFTAnnotation Then Throw New ArgumentException("Not an annotation class: " & layerName)
        Return New FDOGraphicsLayerClass With {.FeatureClass = fc, .Name = layerName}
    End Function
End Class

Public Class FDOGraphicsLayerFactory
    Inherits FDOGraphicsLayerFactoryClass
End Class

''' <summary>A graphics layer over an annotation class: each added element becomes a feature of the class, with the
''' attributes of the conversion's field pairs (a pair whose target index is -1 is left alone).</summary>
Public Class FDOGraphicsLayerClass
    Inherits FeatureLayerClass
    Implements IFDOGraphicsLayer2, IFDOAttributeConversion
    Private m_Adding As Boolean
    Private m_Source() As Integer = {}
    Private m_Target() As Integer = {}
    Public Sub BeginAddElements() Implements IFDOGraphicsLayer.BeginAddElements
        m_Adding = True
    End Sub
    Public Sub SetupAttributeConversion2(ByVal count As Integer, ByVal sourceIndexes As Object, ByVal targetIndexes As Object) Implements IFDOAttributeConversion.SetupAttributeConversion2
        m_Source = CType(sourceIndexes, IEnumerable).Cast(Of Object).Take(count).Select(Function(o) CInt(o)).ToArray()
        m_Target = CType(targetIndexes, IEnumerable).Cast(Of Object).Take(count).Select(Function(o) CInt(o)).ToArray()
    End Sub
    ''' <summary>
    ''' allowOverlap is ignored in this stub, so every element is stored whatever it overlaps. In
    ''' ArcObjects it decides whether the added annotation may overlap existing annotation.
    ''' </summary>
    Public Sub DoAddFeature(ByVal feature As IFeature, ByVal element As IElement, ByVal allowOverlap As Boolean) Implements IFDOGraphicsLayer.DoAddFeature
        If Not m_Adding Then Throw New InvalidOperationException("BeginAddElements was not called")
        Dim f As IFeature = FeatureClass.CreateFeature()
        f.Shape = element.Geometry
        For i As Integer = 0 To m_Source.Length - 1
            If m_Target(i) >= 0 Then f.Value(m_Target(i)) = feature.Value(m_Source(i))
        Next
        If TypeOf f Is IAnnotationFeature Then CType(f, IAnnotationFeature).Annotation = element
        f.Store()
    End Sub
    Public Sub EndAddElements() Implements IFDOGraphicsLayer.EndAddElements
        m_Adding = False
    End Sub
End Class

End Namespace
