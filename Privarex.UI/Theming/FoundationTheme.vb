Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The foundation of one built-in theme. Every part is stored as given; the foundation
    ''' factories pass them in this order.
    ''' </summary>
    Friend NotInheritable Class FoundationTheme
        Implements IMASThemeFoundation

        ''' <summary>
        ''' Takes fourteen parts by position and stores each without a Nothing check. The three
        ''' interaction parameters share IMASInteractionTheme, and the five button surfaces share
        ''' DRAVOLIOButtonSurfaceTheme. Swapping, say, talNeutralSurface and talPrimarySurface still
        ''' compiles, because only argument position keeps them apart.
        ''' </summary>
        Friend Sub New(background As IMASBackgroundTheme,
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
                       dravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme)
            ' Every assignment writes the backing field of a ReadOnly auto-property, so these
            ' fourteen values are fixed for the life of the foundation. Nothing here derives one
            ' part from another.
            _Background = background
            _Brand = brand
            _Neutrals = neutrals
            _Semantics = semantics
            _TextColors = textColors
            _Interaction = interaction
            _TalNeutralInteraction = talNeutralInteraction
            _TalPrimaryInteraction = talPrimaryInteraction
            _Surface = surface
            _TalNeutralSurface = talNeutralSurface
            _TalPrimarySurface = talPrimarySurface
            _DravolioNeutralSurface = dravolioNeutralSurface
            _DravolioPrimarySurface = dravolioPrimarySurface
            _DravolioSubtleSurface = dravolioSubtleSurface
        End Sub

        ''' <summary>
        ''' The properties implement IMASThemeFoundation one to one through their Implements
        ''' clauses. Interaction, TalNeutralInteraction and TalPrimaryInteraction are three separate
        ''' values of one type, and this class does nothing to relate them.
        ''' </summary>
        Public ReadOnly Property Background As IMASBackgroundTheme Implements IMASThemeFoundation.Background
        Public ReadOnly Property Brand As IMASBrandTheme Implements IMASThemeFoundation.Brand
        Public ReadOnly Property Neutrals As IMASNeutralTheme Implements IMASThemeFoundation.Neutrals
        Public ReadOnly Property Semantics As IMASSemanticTheme Implements IMASThemeFoundation.Semantics
        Public ReadOnly Property TextColors As IMASTextColorTheme Implements IMASThemeFoundation.TextColors
        Public ReadOnly Property Interaction As IMASInteractionTheme Implements IMASThemeFoundation.Interaction
        Public ReadOnly Property TalNeutralInteraction As IMASInteractionTheme Implements IMASThemeFoundation.TalNeutralInteraction
        Public ReadOnly Property TalPrimaryInteraction As IMASInteractionTheme Implements IMASThemeFoundation.TalPrimaryInteraction
        Public ReadOnly Property Surface As IMASFoundationSurfaceTheme Implements IMASThemeFoundation.Surface
        ''' <summary>
        ''' The five surface properties all share the one type DRAVOLIOButtonSurfaceTheme, matching
        ''' the interface. A reader chooses among them by property name only.
        ''' </summary>
        Public ReadOnly Property TalNeutralSurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.TalNeutralSurface
        Public ReadOnly Property TalPrimarySurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.TalPrimarySurface
        Public ReadOnly Property DravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.DravolioNeutralSurface
        Public ReadOnly Property DravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.DravolioPrimarySurface
        Public ReadOnly Property DravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.DravolioSubtleSurface

    End Class
End Namespace
