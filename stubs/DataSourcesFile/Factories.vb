' Stand-in for ESRI.ArcGIS.DataSourcesFile workspace factories: a plain replacement, not the real library.
' Each factory opens a folder as its kind of workspace by the rules written at the top of FileRules.vb:
'   ShapefileWorkspaceFactory  a folder holding *.shp          CadWorkspaceFactory  a folder holding *.dxf/*.dwg/*.dgn
'   TinWorkspaceFactory        a folder holding a TIN folder   ArcInfoWorkspaceFactory  a folder holding "info"
'   VPFWorkspaceFactory        a folder holding "dht"          SDCWorkspaceFactory.1  a folder holding *.sdc
' (RasterWorkspaceFactory, in DataSourcesRaster, opens any existing folder.) Opening anything else fails as
' ArcObjects does, with a COMException; every open reads the folder afresh.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.DataSourcesFile

''' <summary>What every file-based factory shares: open by path or by the DATABASE property, create a folder.</summary>
Public MustInherit Class FileWorkspaceFactoryBase
    Implements IWorkspaceFactory

    ''' <summary>True when the folder is a workspace of this factory's kind.</summary>
    Public MustOverride Function IsWorkspace(ByVal fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
    Friend MustOverride Function MakeWorkspace(ByVal folder As String) As IWorkspace
    ''' <summary>Makes a new folder a workspace of this kind (Create).</summary>
    Friend Overridable Sub Prepare(ByVal folder As String)
    End Sub

    Public Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
        Dim folder As String = Path.GetFullPath(fileName).TrimEnd(Path.DirectorySeparatorChar)
        If Not IsWorkspace(folder) Then Throw New COMException(Me.GetType().Name & " cannot open " & folder)
        Return MakeWorkspace(folder)
    End Function

    Public Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
        Return OpenFromFile(CStr(connectionProperties.GetProperty("DATABASE")), hWnd)
    End Function

    Public Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
        Dim folder As String = Path.Combine(parentDirectory, name)
        System.IO.Directory.CreateDirectory(folder)
        Prepare(folder)
        Dim result As IWorkspaceName = New WorkspaceNameClass()
        result.WorkspaceFactoryProgID = ProgID
        result.PathName = folder
        Return result
    End Function

    Public Function ReadConnectionPropertiesFromFile(ByVal fileName As String) As IPropertySet Implements IWorkspaceFactory.ReadConnectionPropertiesFromFile
        Dim result As IPropertySet = New PropertySetClass()
        result.SetProperty("DATABASE", fileName)
        Return result
    End Function

    Public ReadOnly Property WorkspaceDescription(ByVal plural As Boolean) As String Implements IWorkspaceFactory.WorkspaceDescription
        Get
            Return Me.GetType().Name.Replace("WorkspaceFactory", If(plural, " workspaces", " workspace"))
        End Get
    End Property

    Public ReadOnly Property WorkspaceType As esriWorkspaceType Implements IWorkspaceFactory.WorkspaceType
        Get
            Return esriWorkspaceType.esriFileSystemWorkspace
        End Get
    End Property

    Friend ReadOnly Property ProgID As String
        Get
            Return CType(Attribute.GetCustomAttribute(Me.GetType(), GetType(ProgIdAttribute)), ProgIdAttribute).Value
        End Get
    End Property
End Class

<ProgId("esriDataSourcesFile.TinWorkspaceFactory")>
Public Class TinWorkspaceFactory
    Inherits FileWorkspaceFactoryBase
    Public Overrides Function IsWorkspace(ByVal fileName As String) As Boolean
        Return FileRules.TinFolders(fileName).Length > 0
    End Function
    Friend Overrides Function MakeWorkspace(ByVal folder As String) As IWorkspace
        Return New FolderWorkspace(Me, folder)
    End Function
End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster

<ProgId("esriDataSourcesRaster.RasterWorkspaceFactory")>
Public Class RasterWorkspaceFactory
    Inherits ESRI.ArcGIS.DataSourcesFile.FileWorkspaceFactoryBase
    Public Overrides Function IsWorkspace(ByVal fileName As String) As Boolean
        Return ESRI.ArcGIS.DataSourcesFile.FileRules.IsRasterWorkspace(fileName)
    End Function
    Friend Overrides Function MakeWorkspace(ByVal folder As String) As ESRI.ArcGIS.Geodatabase.IWorkspace
        Return New ESRI.ArcGIS.DataSourcesFile.FolderWorkspace(Me, folder)
    End Function
End Class

End Namespace
