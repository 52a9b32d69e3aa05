' Lists file system roots and the children of a path. Both calls take a CancellationToken and
' return a List(Of FileSystemEntry).
Imports System.Threading

Namespace FileSystem

    Friend Interface IFileSystemCancellableProvider

        Function GetRoots(cancellationToken As CancellationToken) As System.Collections.Generic.List(Of FileSystemEntry)
        Function GetChildren(path As String, cancellationToken As CancellationToken) As System.Collections.Generic.List(Of FileSystemEntry)

    End Interface

End Namespace
