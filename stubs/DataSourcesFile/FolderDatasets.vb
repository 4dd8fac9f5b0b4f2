' Stand-in for the file-based datasets of ESRI.ArcGIS.DataSourcesFile/DataSourcesRaster (rasters, grids, TINs, CAD drawings): a plain replacement, not the real library.
' A raster is a file or a grid folder (see FileRules.vb); its size and corner come from the grid's ASCII header, from the
' image itself (System.Drawing) with its world file (*.tfw, *.jgw, *.pgw, *.wld: cell size and upper-left cell centre),
' or are unknown (0 x 0) for formats the stand-in cannot read; the spatial reference comes from
' prj.adf or <name>.prj. A TIN is a folder holding tdenv.adf. Copying copies files.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.ArcGIS.DataSourcesFile

''' <summary>A folder opened by the raster or TIN factory.</summary>
Friend Class FolderWorkspace
    Implements IWorkspace, IRasterWorkspace, ITinWorkspace
    Private ReadOnly m_Factory As IWorkspaceFactory
    Private ReadOnly m_Path As String

    Friend Sub New(ByVal factory As IWorkspaceFactory, ByVal folder As String)
        m_Factory = factory
        m_Path = folder
    End Sub

    Public ReadOnly Property PathName As String Implements IWorkspace.PathName
        Get
            Return m_Path
        End Get
    End Property
    Public ReadOnly Property WorkspaceFactory As IWorkspaceFactory Implements IWorkspace.WorkspaceFactory
        Get
            Return m_Factory
        End Get
    End Property
    Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
        Get
            Return esriWorkspaceType.esriFileSystemWorkspace
        End Get
    End Property
    Public ReadOnly Property ConnectionProperties As IPropertySet Implements IWorkspace.ConnectionProperties
        Get
            Return m_Factory.ReadConnectionPropertiesFromFile(m_Path)
        End Get
    End Property

    Friend Function Datasets(ByVal type As esriDatasetType) As List(Of IDataset)
        Dim result As New List(Of IDataset)
        If type = esriDatasetType.esriDTTin OrElse type = esriDatasetType.esriDTAny Then
            result.AddRange(FileRules.TinFolders(m_Path).Select(Function(d) New TinDataset(Me, Path.GetFileName(d))))
        End If
        If type = esriDatasetType.esriDTRasterDataset OrElse type = esriDatasetType.esriDTAny Then
            result.AddRange(FileRules.FilesWith(m_Path, FileRules.RasterExtensions).Select(Function(f) New RasterFileDataset(Me, Path.GetFileName(f))))
            result.AddRange(FileRules.FoldersHolding(m_Path, "hdr.adf").Select(Function(d) New RasterFileDataset(Me, Path.GetFileName(d))))
        End If
        Return result
    End Function

    Public ReadOnly Property DatasetNames(ByVal type As esriDatasetType) As IEnumDatasetName Implements IWorkspace.DatasetNames
        Get
            Return New ListEnum(Datasets(type).Select(Function(d) CType(d.FullName, Object)))
        End Get
    End Property

    Public Function OpenRasterDataset(ByVal name As String) As IRasterDataset Implements IRasterWorkspace.OpenRasterDataset
        Dim file As String = FileRules.FilesWith(m_Path, FileRules.RasterExtensions).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase))
        If file Is Nothing AndAlso Not System.IO.File.Exists(Path.Combine(m_Path, name, "hdr.adf")) Then Throw New COMException("No raster dataset " & name & " in " & m_Path)
        Return New RasterFileDataset(Me, If(file Is Nothing, name, Path.GetFileName(file)))
    End Function

    Public Function OpenTin(ByVal name As String) As ITin Implements ITinWorkspace.OpenTin
        If Not System.IO.File.Exists(Path.Combine(m_Path, name, "tdenv.adf")) Then Throw New COMException("No TIN " & name & " in " & m_Path)
        Return New TinDataset(Me, name)
    End Function
End Class

''' <summary>The name of a file dataset; opening reopens it through its workspace factory.</summary>
Public Class FileDatasetName
    Implements IDatasetName, IName
    Friend Kind As esriDatasetType = esriDatasetType.esriDTRasterDataset
    Public Property Category As String Implements IDatasetName.Category
    Public Property Name As String Implements IDatasetName.Name
    Public Property WorkspaceName As IWorkspaceName Implements IDatasetName.WorkspaceName
    Public ReadOnly Property Type As esriDatasetType Implements IDatasetName.Type
        Get
            Return Kind
        End Get
    End Property
    Public Function Open() As Object Implements IName.Open
        Return OpenIn(CType(WorkspaceName, IName).Open(), Kind, Name)
    End Function
    ''' <summary>Opens the dataset of that kind and name in the workspace.</summary>
    Friend Shared Function OpenIn(ByVal ws As Object, ByVal kind As esriDatasetType, ByVal name As String) As Object
        Select Case kind
            Case esriDatasetType.esriDTTin : Return CType(ws, ITinWorkspace).OpenTin(name)
            Case esriDatasetType.esriDTCadDrawing : Return CType(ws, ICadDrawingWorkspace).OpenCadDrawingDataset(name)
            Case Else : Return If(TypeOf ws Is IRasterWorkspace, CType(ws, IRasterWorkspace).OpenRasterDataset(name), CType(ws, IRasterWorkspaceEx).OpenRasterDataset(name))
        End Select
    End Function
End Class

''' <summary>A dataset that is a file or folder in its workspace folder; copying copies it.</summary>
Friend MustInherit Class FileDataset
    Implements IDataset
    Protected ReadOnly m_Workspace As IWorkspace
    Private ReadOnly m_Name As String
    Friend Sub New(ByVal workspace As IWorkspace, ByVal name As String, ByVal kind As esriDatasetType)
        m_Workspace = workspace
        m_Name = name
        _BrowseName = name
        _Type = kind
    End Sub
    ''' <summary>The folder holding the dataset's files: the workspace folder, or beside a geodatabase that is a file.</summary>
    Friend Shared Function FolderOf(ByVal ws As IWorkspace) As String
        Return If(TypeOf ws Is GdbWorkspace AndAlso Not System.IO.Directory.Exists(ws.PathName), ws.PathName & ".rasters", ws.PathName)
    End Function
    Friend ReadOnly Property FilePath As String
        Get
            Return Path.Combine(FolderOf(m_Workspace), m_Name)
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IDataset.Name
        Get
            Return m_Name
        End Get
    End Property
    Public ReadOnly Property BrowseName As String Implements IDataset.BrowseName
    Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
        Get
            Return m_Workspace
        End Get
    End Property
    Public ReadOnly Property Type As esriDatasetType Implements IDataset.Type
    Public ReadOnly Property Category As String Implements IDataset.Category
        Get
            ' Category gives the .NET class name of the dataset object in this stub, whereas
            ' ArcGIS gives a descriptive category text for the dataset.
            Return Me.GetType().Name
        End Get
    End Property
    Public ReadOnly Property FullName As IName Implements IDataset.FullName
        Get
            Return New FileDatasetName With {.Name = m_Name, .Kind = Type, .WorkspaceName = GdbName.OfWorkspace(m_Workspace)}
        End Get
    End Property
    Public ReadOnly Property Subsets As IEnumDataset Implements IDataset.Subsets
        Get
            Return New ListEnum
        End Get
    End Property
    Public Function CanCopy() As Boolean Implements IDataset.CanCopy
        Return True
    End Function
    ''' <summary>Copies the files; a raster copied into a geodatabase of the engine joins its datasets.</summary>
    Public Function Copy(ByVal copyName As String, ByVal copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
        FileRules.CopyDataset(FilePath, FolderOf(copyWorkspace), copyName)
        If TypeOf copyWorkspace Is GdbWorkspace AndAlso TypeOf Me Is RasterFileDataset Then
            Dim copied As New RasterFileDataset(copyWorkspace, copyName)
            CType(copyWorkspace, GdbWorkspace).All.Add(copied)
            Return copied
        End If
        Return FileDatasetName.OpenIn(copyWorkspace, Type, copyName)
    End Function
End Class

Friend Class TinDataset
    Inherits FileDataset
    Implements ITin
    Friend Sub New(ByVal workspace As IWorkspace, ByVal name As String)
        MyBase.New(workspace, name, esriDatasetType.esriDTTin)
    End Sub
    ''' <summary>Copies the TIN folder to newName (a full path); overwrite replaces a TIN already there.</summary>
    Public Sub SaveAs(ByVal newName As String, Optional ByVal overwrite As Object = Nothing) Implements ITin.SaveAs
        If System.IO.Directory.Exists(newName) Then
            If Not CBool(If(overwrite, False)) Then Throw New COMException("TIN already exists: " & newName)
            System.IO.Directory.Delete(newName, True)
        End If
        FileRules.CopyFolder(FilePath, newName)
    End Sub
End Class

''' <summary>A raster file or grid folder, sized by its header, image or world file.</summary>
Friend Class RasterFileDataset
    Inherits FileDataset
    Implements IRasterDataset, IGeoDataset, IRasterProps
    Private Function CopyRaster(ByVal copyName As String, ByVal copyWorkspace As IWorkspace) As IDataset Implements IRasterDataset.Copy
        Return Copy(copyName, copyWorkspace)
    End Function
    Private m_Read As Boolean
    Private m_Width, m_Height As Integer
    Private m_Extent As IEnvelope

    Friend Sub New(ByVal workspace As IWorkspace, ByVal name As String)
        MyBase.New(workspace, name, esriDatasetType.esriDTRasterDataset)
    End Sub
    Public ReadOnly Property CompleteName As String Implements IRasterDataset.CompleteName
        Get
            Return FilePath
        End Get
    End Property
    Public ReadOnly Property Format As String Implements IRasterDataset.Format
        Get
            Return If(System.IO.Directory.Exists(FilePath), "GRID", Path.GetExtension(Name).TrimStart("."c).ToUpperInvariant())
        End Get
    End Property

    Private Sub ReadProps()
        If m_Read Then Return
        m_Read = True
        Dim cell As Double = 1, x0 As Double = 0, y0 As Double = 0, yStep As Double = -1
        Dim header As String = If(System.IO.Directory.Exists(FilePath), Path.Combine(FilePath, "hdr.adf"), FilePath)
        If header.EndsWith(".adf") OrElse Format = "ASC" Then
            Dim g As AsciiGrid = AsciiGrid.Read(header)
            m_Width = g.Columns : m_Height = g.Rows
            m_Extent = MakeEnvelope(g.XMin, g.YMin, g.XMin + g.Columns * g.CellSize, g.YMin + g.Rows * g.CellSize)
            Return
        End If
        Try
            Using img As System.Drawing.Image = System.Drawing.Image.FromFile(FilePath)
                m_Width = img.Width : m_Height = img.Height
            End Using
        Catch ex As Exception
            Return
        End Try
        Dim ext As String = Path.GetExtension(FilePath)
        Dim world As String = {ext.Substring(0, 2) & ext.Substring(ext.Length - 1) & "w", ext & "w", ".wld"}.Select(Function(e) Path.ChangeExtension(FilePath, e)).FirstOrDefault(Function(f) System.IO.File.Exists(f))
        If world IsNot Nothing Then
            ' Only the cell sizes and the upper-left centre are used; the world file's rotation
            ' terms (its second and third values) are never read, so a rotated raster gets an
            ' axis-aligned extent here, unlike ArcGIS, which honours the rotation.
            Dim v As Double() = System.IO.File.ReadAllLines(world).Where(Function(l) l.Trim().Length > 0).Select(Function(l) Double.Parse(l, Globalization.CultureInfo.InvariantCulture)).ToArray()
            cell = v(0) : yStep = v(3)
            ' The world file names the centre of the upper-left cell.
            x0 = v(4) - cell / 2 : y0 = v(5) - yStep / 2
            m_Extent = MakeEnvelope(x0, y0 + m_Height * yStep, x0 + m_Width * cell, y0)
        Else
            m_Extent = MakeEnvelope(0, 0, m_Width, m_Height)
        End If
    End Sub

    Private Shared Function MakeEnvelope(ByVal xMin As Double, ByVal yMin As Double, ByVal xMax As Double, ByVal yMax As Double) As IEnvelope
        Dim e As IEnvelope = New EnvelopeClass()
        e.PutCoords(xMin, yMin, xMax, yMax)
        Return e
    End Function

    Public ReadOnly Property Width As Integer Implements IRasterProps.Width
        Get
            ReadProps()
            Return m_Width
        End Get
    End Property
    Public ReadOnly Property Height As Integer Implements IRasterProps.Height
        Get
            ReadProps()
            Return m_Height
        End Get
    End Property
    Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
        Get
            ReadProps()
            ' A copy, as each read of a dataset's extent gives, so a caller may expand it.
            Return CType(CType(m_Extent, IClone).Clone(), IEnvelope)
        End Get
    End Property
    ''' <summary>Read from the grid's prj.adf or the file's .prj, when there is one.</summary>
    Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
        Get
            ' Only a grid's prj.adf or a sidecar .prj file is read, so a spatial reference
            ' embedded in the image itself, such as GeoTIFF keys, gives Nothing in this stub,
            ' unlike ArcGIS, which reads it from the file.
            Dim prj As String = If(System.IO.Directory.Exists(FilePath), Path.Combine(FilePath, "prj.adf"), Path.ChangeExtension(FilePath, ".prj"))
            Return If(System.IO.File.Exists(prj), New SpatialReferenceEnvironmentClass().CreateESRISpatialReferenceFromPRJFile(prj), Nothing)
        End Get
    End Property
End Class

End Namespace
