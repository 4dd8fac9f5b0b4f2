Namespace ESRI.ArcGIS
End Namespace
