' Declares a contract for copying geodatabase content between workspaces. Callers set the source
' and target workspaces or workspace names, the dataset names, the connection, a search geometry
' and a target path, then call a copy function.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace Offline


    Public Interface IGeodatabase
        Property DatasetNameString() As String
        Property ToDatasetNameString() As String
        Property DatasetName() As IDatasetName
        Property DatabaseConnection() As IPropertySet
        Property FromWorkspace() As IWorkspace
        Property ToWorkspace() As IWorkspace
        Property FromWorkspaceName() As IWorkspaceName
        Property ToWorkspaceName() As IWorkspaceName
        Property SearchGeometry() As IGeometry
        Property Dataset() As IDataset
        Property TargetPath() As String

        ''' <summary>
        ''' The raster copy returns an IDataset, while the other copy functions report only a
        ''' Boolean.
        ''' </summary>
        Function CopyRasterDataset() As IDataset
        Function CopyFeatureClass() As Boolean
        Function CopyRasterCatalog() As Boolean
        Function CopyFeaturedataset() As Boolean

    End Interface


End Namespace
