' Hands out new ArcObjects instances behind the IArcObjectsFactory interface. Layers and name
' objects are built with New on their coclasses, while workspace factories and the raster catalog
' layer are looked up by COM ProgID through CreateObject. No state is held, so every property read
' produces a fresh object and reads can happen in any order. The workspace classes create one of
' these per call and take FileFactory or AccessFactory from it to open or create geodatabases.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace Workspace
    ''' <summary>
    ''' Each property is read-only and returns a new object on every read, so a caller that needs
    ''' one instance across several steps must keep the returned reference.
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
                ' CreateObject throws for an unregistered ProgID. The same holds for every ProgID
                ' lookup below.
                Dim factoryInstance As Object = CreateObject("esriDataSourcesFile.ArcInfoWorkspaceFactory")
                ' The late-bound Object is converted to IWorkspaceFactory on return. This implicit
                ' conversion compiles only with Option Strict Off, and a COM object that lacks the
                ' interface fails with InvalidCastException at this point.
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property GridWorkspaceFactory() As IWorkspaceFactory Implements IArcObjectsFactory.GridWorkspaceFactory
            Get
                ' Grid requests reuse the raster ProgID lookup, so both properties yield the same
                ' kind of factory, though as separate instances.
                Return RasterWorkspaceFactory
            End Get
        End Property

        Public ReadOnly Property RasterWorkspaceFactory() As IWorkspaceFactory Implements IArcObjectsFactory.RasterWorkspaceFactory
            Get
                Dim factoryInstance As Object = CreateObject("esriDataSourcesRaster.RasterWorkspaceFactory")
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property TinWorkspaceFactory() As IWorkspaceFactory Implements IArcObjectsFactory.TinWorkspaceFactory
            Get
                Dim factoryInstance As Object = CreateObject("esriDataSourcesFile.TinWorkspaceFactory")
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
                ' The name object comes back empty, and callers set properties such as the factory
                ' ProgID and path before using it, as the workspace classes do.
                Return New WorkspaceNameClass()
            End Get
        End Property

        Public ReadOnly Property ShapefileFactory() As IWorkspaceFactory Implements IArcObjectsFactory.ShapefileFactory
            Get
                Dim factoryInstance As Object = CreateObject("esriDataSourcesFile.ShapefileWorkspaceFactory")
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property CADFactory() As IWorkspaceFactory Implements IArcObjectsFactory.CADFactory
            Get
                Dim factoryInstance As Object = CreateObject("esriDataSourcesFile.CadWorkspaceFactory")
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property AccessFactory() As IWorkspaceFactory Implements IArcObjectsFactory.AccessFactory
            Get
                ' Personal geodatabases go through this factory, and PersonalWorkspace opens every
                ' database path with it.
                Dim factoryInstance As Object = CreateObject("esriDataSourcesGDB.AccessWorkspaceFactory")
                Return factoryInstance
            End Get
        End Property

        ''' <summary>
        ''' File geodatabases go through this factory, and FileWorkspace uses it both to create a
        ''' missing geodatabase and to open existing ones.
        ''' </summary>
        Public ReadOnly Property FileFactory() As IWorkspaceFactory Implements IArcObjectsFactory.FileFactory

            Get
                ' ProgID lookup ignores case.
                Dim factoryInstance As Object = CreateObject("esriDataSourcesgDB.FileGDBWorkspaceFactory")
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property SDEFactory() As IWorkspaceFactory Implements IArcObjectsFactory.SDEFactory
            Get
                Dim factoryInstance As Object = CreateObject("esriDataSourcesGDB.SdeWorkspaceFactory")
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property VPFFactory() As IWorkspaceFactory Implements IArcObjectsFactory.VPFFactory
            Get
                Dim factoryInstance As Object = CreateObject("esriDataSourcesFile.VPFWorkspaceFactory")
                Return factoryInstance
            End Get
        End Property

        Public ReadOnly Property SDCFactory() As IWorkspaceFactory Implements IArcObjectsFactory.SDCFactory
            Get
                ' Unlike the other lookups, this ProgID carries a .1 suffix, so it resolves only
                ' if that exact ProgID is registered.
                Dim factoryInstance As Object = CreateObject("esriDataSourcesFile.SDCWorkspaceFactory.1")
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
                ' The catalog layer is created by ProgID rather than New, and the Object is
                ' converted to IGdbRasterCatalogLayer on return in the same late-bound way as the
                ' factories.
                Dim factoryInstance As Object = CreateObject("esriCarto.GdbRasterCatalogLayer")

                Return factoryInstance
            End Get

        End Property


#End Region
    End Class
End Namespace
