Namespace SpatialReference

    ''' <summary>
    ''' Collection of geomtries to add to a Compass Spatial Reference
    ''' </summary>
    Public Class AOGeometryCollection

        Private m_Collection As IList(Of ESRI.ArcGIS.Geometry.IGeometry)

        Public Sub New()
            m_Collection = New List(Of ESRI.ArcGIS.Geometry.IGeometry)
        End Sub

        Public Function Count() As Integer
            Return m_Collection.Count
        End Function

        Public Sub Add(ByVal geometry As ESRI.ArcGIS.Geometry.IGeometry)
            m_Collection.Add(geometry)
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As ESRI.ArcGIS.Geometry.IGeometry
            Get
                Return m_Collection(index)
            End Get
        End Property


        ''' <summary>
        ''' Returns a CompassMap Geometry
        ''' </summary>
        ''' <remarks>Union of the polygons in the collection</remarks>
        Public Function Polygons() As ESRI.ArcGIS.Geometry.IGeometry

            Dim geometry As ESRI.ArcGIS.Geometry.IGeometry = Nothing
            Dim topologicalOperator As ESRI.ArcGIS.Geometry.ITopologicalOperator = Nothing
            ' Only polygons are taken; other geometry types in the collection are ignored.
            Dim geometryBag As ESRI.ArcGIS.Geometry.IGeometryCollection = Nothing 'We want a Geometry Bag because it supports Multi-Polygons
            For index As Integer = 0 To Count() - 1

                geometry = Item(index)
                If geometry.GeometryType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                    ' The first polygon is the base of the union, the others go into the geometry bag
                    If topologicalOperator Is Nothing Then

                        ' ConstructUnion changes this first polygon in place, so the stored item
                        ' itself becomes the union.
                        topologicalOperator = DirectCast(geometry, ESRI.ArcGIS.Geometry.ITopologicalOperator)
                        ' The bag is created together with the first polygon, so every later
                        ' polygon goes into it.
                        geometryBag = New ESRI.ArcGIS.Geometry.GeometryBag

                    ElseIf geometryBag IsNot Nothing Then

                        geometryBag.AddGeometry(geometry)
                    End If
                End If
            Next

            If (topologicalOperator IsNot Nothing) Then
                'this geometry bag has all the other polygons to combine with the first polygon
                If geometryBag.GeometryCount > 0 Then
                    topologicalOperator.ConstructUnion(CType(geometryBag, ESRI.ArcGIS.Geometry.IEnumGeometry))
                End If

            End If

            ' Returns Nothing when the collection holds no polygon. With a single polygon it
            ' returns that polygon unchanged.
            Return CType(topologicalOperator, ESRI.ArcGIS.Geometry.IGeometry)

        End Function

    End Class

End Namespace
