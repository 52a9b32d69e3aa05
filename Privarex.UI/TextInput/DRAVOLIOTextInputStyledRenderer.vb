Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace TextInput
    ''' <summary>
    ''' Draws single-line text like the plain renderer, with the highlighter's spans recoloured.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTextInputStyledRenderer

        ''' <summary>
        ''' Spans come from DisplayText, so with a password mask the highlighter sees the mask
        ''' characters and not the real text. They are recomputed on every draw. fontProfile is
        ''' applied only per span, so without a highlighter it has no effect.
        ''' </summary>
        Friend Sub DrawFromSnapshot(canvas As SKCanvas,
                                    snapshot As DRAVOLIOTextInputLayoutSnapshot,
                                    th As IMASInputTheme,
                                    caretVisible As Boolean,
                                    highlighter As IMASTextSyntaxHighlighter,
                                    fontProfile As DRAVOLIOTextInputFontProfile)
            ' A missing snapshot returns before the highlighter is asked; the other missing pieces
            ' are checked inside DrawSingleLine.
            If snapshot Is Nothing Then Return
            Dim spans As IReadOnlyList(Of DRAVOLIOTextSyntaxSpan) = If(highlighter Is Nothing, Nothing, highlighter.GetSpans(snapshot.DisplayText))
            DRAVOLIOTextInputRenderer.DrawSingleLine(canvas, snapshot, th, caretVisible, spans, fontProfile)
        End Sub
    End Class
End Namespace
