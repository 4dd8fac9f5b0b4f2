' Copies the rasters of one raster catalog into a target catalog in another workspace.
' CreateRasterCatalogDatasets first collects the ObjectIDs of the source table with a query, then
' reads each matching item's raster dataset through GetRasterDatasets. If any raster was read, it
' gets the target catalog through GetTargetCatalog and inserts one row per raster with
' AddRasterDatasetToCatalog. GetTargetCatalog opens a catalog of that name if one exists, or else
' creates it from the source catalog's fields. Errors are shown in a message box rather than
' raised.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Geodatabase

Namespace Dataset
Public Class RasterCatalogue

#Region "Fields"

#End Region

#Region "Constructors"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns True once at least one raster was read. The result does not depend on whether the
    ''' later inserts succeed.
    ''' </summary>
    Public Shared Function CreateRasterCatalogDatasets(sourceDatasetName As String, fromWorkspace As IWorkspace, toDatasetname As String, toWorkspace As IWorkspace) As Boolean
        Dim completeTransfer As Boolean = False
        Dim fromFeatureWorkspace As IFeatureWorkspace = DirectCast(fromWorkspace, IFeatureWorkspace)

        Dim targetRasterCatalog As IRasterCatalog = Nothing
        Dim arrayOfOIDs As Integer()
        Dim rasterList As IList(Of IRasterDataset)

        arrayOfOIDs = {}
        rasterList = Nothing

        Dim counter As Integer = 0
        Try
            Dim queryDef As IQueryDef = fromFeatureWorkspace.CreateQueryDef
            ' Only ObjectID is selected, so row.Value(0) below is always the ObjectID.
            queryDef.Tables = sourceDatasetName
            queryDef.SubFields = "ObjectID"

            Dim objectID As Integer = 0

            ' The ComReleaser releases the cursor when the Using block ends, also when an
            ' exception leaves it.
            Using comRelease As ComReleaser = New ComReleaser
                Dim cursor As ICursor
                Dim row As IRow
                cursor = queryDef.Evaluate
                comRelease.ManageLifetime(cursor)


                row = cursor.NextRow

                Do Until row Is Nothing


                    objectID = CInt(row.Value(0))
                    ' The array grows by one on each row. After three rows, counter is 3 and the
                    ' array holds indices 0 to 2.
                    ReDim Preserve arrayOfOIDs(counter)
                    arrayOfOIDs(counter) = objectID


                    counter += 1
                    row = cursor.NextRow
                Loop

            End Using

            ' The catalog is opened by the same name used as the query table above.
            Dim sourceCatalog As IRasterCatalog = GetRasterCatalog(sourceDatasetName, fromWorkspace)
            rasterList = GetRasterDatasets(sourceCatalog, toWorkspace, arrayOfOIDs)

            ' With no rasters read, no target catalog is opened or created, and False is returned.
            If Not rasterList Is Nothing AndAlso rasterList.Count > 0 Then
                completeTransfer = True

                Dim rasterWorkSpace As IRasterWorkspaceEx = DirectCast(toWorkspace, IRasterWorkspaceEx)
                targetRasterCatalog = GetTargetCatalog(toDatasetname, fromWorkspace, toWorkspace, sourceCatalog)
                AddRasterDatasetToCatalog(targetRasterCatalog, rasterList)
            End If
        Catch ex As Exception
            ' If GetTargetCatalog throws after completeTransfer was set, the method still returns
            ' True.
            System.Windows.Forms.MessageBox.Show(String.Concat("error: ", ex.Message))
        End Try

        Return completeTransfer

    End Function


    Public Shared Function GetRasterCatalog(datasetName As String, fromWorkspace As IWorkspace) As IRasterCatalog
        Dim rasterWorkspace As IRasterWorkspaceEx = DirectCast(fromWorkspace, IRasterWorkspaceEx)

        ' DirectCast above throws if the workspace is not a raster workspace.
        Return rasterWorkspace.OpenRasterCatalog(datasetName)

    End Function

    Public Shared Function GetTargetCatalog(datasetName As String, fromWorkspace As IWorkspace, toWorkspace As IWorkspace, sourceRasterCatalog As IRasterCatalog) As IRasterCatalog
        Dim targetRasterCatalog As IRasterCatalog = Nothing
        Dim datasetExists As Boolean

        ' The name is matched ignoring case, among raster catalogs only.
        datasetExists = Geodatabase.DatasetExists(toWorkspace, datasetName, esriDatasetType.esriDTRasterCatalog)

        If datasetExists Then
            targetRasterCatalog = GetRasterCatalog(datasetName, toWorkspace)
        Else
            targetRasterCatalog = CreateRasterCatalog(datasetName, fromWorkspace, toWorkspace, sourceRasterCatalog)
        End If

        Return targetRasterCatalog

    End Function

    Public Shared Function CreateRasterCatalog(datasetName As String, fromWorkspace As IWorkspace, toWorkspace As IWorkspace, fromRasterCatalog As IRasterCatalog) As IRasterCatalog
        Dim sourceFeatureClass As IFeatureClass = DirectCast(fromRasterCatalog, IFeatureClass)
        Dim shapeFieldName As String
        Dim rasterWorkSpace As IRasterWorkspaceEx = DirectCast(toWorkspace, IRasterWorkspaceEx)

        shapeFieldName = sourceFeatureClass.ShapeFieldName
        ' The target copies the source catalog's fields, shape field name and raster field name.
        ' "defaults" is passed as the configuration keyword.
        Return rasterWorkSpace.CreateRasterCatalog(datasetName, sourceFeatureClass.Fields, shapeFieldName, fromRasterCatalog.RasterFieldName, "defaults")

    End Function

    ''' <summary>
    ''' A COMException is swallowed, so the method returns the rasters read up to that point, which
    ''' may be none. Other exceptions reach the caller.
    ''' </summary>
    Private Shared Function GetRasterDatasets(rasterCatalog As IRasterCatalog, toWorkspace As IWorkspace, oidList As Integer()) As IList(Of IRasterDataset)
        Dim rasterDatasets As IList(Of IRasterDataset) = New List(Of IRasterDataset)

        Try
            Dim catalogFeatureClass As IFeatureClass = DirectCast(rasterCatalog, IFeatureClass)

            Using comRel As New ComReleaser
                Dim geodatabaseHelper As IGeoDatabaseBridge = New GeoDatabaseHelper
                ' Features are fetched by the ObjectIDs in oidList, with a recycling cursor.
                Dim oFeatureCursor As IFeatureCursor = geodatabaseHelper.GetFeatures(catalogFeatureClass, oidList, True)
                comRel.ManageLifetime(oFeatureCursor)
                Dim oFeature As IFeature = oFeatureCursor.NextFeature

                Do Until oFeature Is Nothing
                    rasterDatasets.Add(DirectCast(oFeature, IRasterCatalogItem).RasterDataset)

                    oFeature = oFeatureCursor.NextFeature

                Loop
            End Using
        Catch e As System.Runtime.InteropServices.COMException

        End Try

        Return rasterDatasets

    End Function

    Private Shared Sub AddRasterDatasetToCatalog(rasterCatalog As IRasterCatalog, rasters As IList(Of IRasterDataset))
        Dim targetFeatureClass As IFeatureClass = DirectCast(rasterCatalog, IFeatureClass)
        Dim FCursor As IFeatureCursor
        Dim fBuffer As IFeatureBuffer

        Try

            For Each rasterDataset As IRasterDataset In rasters
                Try
                    ' Insert(False) opens an unbuffered cursor, so InsertFeature writes at once. A
                    ' new cursor is opened for each raster and released in Finally. A failed
                    ' insert is skipped silently, and the loop goes on with the next raster.
                    FCursor = targetFeatureClass.Insert(False)
                    fBuffer = targetFeatureClass.CreateFeatureBuffer()

                    ' Only the raster field of the buffer is set.
                    fBuffer.Value(rasterCatalog.RasterFieldIndex) = CreateRasterValue(rasterDataset)
                    FCursor.InsertFeature(fBuffer)

                Catch

                Finally
                    Galrono.Compass.BusinessLayer.Common.Memory.Memory.ReleaseComObjects(FCursor)
                    FCursor = Nothing
                End Try
            Next

        Catch ex As Exception

        Finally
            targetFeatureClass = Nothing
            FCursor = Nothing
            fBuffer = Nothing

        End Try
    End Sub

    Public Shared Function CreateRasterValue(pRasterDs As IRasterDataset) As IRasterValue

        'Create raster storagedef for RasterValue
        Dim pRasterStorageDef As IRasterStorageDef = New RasterStorageDefClass
        ' Create a rastervalue for adding to featurebuffer
        Dim pCatRV As IRasterValue = New RasterValueClass
        pCatRV.RasterDataset = pRasterDs
        pCatRV.RasterStorageDef = pRasterStorageDef

        ' Clearing the local variable leaves the storage definition still attached to pCatRV.
        pRasterStorageDef = Nothing
        Return pCatRV

    End Function

#End Region

#Region "Private Methods"

#End Region


End Class
End Namespace
