' Answers spatial search queries against a file geodatabase through one OLE DB connection, opened
' in the constructor and reused by every query. The dotted data source name supplies a schema
' prefix that is placed in front of each table name in the SQL. QuickSearch and AdvancedSearch
' compare the search envelope with each row's stored envelope columns, FTableNameAndGeometryType
' reads the geometry_columns catalog, and DatasetExists probes tables. A layer's spatial reference
' comes instead from the feature workspace given to the second constructor. The interface members
' delegate to the protected methods of the same name.
Imports Galrono.Compass.BusinessLayer.Spatial
Imports Galrono.Compass.BusinessLayer.Common.Conversion
Imports System.Data.OleDb
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace SpatialSearch

    Public Class FileBasedGeoDatabaseSearch
        Implements IGeoDatabaseSearch


        '
        'Note we are not using this at the moment, it is experiemental.
        '
        Protected Connection As OleDbConnection

        ''' <summary>
        ''' Formats the path and the WKB geometry encoding into the provider's connection string and
        ''' opens the connection at once, so a bad path fails here rather than at the first query.
        ''' </summary>
        Public Sub New(ByVal path As String, ByVal datasourceName As String)

            Dim oledbConnectionString As String = "Provider=ESRI.GeoDB.OleDB.1;Data Source={0};Extended Properties=workspacetype=esriDataSourcesGDB.FileGDBWorkspaceFactory.1;Geometry={1}"
            Dim connectionString As String = String.Format(oledbConnectionString, path, "WKB")
            Me.schemaPrefix = GetPrefix(datasourceName)

            Me.Connection = New OleDbConnection()
            Me.Connection.ConnectionString = connectionString

            If Me.Connection.State <> ConnectionState.Open Then
                Me.Connection.Open()
            End If

        End Sub

        ''' <summary>
        ''' Uses the workspace's path for the connection and keeps the workspace as an
        ''' IFeatureWorkspace. Only this constructor sets that field, so GetSpatialReference and
        ''' Featureworkspace need an instance built here.
        ''' </summary>
        Public Sub New(ByVal workspace As IWorkspace, ByVal datasourceName As String)

            Me.New(workspace.PathName, datasourceName)
            Me.FeatureWorkspaceValue = DirectCast(workspace, IFeatureWorkspace)

        End Sub

        Private schemaPrefix As String

        Protected ReadOnly Property Prefix() As String
            Get
                Return schemaPrefix
            End Get
        End Property

        ''' <summary>
        ''' Returns True if any row's envelope overlaps the search envelope or, with IsWithin, lies
        ''' wholly inside it. For a search envelope from 0 to 10 in X, overlap needs eminx &lt;= 10
        ''' and emaxx &gt;= 0, while IsWithin needs eminx &gt;= 0 and emaxx &lt;= 10. The rownum
        ''' &lt; 2 filter returns at most one row, since only existence matters, and any failure
        ''' reports False.
        ''' </summary>
        Protected Function QuickSearch(ByVal selectGeometry As IGeometry, ByVal tableName As String, ByVal displayName As String, ByVal searchMethod As SearchOperator) As Boolean

            Dim found As Boolean = False

            Try

                Dim quickSearchQuery As String = "SELECT FID FROM ( select fid from " & Prefix & tableName & " where ( eminx <= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMax) & " And eminy <= " & _
                                                 LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMax) & " And emaxx >= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMin) & " And emaxy >= " & _
                                                 LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMin) & " )) where (rownum < 2)"

                If searchMethod = SearchOperator.IsWithin Then

                    quickSearchQuery = "SELECT FID FROM ( select FID from " & Prefix & tableName & " where ( eminx >= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMin) & " And eminy >= " & _
                     LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMin) & " And emaxx <= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMax) & " And emaxy <= " & _
                     LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMax) & " )) where (rownum < 2)"

                End If

                Using command As New OleDbCommand(quickSearchQuery, Me.Connection)
                    Using reader As OleDbDataReader = command.ExecuteReader

                        If reader.HasRows = True Then
                            found = True
                        End If
                    End Using
                End Using

            Catch ex As Exception
                found = False
            End Try

            Return found

        End Function

        Private Function IGeoDatabaseSearch_QuickSearch(ByVal selectGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal tableName As String, ByVal displayName As String, ByVal searchMethod As SearchOperator) As Boolean Implements IGeoDatabaseSearch.QuickSearch
            Return QuickSearch(selectGeometry, tableName, displayName, searchMethod)
        End Function


        ''' <summary>
        ''' Returns Nothing for every layer; DatabaseSearch reads a file-based layer's spatial
        ''' reference through GetSpatialReference instead.
        ''' </summary>
        Protected Function SpatialReference(ByVal layername As String) As String

            Return Nothing

        End Function

        Private Function IGeoDatabaseSearch_SpatialReference(ByVal layername As String) As String Implements IGeoDatabaseSearch.SpatialReference

            Return SpatialReference(layername)

        End Function

        ''' <summary>
        ''' Opens the layer as a feature class in the stored workspace and returns its dataset
        ''' spatial reference; failures to open are not caught here.
        ''' </summary>
        Public Function GetSpatialReference(ByVal layername As String) As ISpatialReference

            Dim featureClass As IFeatureClass

            featureClass = Me.FeatureWorkspaceValue.OpenFeatureClass(layername)

            Dim geoDataset As IGeoDataset = featureClass

            Return geoDataset.SpatialReference

        End Function

        ''' <summary>
        ''' Looks up the layer's geometry table and geometry type code in the prefixed
        ''' geometry_columns catalog, matching on the part after the last dot, so "a.b.Roads" is
        ''' matched as 'Roads'. Single quotes are doubled for the SQL literal. Only the first row is
        ''' read and the table name is lower-cased; if no row matches, Nothing is returned.
        ''' </summary>
        Private Function FTableNameAndGeometryType(ByVal layerName As String) As TableNameAndGeometry Implements IGeoDatabaseSearch.FTableNameAndGeometryType

            Dim displayname As String = GetDisplayName(layerName)
            Dim query As String = "select g_table_name, geometry_type  from " & Prefix & "geometry_columns where f_table_name = '" & Replace(displayname, "'", "''") & "'"
            Dim tableNameAndGeometry As TableNameAndGeometry = Nothing

            Using command As New OleDbCommand(query, Me.Connection)
                Using reader As OleDbDataReader = command.ExecuteReader

                    If reader.HasRows Then
                        reader.Read()
                        tableNameAndGeometry = New TableNameAndGeometry(reader.Item(0).ToString.ToLower, CInt(reader.Item(1).ToString))
                    End If
                End Using

            End Using

            Return tableNameAndGeometry

        End Function

        ''' <summary>
        ''' Returns True when a batch of stored envelope corners lies within the search geometry.
        ''' Only rows whose envelopes sit inside the search envelope are read. A Nothing table name
        ''' returns False, and query errors propagate to the caller.
        ''' </summary>
        Protected Function AdvancedSearch(ByVal selectGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
                                          ByVal featureClassName As String, ByVal tableName As String, ByVal displayName As String, _
                                          ByVal searchMethod As SearchOperator) As Boolean
            Dim found As Boolean = False
            Dim numberPoints As Integer
            Dim point As IPoint
            Dim pointCollection As IPointCollection
            Dim relation As IRelationalOperator = DirectCast(selectGeometry, IRelationalOperator)

            If Not tableName Is Nothing Then

                Dim sql As String = "select eminx, eminy  from " & Prefix & tableName & _
                                    " where  ( eminx >= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMin) & " And eminy >= " & _
                                    LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMin) & " And emaxx <= " & LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.XMax) & " And emaxy <= " & _
                                    LocalSettings.LocalDoubleToUSString(selectGeometry.Envelope.YMax) & " )"

                Using command As New OleDbCommand(sql, Me.Connection)
                    Using reader As OleDbDataReader = command.ExecuteReader

                        If reader.HasRows = True Then

                            pointCollection = New Multipoint

                            Do While reader.Read

                                point = New Point
                                ' Only the minimum corner of each stored envelope is used as its
                                ' sample point.
                                point.PutCoords(reader.Item(0), reader.Item(1))
                                pointCollection.AddPoint(point)

                                ' The counter starts at 0, so the first test covers just the first
                                ' point and later tests come after the 11th, 21st and so on, each
                                ' covering ten points as one multipoint. A match stops reading; a
                                ' miss starts a new batch.
                                If numberPoints Mod 10 = 0 Then
                                    relation = DirectCast(pointCollection, IRelationalOperator)
                                    If relation.Within(selectGeometry) = True Then
                                        found = True
                                        pointCollection = New Multipoint
                                        Exit Do
                                    Else
                                        pointCollection = New Multipoint
                                    End If
                                End If

                                numberPoints += 1

                            Loop

                            ' Points left after the last ten-point test are checked here, unless a
                            ' match was already found.
                            relation = DirectCast(pointCollection, IRelationalOperator)

                            If found = False AndAlso pointCollection.PointCount > 0 Then
                                If relation.Within(selectGeometry) = True Then
                                    found = True
                                End If
                            End If

                        End If

                    End Using
                End Using
            End If

            Return found

        End Function

        Private Function IGeoDatabaseSearch_AdvancedSearch(ByVal selectGeometry As ESRI.ArcGIS.Geometry.IGeometry, _
                                ByVal featureClassName As String, ByVal tableName As String, ByVal displayName As String, _
                                ByVal searchMethod As SearchOperator) As Boolean Implements IGeoDatabaseSearch.AdvancedSearch

            Return AdvancedSearch(selectGeometry, featureClassName, tableName, displayName, searchMethod)

        End Function

        Private FeatureWorkspaceValue As IFeatureWorkspace

        Public ReadOnly Property Featureworkspace() As IFeatureWorkspace Implements IGeoDatabaseSearch.Featureworkspace
            Get
                Return Me.FeatureWorkspaceValue
            End Get
        End Property

        ''' <summary>
        ''' Returns the part after the last dot, so "a.b.Roads" gives "Roads"; a name without dots
        ''' is returned unchanged.
        ''' </summary>
        Private Function GetDisplayName(ByVal layername As String) As String

            Dim displayName As String

            If layername.IndexOf(".") >= 0 Then
                Dim splits() As String = layername.Split(CChar("."))
                displayName = splits(splits.Length - 1)
            Else
                displayName = layername
            End If

            Return displayName

        End Function

        ''' <summary>
        ''' Returns every dotted part except the last, each followed by a dot: "a.b.Roads" gives
        ''' "a.b." and "Roads" gives an empty prefix, so joining the prefix to a table name yields a
        ''' qualified name.
        ''' </summary>
        Private Function GetPrefix(ByVal layername As String) As String

            Dim name As String = ""

            If layername.IndexOf(".") >= 0 Then

                Dim splits() As String = layername.Split(CChar("."))

                For i As Integer = 0 To splits.Length - 2
                    name = name & splits(i) & "."
                Next

            Else
                name = ""
            End If

            Return name.ToString

        End Function

        ''' <summary>
        ''' Reports True only when the probe query returns at least one row. Feature datasets are
        ''' looked up by name in the gdb_featuredataset table, while feature classes, raster
        ''' datasets and raster catalogs are queried as tables directly, so an existing but empty
        ''' table also reports False.
        ''' </summary>
        Public Function DatasetExists(ByVal datasetName As String, ByVal datasetType As esriDatasetType) As Boolean Implements IGeoDatabaseSearch.DatasetExists

            Dim returnValue As Boolean = False
            Dim query As String = String.Empty

            Select Case datasetType

                Case esriDatasetType.esriDTFeatureDataset

                    query = "select * from " & Prefix & " gdb_featuredataset where name = " & "'" & Replace(datasetName, "'", "''") & "'"

                Case esriDatasetType.esriDTFeatureClass, esriDatasetType.esriDTRasterDataset, esriDatasetType.esriDTRasterCatalog

                    query = "select * from " & Prefix & datasetName


            End Select

            Using command As New System.Data.OleDb.OleDbCommand(query, Me.Connection)
                Using reader As OleDbDataReader = command.ExecuteReader
                    If reader.HasRows Then
                        returnValue = True
                    End If
                End Using
            End Using

            Return returnValue

        End Function

    End Class

End Namespace
