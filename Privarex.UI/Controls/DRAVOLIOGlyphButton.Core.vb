' Declares glyph button intent and visual state, with Neutral and Normal as zero defaults.
Option Strict On
Option Explicit On
Option Infer Off


Namespace Controls
    Friend Enum GlyphButtonIntent
        Neutral
        Danger
        Toolbar
    End Enum

    Friend Enum GlyphButtonVisualState
        Normal
        Hover
        Pressed
        Disabled
        Focused
    End Enum
End Namespace
