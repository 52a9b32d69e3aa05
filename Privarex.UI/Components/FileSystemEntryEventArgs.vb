' Event arguments carrying one FileSystemEntry, which the constructor rejects when null and the
' read-only Entry property then exposes.
Imports Privarex.UI.FileSystem

Namespace Components
Friend NotInheritable Class FileSystemEntryEventArgs
    Inherits EventArgs

    Friend ReadOnly Property Entry As FileSystemEntry

    Friend Sub New(entry As FileSystemEntry)
        If entry Is Nothing Then Throw New ArgumentNullException(NameOf(entry))
        Me.Entry = entry
    End Sub

End Class
End Namespace
