' Stand-in for ESRI.ArcGIS.Carto map documents (.mxd) and layer files (.lyr): a plain replacement, not the real library.
' Format (plain text, UTF-8, one record a line, fields separated by tabs):
'   map <name>                                    starts a map (documents only; a layer file holds layer lines only)
'   <kind> <name> <factory ProgID> <workspace path> <dataset name>
'                                                 one layer; kind is feature, cadfeature, graphics, raster, tin, cad or
'                                                 rastercatalog; a class of a drawing, coverage or VPF library is named
'                                                 "dataset:class"
'   group <name>  ...  end                        a group layer and its members
' Each layer is written from its data source name (IDataLayer.DataSourceName), so a repointed layer is saved where it
' now points. Layers are listed top first. Opening reopens each source through its workspace factory (made from the ProgID,
' OpenFromFile on the path, a relative path taken from the document's folder); a source that no longer opens
' gives a layer of its kind that is not Valid.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.ArcGIS.Carto

Public Interface IMapDocument
    Sub Open(ByVal sDocument As String, Optional ByVal sPassword As String = "")
    ReadOnly Property MapCount As Integer
    ReadOnly Property Map(ByVal mapIndex As Integer) As IMap
    Sub SaveAs(ByVal sDocument As String, Optional ByVal bUseRelativePaths As Boolean = True, Optional ByVal bCreateThumnbail As Boolean = True)
    Sub Close()
End Interface

Public Class MapDocumentClass
    Implements IMapDocument
    Private m_Maps As New List(Of IMap)

    Public Sub Open(ByVal sDocument As String, Optional ByVal sPassword As String = "") Implements IMapDocument.Open
        m_Maps.Clear()
        For Each entry As KeyValuePair(Of String, List(Of ILayer)) In LayerFiles.ReadMaps(sDocument)
            Dim map As IMap = New MapClass()
            map.Name = entry.Key
            For i As Integer = entry.Value.Count - 1 To 0 Step -1
                map.AddLayer(entry.Value(i))
                map.MoveLayer(entry.Value(i), 0)
            Next
            m_Maps.Add(map)
        Next
    End Sub

    Public ReadOnly Property MapCount As Integer Implements IMapDocument.MapCount
        Get
            Return m_Maps.Count
        End Get
    End Property

    Public ReadOnly Property Map(ByVal mapIndex As Integer) As IMap Implements IMapDocument.Map
        Get
            Return m_Maps(mapIndex)
        End Get
    End Property

    Public Sub SaveAs(ByVal sDocument As String, Optional ByVal bUseRelativePaths As Boolean = True, Optional ByVal bCreateThumnbail As Boolean = True) Implements IMapDocument.SaveAs
        Dim maps As New List(Of KeyValuePair(Of String, List(Of ILayer)))
        For Each m As IMap In m_Maps
            maps.Add(New KeyValuePair(Of String, List(Of ILayer))(m.Name, Enumerable.Range(0, m.LayerCount).Select(Function(i) m.Layer(i)).ToList()))
        Next
        LayerFiles.WriteMaps(sDocument, maps, bUseRelativePaths)
    End Sub

    Public Sub Close() Implements IMapDocument.Close
        m_Maps.Clear()
    End Sub
End Class

Public Class MapDocument
    Inherits MapDocumentClass
End Class

''' <summary>Reads and writes the stand-in's layer files and map documents (format at the top of this file).
''' MapDocument.Open, and through it the map control's AddLayerFromFile and LoadMxFile, uses ReadMaps.</summary>
Friend Module LayerFiles
    Private Const Tab As Char = ControlChars.Tab

    ''' <summary>Each map's name and layers, top first. A layer file gives one map named "Layers".</summary>
    Friend Function ReadMaps(ByVal fileName As String) As List(Of KeyValuePair(Of String, List(Of ILayer)))
        If Not System.IO.File.Exists(fileName) Then Throw New FileNotFoundException("No such map document or layer file", fileName)
        Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(fileName))
        Dim maps As New List(Of KeyValuePair(Of String, List(Of ILayer)))
        Dim groups As New Stack(Of GroupLayerClass)
        For Each line As String In System.IO.File.ReadAllLines(fileName)
            If line.Trim().Length = 0 Then Continue For
            Dim f As String() = line.Split(Tab)
            If f(0) = "map" Then
                maps.Add(New KeyValuePair(Of String, List(Of ILayer))(f(1), New List(Of ILayer)))
                Continue For
            End If
            If maps.Count = 0 Then maps.Add(New KeyValuePair(Of String, List(Of ILayer))("Layers", New List(Of ILayer)))
            If f(0) = "end" Then
                groups.Pop()
                Continue For
            End If
            If f.Length < 2 Then Throw New InvalidDataException("Not a layer record: " & line)
            Dim layer As ILayer = If(f(0) = "group", New GroupLayerClass With {.Name = f(1)}, OpenLayer(f, folder))
            If groups.Count > 0 Then groups.Peek().Add(layer) Else maps(maps.Count - 1).Value.Add(layer)
            If f(0) = "group" Then groups.Push(CType(layer, GroupLayerClass))
        Next
        Return maps
    End Function

    Private Function OpenLayer(ByVal f As String(), ByVal folder As String) As ILayer
        If f.Length < 5 Then Throw New InvalidDataException("Not a layer record: " & String.Join(Tab, f))
        Dim layer As LayerBase
        Select Case f(0)
            Case "feature" : layer = New FeatureLayerClass
            Case "cadfeature" : layer = New CadFeatureLayer
            Case "graphics" : layer = New FDOGraphicsLayerClass
            Case "raster" : layer = New RasterLayerClass
            Case "tin" : layer = New TinLayerClass
            Case "cad" : layer = New CadLayer
            Case "rastercatalog" : layer = New GdbRasterCatalogLayerClass
            Case Else : Throw New InvalidDataException("Unknown layer kind: " & f(0))
        End Select
        layer.Name = f(1)
        layer.Record = f
        Try
            Dim wsPath As String = If(Path.IsPathRooted(f(3)), f(3), Path.GetFullPath(Path.Combine(folder, f(3))))
            Dim factory As IWorkspaceFactory = GdbName.FactoryOf(f(2))
            Dim ws As IWorkspace = factory.OpenFromFile(wsPath, 0)
            Dim name As String = f(4)
            Select Case f(0)
                Case "raster" : layer.Data = If(TypeOf ws Is IRasterWorkspace, CType(ws, IRasterWorkspace).OpenRasterDataset(name), CType(ws, IRasterWorkspaceEx).OpenRasterDataset(name))
                Case "tin" : layer.Data = CType(ws, ITinWorkspace).OpenTin(name)
                Case "cad" : layer.Data = CType(ws, ICadDrawingWorkspace).OpenCadDrawingDataset(name)
                Case "rastercatalog" : layer.Data = CType(ws, IRasterWorkspaceEx).OpenRasterCatalog(name)
                Case Else : layer.Data = CType(ws, IFeatureWorkspace).OpenFeatureClass(name)
            End Select
        Catch ex As Exception
            layer.Data = Nothing
        End Try
        Return layer
    End Function

    Friend Sub WriteMaps(ByVal fileName As String, ByVal maps As List(Of KeyValuePair(Of String, List(Of ILayer))), ByVal relative As Boolean)
        Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(fileName))
        Dim lines As New List(Of String)
        For Each m As KeyValuePair(Of String, List(Of ILayer)) In maps
            lines.Add("map" & Tab & m.Key)
            For Each l As ILayer In m.Value
                WriteLayer(lines, l, folder, relative)
            Next
        Next
        System.IO.File.WriteAllLines(fileName, lines)
    End Sub

    Private Sub WriteLayer(ByVal lines As List(Of String), ByVal layer As ILayer, ByVal folder As String, ByVal relative As Boolean)
        If TypeOf layer Is GroupLayerClass Then
            Dim g As GroupLayerClass = CType(layer, GroupLayerClass)
            lines.Add("group" & Tab & layer.Name)
            For i As Integer = 0 To g.Count - 1
                WriteLayer(lines, g.Layer(i), folder, relative)
            Next
            lines.Add("end")
            Return
        End If
        Dim l As LayerBase = CType(layer, LayerBase)
        Dim kind As String = If(TypeOf l Is FDOGraphicsLayerClass, "graphics", If(TypeOf l Is CadFeatureLayer, "cadfeature", If(TypeOf l Is FeatureLayerClass, "feature",
            If(TypeOf l Is RasterLayerClass, "raster", If(TypeOf l Is TinLayerClass, "tin", If(TypeOf l Is CadLayer, "cad", "rastercatalog"))))))
        ' The source written is the layer's data source name (IDataLayer.DataSourceName), as repointed.
        Dim n As IDatasetName = TryCast(l.DataSourceName, IDatasetName)
        If n Is Nothing OrElse n.WorkspaceName Is Nothing Then
            ' A layer whose source is gone keeps the record it was read with.
            If l.Record Is Nothing Then Throw New InvalidOperationException("Layer has no data source: " & layer.Name)
            lines.Add(String.Join(Tab, l.Record))
            Return
        End If
        Dim progId As String = n.WorkspaceName.WorkspaceFactoryProgID
        Dim wsPath As String = If(n.WorkspaceName.PathName, "").Replace("\"c, Path.DirectorySeparatorChar)
        If relative AndAlso Path.IsPathRooted(wsPath) Then wsPath = RelativePath(folder, wsPath)
        Dim name As String = n.Name
        Dim fdName As IDatasetName = If(TypeOf n Is IFeatureClassName, CType(n, IFeatureClassName).FeatureDatasetName, Nothing)
        If fdName IsNot Nothing AndAlso progId.StartsWith("esriDataSourcesFile", StringComparison.OrdinalIgnoreCase) Then name = fdName.Name & ":" & name
        lines.Add(String.Join(Tab, {kind, layer.Name, progId, wsPath, name}))
    End Sub

    Private Function RelativePath(ByVal folder As String, ByVal target As String) As String
        Dim from As New Uri(folder.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)
        Dim rel As String = Uri.UnescapeDataString(from.MakeRelativeUri(New Uri(Path.GetFullPath(target).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar)).ToString()).Replace("/"c, Path.DirectorySeparatorChar).TrimEnd(Path.DirectorySeparatorChar)
        Return If(rel.Length = 0, ".", rel)
    End Function
End Module

End Namespace
