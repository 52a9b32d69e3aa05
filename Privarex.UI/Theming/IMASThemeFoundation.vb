Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace Theming
    ''' <summary>
    ''' The colour foundation of a theme: background, palettes, text, interaction and the shared
    ''' surfaces that every family theme is built from.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASThemeFoundation

        ''' <summary>
        ''' Fourteen read-only members and no setters, so a foundation cannot be changed through
        ''' this interface. FoundationTheme implements each member through an Implements clause.
        ''' </summary>
        ReadOnly Property Background As IMASBackgroundTheme
        ReadOnly Property Brand As IMASBrandTheme
        ReadOnly Property Neutrals As IMASNeutralTheme
        ReadOnly Property Semantics As IMASSemanticTheme
        ReadOnly Property TextColors As IMASTextColorTheme
        ReadOnly Property Interaction As IMASInteractionTheme
        ''' <summary>
        ''' Three members share IMASInteractionTheme, and five further down share
        ''' DRAVOLIOButtonSurfaceTheme. These are told apart only by name, so an implementation must
        ''' keep each value in its named slot.
        ''' </summary>
        ReadOnly Property TalNeutralInteraction As IMASInteractionTheme
        ReadOnly Property TalPrimaryInteraction As IMASInteractionTheme
        ReadOnly Property Surface As IMASFoundationSurfaceTheme
        ReadOnly Property TalNeutralSurface As DRAVOLIOButtonSurfaceTheme
        ReadOnly Property TalPrimarySurface As DRAVOLIOButtonSurfaceTheme
        ReadOnly Property DravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme
        ReadOnly Property DravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme
        ReadOnly Property DravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme

    End Interface
End Namespace
