' Declares searches over a feature workspace: spatial reference and table-and-geometry lookups for
' a layer, a dataset existence check, and two geometry searches that take a SearchOperator and
' return a Boolean.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Galrono.Compass.BusinessLayer.Spatial

Namespace SpatialSearch

    Public Interface IGeoDatabaseSearch
        ReadOnly Property Featureworkspace() As IFeatureWorkspace
        Function SpatialReference(ByVal layername As String) As String
        Function DatasetExists(ByVal datasetName As String, ByVal datasetType As esriDatasetType) As Boolean
        Function FTableNameAndGeometryType(ByVal layername As String) As TableNameAndGeometry

        Function QuickSearch(ByVal selectGeometry As IGeometry, ByVal tableName As String, ByVal displayName As String, ByVal searchMethod As SearchOperator) As Boolean

        ''' <summary>
        ''' Unlike QuickSearch, it takes a feature class name separately from the table name.
        ''' </summary>
        Function AdvancedSearch(ByVal selectGeometry As IGeometry, ByVal featureClassName As String, ByVal tableName As String, ByVal displayName As String, ByVal searchMethod As SearchOperator) As Boolean

    End Interface


End Namespace
