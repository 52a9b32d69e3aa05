' Wraps the WinForms Clipboard behind IMASClipboardService. Any exception from a clipboard call,
' such as the clipboard being held by another process or a call from a non-STA thread, is reported
' to DRAVOLIOExceptionSilencer. The caller then gets a neutral value: False, an empty string, or
' an unchanged clipboard.
Imports Privarex.UI.Diagnostics

Namespace Services

    ''' <summary>
    ''' No clipboard exception reaches the caller. Failures are passed to DRAVOLIOExceptionSilencer and a
    ''' neutral result is returned instead.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWinFormsClipboardService
        Implements IMASClipboardService

        ''' <summary>
        ''' After a failure the answer is False, so callers cannot tell a failed query from a
        ''' clipboard without text.
        ''' </summary>
        Public Function HasText() As Boolean Implements IMASClipboardService.HasText
            Try
                Return Clipboard.ContainsText()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                ex,
                Nothing,
                "HasText",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Interaction\TextInput\Services\Clipboard\DRAVOLIOWinFormsClipboardService.vb",
                15)
            End Try
            Return False
        End Function

        Public Function GetText() As String Implements IMASClipboardService.GetText
            Try
                ' Text is read only when the clipboard reports text; a clipboard without text and
                ' a failure both end in the empty string returned below.
                If Clipboard.ContainsText() Then
                    Return Clipboard.GetText()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                ex,
                Nothing,
                "GetText",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Interaction\TextInput\Services\Clipboard\DRAVOLIOWinFormsClipboardService.vb",
                26)
            End Try
            Return ""
        End Function

        Public Sub SetText(text As String) Implements IMASClipboardService.SetText
            ' Null or empty text is ignored and the clipboard keeps its current content;
            ' Clipboard.SetText would throw ArgumentNullException for these values.
            If String.IsNullOrEmpty(text) Then Return
            Try
                Clipboard.SetText(text)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                ex,
                Nothing,
                "SetText",
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Interaction\TextInput\Services\Clipboard\DRAVOLIOWinFormsClipboardService.vb",
                38)
            End Try
        End Sub

    End Class

End Namespace
