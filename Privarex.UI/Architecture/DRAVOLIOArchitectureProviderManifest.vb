' Builds the lists of component registration providers and component relation providers. Each call
' returns a new array of new provider instances, in the order written. The class holds no state,
' and its private constructor leaves only the two shared functions usable.
Namespace Architecture
    Friend NotInheritable Class DRAVOLIOArchitectureProviderManifest
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates seven registration providers. Callers receive them as a read-only list, but the
        ''' object behind that list is an array.
        ''' </summary>
        Friend Shared Function GetComponentRegistrationProviders() As IReadOnlyList(Of IMASComponentRegistrationProvider)
            Return New IMASComponentRegistrationProvider() {
                New Privarex.UI.Components.DRAVOLIOComponentMediaArchitectureProvider(),
                New Privarex.UI.Components.DRAVOLIOComponentControlsArchitectureProvider(),
                New Privarex.UI.Components.DRAVOLIOComponentTextInputArchitectureProvider(),
                New Privarex.UI.Components.DRAVOLIOComponentFloatRuntimeArchitectureProvider(),
                New Privarex.UI.Components.DRAVOLIOComponentCompositionArchitectureProvider(),
                New Privarex.UI.Components.DRAVOLIOComponentThemeSystemArchitectureProvider(),
                New Privarex.UI.Components.DRAVOLIOComponentRenderingArchitectureProvider()
            }
        End Function

        ''' <summary>
        ''' Creates five relation providers, built anew on each call, so two calls never hand out
        ''' the same instances.
        ''' </summary>
        Friend Shared Function GetComponentRelationProviders() As IReadOnlyList(Of IMASComponentRelationProvider)
            Return New IMASComponentRelationProvider() {
                New Privarex.UI.Components.DRAVOLIOMenuComponentRelationProvider(),
                New Privarex.UI.Components.DRAVOLIONavigationComponentRelationProvider(),
                New Privarex.UI.Components.DRAVOLIOMediaComponentRelationProvider(),
                New Privarex.UI.Components.DRAVOLIOFloatComponentRelationProvider(),
                New Privarex.UI.Components.DRAVOLIOProductControlRelationProvider()
            }
        End Function
    End Class
End Namespace
