' Reports a committed inline rename with its old and new text, and stores either text as an empty
' string when it is Nothing. Cancel and ErrorMessage are writable, so a handler can reject the
' rename and say why. They start as False and as an empty string.
Imports System
Imports Privarex.UI.FileSystem

Namespace Components
Friend NotInheritable Class DRAVOLIOFilePickerInlineRenameCommittedEventArgs
    Inherits EventArgs

    Friend Sub New(entry As FileSystemEntry, originalText As String, newText As String)
        Me.Entry = entry
        Me.OriginalText = If(originalText, String.Empty)
        Me.NewText = If(newText, String.Empty)
        Me.Cancel = False
        Me.ErrorMessage = String.Empty
    End Sub

    Friend ReadOnly Property Entry As FileSystemEntry
    Friend ReadOnly Property OriginalText As String
    Friend ReadOnly Property NewText As String
    Friend Property Cancel As Boolean
    Friend Property ErrorMessage As String
End Class
End Namespace
