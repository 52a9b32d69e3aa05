Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' The semantic boxes a control resolves for its slot through IMASLayoutSemanticBoundsProvider,
    ''' in logical pixels.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSemanticBounds

        ''' <summary>
        ''' Stores the five boxes exactly as passed, with no checks or ordering between them. There
        ''' is no outer box here because DRAVOLIOLayoutSlot.WithSemanticBounds keeps the slot's own
        ''' outer bounds, baseline and ordering when it applies these.
        ''' </summary>
        Friend Sub New(visualBounds As SKRect, contentBounds As SKRect, hitBounds As SKRect, focusBounds As SKRect, floatAnchorBounds As SKRect)
            Me.VisualBounds = visualBounds
            Me.ContentBounds = contentBounds
            Me.HitBounds = hitBounds
            Me.FocusBounds = focusBounds
            Me.FloatAnchorBounds = floatAnchorBounds
        End Sub

        Friend ReadOnly Property VisualBounds As SKRect
        Friend ReadOnly Property ContentBounds As SKRect
        Friend ReadOnly Property HitBounds As SKRect
        Friend ReadOnly Property FocusBounds As SKRect
        ''' <summary>
        ''' The interactive-surface policy fills this from the slot's outer box, while the
        ''' popup-trigger policy fills it from the visual box.
        ''' </summary>
        Friend ReadOnly Property FloatAnchorBounds As SKRect

    End Class

End Namespace
