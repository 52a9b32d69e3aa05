' Label text colors for the enabled and disabled states, as SkiaSharp values.
Imports SkiaSharp

Namespace Theming
    Friend Interface ISelectionLabelTheme
        ReadOnly Property NormalText As SKColor
        ReadOnly Property DisabledText As SKColor
    End Interface
End Namespace
