' Stand-in for ESRI.ArcGIS.Carto: the IDataset side of feature, raster and raster catalog layers (not the real library).
' Such a layer answers as the dataset it draws (name, browse name, category, workspace, full name, copy); CAD and TIN layers do not.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Carto

Public MustInherit Class DatasetLayer
    Inherits LayerBase
    Implements IDataset
    Private ReadOnly Property Source As IDataset
        Get
            If TypeOf Data Is IDataset Then Return CType(Data, IDataset)
            Throw New COMException("The layer " & Name & " has no data.")
        End Get
    End Property
    Private ReadOnly Property DsBrowseName As String Implements IDataset.BrowseName
        Get
            Return Source.BrowseName
        End Get
    End Property
    Private ReadOnly Property DsCategory As String Implements IDataset.Category
        Get
            Return Source.Category
        End Get
    End Property
    Private ReadOnly Property DsFullName As IName Implements IDataset.FullName
        Get
            Return Source.FullName
        End Get
    End Property
    Private ReadOnly Property DsName As String Implements IDataset.Name
        Get
            Return Source.Name
        End Get
    End Property
    Private ReadOnly Property DsSubsets As IEnumDataset Implements IDataset.Subsets
        Get
            Return Source.Subsets
        End Get
    End Property
    Private ReadOnly Property DsType As esriDatasetType Implements IDataset.Type
        Get
            Return Source.Type
        End Get
    End Property
    Private ReadOnly Property DsWorkspace As IWorkspace Implements IDataset.Workspace
        Get
            Return Source.Workspace
        End Get
    End Property
    Private Function DsCanCopy() As Boolean Implements IDataset.CanCopy
        Return Source.CanCopy()
    End Function
    Private Function DsCopy(ByVal copyName As String, ByVal copyWorkspace As IWorkspace) As IName Implements IDataset.Copy
        Return Source.Copy(copyName, copyWorkspace)
    End Function
End Class

End Namespace
