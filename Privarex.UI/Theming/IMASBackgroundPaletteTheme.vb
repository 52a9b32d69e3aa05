' Four SkiaSharp colors that make up one background palette: a base, a cold tint, a wash and a
' vignette base. IMASBackgroundTheme holds two of these.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASBackgroundPaletteTheme

        ReadOnly Property BaseBg As SKColor
        ReadOnly Property ColdTint As SKColor
        ReadOnly Property WashBase As SKColor
        ReadOnly Property VignetteBase As SKColor

    End Interface
End Namespace
