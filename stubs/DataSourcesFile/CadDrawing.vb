' Stand-in for CAD drawings of ESRI.ArcGIS.DataSourcesFile: a plain replacement, not the real library.
' A drawing (*.dxf, *.dwg, *.dgn) is a feature dataset named with its file name, holding the classes Point, Polyline,
' Polygon and Annotation. Only DXF text is read: POINT gives a point; LINE and open LWPOLYLINE give polylines; a closed
' LWPOLYLINE (flag 1) gives a polygon; TEXT and MTEXT give annotation points with their text. DWG and DGN give empty classes.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesFile

Friend Class CadEntity
    Friend ClassName As String
    Friend Points As New List(Of Double())
    Friend Text As String
    Friend Layer As String
End Class

Friend Module DxfReader
    ''' <summary>The entities of a DXF drawing's ENTITIES section; nothing for other drawing formats.</summary>
    Friend Function Read(ByVal fileName As String) As List(Of CadEntity)
        Dim result As New List(Of CadEntity)
        If Not fileName.EndsWith(".dxf", StringComparison.OrdinalIgnoreCase) Then Return result
        Dim lines As String() = System.IO.File.ReadAllLines(fileName)
        Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim inEntities As Boolean = False
        Dim current As CadEntity = Nothing
        Dim kind As String = Nothing
        Dim x As Double, x2 As Double
        For i As Integer = 0 To lines.Length - 2 Step 2
            Dim code As Integer = Integer.Parse(lines(i).Trim(), inv)
            Dim value As String = lines(i + 1).Trim()
            If code = 2 AndAlso value = "ENTITIES" Then inEntities = True
            If Not inEntities Then Continue For
            If code = 0 Then
                If current IsNot Nothing AndAlso current.Points.Count > 0 Then result.Add(current)
                If value = "ENDSEC" Then Exit For
                kind = value
                current = New CadEntity With {.ClassName = If(kind = "POINT", "Point", If(kind = "LINE" OrElse kind = "LWPOLYLINE", "Polyline", If(kind = "TEXT" OrElse kind = "MTEXT", "Annotation", Nothing)))}
                If current.ClassName Is Nothing Then current = Nothing
                Continue For
            End If
            If current Is Nothing Then Continue For
            Select Case code
                Case 8 : current.Layer = value
                Case 1 : current.Text = value
                Case 10 : x = Double.Parse(value, inv)
                Case 20
                    If kind = "LWPOLYLINE" OrElse current.Points.Count = 0 Then current.Points.Add({x, Double.Parse(value, inv)})
                Case 11 : x2 = Double.Parse(value, inv)
                Case 21
                    If kind = "LINE" Then current.Points.Add({x2, Double.Parse(value, inv)})
                Case 70
                    If kind = "LWPOLYLINE" AndAlso (Integer.Parse(value, inv) And 1) = 1 Then current.ClassName = "Polygon"
            End Select
        Next
        Return result
    End Function
End Module

''' <summary>A drawing file as one dataset, for the CAD layer.</summary>
Friend Class CadDrawingFileDataset
    Inherits FileDataset
    Implements ICadDrawingDataset
    Friend Sub New(ByVal workspace As IWorkspace, ByVal name As String)
        MyBase.New(workspace, name, esriDatasetType.esriDTCadDrawing)
    End Sub
End Class

End Namespace
