' Neutral SkiaSharp color scale: four surface levels numbered 0 to 3, three border strengths from
' subtle to strong, and two metallic tones. The contract is marked Advanced for editor browsing.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASNeutralTheme

        ReadOnly Property Surface0 As SKColor
        ReadOnly Property Surface1 As SKColor
        ReadOnly Property Surface2 As SKColor
        ReadOnly Property Surface3 As SKColor
        ReadOnly Property BorderSubtle As SKColor
        ReadOnly Property BorderDefault As SKColor
        ReadOnly Property BorderStrong As SKColor
        ReadOnly Property MetallicSoft As SKColor
        ReadOnly Property MetallicEdge As SKColor

    End Interface
End Namespace
