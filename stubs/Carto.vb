' Stand-in for ESRI.ArcGIS.Carto: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Carto

Public Interface IFeatureSelection
    Property SelectionSet As Object
End Interface

End Namespace
