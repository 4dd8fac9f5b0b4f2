Imports ESRI.ArcGIS.Geometry, ESRI.ArcGIS.esriSystem, ESRI.ArcGIS.Geodatabase, ESRI.ArcGIS.Carto

''' <summary>
''' Picks the geographic transformation between the geographic systems of an initial and a target
''' spatial reference, from a shared table of predefined transformations.
''' </summary>
Public Class ESRITransformations
    ' Container for handling transformations between hashtable and spatialreference objects
    ' Transformation collection
    Private FirstTransformation As Transformation
    Private TransformationCollection As Transformations
    Private TargetSpatialRef As ISpatialReference
    Private InitialSpatialRef As ISpatialReference
    ' Hashtable of all available transformations
    Private AllTransformations As Hashtable
    ' Determine if the transformations are active
    Private TransformationsOK As Boolean

    Public Sub New()
        LicenseSingleton.LicenseApplication()
        'Get transformations hashtable from singleton 
        InitialSpatialRef = Nothing
        TargetSpatialRef = Nothing
        TransformationCollection = New Transformations
        AllTransformations = TransformationsSingleton.Transformations
        ' With no spatial references, OK is True and DefaultTransformation is Nothing.
        TransformationsOK = GetTransformations()

    End Sub
    Public Sub New(ByVal initialSpatialReference As ISpatialReference, ByVal targetSpatialReference As ISpatialReference)
        LicenseSingleton.LicenseApplication()
        InitialSpatialRef = initialSpatialReference
        TargetSpatialRef = targetSpatialReference
        TransformationCollection = New Transformations
        ' Get transformations hashtable from singleton 
        AllTransformations = TransformationsSingleton.Transformations
        TransformationsOK = GetTransformations()

    End Sub
    ''' <summary>
    ''' Creates an ESRITransformations object based on the spatial reference of the parameters
    ''' </summary>
    ''' <param name="initialSpatialReference">Intial Spatial Reference</param>
    ''' <remarks>Target spatial reference (usually WGS84) is initialised to 4326</remarks>
    Public Sub New(ByVal initialSpatialReference As ISpatialReference)
        ' The one-argument constructors catch every error and report it through OK. The others let
        ' licensing or table-building errors propagate.
        Try
            LicenseSingleton.LicenseApplication()

            TargetSpatialRef = SpatialReference.SpatialReferenceClass.WGS84SpatialReference()
            InitialSpatialRef = initialSpatialReference
            TransformationCollection = New Transformations
            ' Get transformations hashtable from singleton 
            AllTransformations = TransformationsSingleton.Transformations
            TransformationsOK = GetTransformations()
        Catch ex As Exception
            TransformationsOK = False

        End Try
    End Sub
    Public Sub New(ByVal featureClass As IFeatureClass)
        Try
            LicenseSingleton.LicenseApplication()
            TargetSpatialRef = SpatialReference.SpatialReferenceClass.WGS84SpatialReference()
            InitialSpatialRef = FeatureClassSpatialReference(featureClass)  ' Currently Private Function as no knowledge of spatial reference in IFeatureClass
            TransformationCollection = New Transformations
            ' Get transformations hashtable from singleton 
            AllTransformations = TransformationsSingleton.Transformations
            TransformationsOK = GetTransformations()
        Catch ex As Exception
            TransformationsOK = False

        End Try
    End Sub
    Public Sub New(ByVal featureClass As IFeatureClass, ByVal targetSpatialReference As ISpatialReference)
        LicenseSingleton.LicenseApplication()
        InitialSpatialRef = FeatureClassSpatialReference(featureClass)  ' Currently Private Function as no knowledge of spatial reference in IFeatureClass
        TargetSpatialRef = targetSpatialReference
        TransformationCollection = New Transformations
        ' Get transformations hashtable from singleton 
        AllTransformations = TransformationsSingleton.Transformations
        TransformationsOK = GetTransformations()
    End Sub

    Public Function GetTransformation(Optional ByVal initialSpatialRefernce As ISpatialReference = Nothing) As Transformation
        ' The target is always reset to WGS84, even when the object was built with another target.
        ' A Nothing argument keeps the previous initial reference.
        TargetSpatialRef = SpatialReference.SpatialReferenceClass.WGS84SpatialReference()
        If Not initialSpatialRefernce Is Nothing Then
            InitialSpatialRef = initialSpatialRefernce
        End If
        TransformationsOK = GetTransformations()
        Return FirstTransformation
    End Function

    Public ReadOnly Property OK() As Boolean
        Get
            Return TransformationsOK
        End Get
    End Property
    Public ReadOnly Property DefaultTransformation() As Transformation
        Get
            Return FirstTransformation
        End Get
    End Property
    Public ReadOnly Property Transformations() As Transformations
        Get
            Return TransformationCollection
        End Get
    End Property

    ''' <summary>
    ''' Gets the IFeatureClass spatialreference
    ''' </summary>
    ''' <param name="featureclass">IFeatureclass to interrogate</param>
    ''' <returns>A spatial reference</returns>
    ''' <remarks>Tries to retrieve the spatialreference of an IFeatureclass (assumes that the dataset exists).
    ''' This feature is platform specific, ArcGIS Server DAO objects will return a null if CAD or non-geodatabase formats are used
    ''' If an error is detected null is returned.
    ''' </remarks>
    Private Function FeatureClassSpatialReference(ByVal featureclass As IFeatureClass) As ISpatialReference
        Dim pGeodataset As IGeoDataset
        ' A Nothing or non-geodataset feature class ends in the catch and returns Nothing, which
        ' makes GetTransformations find nothing.
        Try
            ' Interface supplied by Featureclass, Rasterdataset guaranteed to have IGeoDataset interface
            pGeodataset = featureclass
            Return pGeodataset.SpatialReference
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gething a list of transformations between a source and target spatial reference
    ''' </summary>
    ''' <returns>Returns OK if Transformations exist, NO transformation is OK as the default method will be used error returned if GCS incorrect on the tables</returns>
    ''' <remarks>Populates the transformations collection class with the correct transformations if possible</remarks>
    Private Function GetTransformations() As Boolean
        Dim Initial As Integer
        Dim Target As Integer
        Dim GeoTransformation As IGeoTransformation
        Dim ProjectedCoordinateSystem As IProjectedCoordinateSystem
        Try
            GetTransformations = False
            If Not InitialSpatialRef Is Nothing And Not TargetSpatialRef Is Nothing Then
                ' Must use GCS as PCS are transformed using WGS84 and no geoprocessing enabled ArcGIS.

                If TypeOf InitialSpatialRef Is IProjectedCoordinateSystem Then
                    ProjectedCoordinateSystem = InitialSpatialRef
                    Initial = ProjectedCoordinateSystem.GeographicCoordinateSystem.FactoryCode
                Else
                    Initial = InitialSpatialRef.FactoryCode
                End If
                If TypeOf TargetSpatialRef Is IProjectedCoordinateSystem Then
                    ProjectedCoordinateSystem = TargetSpatialRef
                    Target = ProjectedCoordinateSystem.GeographicCoordinateSystem.FactoryCode
                Else
                    Target = TargetSpatialRef.FactoryCode
                End If

                ' Get a list of transformations from the hashtable
                TransformationCollection = New Transformations
                ' The codes are joined without a separator, e.g. 4277 and 4326 give "42774326",
                ' the same form of key the singleton builds.
                Dim strCode As String = Initial.ToString + Target.ToString
                ' When both codes are equal and no entry exists, the Hashtable lookup yields
                ' Nothing. A Transformation with a Nothing GeoTransformation is then added, and
                ' callers must allow for that.
                If AllTransformations.Contains(strCode) Or Initial.ToString = Target.ToString Then
                    GeoTransformation = AllTransformations.Item(strCode)
                    Dim Transformation As New Transformation(GeoTransformation, InitialSpatialRef, TargetSpatialRef)
                    Me.Transformations.Add(Transformation)
                End If
            End If
            ' Sort the collection into increasing accuracy
            If Not Me.Transformations Is Nothing AndAlso Me.Transformations.Count > 0 Then
                ' The sort orders by transformation name; at most one entry is added here.
                Me.Transformations.Sort()
                FirstTransformation = Me.Transformations.Item(0)
            Else
                FirstTransformation = Nothing
            End If
            Return True
        Catch ex As Exception
            TransformationCollection = New Transformations
            Return False
        Finally
            ProjectedCoordinateSystem = Nothing
            Initial = Nothing
            Target = Nothing
        End Try
    End Function
End Class

''' <summary>
''' Builds the shared table lazily on first access and reuses it for the life of the process.
''' </summary>
Public Class TransformationsSingleton
    ' TransformationsSingleton to populate the following Hashtable of Geo Transformations. Keyed on Source and Target SR name
    Private Shared AllTransformations As Hashtable

    Public Sub New()

    End Sub

    Public Shared ReadOnly Property Transformations() As Hashtable
        Get
            LicenseSingleton.LicenseApplication()
            If AllTransformations Is Nothing Then
                GeoTransformationListSetup()
            End If
            Return AllTransformations
        End Get
    End Property

    Private Shared Sub GeoTransformationListSetup()
        ' Populates a hashtable with all geotransforms from the SRs
        Dim Source As ISpatialReference = Nothing, Target As ISpatialReference = Nothing
        Dim SRFactory As ISpatialReferenceFactory2
        Dim SRTransformations As ISet
        Dim Count As Integer
        Dim Key As String
        Dim GeoTransformation As IGeoTransformation
        ' Loop through all transformations and add to hashtable if they do not exist
        SRFactory = New SpatialReferenceEnvironment
        SRTransformations = SRFactory.CreatePredefinedGeographicTransformations
        SRTransformations.Reset()
        AllTransformations = New Hashtable
        ' Iterates by count, calling Next once per element after Reset.
        For Count = 0 To SRTransformations.Count - 1
            GeoTransformation = SRTransformations.Next
            GeoTransformation.GetSpatialReferences(Source, Target)
            ' The key is directional, source code then target code, so the reverse pair has its
            ' own key.
            Key = Source.FactoryCode.ToString & Target.FactoryCode.ToString
            ' Only the first predefined transformation for a code pair is kept.
            If Not AllTransformations.Contains(Key) Then
                AllTransformations.Add(Key, GeoTransformation)
            End If
        Next
    End Sub
End Class

''' <summary>
''' Immutable holder for a transformation and the two references it was chosen for.
''' </summary>
Public Class Transformation

    Private GeoTransformationValue As IGeoTransformation
    Private StartingReference As ISpatialReference
    Private TargetReference As ISpatialReference

    Public Sub New(ByVal geoTransformation As IGeoTransformation, ByVal startingSpatialRef As ISpatialReference, ByVal targetSpatialRef As ISpatialReference)
        Me.GeoTransformationValue = geoTransformation
        Me.StartingReference = startingSpatialRef
        Me.TargetReference = targetSpatialRef
    End Sub

    Public ReadOnly Property GeoTransformation() As IGeoTransformation
        Get
            Return Me.GeoTransformationValue
        End Get
    End Property

    Public ReadOnly Property StartingSpatialReference() As ISpatialReference
        Get
            Return Me.StartingReference
        End Get
    End Property

    Public ReadOnly Property TargetSpatialReference() As ISpatialReference
        Get
            Return Me.TargetReference
        End Get
    End Property
End Class

Public Class Transformations
    ' This is the class to store the geo transformation associated with a spatial reference
    ' There should only be a small number of tranformations, currently list to be added too with a search menthod based on the factory code
    Private m_Collection As Generic.List(Of Transformation)

    ' Comparer 
    Private Class TransformationComparer : Implements Generic.IComparer(Of Transformation)
        Private Function Compare(ByVal x As Transformation, ByVal y As Transformation) As Integer Implements System.Collections.Generic.IComparer(Of Transformation).Compare
            ' Culture-sensitive, case-sensitive name comparison. An entry with a Nothing
            ' GeoTransformation throws when more than one item is sorted.
            Return String.Compare(x.GeoTransformation.Name, y.GeoTransformation.Name)
        End Function

    End Class
    ' End of comparer class

    Public Sub New()
        m_Collection = New Generic.List(Of Transformation)
    End Sub
    Public Sub Add(ByVal transf As Transformation)
        m_Collection.Add(transf)
    End Sub
    Public Sub Sort()
        Dim comparer As Generic.IComparer(Of Transformation) = New TransformationComparer()
        m_Collection.Sort(comparer)
    End Sub
    Default Public ReadOnly Property Item(ByVal index As Integer) As Transformation
        Get
            Dim result As Transformation = Nothing
            ' An out-of-range index returns Nothing instead of throwing.
            If index >= 0 And index < m_Collection.Count Then
                result = m_Collection.Item(index)
            End If
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Returns the first entry whose name matches exactly, ignoring case not at all, or Nothing
    ''' when none does.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal name As String) As Transformation
        Get
            Dim result As Transformation = Nothing
            Dim index As Integer

            For index = 0 To m_Collection.Count - 1
                If m_Collection.Item(index).GeoTransformation IsNot Nothing AndAlso m_Collection.Item(index).GeoTransformation.Name = name Then
                    result = m_Collection.Item(index)
                    Exit For
                End If
            Next
            Return result
        End Get
    End Property
    Public Function Count() As Integer
        Return m_Collection.Count
    End Function
End Class
