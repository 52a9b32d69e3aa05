' SkiaSharp colors keyed by meaning rather than by component: four status tones, muted and
' disabled colors, a strong focus color, a soft selection color and a navigation accent.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASSemanticTheme

        ReadOnly Property Success As SKColor
        ReadOnly Property Warning As SKColor
        ReadOnly Property Danger As SKColor
        ReadOnly Property Info As SKColor
        ReadOnly Property Muted As SKColor
        ReadOnly Property Disabled As SKColor
        ReadOnly Property FocusStrong As SKColor
        ReadOnly Property SelectionSoft As SKColor
        ReadOnly Property NavigationAccent As SKColor

    End Interface
End Namespace
