Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' The registered surface materials: one definition (id, names, theme influence) and one
    ''' painter per key. Keys are normalised and compared ignoring case. Public definitions are the
    ''' reusable ones an application or the surface designer may select; the flat menu-bar material
    ''' serves the menu bar only.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialRegistry

        ''' <summary>
        ''' The runtime switch also treats this key as a switchable default.
        ''' </summary>
        Private Const PlatformDefaultKey As String = "surface.material.platform-default"

        ''' <summary>
        ''' Definitions and painters live in two maps under the same key, and Register writes both
        ''' in one call, so a key present in one map is present in the other. Both maps compare
        ''' ignoring case, on top of the normalisation done by lookups.
        ''' </summary>
        Private Shared ReadOnly _definitions As New Dictionary(Of String, DRAVOLIOSurfaceMaterialDefinition)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly _materials As New Dictionary(Of String, IMASSurfaceMaterial)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Keeps the registration order that the listing methods enumerate. A key registered twice
        ''' would appear twice here, while each map would keep only the later entry.
        ''' </summary>
        Private Shared ReadOnly _order As New List(Of String)()

        ''' <summary>
        ''' Runs once before any shared member is used, so the tables are full before the first
        ''' lookup. Nine of the ten entries use the themed painter keyed by its own id. Warm paper
        ''' has its own painter and is the only native variant, and menu-bar-flat is the only entry
        ''' that is not public.
        ''' </summary>
        Shared Sub New()
            Register(PlatformDefaultKey, "Platform default", "The theme's own surface colours.", True, False, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, False, "platform.default", New DRAVOLIOThemedSurfaceMaterial(PlatformDefaultKey))
            Register("surface.material.crystal-ice", "Crystal ice", "Cool, clear ice tinted by the theme.", True, False, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted, True, "platform.default", New DRAVOLIOThemedSurfaceMaterial("surface.material.crystal-ice"))
            Register("surface.material.frosted-glass", "Frosted glass", "Light frosted glass over the theme colours.", True, False, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted, True, "platform.default", New DRAVOLIOThemedSurfaceMaterial("surface.material.frosted-glass"))
            ' Being identity preserving fits how the theme resolver treats this key: it replaces
            ' the gradient with fixed paper colours instead of tinting the theme's colours.
            Register("surface.material.warm-paper.native", "Warm paper", "Warm paper with faint ruled lines; keeps its own colours.", True, True, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.IdentityPreserving, True, "platform.default", New DRAVOLIOWarmPaperNativeSurfaceMaterial())
            Register("surface.material.graphite-chrome", "Graphite chrome", "Dark graphite chrome tinted by the theme.", True, False, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted, True, "platform.default", New DRAVOLIOThemedSurfaceMaterial("surface.material.graphite-chrome"))
            Register("surface.material.media-shell", "Media shell", "Media viewer shell.", True, False, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted, False, "platform.default", New DRAVOLIOThemedSurfaceMaterial("surface.material.media-shell"))
            Register("surface.material.media-toolbar-glass", "Media toolbar glass", "Glass behind floating media toolbars.", True, False, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted, False, "platform.default", New DRAVOLIOThemedSurfaceMaterial("surface.material.media-toolbar-glass"))
            Register("surface.material.media-footer-chrome", "Media footer chrome", "Media viewer footer rail.", True, False, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeTinted, False, "platform.default", New DRAVOLIOThemedSurfaceMaterial("surface.material.media-footer-chrome"))
            ' The only entry whose theme influence is AccentOnly.
            Register("surface.material.media-command-rail", "Media command rail", "Media viewer command rail.", True, False, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.AccentOnly, False, "platform.default", New DRAVOLIOThemedSurfaceMaterial("surface.material.media-command-rail"))
            Register("surface.material.menu-bar-flat", "Menu bar flat", "Flat menu bar surface.", False, False, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, False, "platform.default", New DRAVOLIOThemedSurfaceMaterial("surface.material.menu-bar-flat"))
        End Sub

        Private Sub New()
        End Sub

        Private Shared Sub Register(id As String, displayName As String, description As String,
                                    isPublic As Boolean, isNativeVariant As Boolean,
                                    mode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                                    preservesMaterialIdentity As Boolean, recommendedFrameKey As String,
                                    material As IMASSurfaceMaterial)
            ' Both maps are indexed by the id as written here, while the definition stores a
            ' normalised Id. Lookups normalise the caller's key, so these literal ids are only
            ' found if they are already in normalised form.
            _definitions(id) = New DRAVOLIOSurfaceMaterialDefinition(id, displayName, description, isPublic, isNativeVariant, mode, preservesMaterialIdentity, recommendedFrameKey)
            _materials(id) = material
            _order.Add(id)
        End Sub

        Private Shared Function Normalize(materialKey As String) As String
            ' Every lookup passes through this, so keys read from storage or from callers compare
            ' in the same form as the registered ones.
            Return DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
        End Function

        Friend Shared Function Contains(materialKey As String) As Boolean
            Return _definitions.ContainsKey(Normalize(materialKey))
        End Function

        Friend Shared Function TryResolve(materialKey As String, ByRef material As IMASSurfaceMaterial) As Boolean
            ' For an unknown key this returns False and leaves the material as Nothing. Each key
            ' has exactly one painter instance, so all callers share it.
            Return _materials.TryGetValue(Normalize(materialKey), material)
        End Function

        Friend Shared Function TryResolveDefinition(materialKey As String, ByRef definition As DRAVOLIOSurfaceMaterialDefinition) As Boolean
            Return _definitions.TryGetValue(Normalize(materialKey), definition)
        End Function

        ''' <summary>The definition for the key, or Nothing when the key is not registered.</summary>
        Friend Shared Function ResolveDefinition(materialKey As String) As DRAVOLIOSurfaceMaterialDefinition
            Dim definition As DRAVOLIOSurfaceMaterialDefinition = Nothing
            ' The result of TryGetValue is ignored on purpose: on a miss it leaves the definition
            ' as Nothing, which is exactly what this method returns.
            _definitions.TryGetValue(Normalize(materialKey), definition)
            Return definition
        End Function

        ''' <summary>Every definition in registration order (a new array per call).</summary>
        Friend Shared Function RegisteredDefinitions() As DRAVOLIOSurfaceMaterialDefinition()
            ' Indexing the definitions by each id in _order cannot miss, because Register adds to
            ' both in the same call.
            Return _order.Select(Function(id) _definitions(id)).ToArray()
        End Function

        ''' <summary>The definitions an application may select (a new array per call).</summary>
        Friend Shared Function RegisteredPublicDefinitions() As DRAVOLIOSurfaceMaterialDefinition()
            ' The order is taken before filtering, so pickers see public materials in registration
            ' order. With the current entries, only menu-bar-flat is dropped.
            Return _order.Select(Function(id) _definitions(id)).Where(Function(d) d.IsPublic).ToArray()
        End Function

    End Class

End Namespace
