' Abstracts the file system: listing roots and children, checking whether a directory or file
' exists, and the string path operations parent, combine and normalize. The listings come back as
' mutable List values.
Imports System.Collections.Generic

Namespace FileSystem

    Friend Interface IFileSystemProvider

        Function GetRoots() As List(Of FileSystemEntry)
        Function GetChildren(path As String) As List(Of FileSystemEntry)
        Function DirectoryExists(path As String) As Boolean
        Function FileExists(path As String) As Boolean
        Function GetParentPath(path As String) As String
        Function CombinePath(basePath As String, childName As String) As String
        Function NormalizePath(path As String) As String

    End Interface

End Namespace
