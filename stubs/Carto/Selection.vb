' Stand-in for the feature selection of ESRI.ArcGIS.Carto feature layers and ESRI.ArcGIS.Geodatabase selection sets:
' a plain replacement, not the real library. A selection set keeps object IDs of its feature class; searching it
' returns the selected features that are still in the class, in the class's order.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Geodatabase

Public Interface ISelectionSet
    Sub Add(oid As Integer)
    ReadOnly Property Count As Integer
    Sub Search(queryFilter As IQueryFilter, recycling As Boolean, ByRef cursor As ICursor)
End Interface

Public Class SelectionSetClass
    Implements ISelectionSet
    Friend ReadOnly Owner As IFeatureClass
    Friend ReadOnly Ids As New HashSet(Of Integer)
    Public Sub New(table As IFeatureClass)
        Owner = table
    End Sub
    Public Sub Add(oid As Integer) Implements ISelectionSet.Add
        Ids.Add(oid)
    End Sub
    Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
        Get
            Return Ids.Count
        End Get
    End Property
    Public Sub Search(queryFilter As IQueryFilter, recycling As Boolean, ByRef cursor As ICursor) Implements ISelectionSet.Search
        cursor = New GdbCursor With {.Found = CType(Owner, GdbTable).Query(queryFilter).Where(Function(r) Ids.Contains(r.OID)).ToList()}
    End Sub
End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

Public Interface IFeatureSelection
    ReadOnly Property SelectionSet As ISelectionSet
End Interface

Partial Public Class FeatureLayerClass
    Implements IFeatureSelection
    Private selection As SelectionSetClass
    ''' <summary>The selection over the layer's current feature class.</summary>
    Public ReadOnly Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
        Get
            If selection Is Nothing OrElse selection.Owner IsNot FeatureClass Then selection = New SelectionSetClass(FeatureClass)
            Return selection
        End Get
    End Property
End Class

End Namespace
