Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports Galrono.Compass.Map.Arccommon.Conversion


Namespace Dataset
Public Class Fields

#Region "Geodatabase Functions"

    ''' <summary>
    ''' Returns the first geometry field, or Nothing when there is none.
    ''' </summary>
    Public Shared Function GetGeoField(fields As IFields) As IField
        Dim field As IField = Nothing
        Dim i As Integer = 0

        For i = 0 To fields.FieldCount - 1

            If fields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                field = fields.Field(i)
                Exit For
            End If
        Next

        Return field

    End Function

    ''' <summary>
    ''' Returns the first ObjectID field, or Nothing when there is none.
    ''' </summary>
    Public Shared Function GetOIDField(fields As IFields) As IField
        Dim field As IField = Nothing
        Dim i As Integer = 0

        For i = 0 To fields.FieldCount - 1

            If fields.Field(i).Type = esriFieldType.esriFieldTypeOID Then
                field = fields.Field(i)
                Exit For
            End If
        Next

        Return field

    End Function

    ''' <summary>
    ''' rebuilds the fields array for use when creating a new feature class
    ''' </summary>
    ''' <param name="sourceFields">
    ''' The source fields you wish to replicate in the new fields parameter
    ''' </param>
    ''' <returns>
    ''' A new fields structure based on the source fields
    ''' </returns>
    ''' <remarks>
    ''' Fields passed to a new feature class must reflect ONLY user defined fields (Not: OBJECTID, SHAPE, SHAPE_LENGTH, SHAPE_AREA, etc)
    ''' </remarks>
    Public Shared Function GetFields(sourceFields As IFields) As IFields
        'Create OID Field
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit
        Dim pxNewFields As IFields = New FieldsClass
        Dim pFieldsEdit As IFieldsEdit = DirectCast(pxNewFields, IFieldsEdit)
        Dim geoField As IField
        Dim geometryDefEdit As IGeometryDefEdit

        ' sourceFields must contain an ObjectID field and a geometry field. Otherwise the Nothing
        ' result fails on the first member access.
        Dim oidField As IField = GetOIDField(sourceFields)
        pField = New Field
        pFieldEdit = DirectCast(pField, IFieldEdit)
        With pFieldEdit
            .Name = oidField.Name
            .AliasName = oidField.AliasName
            .Type = esriFieldType.esriFieldTypeOID

        End With

        pFieldsEdit.AddField(pField)

        'Add the geometry field
        geoField = GetGeoField(sourceFields)
        pField = New Field
        pFieldEdit = DirectCast(pField, IFieldEdit)

        With pFieldEdit
            .Name = geoField.Name
            .IsNullable = True
            .Type = esriFieldType.esriFieldTypeGeometry
            .GeometryDef = geoField.GeometryDef
            geometryDefEdit = DirectCast(.GeometryDef, IGeometryDefEdit)
            ' The geometry definition gets the high precision version of its spatial reference,
            ' matching how feature datasets are created.
            geometryDefEdit.SpatialReference = Extents.HighPrecisionSpatialReference(geometryDefEdit.SpatialReference)
        End With

        pFieldsEdit.AddField(pField)

        'And now all other fields excluding OID and Geometry
        Dim i As Integer

        For i = 0 To sourceFields.FieldCount - 1
            pField = sourceFields.Field(i)
            ' Names are matched ignoring case. For OBJECTID, SHAPE, NAME, SHAPE_Length, SHAPESIZE
            ' the result is OBJECTID, SHAPE, NAME, SHAPE_Length. SHAPESIZE is dropped because it
            ' contains "shape" without the underscore, and so is a read-only SHAPE_Length or
            ' SHAPE_Area, which the geodatabase maintains.
            If pField.Type <> esriFieldType.esriFieldTypeOID AndAlso pField.Type <> esriFieldType.esriFieldTypeGeometry AndAlso pField.Name.ToLower.IndexOf("shape") = -1 Then
                pFieldsEdit.AddField(pField)
            ElseIf pField.Name.ToLower.IndexOf("shape_") > -1 AndAlso pField.Editable Then
                pFieldsEdit.AddField(pField)
            End If
        Next

        Return pxNewFields

    End Function
#End Region

End Class
End Namespace
