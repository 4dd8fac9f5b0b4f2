' Stand-in for ESRI.ArcGIS.Geodatabase: relationship classes made by a workspace or a feature dataset, and the feature
' classes a feature dataset makes; not the real library.
'
' Rules of the stand-in: a relationship class needs a name not yet used in its workspace, its origin primary key in the
' origin class and its origin foreign key in the destination class (for an attributed one, the destination primary key
' in the destination class instead); it lives in the feature dataset that made it, or at the workspace root.
Imports ESRI.ArcGIS.esriSystem
Namespace ESRI.ArcGIS.Geodatabase

Public Interface IRelationshipClassContainer
    Function CreateRelationshipClass(relClassName As String, OriginClass As IObjectClass, DestinationClass As IObjectClass, ForwardLabel As String, BackwardLabel As String, Cardinality As esriRelCardinality, Notification As esriRelNotification, IsComposite As Boolean, IsAttributed As Boolean, relAttrFields As IFields, OriginPrimaryKey As String, destPrimaryKey As String, OriginForeignKey As String, destForeignKey As String) As IRelationshipClass
End Interface

Public Enum esriRelCardinality
    esriRelCardinalityOneToOne = 1
    esriRelCardinalityOneToMany = 2
    esriRelCardinalityManyToMany = 3
End Enum

Public Enum esriRelNotification
    esriRelNotificationNone = 1
    esriRelNotificationForward = 2
    esriRelNotificationBackward = 3
    esriRelNotificationBoth = 4
End Enum

Partial Public Class GdbRelationshipClass
    Friend Shared Function Make(ws As GdbWorkspace, fd As GdbFeatureDataset, name As String, origin As IObjectClass, destination As IObjectClass, forward As String, backward As String, cardinality As Object, notification As Object, composite As Boolean, attributed As Boolean, originPK As String, destPK As String, originFK As String, destFK As String) As GdbRelationshipClass
        If ws.Item(name) IsNot Nothing Then Throw GdbWorkspace.Fail("The dataset " & name & " already exists.")
        If origin Is Nothing OrElse destination Is Nothing Then Throw GdbWorkspace.Fail("A relationship class needs an origin and a destination class.")
        If origin.FindField(originPK) < 0 Then Throw GdbWorkspace.Fail("The origin class has no field " & originPK & ".")
        Dim key As String = If(attributed, destPK, originFK)
        If destination.FindField(key) < 0 Then Throw GdbWorkspace.Fail("The destination class has no field " & key & ".")
        Dim r As New GdbRelationshipClass With {.DsName = name, .Ws = ws, .Dataset = fd, .OriginClass = origin, .DestinationClass = destination, .ForwardPathLabel = forward, .BackwardPathLabel = backward, .Cardinality = cardinality, .Notification = notification, .IsComposite = composite, .IsAttributed = attributed, .OriginPrimaryKey = originPK, .DestinationPrimaryKey = destPK, .OriginForeignKey = originFK, .DestinationForeignKey = destFK}
        If fd Is Nothing Then ws.All.Add(r) Else fd.Children.Add(r)
        Return r
    End Function
End Class

Partial Public Class GdbFeatureDataset
    Implements IRelationshipClassContainer
    Public Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As Object, EXTCLSID As Object, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass Implements IFeatureDataset.CreateFeatureClass
        Dim t As GdbTable = Ws.AddClass(Name, Fields, ShapeFieldName, Me)
        t.FType = FeatureType
        Return t
    End Function
    Public Function CreateRelationshipClass(relClassName As String, OriginClass As IObjectClass, DestinationClass As IObjectClass, ForwardLabel As String, BackwardLabel As String, Cardinality As esriRelCardinality, Notification As esriRelNotification, IsComposite As Boolean, IsAttributed As Boolean, relAttrFields As IFields, OriginPrimaryKey As String, destPrimaryKey As String, OriginForeignKey As String, destForeignKey As String) As IRelationshipClass Implements IRelationshipClassContainer.CreateRelationshipClass
        Return GdbRelationshipClass.Make(Ws, Me, relClassName, OriginClass, DestinationClass, ForwardLabel, BackwardLabel, Cardinality, Notification, IsComposite, IsAttributed, OriginPrimaryKey, destPrimaryKey, OriginForeignKey, destForeignKey)
    End Function
End Class

End Namespace
