' Declares a factory that hands out ArcObjects instances through read-only properties: layer
' objects, workspace factories for each kind of data source, and name objects. SDEWorkspace takes
' an implementation through its constructor or ArcFactory property, so a different implementation
' can stand in for the default ArcObjectsFactory.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace Workspace

#Region "IArcObjectsFactory"
    Public Interface IArcObjectsFactory

#Region "Properties"
        ReadOnly Property FeatureLayer() As IFeatureLayer
        ReadOnly Property RasterLayer() As IRasterLayer
        ReadOnly Property TinLayer() As ITinLayer

        ReadOnly Property ArcInfoWorkspaceFactory() As IWorkspaceFactory

        ReadOnly Property GridWorkspaceFactory() As IWorkspaceFactory

        ReadOnly Property RasterWorkspaceFactory() As IWorkspaceFactory

        ReadOnly Property TinWorkspaceFactory() As IWorkspaceFactory

        ReadOnly Property RasterDatasetName() As IRasterDatasetName

        ReadOnly Property WorkspaceName() As IWorkspaceName

        ReadOnly Property ShapefileFactory() As IWorkspaceFactory

        ReadOnly Property AccessFactory() As IWorkspaceFactory

        ReadOnly Property FileFactory() As IWorkspaceFactory

        ''' <summary>
        ''' Every SDEWorkspace method that opens or reads a connection goes through this property.
        ''' </summary>
        ReadOnly Property SDEFactory() As IWorkspaceFactory

        ReadOnly Property CADFactory() As IWorkspaceFactory

        ReadOnly Property SDCFactory() As IWorkspaceFactory

        ReadOnly Property GroupLayer() As IGroupLayer

        ReadOnly Property VPFFactory() As IWorkspaceFactory

        ReadOnly Property GdbRasterCatalogLayer() As IGdbRasterCatalogLayer

#End Region

    End Interface
#End Region

End Namespace
