' Connects a text input to Win32 IME messages and places the IME candidate window.
' ProcessWin32Message forwards raw messages to DRAVOLIOWin32IMEBridge with two callbacks: dispatch
' receives composition commands, and candidatePointProvider supplies where the candidate window
' goes. ResolveCandidatePoint is the kind of calculation such a provider needs: it finds the
' caret's x in the laid-out text and keeps the point inside the content box.
Imports Privarex.UI.Theming

Namespace TextInput

    Friend NotInheritable Class DRAVOLIOTextInputImeController

        Friend Function ProcessWin32Message(hwnd As IntPtr,
                                            message As Integer,
                                            wParam As IntPtr,
                                            lParam As IntPtr,
                                            isEnabled As Boolean,
                                            dispatch As Func(Of DRAVOLIOTextCompositionCommand, Boolean),
                                            candidatePointProvider As Func(Of SkiaSharp.SKPoint)) As Boolean
            ' A disabled input or a missing callback leaves the message unhandled, and the bridge
            ' is never reached.
            If Not isEnabled OrElse dispatch Is Nothing OrElse candidatePointProvider Is Nothing Then Return False
            Return DRAVOLIOWin32IMEBridge.ProcessMessage(hwnd, message, wParam, lParam, dispatch, candidatePointProvider)
        End Function

        Friend Function ResolveCandidatePoint(ctx As DRAVOLIOThemeContext,
                                              contentR As SkiaSharp.SKRect,
                                              paint As SkiaSharp.SKPaint,
                                              layout As DRAVOLIOTextInputLayoutEngine,
                                              state As DRAVOLIOTextInputState,
                                              scrollOffsetPx As Single,
                                              displayText As String,
                                              isRtl As Boolean) As SkiaSharp.SKPoint
            If ctx Is Nothing Then Return New SkiaSharp.SKPoint(0, 0)

            ' Content 2 px or less in either direction yields the origin instead of a point inside
            ' a degenerate box.
            If contentR.Width <= 2 OrElse contentR.Height <= 2 Then Return New SkiaSharp.SKPoint(0, 0)

            ' Without paint, layout or state the caret cannot be placed, so the bottom-left corner
            ' of the content is used.
            If paint Is Nothing OrElse layout Is Nothing OrElse state Is Nothing Then Return New SkiaSharp.SKPoint(contentR.Left, contentR.Bottom)

            Dim caretX As Single = layout.GetCaretX(contentR,
                                                    paint,
                                                    scrollOffsetPx,
                                                    state.CaretIndex,
                                                    isRtl,
                                                    If(displayText, String.Empty),
                                                    True)
            ' The x is clamped into the content box and y sits on its bottom edge. With Left 10,
            ' Right 110 and a caret at 130, the point becomes (110, Bottom).
            caretX = Math.Max(contentR.Left, Math.Min(contentR.Right, caretX))
            Return New SkiaSharp.SKPoint(caretX, contentR.Bottom)
        End Function
    End Class
End Namespace
