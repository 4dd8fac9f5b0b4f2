' Stand-in for ESRI.ArcGIS.Geodatabase: copying between geodatabases of the in-memory engine (field checker, feature data
' converter, geodatabase data transfer, features by object id), not the real library.
Imports ESRI.ArcGIS.esriSystem
Namespace ESRI.ArcGIS.Geodatabase

Public Interface IEnumFieldError
    Function [Next]() As Object
    Sub Reset()
End Interface

Public Interface IEnumInvalidObject
    Function [Next]() As Object
    Sub Reset()
End Interface

Public Interface IEnumNameMapping
    Function [Next]() As Object
    Sub Reset()
End Interface

' A list walked by Next (field errors hold the names that were fixed; name mappings hold {source name, target name}).
Friend Class GdbList
    Implements IEnumFieldError, IEnumInvalidObject, IEnumNameMapping
    Friend ReadOnly Items As New List(Of Object)
    Private Pos As Integer
    Public Function [Next]() As Object Implements IEnumFieldError.Next, IEnumInvalidObject.Next, IEnumNameMapping.Next
        If Pos >= Items.Count Then Return Nothing
        Pos += 1
        Return Items(Pos - 1)
    End Function
    Public Sub Reset() Implements IEnumFieldError.Reset, IEnumInvalidObject.Reset, IEnumNameMapping.Reset
        Pos = 0
    End Sub
End Class

Public Interface IFieldChecker
    Sub Validate(Fields As IFields, ByRef FieldError As IEnumFieldError, ByRef FixedFields As IFields)
End Interface

' Field names are made of letters, digits and "_", start with a letter and are unique (case ignored); any other
' character becomes "_". FieldError is Nothing when no name had to change.
Public Class FieldChecker
    Implements IFieldChecker
    Public Sub Validate(Fields As IFields, ByRef FieldError As IEnumFieldError, ByRef FixedFields As IFields) Implements IFieldChecker.Validate
        Dim fixedList As FieldsClass = GdbFields.Copy(Fields)
        Dim errors As New GdbList
        For Each f As Field In fixedList.List
            Dim n As String = Text.RegularExpressions.Regex.Replace(f.Name, "[^A-Za-z0-9_]", "_")
            If n = "" OrElse Not Char.IsLetter(n(0)) Then n = "F" & n
            Dim unique As String = n, k As Integer = 0
            Do While fixedList.List.Any(Function(o) o IsNot f AndAlso String.Equals(o.Name, unique, StringComparison.OrdinalIgnoreCase))
                k += 1 : unique = n & "_" & k
            Loop
            If unique <> f.Name Then errors.Items.Add(f.Name) : f.Name = unique
        Next
        FieldError = If(errors.Items.Count = 0, Nothing, errors)
        FixedFields = fixedList
    End Sub
End Class

Public Interface IFeatureDataConverter
    Function ConvertFeatureClass(InputDatasetName As IFeatureClassName, InputQueryFilter As IQueryFilter, OutputFDatasetName As IFeatureDatasetName, OutputFClassName As IFeatureClassName, OutputGeometryDef As IGeometryDef, OutputFields As IFields, ConfigKey As String, FlushInterval As Integer, parentHWND As Integer) As IEnumInvalidObject
    Function ConvertTable(InputDatasetName As IDatasetName, InputQueryFilter As IQueryFilter, OutputDatasetName As IDatasetName, OutputFields As IFields, ConfigKey As String, FlushInterval As Integer, parentHWND As Integer) As IEnumInvalidObject
End Interface

' Creates the output class in the output workspace (in the output feature dataset when one is named) and inserts every
' input row the filter passes; values go to the output fields of the same name.
Public Class FeatureDataConverter
    Implements IFeatureDataConverter
    Public Function ConvertFeatureClass(InputDatasetName As IFeatureClassName, InputQueryFilter As IQueryFilter, OutputFDatasetName As IFeatureDatasetName, OutputFClassName As IFeatureClassName, OutputGeometryDef As IGeometryDef, OutputFields As IFields, ConfigKey As String, FlushInterval As Integer, parentHWND As Integer) As IEnumInvalidObject Implements IFeatureDataConverter.ConvertFeatureClass
        Dim fields As FieldsClass = GdbFields.Copy(OutputFields)
        Dim shape As Integer = fields.List.FindIndex(Function(f) f.Type = esriFieldType.esriFieldTypeGeometry)
        If shape >= 0 AndAlso OutputGeometryDef IsNot Nothing Then CType(fields.List(shape), Field).GeometryDef = GeometryDefClass.From(OutputGeometryDef)
        Return Convert(CType(InputDatasetName, IName), InputQueryFilter, CType(OutputFDatasetName, IDatasetName), CType(OutputFClassName, IDatasetName), fields, If(shape >= 0, fields.List(shape).Name, Nothing))
    End Function
    Public Function ConvertTable(InputDatasetName As IDatasetName, InputQueryFilter As IQueryFilter, OutputDatasetName As IDatasetName, OutputFields As IFields, ConfigKey As String, FlushInterval As Integer, parentHWND As Integer) As IEnumInvalidObject Implements IFeatureDataConverter.ConvertTable
        Return Convert(CType(InputDatasetName, IName), InputQueryFilter, Nothing, OutputDatasetName, OutputFields, Nothing)
    End Function

    Private Shared Function Convert(input As IName, filter As IQueryFilter, fdName As IDatasetName, output As IDatasetName, fields As IFields, shapeField As String) As IEnumInvalidObject
        Dim source As GdbTable = CType(input.Open(), GdbTable)
        Dim ws As GdbWorkspace = CType(CType(output.WorkspaceName, IName).Open(), GdbWorkspace)
        Dim fd As GdbFeatureDataset = Nothing
        If fdName IsNot Nothing Then fd = CType(CType(ws, IFeatureWorkspace).OpenFeatureDataset(fdName.Name), GdbFeatureDataset)
        Dim target As GdbTable = ws.AddClass(output.Name, fields, shapeField, fd)
        Dim cursor As ICursor = target.InsertRows(True)
        For Each r As GdbRow In source.Query(filter)
            cursor.InsertRow(r)
        Next
        Return New GdbList
    End Function
End Class

Public Interface IGeoDBDataTransfer
    Function GenerateNameMapping(fromName As IEnumName, toName As IName, ByRef enumNameMapping As IEnumNameMapping) As Boolean
    Sub Transfer(fromName As IEnumNameMapping, toName As IName)
End Interface

' Maps each source dataset to the same name in the target workspace (conflict: the target has that name already) and
' copies the datasets with their rows.
Public Class GeoDBDataTransfer
    Implements IGeoDBDataTransfer
    Public Function GenerateNameMapping(fromName As IEnumName, toName As IName, ByRef enumNameMapping As IEnumNameMapping) As Boolean Implements IGeoDBDataTransfer.GenerateNameMapping
        Dim target As GdbWorkspace = CType(toName.Open(), GdbWorkspace)
        Dim list As New GdbList, conflict As Boolean
        fromName.Reset()
        Dim n As IName = fromName.Next()
        Do While n IsNot Nothing
            Dim name As String = CType(n, IDatasetName).Name
            If target.Item(name) IsNot Nothing Then conflict = True
            list.Items.Add(New Object() {n, name})
            n = fromName.Next()
        Loop
        enumNameMapping = list
        Return conflict
    End Function
    Public Sub Transfer(fromName As IEnumNameMapping, toName As IName) Implements IGeoDBDataTransfer.Transfer
        Dim target As GdbWorkspace = CType(toName.Open(), GdbWorkspace)
        fromName.Reset()
        Dim m As Object() = CType(fromName.Next(), Object())
        Do While m IsNot Nothing
            CType(CType(m(0), IName).Open(), GdbDataset).CopyInto(target, CStr(m(1)), Nothing)
            m = CType(fromName.Next(), Object())
        Loop
    End Sub
End Class

Public Interface IGeoDatabaseBridge
    Function GetFeatures(FeatureClass As IFeatureClass, fids As Integer(), Recycling As Boolean) As IFeatureCursor
End Interface

Public Class GeoDatabaseHelper
    Implements IGeoDatabaseBridge
    ' The features of those object ids, in the order of the ids; an id with no feature fails.
    Public Function GetFeatures(FeatureClass As IFeatureClass, fids As Integer(), Recycling As Boolean) As IFeatureCursor Implements IGeoDatabaseBridge.GetFeatures
        Dim t As GdbTable = CType(FeatureClass, GdbTable)
        Dim found As New List(Of GdbRow)
        For Each id As Integer In fids
            Dim r As GdbRow = t.Rows.FirstOrDefault(Function(x) x.RowId = id)
            If r Is Nothing Then Throw GdbWorkspace.Fail("No feature has the object id " & id & ".")
            found.Add(r)
        Next
        Return New GdbCursor With {.Owner = t, .Found = found}
    End Function
End Class

End Namespace
