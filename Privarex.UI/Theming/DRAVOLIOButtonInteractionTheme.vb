Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Overlay colours of a button: the four state fill/ring pairs, the disabled fill, then the
    ''' same four states for danger.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOButtonInteractionTheme

        ''' <summary>
        ''' All seventeen arguments are SKColor, so order is the only guard. Each of the four states
        ''' takes fill then ring. The ninth argument is the disabled fill alone, and the tenth
        ''' begins the danger set in the same state order.
        ''' </summary>
        Friend Sub New(hoverFill As SKColor,
                       hoverRing As SKColor,
                       pressedFill As SKColor,
                       pressedRing As SKColor,
                       selectedFill As SKColor,
                       selectedRing As SKColor,
                       focusedFill As SKColor,
                       focusedRing As SKColor,
                       disabledFill As SKColor,
                       dangerHoverFill As SKColor,
                       dangerHoverRing As SKColor,
                       dangerPressedFill As SKColor,
                       dangerPressedRing As SKColor,
                       dangerSelectedFill As SKColor,
                       dangerSelectedRing As SKColor,
                       dangerFocusedFill As SKColor,
                       dangerFocusedRing As SKColor)
            ' Every colour is stored as given, with no fallback from danger to normal colours, so
            ' a transparent argument stays transparent.
            _HoverFill = hoverFill
            _HoverRing = hoverRing
            _PressedFill = pressedFill
            _PressedRing = pressedRing
            _SelectedFill = selectedFill
            _SelectedRing = selectedRing
            _FocusedFill = focusedFill
            _FocusedRing = focusedRing
            ' Disabled has a fill but no ring, and the danger group has no disabled entry. The
            ' only disabled colour available is DisabledFill.
            _DisabledFill = disabledFill
            _DangerHoverFill = dangerHoverFill
            _DangerHoverRing = dangerHoverRing
            _DangerPressedFill = dangerPressedFill
            _DangerPressedRing = dangerPressedRing
            _DangerSelectedFill = dangerSelectedFill
            _DangerSelectedRing = dangerSelectedRing
            _DangerFocusedFill = dangerFocusedFill
            _DangerFocusedRing = dangerFocusedRing
        End Sub

        ''' <summary>
        ''' These read-only properties mirror the constructor order, with normal states first, then
        ''' DisabledFill, then the danger states.
        ''' </summary>
        Friend ReadOnly Property HoverFill As SKColor
        Friend ReadOnly Property HoverRing As SKColor
        Friend ReadOnly Property PressedFill As SKColor
        Friend ReadOnly Property PressedRing As SKColor
        Friend ReadOnly Property SelectedFill As SKColor
        Friend ReadOnly Property SelectedRing As SKColor
        Friend ReadOnly Property FocusedFill As SKColor
        Friend ReadOnly Property FocusedRing As SKColor
        Friend ReadOnly Property DisabledFill As SKColor
        Friend ReadOnly Property DangerHoverFill As SKColor
        Friend ReadOnly Property DangerHoverRing As SKColor
        Friend ReadOnly Property DangerPressedFill As SKColor
        Friend ReadOnly Property DangerPressedRing As SKColor
        Friend ReadOnly Property DangerSelectedFill As SKColor
        Friend ReadOnly Property DangerSelectedRing As SKColor
        Friend ReadOnly Property DangerFocusedFill As SKColor
        Friend ReadOnly Property DangerFocusedRing As SKColor

    End Class
End Namespace
