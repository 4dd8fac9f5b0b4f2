' Gets or creates feature datasets in a target workspace and copies a source dataset's feature
' classes into one. CreateFeatureDataSet asks Geodatabase.DatasetExists whether a feature dataset
' with the name is already there. It opens that dataset, or else creates one with a high-precision
' copy of the source dataset's spatial reference. GetFeatureDatasets and GetFeatureDataset open a
' dataset by name in a feature workspace. CopyFeatureClasses walks a source dataset's subsets and
' hands each feature class to FeatureClass.CopyFeatureClass.
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports Galrono.Compass.Map.Arccommon.Workspace
Imports Galrono.Compass.Map.Arccommon.Conversion
Imports Galrono.Compass.BusinessLayer.Common.String

Namespace Dataset
Public Class FeatureDataset

#Region "FeatureDataset"
    ''' <summary>
    ''' Returns the opened or created dataset, or Nothing when cloning or creation fails. Errors
    ''' from the casts or the existence check are thrown again to the caller.
    ''' </summary>
    Public Shared Function CreateFeatureDataSet(dataset As IFeatureDataset, datasetName As String, toWorkspace As IWorkspace) As IFeatureDataset

        Dim toFeatureWorkspace As IFeatureWorkspace = Nothing
        Dim geoDataset As IGeoDataset = Nothing
        Dim resultDataset As IFeatureDataset = Nothing
        Dim datasetExists As Boolean = False
        Dim spatialReference As ISpatialReference = Nothing
        Dim controlPrecision As IControlPrecision2 = Nothing

        Try
            geoDataset = DirectCast(dataset, IGeoDataset)
            toFeatureWorkspace = DirectCast(toWorkspace, IFeatureWorkspace)
            ' The existence check ignores case and uses datasetName, as the open and create calls
            ' below do.
            datasetExists = Geodatabase.DatasetExists(toWorkspace, datasetName, esriDatasetType.esriDTFeatureDataset)

            If datasetExists Then
                resultDataset = toFeatureWorkspace.OpenFeatureDataset(datasetName)
            Else
                Try

                    ' The reference is cloned so that the precision, resolution and tolerance
                    ' changes below act on a copy, not on the source dataset's reference.
                    Dim sourceReference As IClone = CType(geoDataset.SpatialReference, IClone)
                    spatialReference = CType(sourceReference.Clone(), ISpatialReference)

                    controlPrecision = CType(spatialReference, IControlPrecision2)
                    ' IsHighPrecision is set before ConstructFromHorizon, so the resolution is
                    ' built for a high-precision reference.
                    controlPrecision.IsHighPrecision = True
                    Dim resSpace As ISpatialReferenceResolution = CType(spatialReference, ISpatialReferenceResolution)
                    resSpace.ConstructFromHorizon()

                    Dim tolSpace As ISpatialReferenceTolerance = CType(spatialReference, ISpatialReferenceTolerance)
                    ' The XY tolerance is reset to its default and is not carried over from the
                    ' source reference.
                    tolSpace.SetDefaultXYTolerance()

                    controlPrecision.UsePrecision = True

                    resultDataset = toFeatureWorkspace.CreateFeatureDataset(datasetName, spatialReference)
                Catch ex As Exception
                    ' Any failure in this block gives Nothing instead of an exception, so callers
                    ' must check the result for Nothing.
                    resultDataset = Nothing
                End Try
            End If
        Catch ex As Exception
            Throw ex
        Finally

            geoDataset = Nothing

        End Try

        Return resultDataset
    End Function

    ''' <summary>
    ''' Returns the named dataset's subsets, or Nothing when the workspace is not a feature
    ''' workspace or the open returns Nothing.
    ''' </summary>
    Public Shared Function GetFeatureDatasets(workspace As IWorkspace, featureDatasetName As String) As IEnumDataset
        Dim enumerator As IEnumDataset = Nothing

        If TypeOf workspace Is IFeatureWorkspace Then

            Dim featureWorkspace As IFeatureWorkspace = DirectCast(workspace, IFeatureWorkspace)
            Dim foundDataset As IFeatureDataset

            foundDataset = featureWorkspace.OpenFeatureDataset(featureDatasetName)

            If Not foundDataset Is Nothing Then
                enumerator = foundDataset.Subsets

            End If
        End If

        Return enumerator
    End Function

    Public Shared Function GetFeatureDataset(fromWorkspace As IWorkspace, datasetName As String) As IFeatureDataset

        ' DirectCast throws if the workspace is not a feature workspace, and no existence check
        ' comes first.
        Dim fromFeatureWorkspace As IFeatureWorkspace = DirectCast(fromWorkspace, IFeatureWorkspace)

        Return fromFeatureWorkspace.OpenFeatureDataset(datasetName)
    End Function

    ''' <summary>
    ''' Copies only the feature classes inside the source dataset and skips other subset types. Each
    ''' target class is named by its source browse name after StripSDE, while the source is read by
    ''' its full browse name. Returns True once every class is copied; a failed copy raises its
    ''' exception.
    ''' </summary>
    Public Shared Function CopyFeatureClasses(sourceFeatureDataset As IFeatureDataset, sourceWorkspaceName As IWorkspaceName, targetWorkspace As IWorkspace, targetWorkspaceName As IWorkspaceName, targetFeatureDataset As IFeatureDataset, searchGeometry As IGeometry) As Boolean
        Dim datasetEnum As IEnumDataset = Nothing
        Dim dataset As IDataset = Nothing

        datasetEnum = sourceFeatureDataset.Subsets

        ' Next returns Nothing once the subsets are used up, which ends the loop. An empty dataset
        ' copies nothing and still returns True.
        dataset = datasetEnum.Next

        Do Until dataset Is Nothing
            If dataset.Type = esriDatasetType.esriDTFeatureClass Then
                Dim sourceFeatureClass As IFeatureClass = DirectCast(dataset, IFeatureClass)

                FeatureClass.CopyFeatureClass(sourceFeatureClass, sourceWorkspaceName, dataset.BrowseName, targetFeatureDataset, targetWorkspace, targetWorkspaceName, dataset.BrowseName.StripSDE("."c), searchGeometry)
            End If
            dataset = datasetEnum.Next
        Loop

        Return True
    End Function

#End Region

End Class
End Namespace
