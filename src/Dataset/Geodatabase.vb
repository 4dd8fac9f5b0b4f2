Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.Connection.Local
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports Galrono.Compass.BusinessLayer.Common.String


Namespace Dataset
Public Class Geodatabase


#Region "Fields"

#End Region

#Region "Constructors"

    
#End Region

#Region "Public Methods"


    ''' <summary>
    ''' This function copies arcmap datasets from a source workspace to a target workspace
    ''' </summary>
    ''' <example>geodatabase.TransferData(workspace, "sde.OracleWorkspaceFactory", _workspace, "sde.OracleWorkspaceFactory")</example>
    ''' <param name="dataset">Primary datasets that should be transfered</param>
    ''' <param name="targetWorkspace">The target workspace</param>
    ''' <param name="targetWorkspaceFactoryID">WorkspaceFactoryID of the target workspace</param>
    ''' <returns>Returns a string with errormessages that occured during transferring</returns>
    Private Function TransferData(targetWorkspace As IWorkspace, targetWorkspaceFactoryID As String, dataset As IDataset) As String
        Dim returnString As String = ""

        'Create the Enum Name mapping
        Dim nameMapping As IEnumNameMapping = Nothing

        Dim enumGeoDatasetName As IEnumName = Nothing

        Dim geoDatasetName As IDatasetName = Nothing

        Dim name As IName = Nothing

        Dim geoDBDataTransfer As IGeoDBDataTransfer = Nothing


        Try
            'Make the primary datasetname 
            geoDatasetName = DirectCast(dataset.FullName, IDatasetName)

            'Set the workspace name of the datasets
            Dim targetWorkspaceName As IWorkspaceName = New WorkspaceName
            ' The target is described by its connection properties plus the factory ProgID, so the
            ' transfer can open the same workspace from a name object.
            targetWorkspaceName.ConnectionProperties = targetWorkspace.ConnectionProperties
            targetWorkspaceName.WorkspaceFactoryProgID = targetWorkspaceFactoryID

            'Create the enumdatasetname that contains the enumgeodatasets
            'an enumGeoDatasetName
            GetMappings(enumGeoDatasetName, geoDatasetName)
            'GeoDBName should be of type workspace
            name = DirectCast(targetWorkspaceName, IName)


            geoDBDataTransfer = New GeoDBDataTransfer
            ' GenerateNameMapping returns True when name conflicts exist. The transfer only runs
            ' when there are none. When conflicts exist nothing is copied and the result stays an
            ' empty string.
            If geoDBDataTransfer.GenerateNameMapping(enumGeoDatasetName, name, nameMapping) = False Then
                geoDBDataTransfer.Transfer(nameMapping, name)
                returnString = MLString.ml_string(4, "Finished")
            End If

        Catch ex As Exception
            ' Failures are reported through the returned text rather than thrown, so an empty or
            ' localized success string is not the only possible result.
            returnString = ex.Message
        Finally
            'clean up
            geoDBDataTransfer = Nothing
            geoDatasetName = Nothing
            nameMapping = Nothing
            enumGeoDatasetName = Nothing
            name = Nothing
        End Try

        Return returnString

    End Function

    ''' <summary>
    ''' Gets the the datasetname of a dataset in a workspace
    ''' </summary>
    ''' <param name="sourceWorkspacename">the workspace of the dataset</param>
    ''' <param name="ESRIObjectType">the dataset type</param>
    ''' <param name="objectname">the dataset name</param>
    ''' <returns>a IDatasetName interface</returns>
    Private Shared Function GetDataSetName(sourceWorkspacename As IWorkspaceName, objectname As String, ESRIObjectType As esriDatasetType) As IDatasetName
        ' Builds an unbound name object for one of five dataset types. Any other type returns
        ' Nothing.
        Dim geoDatasetName As IDatasetName = Nothing

        Select Case ESRIObjectType
            Case esriDatasetType.esriDTFeatureDataset
                geoDatasetName = New FeatureDatasetName

            Case esriDatasetType.esriDTFeatureClass
                geoDatasetName = New FeatureClassName

            Case esriDatasetType.esriDTTable
                geoDatasetName = New TableName

            Case esriDatasetType.esriDTGeometricNetwork
                geoDatasetName = New GeometricNetworkName

            Case esriDatasetType.esriDTRelationshipClass
                geoDatasetName = New RelationshipClassName

        End Select


        ' Workspace and name are only assigned when the type was recognised above.
        If Not geoDatasetName Is Nothing Then
            geoDatasetName.WorkspaceName = sourceWorkspacename
            geoDatasetName.Name = objectname
        End If

        Return geoDatasetName

    End Function


    ''' <summary>
    ''' The function transforms the right format which operates with CopyFeatureClass.
    ''' </summary>
    ''' <param name="pWorkspace">The geodatabase</param>
    ''' <param name="sName">The string name you want to be converted</param>
    ''' <returns>Returns a string with qualified name. </returns>
    ''' <example> 
    ''' This sample converts the names which can be able to run CopyFeatureClass function. 
    ''' <code>
    ''' GDBGetQualifiedName(IWorkspace pWorkspace, "SDE.Councils" )
    ''' returns "SDE"
    ''' </code>
    ''' </example>
    ''' 
    Public Shared Function GDBGetQualifiedName(pWorkspace As IWorkspace, sName As String) As String
        ' Returns the text before the first dot. "SDE.Councils" gives "SDE", "A.B.C" gives "A",
        ' and a name without a dot gives an empty string.
        Dim sQualifiedName As String = String.Empty

        If sName.IndexOf(".") > -1 Then
            sQualifiedName = sName.Substring(0, sName.IndexOf("."))
        End If

        Return sQualifiedName
    End Function

    ''' <summary>
    ''' Replaces fromName with a new enumerator holding only datasetname. It is ByRef so the
    ''' caller's variable receives the new enumerator.
    ''' </summary>
    Public Shared Sub GetMappings(ByRef fromName As IEnumName, datasetname As IDatasetName)


        fromName = New NamesEnumerator
        Dim mapEnum As IEnumNameEdit = DirectCast(fromName, IEnumNameEdit)

        mapEnum.Add(DirectCast(datasetname, IName))

    End Sub

    Public Shared Function GetDatasets(workspace As IWorkspace) As IEnumDatasetName
        Return workspace.DatasetNames(esriDatasetType.esriDTAny)

    End Function


    ''' <summary>
    ''' Linear scan over names of the given type. The comparison ignores case and needs a full-name
    ''' match, so "Roads" matches "ROADS" but not "SDE.ROADS".
    ''' </summary>
    Public Shared Function DatasetExists(workspace As IWorkspace, datasetName As String, datasetType As esriDatasetType) As Boolean
        Dim datasetEnum As IEnumDatasetName
        Dim exists As Boolean = False
        Dim existingName As IDatasetName

        datasetEnum = workspace.DatasetNames(datasetType)
        existingName = datasetEnum.Next

        Do Until existingName Is Nothing


            If existingName.Name.ToLower = datasetName.ToLower Then
                exists = True
                Exit Do
            End If
            existingName = datasetEnum.Next
        Loop

        Return exists
    End Function

    Public Shared Sub SetFeatureDatasetWorkspaceName(datasetName As IDatasetName, newWorkspaceName As IWorkspaceName, newDatasetName As String)
        ' Category is taken from the new workspace name so it stays consistent with the workspace
        ' assigned next.
        datasetName.Category = newWorkspaceName.Category
        datasetName.WorkspaceName = newWorkspaceName
        datasetName.Name = newDatasetName


    End Sub

    ''' <summary>
    ''' Copies every coded value domain of the source workspace into the target workspace, then
    ''' rebuilds the target subtypes with their defaults and domains. An exception reaches the
    ''' caller, and the target may then be partly updated.
    ''' </summary>
    Public Shared Sub CopySubTypes(sourceFeatureClass As IFeatureClass, sourceWorkspace As IWorkspace, targetFeatureClass As IFeatureClass, targetWorkspace As IWorkspace)
        Try
            Dim sourceSubtypes As ISubtypes
            Dim targetSubtypes As ISubtypes

            sourceSubtypes = DirectCast(sourceFeatureClass, ISubtypes)
            targetSubtypes = DirectCast(targetFeatureClass, ISubtypes)
            ' Create the subtypes in the target FC.

            Dim currentCodedValueDomain As ICodedValueDomain = Nothing
            Dim copyFields As IFields

            If Not sourceSubtypes Is Nothing AndAlso sourceSubtypes.HasSubtype Then


                Dim targetWorkspaceDomains As IWorkspaceDomains = DirectCast(targetWorkspace, IWorkspaceDomains)
                Dim sourceWorkspaceDomains As IWorkspaceDomains = DirectCast(sourceWorkspace, IWorkspaceDomains)
                Dim domainEnum As IEnumDomain
                Dim domain, targetDomain As IDomain

                domainEnum = sourceWorkspaceDomains.Domains
                domain = domainEnum.Next
                targetDomain = Nothing

                Do Until domain Is Nothing

                    If domain.Type = esriDomainType.esriDTCodedValue Then
                        ' A new domain is filled code by code and given the source domain's name,
                        ' description, policies and field type. Only the copy is added to the
                        ' target workspace.
                        currentCodedValueDomain = New CodedValueDomain
                        Dim copyDomain As ICodedValueDomain = DirectCast(domain, ICodedValueDomain)

                        For j As Integer = 0 To copyDomain.CodeCount - 1
                            currentCodedValueDomain.AddCode(copyDomain.Value(j), copyDomain.Name(j))
                        Next j

                        targetDomain = DirectCast(currentCodedValueDomain, IDomain)
                        targetDomain.Description = domain.Description
                        targetDomain.MergePolicy = domain.MergePolicy
                        targetDomain.Name = domain.Name
                        targetDomain.SplitPolicy = domain.SplitPolicy
                        targetDomain.FieldType = domain.FieldType

                    End If
                    ' Other domain types are not copied, and a domain the target already holds, e.g.
                    ' from a class copied before, is not added again. An exception from AddDomain
                    ' ends the whole method, before any subtype work.
                    If domain.Type = esriDomainType.esriDTCodedValue AndAlso targetWorkspaceDomains.DomainByName(domain.Name) Is Nothing Then targetWorkspaceDomains.AddDomain(targetDomain)
                    domain = domainEnum.[Next]
                Loop

                ' First, delete the existing subtypes from the target subtypes stub, each by its code.
                Dim targetSubtypeEnum As IEnumSubtype = targetSubtypes.Subtypes
                Dim targetSubtypeCode As Integer
                While Len(targetSubtypeEnum.Next(targetSubtypeCode)) <> 0
                    targetSubtypes.DeleteSubtype(targetSubtypeCode)
                End While

                ' An existing subtype field on the target is kept. The source field name is only
                ' used when the target has none.
                If targetSubtypes.SubtypeFieldName.Length <= 0 Then
                    targetSubtypes.SubtypeFieldName = sourceSubtypes.SubtypeFieldName
                End If


                Dim sourceClass As IObjectClass = sourceFeatureClass

                copyFields = sourceClass.Fields

                Dim sourceSubtypeEnum As IEnumSubtype = sourceSubtypes.Subtypes
                sourceSubtypeEnum.Reset()
                Dim subtypeCode As Integer
                Dim subtypeName As String = sourceSubtypeEnum.Next(subtypeCode)
                ' The enumerator signals its end with an empty or Nothing name. Len treats both as
                ' zero.
                While Len(subtypeName) <> 0

                    ' Add each subtype to the target subtypes stub.
                    targetSubtypes.AddSubtype(subtypeCode, subtypeName)

                    Dim sVal As String

                    ' Then, run through the subtype in the source FC and set any
                    ' populated default values and domains that may be present.
                    For j As Integer = 0 To copyFields.FieldCount - 1

                        sVal = copyFields.Field(j).Name

                        Dim defaultValue As Object = sourceSubtypes.DefaultValue(subtypeCode, sVal)
                        ' DBNull defaults are skipped, so the target keeps its own default for
                        ' that field.
                        If Not TypeOf defaultValue Is DBNull Then
                            targetSubtypes.DefaultValue(subtypeCode, sVal) = defaultValue
                        End If

                        Dim sourceDomain As IDomain = sourceSubtypes.Domain(subtypeCode, sVal)


                        If Not sourceDomain Is Nothing Then
                            ' Set proper domains on target FC.
                            Dim targetFieldDomain As IDomain = targetWorkspaceDomains.DomainByName(sourceDomain.Name)
                            If (targetFieldDomain Is Nothing) Then
                                ' A missing domain stops the whole copy. The remaining fields and
                                ' subtypes are skipped, and so is DefaultSubtypeCode.
                                Exit Sub
                            End If

                            targetSubtypes.Domain(subtypeCode, sVal) = targetFieldDomain

                        End If
                    Next

                subtypeName = sourceSubtypeEnum.Next(subtypeCode)
                End While

                ' Set last so the default code refers to a subtype that now exists on the target.
                targetSubtypes.DefaultSubtypeCode = sourceSubtypes.DefaultSubtypeCode
            End If

        Catch ex As Exception
            Throw
        End Try

    End Sub

#End Region

#Region "Private Methods"
#End Region

End Class
End Namespace
