' Holds the shared state for copying one geodatabase dataset (a feature class, feature dataset,
' raster or raster catalog) from a source workspace to a target workspace. Subclasses must fill
' FromWorkspace, ToWorkspace, their workspace names, DatasetNameString and ToDatasetNameString
' before any copy method runs. Each copy method looks the source up in FromWorkspace by
' DatasetNameString and writes it to ToWorkspace under ToDatasetNameString. Of the copy methods,
' only CopyFeatureClass catches exceptions.
Imports Galrono.Compass.Map.Arccommon.Dataset
Imports Galrono.Compass.Map.Arccommon.Workspace
Imports Galrono.Compass.BusinessLayer.Common.String

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Imports System.IO

Namespace Offline

#Region "Geodatabase"
    Public MustInherit Class Geodatabase
        Inherits Repath

        Implements IGeodatabase

        Public Sub New(ByVal toDirectory As DirectoryInfo)
            MyBase.New(toDirectory)
        End Sub

        ''' <summary>
        ''' Keeps both the dataset and its name object, and takes the source lookup name from the
        ''' browse name. ToDatasetNameString is left for the subclass to set.
        ''' </summary>
        Protected Sub New(ByVal toDirectory As DirectoryInfo, ByVal dataset As IDataset, ByVal datasetName As IDatasetName)
            MyBase.New(toDirectory)

            Me.Dataset = dataset

            Me.DatasetName = datasetName
            Me.DatasetNameString = dataset.BrowseName
        End Sub

        ''' <summary>
        ''' Only the lookup name is set here. Dataset and DatasetName stay Nothing, which
        ''' CopyRasterDatasetSDE cannot work with.
        ''' </summary>
        Protected Sub New(ByVal toDirectory As DirectoryInfo, ByVal datasetNameString As String)
            MyBase.New(toDirectory)

            Me.DatasetNameString = datasetNameString
        End Sub

        ''' <summary>
        ''' Name used to find the source dataset in FromWorkspace.
        ''' </summary>
        Private m_DatasetNameString As String

        Property DatasetNameString() As String Implements IGeodatabase.DatasetNameString
            Get
                Return Me.m_DatasetNameString
            End Get
            Set(ByVal Value As String)
                Me.m_DatasetNameString = Value
            End Set
        End Property

        ''' <summary>
        ''' Name the copy receives in ToWorkspace.
        ''' </summary>
        Private m_ToDatasetNameString As String

        Property ToDatasetNameString() As String Implements IGeodatabase.ToDatasetNameString
            Get
                Return Me.m_ToDatasetNameString
            End Get
            Set(ByVal Value As String)
                Me.m_ToDatasetNameString = Value
            End Set
        End Property

        Private m_DatasetObjectName As IDatasetName

        Property DatasetName() As IDatasetName Implements IGeodatabase.DatasetName
            Get
                Return Me.m_DatasetObjectName
            End Get
            Set(ByVal Value As IDatasetName)
                Me.m_DatasetObjectName = Value
            End Set
        End Property


        Private m_FromDatabaseConnection As IPropertySet

        Property DatabaseConnection() As IPropertySet Implements IGeodatabase.DatabaseConnection
            Get
                Return Me.m_FromDatabaseConnection
            End Get
            Set(ByVal Value As IPropertySet)
                Me.m_FromDatabaseConnection = Value
            End Set
        End Property

        Private m_FromWorkspace As IWorkspace

        Property FromWorkspace() As IWorkspace Implements IGeodatabase.FromWorkspace
            Get
                Return Me.m_FromWorkspace
            End Get
            Set(ByVal Value As IWorkspace)
                Me.m_FromWorkspace = Value
            End Set
        End Property


        Private m_ToWorkspace As IWorkspace

        Property ToWorkspace() As IWorkspace Implements IGeodatabase.ToWorkspace
            Get
                Return Me.m_ToWorkspace
            End Get
            Set(ByVal Value As IWorkspace)
                Me.m_ToWorkspace = Value
            End Set
        End Property

        ''' <summary>
        ''' Passed to the feature class and feature dataset copy helpers. The raster copies do not
        ''' use it.
        ''' </summary>
        Private m_SearchGeometry As IGeometry

        Property SearchGeometry() As IGeometry Implements IGeodatabase.SearchGeometry
            Get
                Return Me.m_SearchGeometry
            End Get
            Set(ByVal Value As IGeometry)
                Me.m_SearchGeometry = Value
            End Set
        End Property

        ''' <summary>
        ''' Path of the target geodatabase, used by CopyRasterDatasetSDE when it repoints the
        ''' dataset name.
        ''' </summary>
        Private m_TargetPath As String

        Property TargetPath() As String Implements IGeodatabase.TargetPath
            Get
                Return Me.m_TargetPath
            End Get
            Set(ByVal Value As String)
                Me.m_TargetPath = Value
            End Set
        End Property

        Private m_Dataset As IDataset

        Property Dataset() As IDataset Implements IGeodatabase.Dataset
            Get
                Return Me.m_Dataset
            End Get
            Set(ByVal Value As IDataset)
                Me.m_Dataset = Value
            End Set
        End Property

        ''' <summary>
        ''' The workspace name objects are passed to the feature copy helpers alongside the
        ''' workspaces themselves.
        ''' </summary>
        Private m_FromWorkspaceName As IWorkspaceName

        Property FromWorkspaceName() As IWorkspaceName Implements IGeodatabase.FromWorkspaceName
            Get
                Return Me.m_FromWorkspaceName
            End Get
            Set(ByVal Value As IWorkspaceName)
                Me.m_FromWorkspaceName = Value
            End Set
        End Property


        Private m_ToWorkspaceName As IWorkspaceName

        Property ToWorkspaceName() As IWorkspaceName Implements IGeodatabase.ToWorkspaceName
            Get
                Return Me.m_ToWorkspaceName
            End Get
            Set(ByVal Value As IWorkspaceName)
                Me.m_ToWorkspaceName = Value
            End Set
        End Property

        ' Copy the specified feature class from the database connection
        ' to the database target.
        Public Function CopyFeatureClass() As Boolean Implements IGeodatabase.CopyFeatureClass
            ' True once the class is copied. Exceptions are caught and reported as False.
            Dim ifdToDataset As IFeatureDataset = Nothing
            Dim ifcFromClass As IFeatureClass = Nothing
            Dim result As Boolean = False

            Try
                ' If the lookup yields Nothing, reading FeatureDataset throws and the catch
                ' reports False.
                ifcFromClass = FeatureClass.GetFeatureClass(FromWorkspace, DatasetNameString)
                ' A standalone class goes straight into ToWorkspace. A class inside a feature
                ' dataset is copied into a target feature dataset created from its source dataset
                ' and named by the stripped browse name, so the nesting survives the copy.
                If ifcFromClass.FeatureDataset Is Nothing Then
                    FeatureClass.CopyFeatureClass(ifcFromClass, FromWorkspaceName, DatasetNameString, ToWorkspace, ToWorkspaceName, ToDatasetNameString, SearchGeometry)
                    result = True
                Else
                    ifdToDataset = FeatureDataSet.CreateFeatureDataSet(ifcFromClass.FeatureDataset, StringFunctions.StripSDE(ifcFromClass.FeatureDataset.BrowseName, "."c), ToWorkspace)

                    ' When no target dataset comes back, nothing is copied and result stays False.
                    If Not (ifdToDataset Is Nothing) Then
                        FeatureClass.CopyFeatureClass(ifcFromClass, FromWorkspaceName, DatasetNameString, ifdToDataset, ToWorkspace, ToWorkspaceName, ToDatasetNameString, SearchGeometry)
                        result = True
                    End If
                End If
            Catch ex As Exception
                result = False
            End Try

            Return result
        End Function

        ' Copy the specified raster dataset from the database connection to the database target
        Public Function CopyRasterDataset() As IDataset Implements IGeodatabase.CopyRasterDataset
            Dim ifdRasterDataset As IRasterDataset
            ' The source workspace must support IRasterWorkspaceEx. The implicit conversion throws
            ' otherwise, and nothing here catches it.
            Dim irwxrw As IRasterWorkspaceEx = FromWorkspace

            ifdRasterDataset = RasterDataset.GetRasterDataset(FromWorkspace, DatasetNameString)

            ' Returns the helper's result for the copy. FileGeodatabase turns it into a Boolean by
            ' testing for Nothing.
            Return RasterDataset.CopyRasterDataset(ifdRasterDataset, Me.ToDatasetNameString, irwxrw, Me.ToWorkspace)
        End Function


        ''' <summary>
        ''' Copies a raster, then repoints the caller's layer and dataset name at the copy.
        ''' Me.Dataset must also implement IDataLayer. True is returned whenever no exception
        ''' occurs.
        ''' </summary>
        Public Function CopyRasterDatasetSDE() As Boolean
            ' The layer view is taken before Me.Dataset is replaced by the copy below, so it still
            ' refers to the original source object.
            Dim idlSDE As IDataLayer = Me.Dataset
            Dim idsDataset As IDataset
            Dim ifdRasterDataset As IRasterDataset
            Dim irwxrw As IRasterWorkspaceEx = FromWorkspace

            ifdRasterDataset = RasterDataset.GetRasterDataset(FromWorkspace, DatasetNameString)
            idsDataset = RasterDataset.CopyRasterDataset(ifdRasterDataset, Me.ToDatasetNameString, irwxrw, Me.ToWorkspace)

            Me.Dataset = idsDataset
            ' Points the layer at the copy's full name. SetDatasetWorkspaceName then updates the
            ' stored name object with the target path, the target name and the target workspace's
            ' factory ProgID.
            idlSDE.DataSourceName = idsDataset.FullName
            RepathDatasetWorkspace.SetDatasetWorkspaceName(Me.DatasetName, Me.Dataset, Me.TargetPath, Me.ToDatasetNameString, Me.ToWorkspaceName.WorkspaceFactoryProgID)
            Return True
        End Function

        ''' <summary>
        ''' No feature classes are copied, and False is returned, if the target feature dataset
        ''' comes back Nothing. Exceptions reach the caller.
        ''' </summary>
        Public Function CopyFeaturedataset() As Boolean Implements IGeodatabase.CopyFeaturedataset
            Dim ifdFromDataset As IFeatureDataset = FeatureDataset.GetFeatureDataset(FromWorkspace, DatasetNameString)
            Dim iftToDataset As IFeatureDataset = FeatureDataset.CreateFeatureDataSet(ifdFromDataset, Me.ToDatasetNameString, Me.ToWorkspace)

            If Not (iftToDataset Is Nothing) Then
                ' The source's feature classes are copied into the newly created target dataset,
                ' using the workspace names and SearchGeometry.
                FeatureDataset.CopyFeatureClasses(ifdFromDataset, Me.FromWorkspaceName, Me.ToWorkspace, Me.ToWorkspaceName, iftToDataset, SearchGeometry)
            End If
            Return Not (iftToDataset Is Nothing)
        End Function

        Public Function CopyRasterCatalog() As Boolean Implements IGeodatabase.CopyRasterCatalog
            ' Creation and copying are left to the helper. Its Boolean result is returned as is,
            ' with no exception handling.
            Return RasterCatalogue.CreateRasterCatalogDatasets(DatasetNameString, FromWorkspace, ToDatasetNameString, Me.ToWorkspace)
        End Function

    End Class

#End Region

End Namespace
