Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports Galrono.Compass.Map.Arccommon.Workspace
Imports GdbDataset = Galrono.Compass.Map.Arccommon.Dataset

Public Class DatasetTests

    Private Shared Function NewGdb() As IWorkspace
        Dim target As String = Path.Combine(WorkspaceTests.NewFolder().FullName, "copy.gdb")
        Dim fws As New FileWorkspace()
        fws.CreateWorkspace(target)
        Return fws.GetWorkspace(target)
    End Function

    Private Shared Function Point(x As Double, y As Double) As IPoint
        Dim p As IPoint = New PointClass()
        p.PutCoords(x, y)
        Return p
    End Function

    <Fact>
    Public Sub CopyFeatureClassCopiesTheFeaturesInTheSearchArea()
        Dim source As IFeatureClass = SpatialReferenceTests.NewFeatureClass(esriGeometryType.esriGeometryPoint, SpatialReferenceTests.Factory.CreateProjectedCoordinateSystem(27700), Point(530100, 180100), Point(530900, 180900), Point(540000, 190000))
        Dim sourceWorkspace As IWorkspace = CType(source, IDataset).Workspace
        Dim target As IWorkspace = NewGdb()
        Dim fws As New FileWorkspace()
        Dim area = SpatialReferenceTests.Multipart(Of PolygonClass)(SpatialReferenceTests.Part(Of RingClass)(530000, 180000, 530000, 181000, 531000, 181000, 531000, 180000, 530000, 180000))
        area.SpatialReference = SpatialReferenceTests.Factory.CreateProjectedCoordinateSystem(27700)

        GdbDataset.FeatureClass.CopyFeatureClass(source, fws.GetWorkspaceName(sourceWorkspace), "features", target, fws.GetWorkspaceName(target), "hydrants", area)

        Dim copy As IFeatureClass = CType(target, IFeatureWorkspace).OpenFeatureClass("hydrants")
        Dim cursor As IFeatureCursor = copy.Search(Nothing, False)
        Dim xs As New List(Of Double)
        Dim f As IFeature = cursor.NextFeature()
        Do While f IsNot Nothing
            xs.Add(CType(f.Shape, IPoint).X)
            f = cursor.NextFeature()
        Loop
        Assert.Equal({530100.0, 530900.0}, xs.ToArray())
        Assert.Equal(27700, CType(copy, IGeoDataset).SpatialReference.FactoryCode)
    End Sub

    Private Shared Function NewOwners(fieldName As String) As ITable
        Dim fields As IFieldsEdit = New FieldsClass
        fields.AddField(New Field With {.Name = "OBJECTID", .Type = esriFieldType.esriFieldTypeOID})
        fields.AddField(New Field With {.Name = fieldName, .Type = esriFieldType.esriFieldTypeString})
        Dim owners As ITable = CType(NewGdb(), IFeatureWorkspace).CreateTable("Owners", CType(fields, IFields), Nothing, Nothing, "")
        For Each name As String In {"Ada", "Brook"}
            Dim row As IRow = owners.CreateRow()
            row.Value(1) = name
            row.Store()
        Next
        Return owners
    End Function

    <Fact>
    Public Sub CopyTableCopiesTheRows()
        Dim owners As ITable = NewOwners("OwnerName")
        Dim target As IWorkspace = NewGdb()

        GdbDataset.Table.CopyTable(New FileWorkspace().GetWorkspaceName(target), "OwnersCopy", CType(CType(owners, IDataset).FullName, IDatasetName))

        Dim copy As ITable = CType(target, IFeatureWorkspace).OpenTable("OwnersCopy")
        Dim cursor As ICursor = copy.Search(Nothing, False)
        Assert.Equal("Ada", cursor.NextRow().Value(copy.FindField("OwnerName")))
        Assert.Equal("Brook", cursor.NextRow().Value(copy.FindField("OwnerName")))
        Assert.Null(cursor.NextRow())
    End Sub

    <Fact>
    Public Sub CopyTableCopiesNothingWhenAFieldNameIsInvalid()
        Dim owners As ITable = NewOwners("Owner Name")
        Dim target As IWorkspace = NewGdb()

        GdbDataset.Table.CopyTable(New FileWorkspace().GetWorkspaceName(target), "OwnersCopy", CType(CType(owners, IDataset).FullName, IDatasetName))

        Assert.False(GdbDataset.Geodatabase.DatasetExists(target, "OwnersCopy", esriDatasetType.esriDTTable))
    End Sub

End Class
