Imports System.ComponentModel

Namespace Theming
    ''' <summary>
    ''' Holds one preset's full set of colour themes. It feeds the background recipe and the
    ''' foundation theme.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeColors

        ''' <summary>
        ''' Arguments are taken by position, and several share a type: three interaction themes,
        ''' five button surface themes and two background palettes. Swapping two of the same type
        ''' compiles and runs without error, so callers must pass them in exactly this order or use
        ''' named arguments.
        ''' </summary>
        Friend Sub New(
            brand As IMASBrandTheme,
            neutrals As IMASNeutralTheme,
            semantics As IMASSemanticTheme,
            textColors As IMASTextColorTheme,
            interaction As IMASInteractionTheme,
            talNeutralInteraction As IMASInteractionTheme,
            talPrimaryInteraction As IMASInteractionTheme,
            surface As IMASFoundationSurfaceTheme,
            talNeutralSurface As DRAVOLIOButtonSurfaceTheme,
            talPrimarySurface As DRAVOLIOButtonSurfaceTheme,
            dravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme,
            dravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme,
            dravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme,
            backgroundDefault As IMASBackgroundPaletteTheme,
            backgroundSecondary As IMASBackgroundPaletteTheme
        )
            ' The shared themes and both background palettes are required. The five button surface
            ' themes are not checked and may be Nothing.
            If brand Is Nothing Then Throw New ArgumentNullException(NameOf(brand))
            ' The checks run in parameter order, so when several required arguments are Nothing
            ' the exception names the earliest one. For example, if brand and neutrals are both
            ' missing, brand is reported.
            If neutrals Is Nothing Then Throw New ArgumentNullException(NameOf(neutrals))
            If semantics Is Nothing Then Throw New ArgumentNullException(NameOf(semantics))
            If textColors Is Nothing Then Throw New ArgumentNullException(NameOf(textColors))
            If interaction Is Nothing Then Throw New ArgumentNullException(NameOf(interaction))
            If talNeutralInteraction Is Nothing Then Throw New ArgumentNullException(NameOf(talNeutralInteraction))
            If talPrimaryInteraction Is Nothing Then Throw New ArgumentNullException(NameOf(talPrimaryInteraction))
            If surface Is Nothing Then Throw New ArgumentNullException(NameOf(surface))
            If backgroundDefault Is Nothing Then Throw New ArgumentNullException(NameOf(backgroundDefault))
            If backgroundSecondary Is Nothing Then Throw New ArgumentNullException(NameOf(backgroundSecondary))

            ' Assignment begins only after all ten checks have passed, so an invalid argument
            ' throws before any property is set.
            Me.Brand = brand
            Me.Neutrals = neutrals
            Me.Semantics = semantics
            Me.TextColors = textColors
            Me.Interaction = interaction
            Me.TalNeutralInteraction = talNeutralInteraction
            Me.TalPrimaryInteraction = talPrimaryInteraction
            Me.Surface = surface
            ' Button surfaces are stored as given, so anything reading them must handle Nothing.
            Me.TalNeutralSurface = talNeutralSurface
            Me.TalPrimarySurface = talPrimarySurface
            Me.DravolioNeutralSurface = dravolioNeutralSurface
            Me.DravolioPrimarySurface = dravolioPrimarySurface
            Me.DravolioSubtleSurface = dravolioSubtleSurface
            ' The two background palettes come after the surface themes in the list, but they were
            ' checked above. Unlike the five surface themes just before them, they are never
            ' Nothing once construction succeeds.
            Me.BackgroundDefault = backgroundDefault
            Me.BackgroundSecondary = backgroundSecondary
        End Sub

        ''' <summary>
        ''' Every property is read-only and set only in the constructor, so an instance cannot
        ''' change after it is built.
        ''' </summary>
        Friend ReadOnly Property Brand As IMASBrandTheme

        ''' <summary>
        ''' The constructor checks this for Nothing, as it does every property from Brand through
        ''' Surface, so readers can use it without a null test.
        ''' </summary>
        Friend ReadOnly Property Neutrals As IMASNeutralTheme

        Friend ReadOnly Property Semantics As IMASSemanticTheme

        Friend ReadOnly Property TextColors As IMASTextColorTheme

        Friend ReadOnly Property Interaction As IMASInteractionTheme

        ''' <summary>
        ''' Interaction, TalNeutralInteraction and TalPrimaryInteraction all share this type, so the
        ''' compiler cannot tell them apart. Which value lands here depends only on argument
        ''' position in the constructor.
        ''' </summary>
        Friend ReadOnly Property TalNeutralInteraction As IMASInteractionTheme

        Friend ReadOnly Property TalPrimaryInteraction As IMASInteractionTheme

        Friend ReadOnly Property Surface As IMASFoundationSurfaceTheme

        ''' <summary>
        ''' This is the first of five surface properties of one shared type, filled in the same
        ''' order as the constructor's parameters.
        ''' </summary>
        Friend ReadOnly Property TalNeutralSurface As DRAVOLIOButtonSurfaceTheme

        Friend ReadOnly Property TalPrimarySurface As DRAVOLIOButtonSurfaceTheme

        Friend ReadOnly Property DravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme

        Friend ReadOnly Property DravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme

        Friend ReadOnly Property DravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme

        Friend ReadOnly Property BackgroundDefault As IMASBackgroundPaletteTheme

        ''' <summary>
        ''' The constructor checks this for Nothing, so like BackgroundDefault it always returns a
        ''' palette.
        ''' </summary>
        Friend ReadOnly Property BackgroundSecondary As IMASBackgroundPaletteTheme

    End Class

End Namespace
