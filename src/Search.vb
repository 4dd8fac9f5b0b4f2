Imports Galrono.Compass.Map.Arccommon.SpatialReference

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Class Search

	''' <summary>
	''' Gets the first geometry in the SpatialReference.IReference to be used as the search area.
	''' </summary>
	''' <param name="reference">The reference can come from a client spatial reference box or from the Compass database.</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Shared Function GetSearchArea(ByVal reference As BusinessLayer.Spatial.IReference) As IGeometry
		Dim searchGeometry As IGeometry = Nothing
		Dim compassGeometryCollection As AOGeometryCollection

		'Currently the spatial reference can only have a single polygon in the SpatialReference array list
		'This is for a multi polygon search.  Currently only one polygon is allowed.

		If reference IsNot Nothing AndAlso reference.GeometryCollection.Count > 0 AndAlso _
		 reference.CoordinateSystem = BusinessLayer.Spatial.CoordinateSystemType.Geographic Then
			With New SpatialReferenceToAOGeometries(reference.GeometryCollection, Nothing)
				compassGeometryCollection = .GeometryCollection()
			End With
			searchGeometry = compassGeometryCollection(0)
			searchGeometry.SpatialReference = SpatialReferenceClass.WGS84SpatialReference()
		End If
		Return searchGeometry
	End Function

	''' <summary>
	''' The dataset is cast to IGeoDataset outside the Try, so a non-geographic dataset throws
	''' to the caller. Nothing is returned when searchGeometry is Nothing or when projection
	''' fails.
	''' </summary>
	Public Shared Function DatasetSearchGeometry(ByVal dataset As IDataset, ByVal searchGeometry As IGeometry) As IGeometry
		Dim geoDataset As IGeoDataset
		Dim projectedGeometry As IGeometry2

		Dim defaultTransformation As Transformation = Nothing
		Dim transformations As ESRITransformations = Nothing

		geoDataset = CType(dataset, IGeoDataset)

		Try
			If searchGeometry IsNot Nothing Then
				' The transformation runs from the search geometry's reference to the dataset's.
				transformations = New ESRITransformations(searchGeometry.SpatialReference, geoDataset.SpatialReference)
				defaultTransformation = transformations.DefaultTransformation
			End If

			'convert the search geometry spatial reference to that of the dataset.
			projectedGeometry = CType(searchGeometry, IGeometry2)
			If defaultTransformation IsNot Nothing Then
				' ProjectEx changes the geometry in place, so the caller's searchGeometry is
				' altered too.
				projectedGeometry.ProjectEx(defaultTransformation.TargetSpatialReference, esriTransformDirection.esriTransformForward, defaultTransformation.GeoTransformation, True, 0, 0)
			End If
		Catch ex As Exception
			projectedGeometry = Nothing
		End Try

		Return projectedGeometry
	End Function
End Class
