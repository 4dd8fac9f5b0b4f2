' Stand-in for ESRI.ArcGIS.Carto annotation: annotation class descriptions, annotation classes of the in-memory
' geodatabase with their extension (reference scale, symbols) and annotation features; not the real library.
'
' Rules of the stand-in: an annotation class is a polygon feature class of feature type annotation whose fields hold an
' Element field; IAnnotationFeature.Annotation reads and writes the element kept in that field. Elements clone themselves
' with a copy of their geometry.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Namespace ESRI.ArcGIS.Carto

Public Interface IAnnoClass
    ReadOnly Property ReferenceScale As Double
End Interface

Public Interface IAnnotationFeature
    Property Annotation As IElement
End Interface

Public Interface IGraphicsLayerScale
    Property ReferenceScale As Double
    Property Units As esriUnits
End Interface

Public Interface IFeatureWorkspaceAnno
    Function CreateAnnotationClass(Name As String, Fields As IFields, CLSID As IUID, EXTCLSID As IUID, ShapeFieldName As String, ConfigKeyword As String, dstFeatureDataset As IFeatureDataset, srcFeatureClass As IFeatureClass, AnnoProperties As Object, ReferenceScale As IGraphicsLayerScale, SymbolCollection As ISymbolCollection, autoCommit As Boolean) As IFeatureClass
End Interface

Public Class GraphicsLayerScale
    Implements IGraphicsLayerScale
    Public Property ReferenceScale As Double Implements IGraphicsLayerScale.ReferenceScale
    Public Property Units As esriUnits Implements IGraphicsLayerScale.Units
End Class

' The extension of an annotation class.
Friend Class AnnoClassExtension
    Implements IAnnoClass
    Public Property ReferenceScale As Double Implements IAnnoClass.ReferenceScale
End Class

Public Class AnnotationFeatureClassDescription
    Implements IObjectClassDescription, IFeatureClassDescription
    Public ReadOnly Property RequiredFields As IFields Implements IObjectClassDescription.RequiredFields
        Get
            ' The real annotation feature class description also requires more text-formatting
            ' fields, such as Status, Bold, Italic and Angle; this stub lists only the fields
            ' given here.
            Return GdbFields.Make(esriGeometryType.esriGeometryPolygon, Nothing, "FeatureID", esriFieldType.esriFieldTypeInteger, "ZOrder", esriFieldType.esriFieldTypeInteger,
                "AnnotationClassID", esriFieldType.esriFieldTypeInteger, "Element", esriFieldType.esriFieldTypeBlob, "SymbolID", esriFieldType.esriFieldTypeInteger,
                "TextString", esriFieldType.esriFieldTypeString, "FontName", esriFieldType.esriFieldTypeString, "FontSize", esriFieldType.esriFieldTypeDouble)
        End Get
    End Property
    Public ReadOnly Property InstanceCLSID As IUID Implements IObjectClassDescription.InstanceCLSID
        Get
            Return New UIDClass With {.Value = "esriCarto.AnnotationFeature"}
        End Get
    End Property
    Public ReadOnly Property ClassExtensionCLSID As IUID Implements IObjectClassDescription.ClassExtensionCLSID
        Get
            Return New UIDClass With {.Value = "esriCarto.AnnotationFeatureClassExtension"}
        End Get
    End Property
    Public ReadOnly Property ShapeFieldName As String Implements IFeatureClassDescription.ShapeFieldName
        Get
            Return "SHAPE"
        End Get
    End Property
End Class

' Elements copy themselves for annotation features.
Partial Public Class ElementBase
    Implements IClone
    Public Function Clone() As IClone Implements IClone.Clone
        Dim c As ElementBase = CType(MemberwiseClone(), ElementBase)
        If TypeOf Geometry Is IClone Then c.Geometry = CType(CType(Geometry, IClone).Clone(), IGeometry)
        Return c
    End Function
End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase

Public Interface IObjectClassDescription
    ReadOnly Property ClassExtensionCLSID As IUID
    ReadOnly Property InstanceCLSID As IUID
    ReadOnly Property RequiredFields As IFields
End Interface

Public Interface IFeatureClassDescription
    ReadOnly Property ShapeFieldName As String
End Interface

Partial Public Class GdbTable
    Friend ClassExtension As Object
End Class

Partial Public Class GdbWorkspace
    Implements ESRI.ArcGIS.Carto.IFeatureWorkspaceAnno
    ''' <summary>
    ''' This stub ignores CLSID, EXTCLSID, ConfigKeyword, srcFeatureClass, AnnoProperties,
    ''' SymbolCollection and autoCommit, and keeps only the reference scale's value, not its units.
    ''' The real workspace builds the annotation class with its labeling properties and symbols.
    ''' </summary>
    Public Function CreateAnnotationClass(Name As String, Fields As IFields, CLSID As IUID, EXTCLSID As IUID, ShapeFieldName As String, ConfigKeyword As String, dstFeatureDataset As IFeatureDataset, srcFeatureClass As IFeatureClass, AnnoProperties As Object, ReferenceScale As ESRI.ArcGIS.Carto.IGraphicsLayerScale, SymbolCollection As ESRI.ArcGIS.Display.ISymbolCollection, autoCommit As Boolean) As IFeatureClass Implements ESRI.ArcGIS.Carto.IFeatureWorkspaceAnno.CreateAnnotationClass
        If Fields.FindField("Element") < 0 Then Throw Fail("An annotation class needs an Element field.")
        If dstFeatureDataset IsNot Nothing AndAlso CType(dstFeatureDataset, GdbFeatureDataset).Ws IsNot Me Then Throw Fail("The feature dataset is not in this workspace.")
        Dim t As GdbTable = AddClass(Name, Fields, ShapeFieldName, CType(dstFeatureDataset, GdbFeatureDataset))
        If t.ShapeIndex < 0 Then All.Remove(t) : Throw Fail("An annotation class needs a shape field.")
        t.FType = esriFeatureType.esriFTAnnotation
        t.ClassExtension = New ESRI.ArcGIS.Carto.AnnoClassExtension With {.ReferenceScale = ReferenceScale.ReferenceScale}
        Return t
    End Function
End Class

Partial Public Class GdbRow
    Implements ESRI.ArcGIS.Carto.IAnnotationFeature
    Public Property Annotation As ESRI.ArcGIS.Carto.IElement Implements ESRI.ArcGIS.Carto.IAnnotationFeature.Annotation
        Get
            Return TryCast(Values(ElementIndex()), ESRI.ArcGIS.Carto.IElement)
        End Get
        Set(value As ESRI.ArcGIS.Carto.IElement)
            Values(ElementIndex()) = value
        End Set
    End Property
    Private Function ElementIndex() As Integer
        Dim i As Integer = If(Owner.FType = esriFeatureType.esriFTAnnotation, Owner.FindField("Element"), -1)
        If i < 0 Then Throw GdbWorkspace.Fail("The feature is not an annotation feature.")
        Return i
    End Function
End Class

End Namespace
