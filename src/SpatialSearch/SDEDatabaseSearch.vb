' Answers spatial and catalog queries against an ArcSDE geodatabase on SQL Server. It builds SQL
' against the envelope columns eminx, eminy, emaxx and emaxy of the named table and against the
' sde metadata tables, instead of fetching geometry through ArcObjects. Table names put into the
' SQL are qualified with their owner through GetTableNamePrefixOwner, apart from the fixed
' sde.sde_layers name. GetTableNamePrefixOwner runs sp_Tables on a second, short-lived connection
' built from the main connection's string. QuickSearch and WithinFirstPass test envelope overlap
' or containment in SQL. AdvancedSearch adds an ArcObjects Within test on envelope corner points
' read back from the table.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Galrono.Compass.BusinessLayer.Spatial.SearchOperator
Imports System.Data.SqlClient
Imports Galrono.Compass.BusinessLayer.Spatial
Imports Galrono.Compass.BusinessLayer.Common.Conversion
Imports System.Runtime.InteropServices
Imports System.Text

Namespace SpatialSearch
    Public Class SDEDatabaseSearch
        Implements IGeoDatabaseSearch
        Implements ISDEDatabaseSearch


        ''' <summary>
        ''' Opened by the constructor and used by every query except the owner lookup, which opens
        ''' its own connection from this one's connection string.
        ''' </summary>
        Protected Connection As SqlConnection
        Private FeatureWorkspaceValue As IFeatureWorkspace
        Private Server As String
        Private DatabaseName As String

        Public Sub New(ByVal workspace As IWorkspace, ByVal databaseinstance As String, ByVal database As String)

            Server = databaseinstance
            DatabaseName = database

            ' Integrated Security=SSPI signs in as the Windows account running the process, so no
            ' user name or password is kept here.
            Dim connectionstr As String = "Data Source=" & databaseinstance & ";Initial Catalog=" & database & ";Integrated Security=SSPI"
            Connection = New SqlConnection(connectionstr)
            Connection.Open()
            FeatureWorkspaceValue = CType(workspace, IFeatureWorkspace)

        End Sub

        Protected Function QuickSearch(ByVal selectGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal tableName As String, ByVal displayName As String, ByVal searchMethod As SearchOperator) As Boolean Implements IGeoDatabaseSearch.QuickSearch

            Dim foundNodes As Boolean = False
            Dim selectCommand As SqlCommand
            Dim sqlstmnt As String
            Dim sqlDataReader As SqlDataReader

            ' The default test matches a row whose envelope overlaps the selection envelope. With
            ' a selection running from X 10 to 20, a row with eminx 15 and emaxx 25 passes both
            ' eminx <= 20 and emaxx >= 10.
            sqlstmnt = "select top 1 * from " & GetTableNamePrefixOwner(tableName) & _
                  " where ( eminx <= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMax) & " And eminy <= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMax) & " And emaxx >= " & _
                   LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMin) & " And emaxy >= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMin) & " )"

            ' Contain replaces the statement with the reversed comparisons, so the row's envelope
            ' must lie wholly inside the selection envelope. Every other search method keeps the
            ' overlap test.
            If searchMethod = SearchOperator.Contain Then

                sqlstmnt = "select top 1 * from " & GetTableNamePrefixOwner(tableName) & _
                    " where ( eminx >= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMin) & " And eminy >= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMin) & " And emaxx <= " & _
                    LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMax) & " And emaxy <= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMax) & " )"

            End If

            selectCommand = Connection.CreateCommand
            selectCommand.CommandText = sqlstmnt
            ' Only envelopes are compared, so a match here is a bounding-box match. top 1 stops at
            ' the first such row.
            sqlDataReader = selectCommand.ExecuteReader

            With sqlDataReader
                If sqlDataReader.HasRows Then
                    foundNodes = True
                End If
            End With
            sqlDataReader.Close()

            Return foundNodes
        End Function

        Protected Function SpatialReference(ByVal layername As String) As String Implements IGeoDatabaseSearch.SpatialReference

            Dim selectCommand As SqlCommand
            Dim sqlDataReader As SqlDataReader
            Dim spatialreferencetext As String = Nothing

            selectCommand = Connection.CreateCommand
            ' The srtext table is owner-qualified, but the subquery names sde.sde_layers with its
            ' owner written in. The layer is matched on table_name through @layername, and Nothing
            ' is returned when no row matches.
            selectCommand.CommandText = ("select srtext from " & GetTableNamePrefixOwner("sde_spatial_references") & _
                                                          "  where srid =(select srid from sde.sde_layers where table_name = @layername)")
            selectCommand.Parameters.AddWithValue("@layername", layername)
            sqlDataReader = selectCommand.ExecuteReader


            If sqlDataReader.HasRows Then
                sqlDataReader.Read()
                spatialreferencetext = CStr(sqlDataReader.Item(0))
            End If
            sqlDataReader.Close()
            Return spatialreferencetext
        End Function

        Private Function FTableNameAndGeometryType(ByVal layerName As String) As TableNameAndGeometry Implements IGeoDatabaseSearch.FTableNameAndGeometryType

            Dim tableNameAndGeometry As TableNameAndGeometry = Nothing
            Dim selectCommand As SqlCommand
            Dim sqlDataReader As SqlDataReader

            ' The lookup compares f_table_name with the last dot-separated part of layerName, for
            ' example roads taken from gis.owner.roads.
            Dim displayName As String = GetDisplayName(layerName)
            selectCommand = Connection.CreateCommand
            selectCommand.CommandText = ("select g_table_name, geometry_type  from " & GetTableNamePrefixOwner("sde_geometry_columns") & _
                                               "  where f_table_name = @displayname")
            selectCommand.Parameters.AddWithValue("@displayname", displayName)
            sqlDataReader = selectCommand.ExecuteReader

            If sqlDataReader.HasRows Then
                sqlDataReader.Read()
                ' Column 0 is g_table_name and column 1 geometry_type. Nothing is returned when no
                ' row matches.
                tableNameAndGeometry = New TableNameAndGeometry(CType(sqlDataReader.Item(0), String), CType(sqlDataReader.Item(1), Integer))
            End If
            sqlDataReader.Close()
            Return tableNameAndGeometry
        End Function

        Protected Function AdvancedSearch(ByVal selectGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal featureClassName As String, ByVal tableName As String, ByVal displayName As String, ByVal searchMethod As Galrono.Compass.BusinessLayer.Spatial.SearchOperator) As Boolean Implements Galrono.Compass.Map.Arccommon.SpatialSearch.IGeoDatabaseSearch.AdvancedSearch

            Dim foundNodes As Boolean = False
            Dim relationOp As IRelationalOperator = selectGeometry
            Dim selectCommand As SqlCommand
            Dim sqlDataReader As SqlDataReader
            selectCommand = Connection.CreateCommand
            Dim sqlstmnt As String
            Dim x As Integer
            Dim newPoint As IPoint
            Dim newMultiPoint As IPointCollection
            ' A Nothing table name ends the search with False, since Nothing converts to False for
            ' a Boolean result.
            If tableName Is Nothing Then Return Nothing
            ' Selects only rows whose envelope lies wholly inside the selection envelope, and
            ' reads their lower-left corners (eminx, eminy) as candidate points.
            sqlstmnt = "select eminx, eminy  from " & GetTableNamePrefixOwner(tableName) & _
                   " where  ( eminx >= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMin) & " And eminy >= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMin) & " And emaxx <= " & _
                    LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMax) & " And emaxy <= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMax) & " )"

            selectCommand.CommandText = sqlstmnt
            sqlDataReader = selectCommand.ExecuteReader

            With sqlDataReader
                If sqlDataReader.HasRows Then
                    newMultiPoint = New Multipoint
                    While sqlDataReader.Read = True
                        newPoint = New Point
                        newPoint.PutCoords(sqlDataReader(0), sqlDataReader(1))
                        newMultiPoint.AddPoint(newPoint)
                        ' Points are tested in batches. x starts at 0, so the first check runs
                        ' after one point; each later check, at x = 10, 20 and so on, covers the
                        ' ten points added since the last reset. A batch passes when all of its
                        ' points lie within the selection geometry, and a passing batch ends the
                        ' loop with True. A failing batch is discarded.
                        If x Mod 10 = 0 Then
                            relationOp = DirectCast(newMultiPoint, IRelationalOperator)
                            If relationOp.Within(selectGeometry) Then
                                foundNodes = True
                                newMultiPoint = New Multipoint
                                Exit While
                            Else
                                newMultiPoint = New Multipoint
                            End If
                        End If
                        x += 1
                    End While
                    ' Points added after the last check get one final Within test. With 15 rows,
                    ' for example, rows 12 to 15 are tested here. An empty multipoint is skipped.
                    relationOp = DirectCast(newMultiPoint, IRelationalOperator)
                    If foundNodes = False AndAlso newMultiPoint.PointCount > 0 AndAlso relationOp.Within(selectGeometry) Then
                        foundNodes = True
                    End If

                End If
            End With
            sqlDataReader.Close()
            Return foundNodes
        End Function


        ''' <summary>
        ''' Runs the same envelope overlap test as the default QuickSearch. Any error while building
        ''' or running the query is swallowed and reported as False.
        ''' </summary>
        Public Function WithinFirstPass(ByVal selectGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal tableName As String) As Boolean Implements ISDEDatabaseSearch.WithinFirstPass
            Dim selectCommand As SqlCommand
            Dim sqlDataReader As SqlDataReader = Nothing
            Dim foundNodes As Boolean = False
            Try
                selectCommand = Connection.CreateCommand

                selectCommand.CommandText = ("select top 1 * from " & GetTableNamePrefixOwner(tableName) & _
                                " where ( eminx <= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMax) & " And eminy <= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMax) & " And emaxx >= " & _
                                LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMin) & " And emaxy >= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMin) & " )")

                sqlDataReader = selectCommand.ExecuteReader
                If sqlDataReader.HasRows Then
                    foundNodes = True
                End If
            Catch ex As Exception

            End Try

            ' The reader is closed whether or not the query failed. It stays Nothing when the
            ' error came before ExecuteReader.
            If Not sqlDataReader Is Nothing Then
                sqlDataReader.Close()
            End If

            Return foundNodes

        End Function


        Public ReadOnly Property Featureworkspace() As IFeatureWorkspace Implements IGeoDatabaseSearch.Featureworkspace
            Get
                Return FeatureWorkspaceValue
            End Get
        End Property

        Private Function GetDisplayName(ByVal layername As String) As String
            ' Keeps the text after the last dot, so gis.dbo.roads gives roads. A name with no dot
            ' is returned as it is.
            If layername.IndexOf(".") >= 0 Then
                Dim layernameparts = layername.Split(Char.Parse("."))
                Return layernameparts(layernameparts.Length - 1)
            Else
                Return layername
            End If
        End Function

        Private Function GetTableNamePrefixOwner(ByVal tablename As String) As String
            ' Prefixes the owner reported by sp_Tables, for example dbo.parcels for parcels. If
            ' several owners have a table of that name, the first row returned decides. When the
            ' lookup finds nothing or fails, the name is returned unqualified.
            Dim reader = GetTableOwner(tablename)
            If Not reader Is Nothing AndAlso Not reader.IsClosed AndAlso reader.HasRows Then
                If reader.Read Then tablename = reader.GetString(reader.GetOrdinal("TABLE_OWNER")) & "." & tablename
                ' Closing the reader also closes the lookup's own connection, because the reader
                ' was opened with CommandBehavior.CloseConnection.
                reader.Close()
            End If

            reader = Nothing
            Return tablename
        End Function

        Private Function GetTableOwner(ByVal objectName As String) As SqlDataReader
            Dim reader As SqlDataReader = Nothing
            Try
                ' Opened from the main connection's string. Its lifetime passes to the returned
                ' reader, whose closing closes it.
                Dim sdeConnection As SqlConnection = New SqlConnection
                sdeConnection.ConnectionString = Connection.ConnectionString
                sdeConnection.Open()

                Dim TableName As SqlParameter = New SqlParameter("@table_name", objectName)

                'prepare command
                Dim SdeCommand As New SqlCommand("sp_Tables", sdeConnection)
                SdeCommand.CommandType = CommandType.StoredProcedure
                SdeCommand.Parameters.Add(TableName)

                'execute reader for real data
                reader = SdeCommand.ExecuteReader(CommandBehavior.CloseConnection)

                ' An empty result is closed at once, which also closes the connection, and Nothing
                ' is returned. The caller treats Nothing and errors alike as no owner found.
                If Not reader.HasRows Then
                    If Not reader.IsClosed Then reader.Close()
                    reader = Nothing
                End If

                Return reader
            Catch ex As Exception
                Return Nothing
            End Try

        End Function


        Public Function DatasetExists(ByVal datasetName As String, ByVal dataType As esriDatasetType) As Boolean Implements IGeoDatabaseSearch.DatasetExists
            Dim found As Boolean = False
            Dim sqlstmnt As String = String.Empty
            Select Case dataType
                Case esriDatasetType.esriDTFeatureDataset
                    ' Each catalog table is owner-qualified before use, and the dataset name is
                    ' bound through the named @name parameter. Types other than these four leave
                    ' the statement empty.
                    sqlstmnt = "select * from " & GetTableNamePrefixOwner("GDB_featuredataset") & " where name = @name"
                Case esriDatasetType.esriDTFeatureClass
                    sqlstmnt = "select * from " & GetTableNamePrefixOwner("SDE_geometry_columns") & " where f_table_name = @name"
                Case esriDatasetType.esriDTRasterCatalog, esriDatasetType.esriDTRasterDataset
                    sqlstmnt = "select * from " & GetTableNamePrefixOwner("SDE_raster_columns") & " where table_name = @name"
            End Select


            Using command As New SqlCommand(sqlstmnt, Connection)
                command.Parameters.AddWithValue("@name", datasetName)
                Using rdr As SqlDataReader = command.ExecuteReader
                    If rdr.HasRows Then
                        found = True
                    End If
                End Using
            End Using

            Return found
        End Function
    End Class
End Namespace
