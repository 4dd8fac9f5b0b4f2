' Stand-in for ESRI.ArcGIS.Geodatabase: copying between geodatabases of the in-memory engine (field checker, feature data
' converter, geodatabase data transfer and its name mappings, the geodatabase helper's GetFeatures,
' query definitions' subfields), not the real library.
'
' Rules of the stand-in:
'   FieldChecker.Validate returns a copy of the fields (geometry definitions copied too) with each name made valid:
'   characters other than letters, digits and "_" become "_" and a name not starting with a letter gets "F" in front;
'   an SQL reserved word gets "_" appended; a name that repeats one before it (case ignored) gets "_1", "_2", ...
'   The error enumeration holds one error per changed name and is Nothing when no name changed.
'   FeatureDataConverter creates the output class in the workspace of the output name (in the feature dataset of the
'   output feature dataset name when one is given, taking that dataset's spatial reference) with the output fields,
'   the output geometry definition on its geometry field, and copies every row matching the filter, fields matched by
'   name (case ignored), OIDs new. A row that cannot be stored (a shape of another geometry type, Nothing in a field
'   that is not nullable) is left out and listed as an invalid object.
'   GeoDBDataTransfer maps each source name to the same name in the target workspace (a conflict when the target holds a
'   dataset of that name) and Transfer copies the datasets with their rows.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Namespace ESRI.ArcGIS.Geodatabase

Public Interface IFieldError
End Interface

Public Interface IEnumFieldError
    Function [Next]() As IFieldError
    Sub Reset()
End Interface

Public Interface IFieldChecker
    Sub Validate(Fields As IFields, ByRef [Error] As IEnumFieldError, ByRef FixedFields As IFields)
End Interface

Public Interface IInvalidObjectInfo
End Interface

Public Interface IEnumInvalidObject
    Function [Next]() As IInvalidObjectInfo
    Sub Reset()
End Interface

Public Interface IFeatureDataConverter
    Function ConvertFeatureClass(InputDatasetName As IFeatureClassName, InputQueryFilter As IQueryFilter, outputFDatasetName As IFeatureDatasetName, outputFClassName As IFeatureClassName, OutputGeometryDef As IGeometryDef, OutputFields As IFields, configKey As String, FlushInterval As Integer, parentHWND As Integer) As IEnumInvalidObject
    Function ConvertTable(InputDatasetName As IDatasetName, InputQueryFilter As IQueryFilter, outputTableName As IDatasetName, OutputFields As IFields, configKey As String, FlushInterval As Integer, parentHWND As Integer) As IEnumInvalidObject
End Interface

Public Interface INameMapping
    ReadOnly Property SourceName As IName
    Property TargetName As String
    ReadOnly Property NameConflicts As Boolean
End Interface

Public Interface IEnumNameMapping
    Function [Next]() As INameMapping
    Sub Reset()
End Interface

Public Interface IGeoDBDataTransfer
    Function GenerateNameMapping(fromName As IEnumName, toName As IName, ByRef fromNameMapping As IEnumNameMapping) As Boolean
    Sub Transfer(fromNameMapping As IEnumNameMapping, toName As IName)
End Interface

Public Interface IGeoDatabaseBridge
    Function GetFeatures(FeatureClass As IFeatureClass, ByRef fids() As Integer, Recycling As Boolean) As IFeatureCursor
End Interface

Friend Class GdbFieldError
    Implements IFieldError
End Class

Friend Class GdbInvalidObject
    Implements IInvalidObjectInfo
End Class

Public Class FieldCheckerClass
    Implements IFieldChecker
    Private Shared ReadOnly Reserved As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "ADD", "ALL", "ALTER", "AND", "AS", "ASC", "BETWEEN", "BY", "COLUMN", "CREATE", "DATE", "DELETE", "DESC", "DISTINCT", "DROP",
        "EXISTS", "FROM", "GROUP", "HAVING", "IN", "INDEX", "INSERT", "INTO", "IS", "JOIN", "LIKE", "NOT", "NULL", "OR", "ORDER",
        "SELECT", "SET", "TABLE", "UNION", "UPDATE", "VALUES", "WHERE"}
    Public Sub Validate(Fields As IFields, ByRef [Error] As IEnumFieldError, ByRef FixedFields As IFields) Implements IFieldChecker.Validate
        Dim fixedList As FieldsClass = GdbFields.Copy(Fields)
        Dim errors As New ListEnum
        For i As Integer = 0 To fixedList.FieldCount - 1
            Dim f As Field = CType(fixedList.Field(i), Field)
            Dim n As String = Text.RegularExpressions.Regex.Replace(If(f.Name, ""), "[^A-Za-z0-9_]", "_")
            If n.Length = 0 OrElse Not Char.IsLetter(n(0)) Then n = "F" & n
            If Reserved.Contains(n) Then n &= "_"
            Dim stem As String = n, k As Integer = 0
            Do While fixedList.List.Take(i).Any(Function(o) String.Equals(o.Name, n, StringComparison.OrdinalIgnoreCase))
                k += 1 : n = stem & "_" & k
            Loop
            If n <> f.Name Then errors.Items.Add(New GdbFieldError)
            f.Name = n
        Next
        FixedFields = fixedList
        [Error] = If(errors.Items.Count = 0, Nothing, errors)
    End Sub
End Class

Public Class FieldChecker
    Inherits FieldCheckerClass
End Class

Public Class FeatureDataConverterClass
    Implements IFeatureDataConverter

    Public Function ConvertFeatureClass(InputDatasetName As IFeatureClassName, InputQueryFilter As IQueryFilter, outputFDatasetName As IFeatureDatasetName, outputFClassName As IFeatureClassName, OutputGeometryDef As IGeometryDef, OutputFields As IFields, configKey As String, FlushInterval As Integer, parentHWND As Integer) As IEnumInvalidObject Implements IFeatureDataConverter.ConvertFeatureClass
        Dim fields As FieldsClass = GdbFields.Copy(OutputFields)
        Dim shape As Integer = fields.List.FindIndex(Function(f) f.Type = esriFieldType.esriFieldTypeGeometry)
        If shape < 0 Then Throw GdbWorkspace.Fail("The output fields hold no geometry field.")
        If OutputGeometryDef IsNot Nothing Then CType(fields.Field(shape), Field).GeometryDef = GeometryDefClass.From(OutputGeometryDef)
        Dim fd As GdbFeatureDataset = Nothing
        If outputFDatasetName IsNot Nothing Then fd = TryCast(CType(outputFDatasetName, IName).Open(), GdbFeatureDataset)
        Return Convert(InputDatasetName, InputQueryFilter, CType(outputFClassName, IDatasetName), fields, fields.Field(shape).Name, fd)
    End Function

    Public Function ConvertTable(InputDatasetName As IDatasetName, InputQueryFilter As IQueryFilter, outputTableName As IDatasetName, OutputFields As IFields, configKey As String, FlushInterval As Integer, parentHWND As Integer) As IEnumInvalidObject Implements IFeatureDataConverter.ConvertTable
        Return Convert(InputDatasetName, InputQueryFilter, outputTableName, OutputFields, Nothing, Nothing)
    End Function

    Private Function Convert(input As Object, filter As IQueryFilter, output As IDatasetName, fields As IFields, shapeField As String, fd As GdbFeatureDataset) As IEnumInvalidObject
        Dim source As GdbTable = TryCast(CType(input, IName).Open(), GdbTable)
        If source Is Nothing Then Throw GdbWorkspace.Fail("The input is not a table of a geodatabase.")
        Dim ws As GdbWorkspace = TryCast(CType(output.WorkspaceName, IName).Open(), GdbWorkspace)
        If ws Is Nothing Then Throw GdbWorkspace.Fail("The output workspace is not a geodatabase.")
        If fd IsNot Nothing AndAlso fd.Ws IsNot ws Then Throw GdbWorkspace.Fail("The feature dataset is not in the output workspace.")
        Dim target As GdbTable = ws.AddClass(output.Name, fields, shapeField, fd)
        target.FType = source.FType
        Dim invalid As New ListEnum
        For Each r As GdbRow In source.Query(filter)
            Dim copy As GdbRow = target.NewRow()
            Dim bad As Boolean = False
            For i As Integer = 0 To copy.Values.Length - 1
                If i = target.OidIndex Then Continue For
                Dim f As IField = target.FieldList.Field(i)
                Dim k As Integer = If(i = target.ShapeIndex AndAlso source.ShapeIndex >= 0, source.ShapeIndex, source.FindField(f.Name))
                Dim v As Object = If(k >= 0, r.Values(k), Nothing)
                If i = target.ShapeIndex AndAlso v IsNot Nothing AndAlso CType(v, IGeometry).GeometryType <> f.GeometryDef.GeometryType Then bad = True
                If (v Is Nothing OrElse v Is DBNull.Value) AndAlso Not f.IsNullable Then bad = True
                copy.Values(i) = v
            Next
            If Not bad Then target.Save(copy) Else invalid.Items.Add(New GdbInvalidObject)
        Next
        Return invalid
    End Function
End Class

Public Class FeatureDataConverter
    Inherits FeatureDataConverterClass
End Class

Friend Class GdbNameMapping
    Implements INameMapping
    Friend Source As IDatasetName
    Friend Target As GdbWorkspace
    Public ReadOnly Property SourceName As IName Implements INameMapping.SourceName
        Get
            Return CType(Source, IName)
        End Get
    End Property
    Public Property TargetName As String Implements INameMapping.TargetName
    Public ReadOnly Property NameConflicts As Boolean Implements INameMapping.NameConflicts
        Get
            Return Target.Item(TargetName) IsNot Nothing
        End Get
    End Property
End Class

Public Class GeoDBDataTransferClass
    Implements IGeoDBDataTransfer
    Public Function GenerateNameMapping(fromName As IEnumName, toName As IName, ByRef fromNameMapping As IEnumNameMapping) As Boolean Implements IGeoDBDataTransfer.GenerateNameMapping
        Dim target As GdbWorkspace = TryCast(toName.Open(), GdbWorkspace)
        If target Is Nothing Then Throw GdbWorkspace.Fail("The target is not a geodatabase.")
        Dim list As New ListEnum
        fromName.Reset()
        Dim n As IName = fromName.Next()
        Do Until n Is Nothing
            Dim d As IDatasetName = CType(n, IDatasetName)
            list.Items.Add(New GdbNameMapping With {.Source = d, .Target = target, .TargetName = d.Name.Substring(d.Name.LastIndexOf("."c) + 1)})
            n = fromName.Next()
        Loop
        fromNameMapping = list
        Return list.Items.Cast(Of INameMapping).Any(Function(m) m.NameConflicts)
    End Function

    Public Sub Transfer(fromNameMapping As IEnumNameMapping, toName As IName) Implements IGeoDBDataTransfer.Transfer
        Dim target As GdbWorkspace = TryCast(toName.Open(), GdbWorkspace)
        If target Is Nothing Then Throw GdbWorkspace.Fail("The target is not a geodatabase.")
        fromNameMapping.Reset()
        Dim m As INameMapping = fromNameMapping.Next()
        Do Until m Is Nothing
            If m.NameConflicts Then Throw GdbWorkspace.Fail("The target already holds " & m.TargetName & ".")
            CType(m.SourceName.Open(), GdbDataset).CopyInto(target, m.TargetName, Nothing)
            m = fromNameMapping.Next()
        Loop
    End Sub
End Class

Public Class GeoDBDataTransfer
    Inherits GeoDBDataTransferClass
End Class

' The features of the given OIDs, in the order of the OIDs; OIDs without a feature are passed over.
Public Class GeoDatabaseHelperClass
    Implements IGeoDatabaseBridge
    Public Function GetFeatures(FeatureClass As IFeatureClass, ByRef fids() As Integer, Recycling As Boolean) As IFeatureCursor Implements IGeoDatabaseBridge.GetFeatures
        Dim t As GdbTable = TryCast(FeatureClass, GdbTable)
        If t Is Nothing Then Throw GdbWorkspace.Fail("The feature class is not one of a geodatabase.")
        Dim found As List(Of GdbRow) = fids.Select(Function(id) t.Rows.FirstOrDefault(Function(r) r.RowId = id)).Where(Function(r) r IsNot Nothing).ToList()
        Return New GdbCursor With {.Owner = t, .Found = found}
    End Function
End Class

Public Class GeoDatabaseHelper
    Inherits GeoDatabaseHelperClass
End Class

' A query definition's rows hold its subfields only, in the order they are named ("*": every field).
Partial Friend Class GdbQueryDef
    Private Function Project(t As GdbTable) As ICursor
        Dim found As List(Of GdbRow) = t.Rows.ToList()
        If SubFields.Trim() = "*" Then Return New GdbCursor With {.Owner = t, .Found = found}
        Dim idx As Integer() = SubFields.Split(","c).Select(Function(s) t.FindField(s.Trim())).ToArray()
        If idx.Contains(-1) Then Throw GdbWorkspace.Fail("A subfield of " & SubFields & " does not exist.")
        Dim view As New GdbTable With {.DsName = t.DsName, .Ws = Ws, .FieldList = New FieldsClass}
        view.FieldList.List.AddRange(idx.Select(Function(i) t.FieldList.Field(i)))
        view.OidIndex = Array.IndexOf(idx, t.OidIndex)
        Return New GdbCursor With {.Owner = view, .Found = found.Select(Function(r) New GdbRow With {.Owner = view, .RowId = r.RowId, .Values = idx.Select(Function(i) r.Values(i)).ToArray()}).ToList()}
    End Function
End Class

' A field list copies itself with its fields.
Partial Public Class FieldsClass
    Implements IClone
    Public Function Clone() As IClone Implements IClone.Clone
        Return GdbFields.Copy(Me)
    End Function
End Class

End Namespace
