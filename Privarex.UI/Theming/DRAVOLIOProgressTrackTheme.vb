' Pairs the background and border colors of a progress-bar track in a read-only structure. The
' structure is copied by value wherever it is assigned.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOProgressTrackTheme

        Friend ReadOnly Background As SKColor
        Friend ReadOnly Border As SKColor

        Friend Sub New(background As SKColor, border As SKColor)

            Me.Background = background
            Me.Border = border

        End Sub

    End Structure
End Namespace
