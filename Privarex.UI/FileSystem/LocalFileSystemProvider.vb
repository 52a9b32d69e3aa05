Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports Privarex.UI.Diagnostics

Namespace FileSystem

    ''' <summary>
    ''' Lists the local drives and folders through System.IO. An item that cannot be read is left
    ''' out; a folder that cannot be listed throws to the caller.
    ''' </summary>
    Friend NotInheritable Class LocalFileSystemProvider
        Implements IFileSystemProvider
        Implements IFileSystemCancellableProvider

        Public Function GetRoots() As List(Of FileSystemEntry) Implements IFileSystemProvider.GetRoots
            ' The token-free overload delegates with CancellationToken.None, so both interfaces
            ' share one enumeration.
            Return GetRoots(CancellationToken.None)
        End Function

        Public Function GetRoots(cancellationToken As CancellationToken) As List(Of FileSystemEntry) Implements IFileSystemCancellableProvider.GetRoots
            Dim result As New List(Of FileSystemEntry)()

            ' Cancellation is checked once per drive, before its readiness is queried.
            For Each drive As DriveInfo In DriveInfo.GetDrives()
                cancellationToken.ThrowIfCancellationRequested()

                ' A drive that is not ready (empty card reader, disconnected share) is skipped.
                If Not drive.IsReady Then Continue For

                ' Name is the drive's own name, such as "C:\"; FullPath comes from the root
                ' directory and is therefore already a full path.
                result.Add(New FileSystemEntry() With {
                    .Name = drive.Name,
                    .FullPath = drive.RootDirectory.FullName,
                    .EntryType = FileSystemEntryType.Drive
                })
            Next

            Return result
        End Function

        Public Function GetChildren(path As String) As List(Of FileSystemEntry) Implements IFileSystemProvider.GetChildren
            Return GetChildren(path, CancellationToken.None)
        End Function

        Public Function GetChildren(path As String, cancellationToken As CancellationToken) As List(Of FileSystemEntry) Implements IFileSystemCancellableProvider.GetChildren
            Dim result As New List(Of FileSystemEntry)()
            ' The path is normalized first, so "C:\Temp\" and "C:\Temp" list the same folder.
            Dim folderPath As String = NormalizePath(path)

            ' A blank path lists nothing here; roots come only from GetRoots.
            If folderPath.Length = 0 Then Return result

            Dim folder As New DirectoryInfo(folderPath)

            ' Items are enumerated lazily, so cancellation is checked between items; a request
            ' stops the listing partway and the exception discards the partial list.
            For Each info As FileSystemInfo In folder.EnumerateFileSystemInfos()
                cancellationToken.ThrowIfCancellationRequested()

                ' An item whose details cannot be read comes back as Nothing and is left out, so
                ' one bad item does not fail the whole folder.
                Dim entry As FileSystemEntry = CreateEntry(info)
                If entry IsNot Nothing Then result.Add(entry)
            Next

            Return result
        End Function

        Private Shared Function CreateEntry(info As FileSystemInfo) As FileSystemEntry
            Try
                ' Reading Attributes first makes an unreadable item fail before any entry is
                ' built.
                Dim attributes As FileAttributes = info.Attributes
                ' Anything that is not a FileInfo is treated as a folder, so it gets no extension
                ' and a size of 0.
                Dim file As FileInfo = TryCast(info, FileInfo)

                Return New FileSystemEntry() With {
                    .Name = info.Name,
                    .FullPath = info.FullName,
                    .EntryType = If(file Is Nothing, FileSystemEntryType.Folder, FileSystemEntryType.FileItem),
                    .Extension = If(file Is Nothing, String.Empty, info.Extension),
                    .SizeBytes = If(file Is Nothing, 0L, file.Length),
                    .CreatedUtc = info.CreationTimeUtc,
                    .ModifiedUtc = info.LastWriteTimeUtc,
                    .IsHidden = (attributes And FileAttributes.Hidden) = FileAttributes.Hidden,
                    .IsReadOnly = (attributes And FileAttributes.ReadOnly) = FileAttributes.ReadOnly
                }
            Catch ex As Exception
                ' The failure is handed to DRAVOLIOExceptionSilencer before the item is dropped.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(CreateEntry))
                Return Nothing
            End Try
        End Function

        Public Function DirectoryExists(path As String) As Boolean Implements IFileSystemProvider.DirectoryExists
            ' Blank paths give False before the file system is queried.
            Return Not String.IsNullOrWhiteSpace(path) AndAlso Directory.Exists(path)
        End Function

        Public Function FileExists(path As String) As Boolean Implements IFileSystemProvider.FileExists
            Return Not String.IsNullOrWhiteSpace(path) AndAlso File.Exists(path)
        End Function

        ''' <summary>
        ''' Empty for a drive root, so callers go back to the roots view.
        ''' </summary>
        Public Function GetParentPath(path As String) As String Implements IFileSystemProvider.GetParentPath
            Dim normalized As String = NormalizePath(path)
            If normalized.Length = 0 Then Return String.Empty

            ' GetParent gives Nothing for a root, which becomes empty: "C:\" has no parent, while
            ' "C:\Temp" gives "C:\".
            Dim parent As DirectoryInfo = Directory.GetParent(normalized)
            Return If(parent Is Nothing, String.Empty, parent.FullName)
        End Function

        Public Function CombinePath(basePath As String, childName As String) As String Implements IFileSystemProvider.CombinePath
            ' Nothing becomes empty on both sides and only the child name is trimmed; Path.Combine
            ' returns a rooted child alone, so "C:\A" with "D:\B" gives "D:\B".
            Return Path.Combine(If(basePath, String.Empty), If(childName, String.Empty).Trim())
        End Function

        ''' <summary>
        ''' Full path without a trailing separator, except on a root ("C:\"). Empty stays empty.
        ''' </summary>
        Public Function NormalizePath(path As String) As String Implements IFileSystemProvider.NormalizePath
            Dim trimmed As String = If(path, String.Empty).Trim()
            If trimmed.Length = 0 Then Return String.Empty

            Dim fullPath As String
            Try
                ' Relative parts are resolved against the current directory, so "..\x" becomes a
                ' full path.
                fullPath = System.IO.Path.GetFullPath(trimmed)
            Catch ex As Exception
                ' A path the system rejects is kept as typed; the listing reports it later.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(NormalizePath))
                Return trimmed
            End Try

            Dim root As String = System.IO.Path.GetPathRoot(fullPath)

            ' Only a path longer than its root loses trailing separators: "C:\Temp\" becomes
            ' "C:\Temp", while "C:\" equals its root and keeps its separator.
            If fullPath.Length > root.Length Then
                fullPath = fullPath.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar)
            End If

            Return fullPath
        End Function

    End Class

End Namespace
