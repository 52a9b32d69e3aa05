' Clipboard text abstraction: callers can ask whether text is present, read it, or replace it with
' new text.
Imports System.ComponentModel

Namespace Services
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASClipboardService

        Function HasText() As Boolean
        Function GetText() As String
        Sub SetText(text As String)

    End Interface
End Namespace
