' Describes one interaction overlay as plain fields: fill and ring switches and colours, blend
' mode, extra pixel insets, shape and state. Being a Structure, it is copied whole on assignment.
Imports Privarex.UI.Architecture
Imports SkiaSharp

Namespace General

    Friend Structure DRAVOLIOVisualInteractionOverlaySpec
        Friend FillEnabled As Boolean
        Friend RingEnabled As Boolean
        Friend Fill As SKColor
        Friend Ring As SKColor
        Friend FillBlendMode As SKBlendMode
        Friend ExtraFillInsetPx As Single
        Friend ExtraRingInsetPx As Single
        Friend Shape As DRAVOLIOVisualInteractionOverlayShape
        ''' <summary>
        ''' Typed as DRAVOLIOInteractionState from Architecture, not the
        ''' DRAVOLIOVisualInteractionState of this namespace.
        ''' </summary>
        Friend State As DRAVOLIOInteractionState
    End Structure

End Namespace
