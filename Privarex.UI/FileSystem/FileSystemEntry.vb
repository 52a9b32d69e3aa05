Option Strict On
Option Explicit On
Option Infer Off

Namespace FileSystem

    ''' <summary>
    ''' One item of a file system listing: a file, folder, drive or shell location.
    ''' </summary>
    Friend NotInheritable Class FileSystemEntry

        Friend Property Name As String = String.Empty
        Friend Property FullPath As String = String.Empty
        Friend Property EntryType As FileSystemEntryType = FileSystemEntryType.FileItem
        ''' <summary>
        ''' Includes the leading dot, for example ".txt". Empty for folders.
        ''' </summary>
        Friend Property Extension As String = String.Empty
        Friend Property SizeBytes As Long
        Friend Property CreatedUtc As DateTime = DateTime.MinValue
        ''' <summary>
        ''' DateTime.MinValue when unknown.
        ''' </summary>
        Friend Property ModifiedUtc As DateTime = DateTime.MinValue
        Friend Property IsHidden As Boolean
        Friend Property IsReadOnly As Boolean

        Friend ReadOnly Property IsFile As Boolean
            Get
                Return EntryType = FileSystemEntryType.FileItem
            End Get
        End Property

        ''' <summary>
        ''' Everything but a file can hold children: folders, drives and shell locations.
        ''' </summary>
        Friend ReadOnly Property IsFolderLike As Boolean
            Get
                Return EntryType <> FileSystemEntryType.FileItem
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return If(Name, String.Empty)
        End Function

    End Class

End Namespace
