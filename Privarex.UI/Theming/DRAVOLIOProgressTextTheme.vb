' Holds the normal and muted progress-bar text colors in a read-only structure. A default instance
' skips the constructor, so both colors keep their default value.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOProgressTextTheme

        Friend ReadOnly Normal As SKColor
        Friend ReadOnly Muted As SKColor

        Friend Sub New(normalCol As SKColor, mutedCol As SKColor)

            Me.Normal = normalCol
            Me.Muted = mutedCol

        End Sub

    End Structure
End Namespace
