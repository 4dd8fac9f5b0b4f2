' Holds a geographic spatial reference and an optional projected one for display, each exposing a
' geometry collection. ProjectedSpatialReference falls back to the geographic reference, so it
' returns Nothing only when both are Nothing.
Option Explicit On
Option Strict On

Namespace SpatialReference

    ''' <summary>
    ''' Contains a pair of spatial references to Display
    ''' </summary>
    ''' <remarks>
    ''' Initially used in a query to show a geographic and projected spatial references
    ''' </remarks>
    Public Class ArcMapSpatialReferences

        Private GeographicSpatialRef As BusinessLayer.Spatial.IReference
        Private PrjSpatialRef As BusinessLayer.Spatial.IReference


        Public Sub New()
        End Sub

        Public Sub New(ByVal geographicSpatialReference As BusinessLayer.Spatial.IReference,
                       ByVal projectedSpatialReference As BusinessLayer.Spatial.IReference)

            Me.GeographicSpatialRef = geographicSpatialReference
            Me.PrjSpatialRef = projectedSpatialReference

        End Sub

        Public Sub New(ByVal geographicSpatialReference As BusinessLayer.Spatial.IReference)

            Me.GeographicSpatialRef = geographicSpatialReference
            PrjSpatialRef = Nothing

        End Sub

        Public ReadOnly Property OK As Boolean
            Get

                ' Only the geographic reference decides the result: it must exist and hold at
                ' least one geometry. The projected one is never checked.
                If Me.GeographicSpatialRef IsNot Nothing AndAlso Me.GeographicSpatialRef.GeometryCollection.Count > 0 Then Return True
                Return False

            End Get
        End Property

        Public ReadOnly Property ProjectedSpatialReference As BusinessLayer.Spatial.IReference
            Get
                ' After the one-argument or parameterless constructor, this returns the geographic
                ' reference, or Nothing.
                If PrjSpatialRef IsNot Nothing Then Return PrjSpatialRef
                Return Me.GeographicSpatialRef
            End Get
        End Property

        Public ReadOnly Property GeographicSpatialReference As BusinessLayer.Spatial.IReference
            Get
                Return Me.GeographicSpatialRef
            End Get
        End Property

        Public Sub Clear()
            ' Empties the geometry collections but keeps both references, so OK becomes False
            ' after a Clear.
            If Me.GeographicSpatialRef IsNot Nothing Then GeographicSpatialRef.GeometryCollection.Clear()
            If Me.PrjSpatialRef IsNot Nothing Then PrjSpatialRef.GeometryCollection.Clear()
        End Sub

    End Class

End Namespace
