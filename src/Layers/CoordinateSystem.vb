' Reports the layers in a map whose spatial reference has a FactoryCode of 0. Check hands each
' top-level layer to ProcessLayer, which recurses into group layers and appends one tab-indented
' name per flagged data layer to a shared string. A single warning box lists them, and it appears
' only when at least one layer was flagged.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports System.Windows.Forms

Namespace Layers
    Public Class CoordinateSystem

        Public Shared Sub Check(ByVal map As IMap)
            ' errorList stays Nothing until ProcessLayer flags a layer, which is how the test
            ' below decides whether to warn at all.
            Dim errorList As String = Nothing

            For i As Integer = 0 To map.LayerCount - 1
                ProcessLayer(errorList, map.Layer(i))
            Next

            If errorList IsNot Nothing Then
                errorList = MLString.ml_string(39, "Layers with unknown ESRI projections :") + vbNewLine + errorList

                MessageBox.Show(errorList, MLString.ml_string(40, "Layers with Unknown ESRI Projections"), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End Sub

        ''' <summary>
        ''' errorList is ByRef so that names appended at any recursion depth reach Check's variable.
        ''' An exception while inspecting a layer is caught here, for example from a data layer that
        ''' is not an IGeoDataset. That layer is then left out of the list and its siblings are
        ''' still checked.
        ''' </summary>
        Private Shared Sub ProcessLayer(ByRef errorList As String, ByVal layer As ILayer)
            Try

                If TypeOf layer Is IGroupLayer Then
                    Dim groupLayer As ICompositeLayer = layer
                    For x As Integer = 0 To groupLayer.Count - 1
                        ProcessLayer(errorList, groupLayer.Layer(x))
                    Next
                    Return
                ElseIf TypeOf layer Is IDataLayer Then
                    Dim dlayer As IDataLayer = layer
                    Dim geoDataset As IGeoDataset = dlayer

                    Dim spatialReference As ISpatialReference = geoDataset.SpatialReference
                    If spatialReference.FactoryCode = 0 Then
                        errorList += vbTab + layer.Name + vbNewLine
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub

    End Class
End Namespace
