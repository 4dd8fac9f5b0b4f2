' Base class for workspace handlers tied to a data source. Subclasses supply opening by dataset
' name, naming, creation from a property set and raster access. Shared members cast a workspace to
' IFeatureWorkspace and copy attribute domains from one workspace to another.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto

Namespace Workspace

#Region "WORKSPACE"

    Public MustInherit Class Workspace
        Public MustOverride Function GetWorkspace(ByVal datasetName As IDatasetName) As IWorkspace
        Public MustOverride Function GetWorkspaceName(ByVal sourceWorkspace As IWorkspace) As IWorkspaceName
        Public MustOverride Function CreateWorkspace(ByVal propertySet As IPropertySet) As IWorkspace
        Public MustOverride Function GetRasterWorkspaceEx(ByVal workspace As IWorkspace) As IRasterWorkspaceEx


        Protected Sub New()
        End Sub

        ''' <summary>
        ''' This is a plain cast with no check. A workspace lacking IFeatureWorkspace throws
        ''' InvalidCastException, which SDEWorkspace.GetFeatureWorkspace catches.
        ''' </summary>
        Public Function GetFeatureWorkspace(ByVal workspace As IWorkspace) As IFeatureWorkspace
            Return CType(workspace, IFeatureWorkspace)
        End Function


        ''' <summary>
        ''' Adds a clone of each source domain to the target, so the two workspaces never share
        ''' domain objects. An error from AddDomain propagates and stops the loop, leaving the
        ''' domains already added in place.
        ''' </summary>
        Public Sub CopyDomains(ByVal fromWorkspace As IWorkspace, ByVal toWorkspace As IWorkspace)

            Dim obj As IClone
            Dim d As IDomain
            Dim enumDomain As IEnumDomain
            Dim sourceWorkspaceDomains As IWorkspaceDomains
            Dim targetWorkspaceDomains As IWorkspaceDomains

            ' If either workspace is Nothing, the method does nothing; Or evaluates both checks,
            ' which is harmless here.
            If fromWorkspace Is Nothing Or toWorkspace Is Nothing Then Exit Sub

            sourceWorkspaceDomains = CType(fromWorkspace, IWorkspaceDomains)
            targetWorkspaceDomains = CType(toWorkspace, IWorkspaceDomains)

            enumDomain = sourceWorkspaceDomains.Domains
            If Not enumDomain Is Nothing Then
                d = enumDomain.Next()

                While Not d Is Nothing
                    obj = CType(d, IClone)
                    targetWorkspaceDomains.AddDomain(CType(obj.Clone(), IDomain))
                    d = enumDomain.Next()
                End While
            End If

            sourceWorkspaceDomains = Nothing
            targetWorkspaceDomains = Nothing
            enumDomain = Nothing
            d = Nothing
            obj = Nothing

        End Sub


    End Class

#End Region

End Namespace
