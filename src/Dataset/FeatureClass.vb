' Copies feature classes, including their annotation, subtypes and related tables with
' relationship classes, from one geodatabase workspace into another, optionally clipped to a
' search geometry. The public CopyFeatureClass overloads build source and target name objects and
' a validated field set, then either hand the work to a FeatureDataConverter or, for annotation,
' create a new annotation class and copy each element through an FDO graphics layer. After a
' converted copy, the target class is reopened by name so that subtypes and relationship classes
' can be rebuilt against it. The helpers hold no shared state; everything passes through
' parameters and COM objects.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Output

Imports Galrono.Compass.BusinessLayer.Common.Memory
Imports Galrono.Compass.BusinessLayer.Common.[String]

Namespace Dataset
''' <summary>
''' Holds only Shared members, so it is used without creating an instance.
''' </summary>
Public Class FeatureClass

    Public Shared Function GetFeatureClass(ByVal fromWorkspace As IWorkspace, ByVal datasetName As String) As IFeatureClass
        ' Opens the feature class
        Dim ipFeatureWorkspace As IFeatureWorkspace
        ' The assignment casts implicitly, so the workspace passed in must also implement
        ' IFeatureWorkspace.
        ipFeatureWorkspace = fromWorkspace

        ' The class is opened by its name inside the given workspace; both CopyFeatureClass
        ' overloads rely on this to reopen the class the converter has just written.
        GetFeatureClass = ipFeatureWorkspace.OpenFeatureClass(datasetName)
    End Function
    ''' <summary>
    ''' Copy an Annotation Feature Class
    ''' </summary>
    ''' <param name="sourceFeatureClass">The source feature class</param>
    ''' <param name="targetName">The target feature class</param>
    ''' <param name="targetWorkspace">The target workspace</param>
    ''' <param name="spatialFilter">Spatial filter used to select an area</param>
    Private Shared Function CreateFeatureClassAnnotation(ByVal sourceFeatureClass As IFeatureClass, ByVal targetName As String, ByVal targetWorkspace As IWorkspace, ByVal targetFeatureDataset As IFeatureDataset, ByVal spatialFilter As ISpatialFilter) As Boolean


        ' Convert the annotation feature class to a layer and determine its scale
        Dim pAnnoClass As IAnnoClass
        ' Stays False when the source has no class extension, so nothing is created in that case.
        Dim bReturnValue As Boolean = False
        ' An annotation feature class exposes its annotation settings through its class extension,
        ' which is where the reference scale is read from.
        pAnnoClass = sourceFeatureClass.Extension

        If pAnnoClass IsNot Nothing Then

            ' Create text symbol for feature class
            Dim pTextSymbol As ITextSymbol
            ' Every copied annotation class gets an 8 point Arial text symbol as its default
            ' symbol, whatever symbols the source used.
            pTextSymbol = CreateAnnotationFeatureClassText("Arial", 8)


            Dim pFeatureClass_Target As IFeatureClass
            ' The target keeps the source's reference scale, so copied elements draw at the same
            ' size; a Nothing feature dataset creates a standalone class in the workspace.
            pFeatureClass_Target = CreateAnnotationFeatureClass(targetName, targetWorkspace, targetFeatureDataset, pAnnoClass.ReferenceScale, pTextSymbol)

            ' The result of the element copy becomes the function's result, so False means the
            ' source had no extension or the copy failed.
            bReturnValue = CopyAnnotationFeatureClass(sourceFeatureClass, pFeatureClass_Target, spatialFilter)

        End If

        CreateFeatureClassAnnotation = bReturnValue

    End Function

    ''' <summary>
    ''' This overload writes the copy as a standalone feature class at the root of the target
    ''' workspace; the overload that takes a feature dataset places it inside that dataset.
    ''' </summary>
    Public Shared Sub CopyFeatureClass(ByVal sourceFeatureClass As IFeatureClass, ByVal sourceWorkspaceName As IWorkspaceName, ByVal sourceName As String, ByVal targetWorkspace As IWorkspace, ByVal targetWorkspaceName As IWorkspaceName, ByVal targetName As String, ByVal searchgeometry As IGeometry)
        Dim pTarget_Featureclassname As IFeatureClassName = Nothing
        Dim pSource_FeatureClassName As IFeatureClassName = Nothing
        Dim pSource_DatasetName As IDatasetName = Nothing
        Dim pSpatialFilter As ISpatialFilter = Nothing
        Dim pTarget_DatasetName As IDatasetName = Nothing
        Dim pFields As IFields = Nothing
        Dim pGeoDef As IGeometryDef = Nothing
        Dim pFeatureDataConverter As IFeatureDataConverter = Nothing
        Dim pEnumInvalidObject As IEnumInvalidObject = Nothing

        ' An exception in the copy reaches the caller, after the Finally block lets the names go.
        Try
            'Set up the name of the feature class
            Dim sourceDataset As IDataset = CType(sourceFeatureClass, IDataset)
            ' FeatureDataConverter works on name objects rather than opened classes, so the source
            ' is described by its name and workspace name here instead of being passed directly.
            pSource_FeatureClassName = New FeatureClassName
            pSource_DatasetName = pSource_FeatureClassName
            pSource_DatasetName.Name = sourceName
            pSource_DatasetName.WorkspaceName = sourceWorkspaceName

            'Setup the target for the copy
            pTarget_Featureclassname = New FeatureClassName

            ' The target name is only a description of a class that does not exist yet; the
            ' converter creates it.
            pTarget_DatasetName = pTarget_Featureclassname
            pTarget_DatasetName.WorkspaceName = targetWorkspaceName
            pTarget_DatasetName.Name = targetName


            ' Set up output fields
            pFields = Fields.GetFields(sourceFeatureClass.Fields)
            Dim pFieldChecker As IFieldChecker
            Dim pEnumFieldError As IEnumFieldError = Nothing
            pFieldChecker = New FieldChecker
            ' Validate writes its corrected field set into pFields through the third argument,
            ' replacing the list built on the previous line with names and types that are valid
            ' for the target workspace.
            pFieldChecker.Validate(sourceFeatureClass.Fields, pEnumFieldError, pFields)

            ' Set geometry definition
            pGeoDef = Fields.GetGeoField(pFields).GeometryDef

            'Setup the grid indexing and set the high precision
            Dim pGeoDefEdit As IGeometryDefEdit
            ' The geometry definition comes from the validated output fields, so the edits below
            ' shape the new class and leave the source untouched.
            pGeoDefEdit = pGeoDef
            ' A single spatial index grid level is used, with its size taken from the source
            ' class.
            pGeoDefEdit.GridCount = 1
            pGeoDefEdit.GridSize(0) = Compass.Map.Arccommon.Grid.Grid.DefaultIndexGrid(sourceFeatureClass)
            ' The output spatial reference is converted to high precision, derived from the
            ' source's own spatial reference.
            pGeoDefEdit.SpatialReference = Compass.Map.Arccommon.Conversion.Extents.HighPrecisionSpatialReference(pGeoDef.SpatialReference)

            'Get Spatial Filters
            pSpatialFilter = Nothing
            ' With no search geometry the filter stays Nothing, and the converter copies every
            ' feature.
            If Not searchgeometry Is Nothing Then
                Dim tOp As ITopologicalOperator
                tOp = searchgeometry
                ' Simplify changes the caller's geometry in place before it is turned into a
                ' filter in the output spatial reference.
                tOp.Simplify()
                pSpatialFilter = Compass.Map.Arccommon.SpatialReference.SpatialReferenceClass.GetSpatialFilter(searchgeometry, pGeoDef.SpatialReference)
            End If

            ' Annotation classes skip the converter and the subtype and relationship steps,
            ' because their elements must be rebuilt through a graphics layer.
            If sourceFeatureClass.FeatureType = esriFeatureType.esriFTAnnotation Then

                ' Nothing is passed as the feature dataset, so the annotation copy is created at
                ' the workspace root, matching this overload.
                CreateFeatureClassAnnotation(sourceFeatureClass, targetName, targetWorkspace, Nothing, pSpatialFilter)

            Else
                'Convert the data
                pFeatureDataConverter = New FeatureDataConverter
                ' A Nothing feature dataset name puts the output at the workspace root; the empty
                ' string is the configuration keyword, and 5000 is how many features are written
                ' between flushes.
                pEnumInvalidObject = pFeatureDataConverter.ConvertFeatureClass(pSource_FeatureClassName, pSpatialFilter, Nothing, pTarget_Featureclassname, pGeoDef, pFields, "", 5000, 0)
                ' The new class is reopened by its target name because the converter returns only
                ' the invalid objects, not the class it made.
                Dim pFeatureClass As IFeatureClass = GetFeatureClass(targetWorkspace, targetName)
                If Not pFeatureClass Is Nothing Then

                    ' Subtypes are copied only when the reopened class exists.
                    Geodatabase.CopySubTypes(sourceFeatureClass, sourceDataset.Workspace, pFeatureClass, targetWorkspace)

                End If
                ' Relationship classes are rebuilt after subtypes, against the new feature class.
                CopyRelationshipClasses(sourceFeatureClass, pFeatureClass, targetWorkspaceName, targetWorkspace)
            End If

        Catch ex As Exception
            ' The exception is rethrown unchanged, so the Finally block runs and the caller still
            ' sees the original error.
            Throw
        Finally
            ' Clearing these references affects only the local variables; targetWorkspaceName is
            ' passed ByVal, so the caller's variable keeps its value.
            targetWorkspaceName = Nothing
            pTarget_Featureclassname = Nothing
            pSource_DatasetName = Nothing
            pSource_FeatureClassName = Nothing
            pTarget_DatasetName = Nothing
            pFields = Nothing
            pGeoDef = Nothing
            pFeatureDataConverter = Nothing
            pEnumInvalidObject = Nothing
            pSpatialFilter = Nothing


        End Try

    End Sub
    ''' <summary>
    ''' Copy an Annotation Feature Class
    ''' </summary>
    ''' <param name="sourceFeatureClass">The source feature class</param>
    ''' <param name="targetFeatureClass">The target feature class</param>
    ''' <param name="spatialFilter">Spatial filter used to select an area</param>
    Private Shared Function CopyAnnotationFeatureClass(ByVal sourceFeatureClass As IFeatureClass, ByVal targetFeatureClass As IFeatureClass, ByVal spatialFilter As ISpatialFilter) As Boolean
        ' Verify target features and source features match
        ' Copy annotation features
        Dim bReturnValue As Boolean = False
        ' The outer Try only pairs with an empty Finally; errors are handled by the inner Try.
        Try
            Dim iSourceFieldIndex As Integer
            Dim iTargetFieldIndex As Integer
            Dim iCount As Integer
            ' iSet holds source field indexes and jSet the matching target indexes, paired by
            ' position for the attribute conversion.
            Dim iSet(), jSet() As Integer
            Dim iArrayCount As Integer
            Dim i As Integer
            Dim pField As IField
            Dim pFieldTarget As IField
            Dim pTargetFields As IFields
            Dim pSourceFields As IFields
            ' Assigning Nothing to an Integer gives 0, so both counters start at zero.
            iCount = Nothing
            iArrayCount = Nothing

            ' Any failure inside is swallowed and leaves bReturnValue False, which is the caller's
            ' only sign that the copy failed.
            Try

                pTargetFields = targetFeatureClass.Fields
                pSourceFields = sourceFeatureClass.Fields

                ' Find the source and target field indexes
                For i = 0 To pSourceFields.FieldCount - 1
                    pField = pSourceFields.Field(i)
                    ' OID and geometry fields, the ELEMENT, ANNOTATIONCLASSID and ZORDER columns,
                    ' and read-only fields are left out, since the graphics layer writes those
                    ' itself; the name tests ignore case.
                    If Not (pField.Type = esriFieldType.esriFieldTypeOID OrElse pField.Type = esriFieldType.esriFieldTypeGeometry) And UCase(pField.Name) <> "ELEMENT" And UCase(pField.Name) <> "ANNOTATIONCLASSID" And UCase(pField.Name) <> "ZORDER" And pField.Editable = True Then
                        iArrayCount = iArrayCount + 1
                    End If
                Next i
                ' ReDim takes an upper bound, so with three copyable fields each array gets four
                ' slots, while iCount, used below, ends at 3.
                ReDim iSet(iArrayCount)
                ReDim jSet(iArrayCount)

                For i = 0 To pSourceFields.FieldCount - 1
                    pField = pSourceFields.Field(i)
                    ' The filter matches the counting pass, so iCount can never go past the array
                    ' bounds.
                    If Not pField.Type = esriFieldType.esriFieldTypeOID And Not pField.Type = esriFieldType.esriFieldTypeGeometry And Not UCase(pField.Name) = "ELEMENT" And Not UCase(pField.Name) = "ANNOTATIONCLASSID" And Not UCase(pField.Name) = "ZORDER" And pField.Editable = True Then
                        iSourceFieldIndex = i
                        ' Fields are matched by name; a name the target lacks gives -1 from
                        ' FindField, which is stored as is.
                        iTargetFieldIndex = pTargetFields.FindField(pField.Name)

                        ' Build arrays
                        iSet(iCount) = iSourceFieldIndex
                        jSet(iCount) = iTargetFieldIndex
                        iCount = iCount + 1
                    End If
                Next i
                ' Create a cursor to step through the features
                Dim pFeatureCursor As IFeatureCursor
                ' Passing True asks for a recycling cursor, which reuses one feature object on
                ' each call to NextFeature, so the element is cloned below before it is stored.
                pFeatureCursor = sourceFeatureClass.Search(spatialFilter, True)
                Dim pFeature As IFeature
                pFeature = pFeatureCursor.NextFeature

                ' Create the FDO graphics layer, needed for assigning the annotation class ID and creating the annotation features
                Dim pFDOGraphicsLayerFactory As IFDOGraphicsLayerFactory
                pFDOGraphicsLayerFactory = New FDOGraphicsLayerFactory
                Dim pDataSet As IDataset
                pDataSet = targetFeatureClass
                Dim pFDOGraphicsLayer As IFDOGraphicsLayer2
                ' The graphics layer is opened over the target class by its workspace, feature
                ' dataset and name, since new annotation features are created through this layer
                ' rather than inserted directly.
                pFDOGraphicsLayer = pFDOGraphicsLayerFactory.OpenGraphicsLayer(pDataSet.Workspace, targetFeatureClass.FeatureDataset, pDataSet.Name)
                Dim pFDOAttributeConversion As IFDOAttributeConversion
                ' The same layer object is used through its attribute conversion interface to
                ' carry field values across.
                pFDOAttributeConversion = pFDOGraphicsLayer

                Dim pAnnoFeature As IAnnotationFeature
                Dim pClone As IClone = Nothing
                Dim pElement As IElement
                ' Adding elements is bracketed by BeginAddElements and EndAddElements, and the
                ' attribute mapping has to be set up inside that bracket before any feature is
                ' added.
                pFDOGraphicsLayer.BeginAddElements()

                ' iCount, not the array length, tells the layer how many index pairs to use; for
                ' three fields it reads the pairs at slots 0 to 2.
                pFDOAttributeConversion.SetupAttributeConversion2(iCount, iSet, jSet)
                ' Create new annotation feature and copy element
                Do Until pFeature Is Nothing
                    pAnnoFeature = pFeature
                    ' The annotation element is read from the source feature and cloned, so the
                    ' target gets its own copy rather than a reference into the recycled source
                    ' feature.
                    pClone = pAnnoFeature.Annotation
                    pElement = pClone.Clone
                    ' Each new feature gets the cloned element, attributes are copied from the
                    ' source feature through the mapping above, and every feature is put in the
                    ' class given by the third argument, 0.
                    pFDOGraphicsLayer.DoAddFeature(pFeature, pElement, 0)
                    pFeature = pFeatureCursor.NextFeature
                Loop

                ' Clean up
                pFDOGraphicsLayer.EndAddElements()
                ' The cursor is released only on the success path; if an error is raised earlier,
                ' it is not released here.
                Memory.ReleaseComObjects(pFeatureCursor)

                ' True is set only once every feature has been added and the element session has
                ' ended.
                bReturnValue = True
            Catch ex As Exception
            End Try

        Finally

        End Try

        ' The Boolean reports success; no exception ever leaves this function.
        CopyAnnotationFeatureClass = bReturnValue
    End Function
    ''' <summary>
    ''' Copy the features using the fast template method.
    ''' </summary>
    ''' <param name="sourceDatasetName">The source dataset</param>
    ''' <param name="targetFeatureClass">Target Feature Class</param>
    ''' <param name="spatialFilter">Spatial Filter</param>
    Private Shared Function CopyFeaturesToFeatureClass(ByVal sourceDatasetName As IDatasetName, ByVal targetFeatureClass As IFeatureClass, ByVal spatialFilter As ISpatialFilter, ByVal sourceFeatureClass As IFeatureClass) As Boolean

        ' The function result stays at its default, False, unless the loop below finishes.
        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pFeature As IFeature = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim i As Integer
        Dim count As Integer
        Dim pFeatureBuffer As IFeatureBuffer = Nothing
        Dim pFeatureCursorInsert As IFeatureCursor = Nothing

        Try
            'Get the source feature class
            If Not sourceFeatureClass Is Nothing Then
                pFeatureClass = sourceFeatureClass
            Else
                ' With no open source class supplied, the source is opened from its dataset name.
                pFeatureClass = CType(sourceDatasetName, IName).Open

            End If

            'set up search object 

            pFeatureCursorInsert = targetFeatureClass.Insert(True)
            ' One buffer is reused for every feature, so values from one row stay in it until they
            ' are overwritten.
            pFeatureBuffer = targetFeatureClass.CreateFeatureBuffer

            ' A non-recycling cursor returns a separate feature object on each call to
            ' NextFeature.
            pFeatureCursor = pFeatureClass.Search(spatialFilter, False)

            'do all the transfers 
            pFeature = pFeatureCursor.NextFeature
            Do While Not pFeature Is Nothing

                'Iterate through fields

                For i = 0 To pFeature.Fields.FieldCount - 1

                    ' Ordinary attributes are copied by field name, so the target needs a field of
                    ' the same name; names containing shape in any case, such as SHAPE_Length, go
                    ' to the Else branch with geometry and OID fields.
                    If Not (pFeature.Fields.Field(i).Type = esriFieldType.esriFieldTypeGeometry) And Not (pFeature.Fields.Field(i).Type = esriFieldType.esriFieldTypeOID) And pFeature.Fields.Field(i).Name.ToLower.IndexOf("shape") = -1 Then

                        ' FindField gives the target position for the field name, so the field
                        ' order of source and target may differ.
                        pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField(pFeature.Fields.Field(i).Name)) = pFeature.Value(i)

                    Else
                        If (pFeature.Fields.Field(i).Type <> esriFieldType.esriFieldTypeGeometry) Then
                            pFeatureBuffer.Shape = pFeature.ShapeCopy
                        End If

                    End If

                Next

                pFeatureCursorInsert.InsertFeature(pFeatureBuffer)
                pFeature = pFeatureCursor.NextFeature


                ' count is tested before it is incremented, so flushes happen after the 1st, 11th,
                ' 21st and so on insert, and the final Flush below writes what remains.
                If count Mod 10 = 0 Then
                    pFeatureCursorInsert.Flush()
                End If
                count += 1
            Loop
            ' This last Flush writes any rows still buffered after the loop ends.
            pFeatureCursorInsert.Flush()
            ' True is returned only after the final flush; an error leaves the default False,
            ' since the Catch is empty.
            CopyFeaturesToFeatureClass = True

        Catch ex As Exception


        Finally

            ' Both cursors are released in Finally, so they are freed on failure as well as
            ' success.
            Memory.ReleaseComObjects(pFeatureCursor)
            Memory.ReleaseComObjects(pFeatureCursorInsert)
            pFeatureClass = Nothing
            pFeatureCursor = Nothing
            pFeature = Nothing
            pFeatureBuffer = Nothing
            pFeatureCursorInsert = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Works like the other overload, except that the converted class is created inside
    ''' targetFeatureDataset in the target workspace, and the annotation copy is placed there too.
    ''' </summary>
    Public Shared Sub CopyFeatureClass(ByVal sourceFeatureClass As IFeatureClass, ByVal sourceWorkspaceName As IWorkspaceName, ByVal sourceName As String, ByVal targetFeatureDataset As IFeatureDataset, ByVal targetWorkspace As IWorkspace, ByVal targetWorkspaceName As IWorkspaceName, ByVal targetName As String, ByVal searchgeometry As IGeometry)
        Dim pTarget_Featureclassname As IFeatureClassName = Nothing
        Dim pSource_FeatureClassName As IFeatureClassName = Nothing
        Dim pSource_DatasetName As IDatasetName = Nothing
        Dim pSpatialFilter As ISpatialFilter = Nothing
        Dim pTarget_DatasetName As IDatasetName = Nothing
        Dim pFields As IFields = Nothing
        Dim pGeoDef As IGeometryDef = Nothing
        Dim pFeatureDataConverter As IFeatureDataConverter = Nothing
        Dim pEnumInvalidObject As IEnumInvalidObject = Nothing

        Try
            'Set up the name of the feature class
            Dim sourceDataset As IDataset = CType(sourceFeatureClass, IDataset)
            pSource_FeatureClassName = New FeatureClassName
            pSource_DatasetName = pSource_FeatureClassName
            pSource_DatasetName.Name = sourceName
            pSource_DatasetName.WorkspaceName = sourceWorkspaceName

            'Setup the target for the copy
            pTarget_Featureclassname = New FeatureClassName

            pTarget_DatasetName = pTarget_Featureclassname
            pTarget_DatasetName.WorkspaceName = targetWorkspaceName
            pTarget_DatasetName.Name = targetName

            'set up the target feature dataset name
            Dim tempDataSet As IDataset = CType(targetFeatureDataset, IDataset)
            ' Reading the name requires a feature dataset to be supplied; this overload does not
            ' accept Nothing for it.
            Dim tempName As String = tempDataSet.Name
            Dim pTarget_FeatureDatasetName As IFeatureDatasetName
            Dim pTarget_FeatureDatasetDatasetName As IDatasetName = Nothing
            ' The converter needs a name object for the output dataset, so one is built from the
            ' given dataset's name but bound to the target workspace name.
            pTarget_FeatureDatasetName = New FeatureDatasetName
            pTarget_FeatureDatasetDatasetName = pTarget_FeatureDatasetName

            pTarget_FeatureDatasetDatasetName.Name = tempName
            pTarget_FeatureDatasetDatasetName.WorkspaceName = targetWorkspaceName

            ' Set up output fields
            pFields = Fields.GetFields(sourceFeatureClass.Fields)
            Dim pFieldChecker As IFieldChecker
            Dim pEnumFieldError As IEnumFieldError = Nothing
            pFieldChecker = New FieldChecker
            ' As in the other overload, Validate replaces pFields with a field set valid for the
            ' target workspace.
            pFieldChecker.Validate(sourceFeatureClass.Fields, pEnumFieldError, pFields)

            ' Set geometry definition
            pGeoDef = Fields.GetGeoField(pFields).GeometryDef

            'Setup the grid indexing and set the high precision
            Dim pGeoDefEdit As IGeometryDefEdit
            pGeoDefEdit = pGeoDef
            pGeoDefEdit.GridCount = 1
            pGeoDefEdit.GridSize(0) = Compass.Map.Arccommon.Grid.Grid.DefaultIndexGrid(sourceFeatureClass)
            pGeoDefEdit.SpatialReference = Compass.Map.Arccommon.Conversion.Extents.HighPrecisionSpatialReference(pGeoDef.SpatialReference)

            'Get Spatial Filters
            pSpatialFilter = Nothing
            If Not searchgeometry Is Nothing Then
                Dim tOp As ITopologicalOperator
                tOp = searchgeometry
                tOp.Simplify()
                ' The filter is built in the output spatial reference, after the geometry has been
                ' simplified in place.
                pSpatialFilter = Compass.Map.Arccommon.SpatialReference.SpatialReferenceClass.GetSpatialFilter(searchgeometry, pGeoDef.SpatialReference)
            End If

            If sourceFeatureClass.FeatureType = esriFeatureType.esriFTAnnotation Then

                ' Here the target feature dataset is passed, so the annotation class is created
                ' inside it.
                CreateFeatureClassAnnotation(sourceFeatureClass, targetName, targetWorkspace, targetFeatureDataset, pSpatialFilter)

            Else
                'Convert the data
                pFeatureDataConverter = New FeatureDataConverter
                ' Passing the feature dataset name places the new class inside that dataset; 5000
                ' is again the flush interval.
                pEnumInvalidObject = pFeatureDataConverter.ConvertFeatureClass(pSource_FeatureClassName, pSpatialFilter, pTarget_FeatureDatasetName, pTarget_Featureclassname, pGeoDef, pFields, "", 5000, 0)
                Dim pFeatureClass As IFeatureClass = GetFeatureClass(targetWorkspace, targetName)
                If Not pFeatureClass Is Nothing Then

                    Geodatabase.CopySubTypes(sourceFeatureClass, sourceDataset.Workspace, pFeatureClass, targetWorkspace)
                End If
                ' Relationship classes are rebuilt against the reopened target class, after
                ' subtypes.
                CopyRelationshipClasses(sourceFeatureClass, pFeatureClass, targetWorkspaceName, targetWorkspace)

            End If

        Catch ex As Exception
            ' As above, the rethrow keeps the original error while still running Finally.
            Throw
        Finally
            targetWorkspaceName = Nothing
            pTarget_Featureclassname = Nothing
            pSource_DatasetName = Nothing
            pSource_FeatureClassName = Nothing
            pTarget_DatasetName = Nothing
            pFields = Nothing
            pGeoDef = Nothing
            pFeatureDataConverter = Nothing
            pEnumInvalidObject = Nothing
            pSpatialFilter = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' For each relationship class on the source, the related table at its other end is copied,
    ''' then an equivalent relationship class is created between the new feature class and that
    ''' copy; a failure on any one stops the rest silently, because the Catch is empty.
    ''' </summary>
    Private Shared Sub CopyRelationshipClasses(ByVal fromFeatureClass As IFeatureClass, ByVal tofeatureClass As IFeatureClass, ByVal toWorkspaceName As IWorkspaceName, ByVal toWorkspace As IWorkspace)
        Try
            Dim isDestination As Boolean
            Dim relationClassName As String = String.Empty

            Dim relatedClass As IDataset
            Dim relatedName As IDatasetName
            relatedClass = Nothing
            relatedName = Nothing
            isDestination = False

            'copy relationship classes 
            'get the relationship classes
            Dim relationShipEnum As IEnumRelationshipClass = fromFeatureClass.RelationshipClasses(ESRI.ArcGIS.Geodatabase.esriRelRole.esriRelRoleAny)
            Dim relationshipClass As IRelationshipClass

            relationshipClass = relationShipEnum.Next

            Do While Not relationshipClass Is Nothing

                Dim relationDataset As IDataset = CType(relationshipClass, IDataset)
                ' The new relationship class is named from the source's browse name after StripSDE
                ' with a period separator.
                relationClassName = StringFunctions.StripSDE(relationDataset.BrowseName, "."c)
                'get the destination class

                If Not relationshipClass.DestinationClass Is Nothing AndAlso TypeOf relationshipClass.DestinationClass Is ITable AndAlso relationshipClass.DestinationClass IsNot fromFeatureClass Then
                    relatedClass = CType(relationshipClass.DestinationClass, IDataset)
                    relatedName = relatedClass.FullName
                    ' isDestination records which end the related table was on, so the copy keeps
                    ' the same origin and destination order.
                    isDestination = True

                ElseIf Not relationshipClass.OriginClass Is Nothing AndAlso TypeOf relationshipClass.OriginClass Is ITable Then
                    relatedClass = CType(relationshipClass.OriginClass, IDataset)
                    relatedName = relatedClass.FullName
                    isDestination = False

                End If

                If Not relatedName Is Nothing Then

                    'first copy the table 
                    Table.CopyTable(toWorkspaceName, StringFunctions.StripSDE(relatedName.Name, "."c), relatedName)
                    'open the copied table

                    Dim featureWorkspace As IFeatureWorkspace
                    featureWorkspace = toWorkspace
                    Dim targetTable As ITable = featureWorkspace.OpenTable(StringFunctions.StripSDE(relatedName.Name, "."c))

                    ' When the new feature class sits in a feature dataset, the relationship class
                    ' is created in that dataset; otherwise it is created at the workspace root.
                    If Not tofeatureClass.FeatureDataset Is Nothing Then
                        Dim relationClassContainer As IRelationshipClassContainer = tofeatureClass.FeatureDataset

                        If isDestination Then
                            ' The new feature class is the origin and the copied table the
                            ' destination; labels, cardinality, notification, composite and
                            ' attributed flags and all four keys come from the source relationship
                            ' class.
                            relationClassContainer.CreateRelationshipClass(relationClassName, tofeatureClass, targetTable, relationshipClass.ForwardPathLabel, relationshipClass.BackwardPathLabel, relationshipClass.Cardinality, relationshipClass.Notification, relationshipClass.IsComposite, relationshipClass.IsAttributed, Nothing, relationshipClass.OriginPrimaryKey, relationshipClass.DestinationPrimaryKey, relationshipClass.OriginForeignKey, relationshipClass.DestinationForeignKey)
                        Else
                            ' Here the copied table is the origin and the new feature class the
                            ' destination, mirroring the source relationship.
                            relationClassContainer.CreateRelationshipClass(relationClassName, targetTable, tofeatureClass, relationshipClass.ForwardPathLabel, relationshipClass.BackwardPathLabel, relationshipClass.Cardinality, relationshipClass.Notification, relationshipClass.IsComposite, relationshipClass.IsAttributed, Nothing, relationshipClass.OriginPrimaryKey, relationshipClass.DestinationPrimaryKey, relationshipClass.OriginForeignKey, relationshipClass.DestinationForeignKey)
                        End If
                    ElseIf isDestination Then
                        ' Same argument order as the feature dataset case, but the relationship
                        ' class is created in the workspace itself.
                        featureWorkspace.CreateRelationshipClass(relationClassName, tofeatureClass, targetTable, relationshipClass.ForwardPathLabel, relationshipClass.BackwardPathLabel, relationshipClass.Cardinality, relationshipClass.Notification, relationshipClass.IsComposite, relationshipClass.IsAttributed, Nothing, relationshipClass.OriginPrimaryKey, relationshipClass.DestinationPrimaryKey, relationshipClass.OriginForeignKey, relationshipClass.DestinationForeignKey)
                    Else
                        featureWorkspace.CreateRelationshipClass(relationClassName, targetTable, tofeatureClass, relationshipClass.ForwardPathLabel, relationshipClass.BackwardPathLabel, relationshipClass.Cardinality, relationshipClass.Notification, relationshipClass.IsComposite, relationshipClass.IsAttributed, Nothing, relationshipClass.OriginPrimaryKey, relationshipClass.DestinationPrimaryKey, relationshipClass.OriginForeignKey, relationshipClass.DestinationForeignKey)

                    End If

                End If

                relationshipClass = relationShipEnum.Next

            Loop
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Copies each related table under its unstripped name, strips the relationship name with a
    ''' comma separator, and creates each new relationship class between the source relationship's
    ''' own origin and destination classes rather than the copies.
    ''' </summary>
    Private Shared Sub CopyRelationshipClasses_OLD(ByVal fromFeatureClass As IFeatureClass, ByVal tofeatureClass As IFeatureClass, ByVal toWorkspaceName As IWorkspaceName, ByVal toWorkspace As IWorkspace)
        Try
            Dim fromDataset As IDataset
            Dim fromName As IDatasetName
            Dim relationClassName As String = String.Empty
            fromDataset = fromFeatureClass
            fromName = fromDataset.FullName

            Dim relatedClass As IDataset
            Dim relatedName As IDatasetName
            Dim relationName As String = String.Empty
            relatedClass = Nothing
            relatedName = Nothing

            'copy relationship classes 
            'get the relationship classes
            Dim relationShipEnum As IEnumRelationshipClass = fromFeatureClass.RelationshipClasses(ESRI.ArcGIS.Geodatabase.esriRelRole.esriRelRoleAny)
            Dim relationshipClass As IRelationshipClass

            relationshipClass = relationShipEnum.Next

            Do While Not relationshipClass Is Nothing

                Dim relationDataset As IDataset = CType(relationshipClass, IDataset)
                relationClassName = StringFunctions.StripSDE(relationDataset.BrowseName, ","c)
                'get the destination class

                If Not relationshipClass.DestinationClass Is Nothing AndAlso TypeOf relationshipClass.DestinationClass Is ITable Then
                    relatedClass = CType(relationshipClass.DestinationClass, IDataset)
                    relatedName = relatedClass.FullName

                ElseIf Not relationshipClass.OriginClass Is Nothing AndAlso TypeOf relationshipClass.OriginClass Is ITable Then
                    relatedClass = CType(relationshipClass.OriginClass, IDataset)
                    relatedName = relatedClass.FullName

                End If

                If Not relatedName Is Nothing Then

                    'first copy the table 
                    Table.CopyTable(toWorkspaceName, relatedName.Name, relatedName)

                    If Not tofeatureClass.FeatureDataset Is Nothing Then

                        Dim relationClassContainer As IRelationshipClassContainer = tofeatureClass.FeatureDataset
                        relationClassContainer.CreateRelationshipClass(relationClassName, relationshipClass.OriginClass, relationshipClass.DestinationClass, relationshipClass.ForwardPathLabel, relationshipClass.BackwardPathLabel, relationshipClass.Cardinality, relationshipClass.Notification, relationshipClass.IsComposite, relationshipClass.IsAttributed, Nothing, relationshipClass.OriginPrimaryKey, relationshipClass.DestinationPrimaryKey, relationshipClass.OriginForeignKey, relationshipClass.DestinationForeignKey)
                    Else
                        Dim featureWorkspace As IFeatureWorkspace
                        featureWorkspace = toWorkspace
                        featureWorkspace.CreateRelationshipClass(relationClassName, relationshipClass.OriginClass, relationshipClass.DestinationClass, relationshipClass.ForwardPathLabel, relationshipClass.BackwardPathLabel, relationshipClass.Cardinality, relationshipClass.Notification, relationshipClass.IsComposite, relationshipClass.IsAttributed, Nothing, relationshipClass.OriginPrimaryKey, relationshipClass.DestinationPrimaryKey, relationshipClass.OriginForeignKey, relationshipClass.DestinationForeignKey)

                    End If

                End If

                relationshipClass = relationShipEnum.Next

            Loop
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Creates an empty annotation feature class named strName in toWorkspace, inside
    ''' featureDataset or at the workspace root when that is Nothing, with pTextSymbol as its only
    ''' symbol.
    ''' </summary>
    Public Shared Function CreateAnnotationFeatureClass(ByVal strName As String, ByVal toWorkspace As IWorkspace, ByVal featureDataset As IFeatureDataset, ByVal dRefScale As Double, ByVal pTextSymbol As ITextSymbol) As IFeatureClass
        Dim pAnnoFeatClassDesc As IObjectClassDescription
        Dim pFeatClassDesc As IFeatureClassDescription
        Dim pAnnoFeatWorkspace As IFeatureWorkspaceAnno
        Dim pFields As IFields
        Dim pClone As IClone
        Dim pGraphicsScale As IGraphicsLayerScale

        pAnnoFeatClassDesc = New AnnotationFeatureClassDescription
        pFeatClassDesc = pAnnoFeatClassDesc
        pClone = pAnnoFeatClassDesc.RequiredFields
        ' The required fields are cloned, so the field set handed to the workspace is a separate
        ' copy from the one owned by the description.
        pFields = pClone.Clone
        ' The workspace must also implement IFeatureWorkspaceAnno, or this implicit cast fails.
        pAnnoFeatWorkspace = toWorkspace

        pGraphicsScale = New GraphicsLayerScale
        pGraphicsScale.ReferenceScale = dRefScale
        ' The reference scale is always recorded in meters, whatever the units of the data.
        pGraphicsScale.Units = esriUnits.esriMeters

        Dim pCLSID As IUID
        pCLSID = pAnnoFeatClassDesc.InstanceCLSID
        Dim pClassExtensionCLSID As IUID
        pClassExtensionCLSID = pAnnoFeatClassDesc.ClassExtensionCLSID

        Dim pSymbols As ISymbolCollection = New SymbolCollection
        ' The text symbol is stored with ID 0, the same value CopyAnnotationFeatureClass passes
        ' when it adds features.
        pSymbols.Symbol(0) = pTextSymbol

        ' The empty string is the configuration keyword; the two Nothing arguments mean no source
        ' feature class and no annotation properties, and True asks the workspace to create the
        ' element table automatically.
        CreateAnnotationFeatureClass = pAnnoFeatWorkspace.CreateAnnotationClass(strName, pFields, pCLSID, pClassExtensionCLSID, pFeatClassDesc.ShapeFieldName, "", featureDataset, Nothing, Nothing, pGraphicsScale, pSymbols, True)

    End Function
    Public Shared Function CreateAnnotationFeatureClassText(ByVal strFont As String, ByVal iFontSize As Integer) As ITextSymbol
        Dim pTextSymbol As ISimpleTextSymbol
        Dim pFontDisp As stdole.IFontDisp
        Dim pFont As stdole.StdFont
        Dim pColor As ESRI.ArcGIS.Display.IRgbColor

        ' A TextSymbol is created and used through ISimpleTextSymbol, so the alignment and
        ' right-to-left settings below are available.
        pTextSymbol = New TextSymbol
        pFont = New stdole.StdFont
        pFontDisp = pFont
        pFontDisp.Name = strFont
        ' The size is set on the font and again on the symbol, so both report the same point size.
        pFontDisp.Size = iFontSize
        pTextSymbol.Font = pFontDisp

        pColor = New RgbColor
        ' A new RgbColor is assigned with no components set, so the text uses that object's
        ' default color.
        pTextSymbol.Color = pColor
        pTextSymbol.Angle = 0
        pTextSymbol.RightToLeft = False
        pTextSymbol.Size = iFontSize
        ' Bottom-left alignment anchors the text at the lower-left corner of its position.
        pTextSymbol.VerticalAlignment = esriTextVerticalAlignment.esriTVABottom
        pTextSymbol.HorizontalAlignment = esriTextHorizontalAlignment.esriTHALeft

        CreateAnnotationFeatureClassText = pTextSymbol

    End Function


End Class
End Namespace
