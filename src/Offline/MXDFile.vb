' Produces an offline copy of a map document. Every valid, non-group layer in each map is repathed
' through a new Offline.Layer, then the document is saved under the folder that mirrors its source
' folder beneath ToDirectory. The Boolean result reports success, and the saved path comes back
' through offlinePath.
Imports Galrono.Compass.BusinessLayer

Imports System.IO

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

Namespace Offline

	Public Class MXDFile

		Inherits Offline.Repath

#Region " Constructor "
		''' <summary></summary>
		''' <param name="toDirectory">The directory that the layers are copied to.</param>
		''' <remarks></remarks>
		Public Sub New(ByVal toDirectory As DirectoryInfo)
			MyBase.New(toDirectory)
		End Sub

#End Region

#Region " Repath MXD file "

		Public Function Repath(ByVal mxdFilePath As String, ByVal spatialRef As Spatial.IReference, ByRef offlinePath As String) As Boolean
			' GetSearchArea returns Nothing unless the reference has at least one geometry and a
			' geographic coordinate system, so layers may be repathed without a search geometry.
			Dim searchgeometry As IGeometry = Galrono.Compass.Map.Arccommon.Search.GetSearchArea(spatialRef)
			Return Repath(New System.IO.FileInfo(mxdFilePath), searchgeometry, offlinePath)
		End Function

		Public Function Repath(ByVal mxdPath As FileInfo, ByRef offlinePath As String) As Boolean
			Return Repath(mxdPath, Nothing, offlinePath)
		End Function

		''' <summary>
		''' Open the map document
		''' </summary>
		''' <remarks></remarks>
		Public Function Repath(ByVal mxdFileName As FileInfo, ByVal searchGeometry As IGeometry, ByRef offlinePath As String) As Boolean
			Dim currentMap As IMap
			Dim offlineFolder As String
			Dim currentLayer As ILayer = Nothing

			Dim newMXD As IMapDocument = Nothing
			Dim RepathLayer As Offline.Layer

			Dim result As Boolean = True

			Try
				offlineFolder = Common.IO.FileSystem.GetCombinedPath(mxdFileName.Directory, Me.ToDirectory)
				newMXD = New MapDocument()
				newMXD.Open(mxdFileName.FullName, "")

				For mapNumber As Integer = 0 To newMXD.MapCount - 1
					currentMap = newMXD.Map(mapNumber)

					' Layers(Nothing, True) walks every layer, including those nested in groups;
					' group layers themselves are skipped because their members are visited one by
					' one, and invalid layers are skipped too.
					Dim layerEnumerator As IEnumLayer = currentMap.Layers(Nothing, True)
					currentLayer = layerEnumerator.Next()
					While Not currentLayer Is Nothing
						If currentLayer.Valid AndAlso Not TypeOf currentLayer Is IGroupLayer Then
							RepathLayer = New Offline.Layer(Me.ToDirectory)
							RepathLayer.Repath(currentLayer, searchGeometry)
						End If
						currentLayer = layerEnumerator.Next()
					End While

				Next mapNumber

				Dim targetFile As FileInfo = New FileInfo(offlineFolder & "\" & mxdFileName.Name)
				If Not targetFile.Directory.Exists Then
					targetFile.Directory.Create()
				End If

				' The modified document is saved to the offline folder while the source file stays
				' as it was; offlinePath is written only after this succeeds.
				newMXD.SaveAs(targetFile.FullName, True, True)
				newMXD.Close()

				'Return value containing the offline path to the MXD, if successful.
				offlinePath = offlineFolder & "\" & mxdFileName.Name

			Catch ex As Exception
				' The document opened above is closed on the error path too.
				If newMXD IsNot Nothing Then newMXD.Close()
				' Any exception ends the pass and yields False; offlinePath keeps whatever value
				' the caller passed in.
				result = False
			End Try

			Return result
		End Function

#End Region

	End Class
End Namespace
