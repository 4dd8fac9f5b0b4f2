' The library's example: loads each file or folder named on the command line onto a map control through
' Layers.Preview, then prints every layer of the map, top first: its name and kind, and the feature count of
' feature layers. Folders holding tdenv.adf load as TINs, other folders as grids.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Controls
Imports Galrono.Compass.Map.Arccommon.Layers

Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: PreviewLayers <file or folder>...")
            Return 2
        End If
        Dim control As IMapControl2 = New MapControlClass()
        Dim loader As New Preview(control)
        Dim failed As Boolean = False
        For Each arg As String In args
            Try
                If System.IO.Directory.Exists(arg) Then
                    If System.IO.File.Exists(Path.Combine(arg, "tdenv.adf")) Then
                        loader.Tin(New DirectoryInfo(arg))
                    Else
                        loader.Grid(New DirectoryInfo(arg))
                    End If
                Else
                    loader.File(New FileInfo(arg))
                End If
            Catch ex As Exception
                Console.Error.WriteLine(arg & ": " & ex.Message)
                failed = True
            End Try
        Next
        For i As Integer = 0 To control.Map.LayerCount - 1
            Print(control.Map.Layer(i), "")
        Next
        Return If(failed, 1, 0)
    End Function

    Private Sub Print(ByVal layer As ILayer, ByVal indent As String)
        If layer Is Nothing Then Return
        Dim kind As String = If(TypeOf layer Is IGroupLayer, "group", If(TypeOf layer Is ICadLayer, "CAD drawing",
            If(TypeOf layer Is IRasterLayer, "raster", If(TypeOf layer Is ITinLayer, "TIN",
            If(TypeOf layer Is IGdbRasterCatalogLayer, "raster catalog", If(TypeOf layer Is IFeatureLayer, "feature", "other"))))))
        Dim line As String = indent & layer.Name & " (" & kind & ")"
        If TypeOf layer Is IFeatureLayer AndAlso CType(layer, IFeatureLayer).FeatureClass IsNot Nothing Then
            line &= ": " & CType(layer, IFeatureLayer).FeatureClass.FeatureCount(Nothing) & " features"
        End If
        Console.WriteLine(line)
        If TypeOf layer Is ICompositeLayer Then
            Dim group As ICompositeLayer = CType(layer, ICompositeLayer)
            For i As Integer = 0 To group.Count - 1
                Print(group.Layer(i), indent & "  ")
            Next
        End If
    End Sub
End Module
