Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace Workspace
    ''' <summary>
    ''' Central place where ArcObjects components are created. SDEConnectionCollection accepts any
    ''' IArcObjectsFactory, so a substitute can replace this one. Every property returns a new
    ''' instance on each read, so callers that need one object must keep it.
    ''' </summary>
    Public Class ArcObjectsFactory
        Implements IArcObjectsFactory

#Region "Workspace Factory (Arc 9.1/9.2)"
        Public ReadOnly Property FeatureLayer() As IFeatureLayer Implements IArcObjectsFactory.FeatureLayer
            Get
                Return New FeatureLayerClass()
            End Get
        End Property

        Public ReadOnly Property RasterLayer() As IRasterLayer Implements IArcObjectsFactory.RasterLayer
            Get
                Return New RasterLayerClass()
            End Get
        End Property

        Public ReadOnly Property TinLayer() As ITinLayer Implements IArcObjectsFactory.TinLayer
            Get
                Return New TinLayerClass()
            End Get
        End Property

        Public ReadOnly Property ArcInfoWorkspaceFactory() As IWorkspaceFactory Implements IArcObjectsFactory.ArcInfoWorkspaceFactory
            Get
                ' GetTypeFromProgID returns Nothing for an unregistered ProgID, and CreateInstance
                ' then throws. The same holds for every ProgID lookup below.
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesFile.ArcInfoWorkspaceFactory")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                ' Returned as Object and converted implicitly to the interface, which needs Option
                ' Strict Off.
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property GridWorkspaceFactory() As IWorkspaceFactory Implements IArcObjectsFactory.GridWorkspaceFactory
            Get
                ' Grids are served by the raster workspace factory, so this returns a new raster
                ' factory.
                Return RasterWorkspaceFactory
            End Get
        End Property

        Public ReadOnly Property RasterWorkspaceFactory() As IWorkspaceFactory Implements IArcObjectsFactory.RasterWorkspaceFactory
            Get
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesRaster.RasterWorkspaceFactory")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property TinWorkspaceFactory() As IWorkspaceFactory Implements IArcObjectsFactory.TinWorkspaceFactory
            Get
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesFile.TinWorkspaceFactory")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                Return factoryInstance

            End Get
        End Property

        Public ReadOnly Property RasterDatasetName() As IRasterDatasetName Implements IArcObjectsFactory.RasterDatasetName
            Get
                Return New RasterDatasetNameClass()
            End Get
        End Property

        Public ReadOnly Property WorkspaceName() As IWorkspaceName Implements IArcObjectsFactory.WorkspaceName
            Get
                Return New WorkspaceNameClass()
            End Get
        End Property

        Public ReadOnly Property ShapefileFactory() As IWorkspaceFactory Implements IArcObjectsFactory.ShapefileFactory
            Get
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesFile.ShapefileWorkspaceFactory")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property CADFactory() As IWorkspaceFactory Implements IArcObjectsFactory.CADFactory
            Get
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesFile.CadWorkspaceFactory")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property AccessFactory() As IWorkspaceFactory Implements IArcObjectsFactory.AccessFactory
            Get
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesGDB.AccessWorkspaceFactory")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property FileFactory() As IWorkspaceFactory Implements IArcObjectsFactory.FileFactory

            Get
                ' ProgID lookup through the Windows registry ignores case.
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesgDB.FileGDBWorkspaceFactory")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property SDEFactory() As IWorkspaceFactory Implements IArcObjectsFactory.SDEFactory
            Get
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesGDB.SdeWorkspaceFactory")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property VPFFactory() As IWorkspaceFactory Implements IArcObjectsFactory.VPFFactory
            Get
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesFile.VPFWorkspaceFactory")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property SDCFactory() As IWorkspaceFactory Implements IArcObjectsFactory.SDCFactory
            Get
                ' Unlike the other factory ProgIDs, this one names a specific version, ".1".
                Dim factoryType As System.Type = System.Type.GetTypeFromProgID("esriDataSourcesFile.SDCWorkspaceFactory.1")
                Dim factoryInstance As Object = Activator.CreateInstance(factoryType)
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property GroupLayer() As IGroupLayer Implements IArcObjectsFactory.GroupLayer
            Get
                Return New GroupLayerClass
            End Get
        End Property


        Public ReadOnly Property GdbRasterCatalogLayer() As IGdbRasterCatalogLayer Implements IArcObjectsFactory.GdbRasterCatalogLayer
            Get
                ' Created by ProgID rather than with New, unlike the other layer types above.
                Dim factoryInstance As Object = Activator.CreateInstance(System.Type.GetTypeFromProgID("esriCarto.GdbRasterCatalogLayer"))

                Return factoryInstance
            End Get

        End Property


#End Region
    End Class
End Namespace
