' Answers spatial and catalog queries against a personal geodatabase through two handles on the
' same file: an ArcObjects feature workspace for geometry scans, and an open Jet OLE DB connection
' for reading the GDB_ metadata tables and shape index tables directly. The constructor must open
' both before any query runs, and the SQL methods all share that one connection. QuickSearch walks
' features with ArcObjects relational tests. AdvancedSearch goes through GetValues, which answers
' from the grid shape index alone. The metadata lookups return Nothing when the layer has no
' catalog row.
Imports System.Data.OleDb
Imports Galrono.Compass.BusinessLayer.Spatial.SearchOperator
Imports Galrono.Compass.BusinessLayer.Spatial
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports Galrono.Compass.BusinessLayer.Common.Memory

Namespace SpatialSearch
    Public Class PersonalGeoDatabaseSearch
        Implements IGeoDatabaseSearch


        ''' <summary>
        ''' Opened in the constructor and left open. Each SQL method creates its commands on it and
        ''' closes its own reader so that the next query on the same connection can run.
        ''' </summary>
        Protected Connection As OleDbConnection
        Private FeatureWorkspaceValue As IFeatureWorkspace

        ''' <summary>
        ''' Uses the workspace's PathName as the Jet data source, so the OLE DB connection and the
        ''' feature workspace point at the same file. The cast requires the workspace to support
        ''' IFeatureWorkspace.
        ''' </summary>
        Public Sub New(ByVal workspace As ESRI.ArcGIS.Geodatabase.IWorkspace)
            Dim connectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & workspace.PathName & ";User Id=;Password=;"
            Connection = New OleDbConnection(connectionString)
            Connection.Open()
            FeatureWorkspaceValue = CType(workspace, IFeatureWorkspace)
        End Sub

        ''' <summary>
        ''' Opens the file twice: first as an ArcObjects workspace through the factory's
        ''' AccessFactory, then as a Jet OLE DB connection on the same path.
        ''' </summary>
        Public Sub New(ByVal path As String)
            Dim objfactory As New Galrono.Compass.Map.Arccommon.Workspace.ArcObjectsFactory
            Dim workspacefactory As IWorkspaceFactory
            Dim workspace As IWorkspace
            workspacefactory = objfactory.AccessFactory
            workspace = workspacefactory.OpenFromFile(path, 0)

            Dim connectionString As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & path & ";User Id=;Password=;"
            Connection = New OleDbConnection(connectionString)
            Connection.Open()
            FeatureWorkspaceValue = CType(workspace, IFeatureWorkspace)

            objfactory = Nothing
        End Sub

        Public ReadOnly Property Featureworkspace() As IFeatureWorkspace Implements IGeoDatabaseSearch.Featureworkspace
            Get
                Return FeatureWorkspaceValue
            End Get
        End Property

        ''' <summary>
        ''' Scans every feature of tableName and stops at the first match. It returns False when the
        ''' class cannot be opened, or when the selection geometry is null or empty. An error while
        ''' scanning the features reaches the caller.
        ''' </summary>
        Protected Function QuickSearch(ByVal selectGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal tableName As String, ByVal displayName As String, ByVal searchMethod As SearchOperator) As Boolean Implements IGeoDatabaseSearch.QuickSearch

            Dim newFeature As IFeature
            Dim pFeatureClass As IFeatureClass = Nothing
            Dim featureCursor As IFeatureCursor = Nothing
            Dim newGeoDataset As IGeoDataset
            Dim newGeo As IGeometry
            Dim foundNodes As Boolean = False
            Dim relOp As IRelationalOperator

            ' A name that cannot be opened as a feature class is treated as no match rather than
            ' as an error, because a Nothing class skips the scan below.
            Try
                pFeatureClass = FeatureWorkspaceValue.OpenFeatureClass(tableName)
            Catch ex As Exception
                pFeatureClass = Nothing
            End Try

            Try
                If (Not pFeatureClass Is Nothing) AndAlso (Not selectGeometry Is Nothing) AndAlso (Not selectGeometry.IsEmpty) Then
                    newGeoDataset = pFeatureClass
                    ' Layers whose spatial reference factory code differs from the selection's are
                    ' not compared. Return Nothing in a Boolean function yields False, and the
                    ' Finally block still runs.
                    If Not newGeoDataset.SpatialReference.FactoryCode = selectGeometry.SpatialReference.FactoryCode Then
                        Return Nothing
                    End If
                    ' A non-recycling cursor gives a separate feature object per row. ShapeCopy
                    ' then gives each relational test its own geometry.
                    featureCursor = pFeatureClass.Search(Nothing, False)
                    newFeature = featureCursor.NextFeature()
                    While Not newFeature Is Nothing
                        newGeo = newFeature.ShapeCopy
                        relOp = newGeo
                        ' In Intersect mode every feature that is not disjoint from the selection
                        ' matches. Any other searchMethod value never matches, but the whole class
                        ' is still scanned.
                        If searchMethod = SearchOperator.Intersect Then
                            If Not relOp.Disjoint(selectGeometry) Then
                                foundNodes = True
                                Exit While
                            End If
                        ElseIf searchMethod = SearchOperator.Contain Then
                            If relOp.Within(selectGeometry) Then
                                foundNodes = True
                                Exit While
                            End If
                        End If
                        newFeature = featureCursor.NextFeature
                    End While
                End If
            Catch ex As Exception
                ' Rethrows the error unchanged, after the Finally block has released the cursor.
                Throw
            Finally
                ' Runs on every exit, including the early return for a spatial reference mismatch,
                ' when featureCursor is still Nothing.
                ReleaseComObjects(featureCursor)
            End Try

            Return foundNodes

        End Function

        Protected Function SpatialReference(ByVal layername As String) As String Implements IGeoDatabaseSearch.SpatialReference

            Dim oleDbCommand As OleDbCommand
            Dim oleDbDataReader As OleDbDataReader
            Dim spatialreferencetext As String = Nothing

            oleDbCommand = Connection.CreateCommand
            ' Jet OLE DB binds ? placeholders by position, so the parameter's name plays no part
            ' in matching. The subquery maps the layer to its srid, and the outer query fetches
            ' that reference's text.
            oleDbCommand.CommandText = ("select srtext from GDB_SpatialRefs where srid =(select srid from GDB_GeomColumns where tablename = ?)")
            oleDbCommand.Parameters.AddWithValue("@tablename", layername)
            oleDbDataReader = oleDbCommand.ExecuteReader


            ' Only the first row is read. A layer with no catalog entry gives Nothing.
            If oleDbDataReader.HasRows Then
                oleDbDataReader.Read()
                spatialreferencetext = oleDbDataReader.Item(0).ToString
            End If
            oleDbDataReader.Close()
            Return spatialreferencetext
        End Function

        Private Function FTableNameAndGeometryType(ByVal layerName As String) As TableNameAndGeometry Implements IGeoDatabaseSearch.FTableNameAndGeometryType

            Dim tableNameAndGeometry As TableNameAndGeometry = Nothing
            Dim oleDbCommand As OleDbCommand
            Dim oleDbDataReader As OleDbDataReader

            oleDbCommand = Connection.CreateCommand
            oleDbCommand.CommandText = ("select TableName, ShapeType from GDB_GeomColumns where tablename = ?")
            oleDbCommand.Parameters.AddWithValue("@tablename", layerName)
            oleDbDataReader = oleDbCommand.ExecuteReader

            If oleDbDataReader.HasRows Then
                oleDbDataReader.Read()
                ' Column 0 is the table name and column 1 the shape type code. A layer with no
                ' GDB_GeomColumns row gives Nothing.
                tableNameAndGeometry = New TableNameAndGeometry(CType(oleDbDataReader.Item(0), String), CType(oleDbDataReader.Item(1), Integer))
            End If
            oleDbDataReader.Close()
            Return tableNameAndGeometry
        End Function

        Protected Function AdvancedSearch(ByVal selectGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal featureClassName As String, ByVal tableName As String, ByVal displayName As String, ByVal searchMethod As Galrono.Compass.BusinessLayer.Spatial.SearchOperator) As Boolean Implements Galrono.Compass.Map.Arccommon.SpatialSearch.IGeoDatabaseSearch.AdvancedSearch

            ' Only the table name and the selection geometry are passed on. featureClassName,
            ' displayName and searchMethod take no part, so for any search method the result is
            ' the shape index test in GetValues.
            Return GetValues(tableName, selectGeometry)
        End Function

        ''' <summary>
        ''' Answers from the grid spatial index. It reads the table's grid cell size, converts the
        ''' search envelope into cell numbers, and asks whether any indexed shape's cell range lies
        ''' wholly inside that block of cells.
        ''' </summary>
        Private Function GetValues(ByVal TableName As String, ByVal searchgeometry As IGeometry) As Boolean


            Dim foundNodes As Boolean = False
            Dim sqlstmnt As String = "Select idxgridsize from GDB_GeomColumns where  tablename = ?"
            Dim oleDbCommand As OleDbCommand
            oleDbCommand = Connection.CreateCommand
            oleDbCommand.CommandText = sqlstmnt
            oleDbCommand.Parameters.AddWithValue("@tablename", TableName)
            Dim oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader


            Dim idxgridsize As Double
            ' A table with no GDB_GeomColumns row leaves idxgridsize at 0, which skips the index
            ' query and returns False.
            If oleDbDataReader.HasRows Then
                oleDbDataReader.Read()
                idxgridsize = Double.Parse(oleDbDataReader.Item(0).ToString)
            End If
            oleDbDataReader.Close()


            If idxgridsize > 0 Then
                ' Floor on the minimum and Ceiling on the maximum widen the envelope out to whole
                ' cells. With cell size 100 and X from 250 to 730, minx is 2 and maxx is 8, so
                ' index rows with mingx of 2 or more and maxgx of 8 or less qualify.
                Dim minx As Double = Math.Floor(searchgeometry.Envelope.XMin / idxgridsize)
                Dim maxx As Double = Math.Ceiling(searchgeometry.Envelope.XMax / idxgridsize)
                Dim miny As Double = Math.Floor(searchgeometry.Envelope.YMin / idxgridsize)
                Dim maxy As Double = Math.Ceiling(searchgeometry.Envelope.YMax / idxgridsize)

                ' The index table is named after the feature table with a _shape_index suffix. top
                ' 1 is enough, because only the presence of a row matters.
                sqlstmnt = "select top 1 indexedObjectId from " & TableName & _
                      "_shape_index where mingx >= " & CStr(minx) & _
                      " and maxgx<= " & CStr(maxx) & _
                      " and mingy >= " & CStr(miny) & _
                      " and maxgy <=" & CStr(maxy)

                oleDbCommand.CommandText = sqlstmnt
                ' The command object is reused, so the earlier table name parameter is cleared
                ' before running this statement, which has no placeholders.
                oleDbCommand.Parameters.Clear()
                oleDbDataReader = oleDbCommand.ExecuteReader
                If oleDbDataReader.HasRows Then
                    foundNodes = True
                End If
                oleDbDataReader.Close()
            End If
            Return foundNodes
        End Function

        Public Function DatasetExists(ByVal datasetName As String, ByVal datasetType As esriDatasetType) As Boolean Implements IGeoDatabaseSearch.DatasetExists
            Dim found As Boolean = False
            Dim sqlstmnt As String = String.Empty
            ' Only feature datasets, feature classes and raster catalogs or raster datasets have a
            ' catalog table here. Any other type leaves the statement empty.
            Select Case datasetType
                Case esriDatasetType.esriDTFeatureDataset
                    sqlstmnt = "select * from  gdb_featuredataset where name = ?"
                Case esriDatasetType.esriDTFeatureClass
                    sqlstmnt = "select * from  gdb_geomColumns where TableName = ?"
                Case esriDatasetType.esriDTRasterCatalog, esriDatasetType.esriDTRasterDataset
                    sqlstmnt = "select * from  gdb_rasterColumns where TableName = ?"
            End Select

            Using command As New OleDbCommand(sqlstmnt, Connection)
                ' The single ? placeholder is filled by position, so the parameter's name is not
                ' matched against the statement.
                command.Parameters.AddWithValue("@name", datasetName)
                Using rdr As OleDbDataReader = command.ExecuteReader
                    If rdr.HasRows Then
                        found = True
                    End If
                End Using
            End Using

            Return found
        End Function
    End Class
End Namespace
