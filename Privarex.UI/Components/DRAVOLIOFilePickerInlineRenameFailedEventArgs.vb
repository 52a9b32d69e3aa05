' Describes an inline rename that failed: the entry, the name that was tried and a message. A name
' or message given as Nothing is stored as an empty string.
Imports System
Imports Privarex.UI.FileSystem

Namespace Components
Friend NotInheritable Class DRAVOLIOFilePickerInlineRenameFailedEventArgs
    Inherits EventArgs

    Friend Sub New(entry As FileSystemEntry, attemptedName As String, message As String)
        Me.Entry = entry
        Me.AttemptedName = If(attemptedName, String.Empty)
        Me.Message = If(message, String.Empty)
    End Sub

    Friend ReadOnly Property Entry As FileSystemEntry
    Friend ReadOnly Property AttemptedName As String
    Friend ReadOnly Property Message As String
End Class
End Namespace
