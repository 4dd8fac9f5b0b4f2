Imports ESRI.ArcGIS.Geodatabase

Namespace Dataset
    Public Class Table
        ''' <summary>
        ''' Exceptions are caught and not rethrown, so a caller cannot tell whether the table was
        ''' written.
        ''' </summary>
        Public Shared Sub CopyTable(ByVal toWorkspaceName As IWorkspaceName, ByVal toDatasetNameString As String, ByVal sourceDatasetName As IDatasetName)

            ' Initialize the objects to be used in the method
            Dim sourceName As ESRI.ArcGIS.esriSystem.IName = Nothing
            Dim featureDataConverter As IFeatureDataConverter = Nothing
            Dim sourceTable As ITable = Nothing
            Dim sourceFields As IFields = Nothing
            Dim targetDatasetName As IDatasetName = Nothing
            Dim targetFieldsCollection As IFields = Nothing
            Dim targetTableName As ITableName = Nothing
            Dim enumFieldError As IEnumFieldError = Nothing
            Dim fieldChecker As IFieldChecker = Nothing

            Try
                ' Create the output dataset name object
                targetTableName = New TableName
                ' The TableName only describes the target through IDatasetName. Nothing is created
                ' in the workspace until ConvertTable runs.
                targetDatasetName = CType(targetTableName, IDatasetName)
                targetDatasetName.WorkspaceName = toWorkspaceName
                targetDatasetName.Name = toDatasetNameString

                ' Open the input Table
                sourceName = CType(sourceDatasetName, ESRI.ArcGIS.esriSystem.IName)
                sourceTable = CType(sourceName.Open, ITable)

                ' Validate the fields And only transfer those which are valid.
                fieldChecker = New FieldChecker
                sourceFields = sourceTable.Fields
                ' Validate fills enumFieldError and targetFieldsCollection through ByRef
                ' arguments. The output fields are adjusted to suit the target workspace.
                fieldChecker.Validate(sourceFields, enumFieldError, targetFieldsCollection)
                ' Any reported field problem ends the copy here, so no table is written.
                If enumFieldError IsNot Nothing Then
                    Exit Try
                End If

                ' Use IFeatureDataConverter to convert features into the target output table.
                featureDataConverter = New FeatureDataConverter
                ' A Nothing query filter copies every row. 5000 is the flush interval in rows, and
                ' 0 is the parent window handle.
                featureDataConverter.ConvertTable(sourceDatasetName, Nothing, targetDatasetName, targetFieldsCollection, "", 5000, 0)
            Catch ex As Exception
            Finally
                ' System.Runtime.InteropServices.Marshal.FinalReleaseComObject although unnecessary here, is
                '     recommended if there is a chance the object may remain referenced
                targetDatasetName = Nothing
                targetTableName = Nothing
                sourceName = Nothing
                sourceTable = Nothing
                sourceFields = Nothing
                targetFieldsCollection = Nothing
                fieldChecker = Nothing
                enumFieldError = Nothing
                featureDataConverter = Nothing
            End Try

        End Sub
    End Class
End Namespace
