' Declares one geometry-and-table search, WithinFirstPass, returning a Boolean.
Imports ESRI.ArcGIS.Geometry

Namespace SpatialSearch

#Region "ISDEDatabaseSearch"
    Public Interface ISDEDatabaseSearch
        Function WithinFirstPass(ByVal selectGeometry As IGeometry, ByVal tableName As String) As Boolean
    End Interface

#End Region

End Namespace
