' Builds MapParentVM instances that all share the provider builder and attribution service given
' once to the constructor, so callers only choose whether to pass a project.
Imports Norrilia.Common
Imports PrisaviaGroup.Maps.Azure.Render
Namespace Map
    Public Class MapParentViewModelFactory
        Private ReadOnly _ProviderBuilder As ProviderBuilder
        Private ReadOnly _AttributionService As AzureAttributionService

        Public Sub New(providerBuilder As ProviderBuilder, aAttributionService As AzureAttributionService)
            _ProviderBuilder = providerBuilder
            _AttributionService = aAttributionService
        End Sub

        Public Function Create() As MapParentVM
            Return New MapParentVM(_ProviderBuilder, _AttributionService)
        End Function

        ''' <summary>
        ''' Same as the parameterless Create, but also hands the project to the new view model.
        ''' </summary>
        Public Function Create(aProject As Project) As MapParentVM
            Return New MapParentVM(_ProviderBuilder, _AttributionService, aProject)
        End Function

    End Class

End Namespace
