Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports Microsoft.Win32
Imports System.IO

Namespace Dialogs
    ''' <summary>
    ''' Dialog helpers that act on a map control.
    ''' </summary>
    Public Class Engine


        ''' <summary>
        ''' Displays the Add Layer Dialog 
        ''' </summary>
        ''' <param name="mapControl">The Map object that the feature layer will be added to.</param>
        ''' <remarks></remarks>
        Public Shared Sub AddLayerDialog(ByVal mapControl As ESRI.ArcGIS.Controls.IMapControl2)
            Dim oDlg As New OpenFileDialog
            If oDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then Call New Layers.Preview(mapControl).File(New FileInfo(oDlg.FileName))
        End Sub


        ''' <summary>
        ''' Displays the ProjectManagerDialog.
        ''' </summary>
        ''' <param name="mapControl">The Map object whose projection will be set.</param>
        ''' <remarks></remarks>
        Public Shared Sub ProjectionManagerDialog(ByVal mapControl As ESRI.ArcGIS.Controls.IMapControl2)
            Dim oDlg As New OpenFileDialog
            Dim csPath As String = Nothing
            ' Get CoordinateSystemsDir path from the Registry
            Dim ckSubKey As RegistryKey
            ' The key is opened read-only. If it is absent, csPath stays Nothing and no dialog is
            ' shown.
            ckSubKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\ArcCatalog\Settings", False)
            If ckSubKey IsNot Nothing Then
                csPath = CStr(ckSubKey.GetValue("CoordinateSystemsDir", ""))
                ckSubKey.Close()
            End If
            ' Without an existing directory the method returns silently and the map keeps its
            ' spatial reference.
            If Not csPath Is Nothing AndAlso Directory.Exists(csPath) Then
                ' If CoordinateSystemsDir path is found, assign it to the initial directory for the file
                ' dialog box to browse for the .prj file.
                oDlg.AddExtension = True
                oDlg.Multiselect = False
                oDlg.InitialDirectory = csPath
                oDlg.Title = MLString.ml_string(45, "Select a projection File")
                oDlg.Filter = MLString.ml_string(46, "Projection|*.prj")
                If oDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
                    Dim srFact As ISpatialReferenceFactory2 = New SpatialReferenceEnvironmentClass
                    Dim newSpatialRef As ISpatialReference = srFact.CreateESRISpatialReferenceFromPRJFile(oDlg.FileName)
                    ' The map is only changed when a spatial reference was produced from the file.
                    If Not newSpatialRef Is Nothing Then
                        mapControl.Map.SpatialReference = newSpatialRef
                        ' The graphics layer gets the same reference, so graphics line up with the
                        ' reprojected map.
                        mapControl.Map.ActiveGraphicsLayer.SpatialReference = newSpatialRef
                        ' All draw phases are refreshed because the projection change moves every
                        ' layer and graphic.
                        mapControl.Refresh(ESRI.ArcGIS.Carto.esriViewDrawPhase.esriViewAll, Type.Missing, Type.Missing)
                    End If
                End If
            End If
            oDlg.Dispose()
        End Sub
    End Class
End Namespace
