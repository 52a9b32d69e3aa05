Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Label colours shared by check boxes and radio buttons.
    ''' </summary>
    Friend NotInheritable Class SelectionLabelTheme
        Implements ISelectionLabelTheme

        ''' <summary>
        ''' Both colours are SKColor structures, so no Nothing check applies. Each is stored as
        ''' given; the disabled tone is not derived from the normal one.
        ''' </summary>
        Friend Sub New(normalText As SKColor,
                       disabledText As SKColor)
            _NormalText = normalText
            _DisabledText = disabledText
        End Sub

        ''' <summary>
        ''' These properties are read-only and set only by the constructor.
        ''' </summary>
        Public ReadOnly Property NormalText As SKColor Implements ISelectionLabelTheme.NormalText
        Public ReadOnly Property DisabledText As SKColor Implements ISelectionLabelTheme.DisabledText

    End Class
End Namespace
