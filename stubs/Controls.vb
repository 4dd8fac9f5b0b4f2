' Stand-in for ESRI.ArcGIS.Controls: a plain replacement for the ArcObjects types the library calls, not the real library.
Namespace ESRI.ArcGIS.Controls

Public Class AxMapControl
    Public Property [Object] As Object
End Class

Public Class HookHelperClass
    Implements IHookHelper
    Public Property ActiveView As Object Implements IHookHelper.ActiveView
End Class

Public Interface IHookHelper
    Property ActiveView As Object
End Interface

Public Interface IMapControl2
    Property ActiveView As ESRI.ArcGIS.Carto.IActiveView
    Function AddLayer(ParamArray args() As Object) As Object
    Function AddLayerFromFile(ParamArray args() As Object) As Object
    Function CenterAt(ParamArray args() As Object) As Object
    Property Extent As ESRI.ArcGIS.Geometry.IEnvelope
    Function LoadMxFile(ParamArray args() As Object) As Object
    Property Map As ESRI.ArcGIS.Carto.IMap
    Function Refresh(ParamArray args() As Object) As Object
    Property SpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
End Interface

End Namespace
