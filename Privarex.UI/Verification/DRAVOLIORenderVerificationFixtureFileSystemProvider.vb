Option Strict On
Option Explicit On

Namespace Verification

    ''' <summary>
    ''' An in-memory, read-only file tree for render verification. The constructor fills it once,
    ''' and no shown member changes it afterwards. Each interface method without a token passes
    ''' CancellationToken.None to its cancellable overload, so both interfaces share one
    ''' implementation.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationFixtureFileSystemProvider
        Implements Privarex.UI.FileSystem.IFileSystemProvider
        Implements Privarex.UI.FileSystem.IFileSystemCancellableProvider

        ''' <summary>
        ''' The scheme-style root that every fixture path starts with. Its length, 27, is the
        ''' cut-off GetParentPath uses to decide that a slash belongs to the root.
        ''' </summary>
        Friend Const RootPath As String = "dravolio-render://workspace"

        ''' <summary>
        ''' Keys are always built through CombinePath, which applies NormalizePath. Lookups
        ''' normalize too, so both sides share one form.
        ''' </summary>
        Private ReadOnly _childrenByPath As New Dictionary(Of String, List(Of Privarex.UI.FileSystem.FileSystemEntry))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Fixed timestamps keep the date columns identical between renders.
        ''' </summary>
        Private Shared ReadOnly StableCreatedUtc As DateTime = New DateTime(2026, 1, 1, 8, 0, 0, DateTimeKind.Utc)
        Private Shared ReadOnly StableModifiedUtc As DateTime = New DateTime(2026, 1, 2, 9, 30, 0, DateTimeKind.Utc)

        Friend Sub New()
            ' The tree is filled here, before any lookup can run, so every query sees the complete
            ' fixture.
            BuildFixtureTree()
        End Sub

        ''' <summary>
        ''' Passing CancellationToken.None means this overload can never throw
        ''' OperationCanceledException.
        ''' </summary>
        Public Function GetRoots() As List(Of Privarex.UI.FileSystem.FileSystemEntry) Implements Privarex.UI.FileSystem.IFileSystemProvider.GetRoots
            Return GetRoots(Threading.CancellationToken.None)
        End Function

        Public Function GetRoots(ByVal cancellationToken As Threading.CancellationToken) As List(Of Privarex.UI.FileSystem.FileSystemEntry) Implements Privarex.UI.FileSystem.IFileSystemCancellableProvider.GetRoots
            ' Cancellation is checked only once, before any work is done.
            cancellationToken.ThrowIfCancellationRequested()
            ' A new list is built on each call. It holds one Drive-type entry at RootPath, and
            ' that entry does not appear in any child list.
            Return New List(Of Privarex.UI.FileSystem.FileSystemEntry) From {
                CreateFolder("DRAVOLIO Render Workspace", RootPath, Privarex.UI.FileSystem.FileSystemEntryType.Drive)
            }
        End Function

        Public Function GetChildren(ByVal path As String) As List(Of Privarex.UI.FileSystem.FileSystemEntry) Implements Privarex.UI.FileSystem.IFileSystemProvider.GetChildren
            Return GetChildren(path, Threading.CancellationToken.None)
        End Function

        Public Function GetChildren(ByVal path As String, ByVal cancellationToken As Threading.CancellationToken) As List(Of Privarex.UI.FileSystem.FileSystemEntry) Implements Privarex.UI.FileSystem.IFileSystemCancellableProvider.GetChildren
            cancellationToken.ThrowIfCancellationRequested()
            Dim normalizedPath As String = NormalizePath(path)
            Dim entries As List(Of Privarex.UI.FileSystem.FileSystemEntry) = Nothing
            ' An unknown path gives an empty list, never Nothing.
            If Not _childrenByPath.TryGetValue(normalizedPath, entries) Then
                Return New List(Of Privarex.UI.FileSystem.FileSystemEntry)()
            End If

            ' Copies are returned so callers that change entries cannot alter the fixture. The
            ' order of the stored list is kept.
            Return entries.
                Select(Function(entry) CloneEntry(entry)).
                ToList()
        End Function

        Public Function DirectoryExists(ByVal path As String) As Boolean Implements Privarex.UI.FileSystem.IFileSystemProvider.DirectoryExists
            ' File paths are never keys, so a path that names a file returns False here.
            Dim normalizedPath As String = NormalizePath(path)
            ' Only paths keyed in _childrenByPath count as folders. A new folder therefore needs
            ' its own key, even with an empty list, or this returns False for it.
            Return String.Equals(normalizedPath, RootPath, StringComparison.OrdinalIgnoreCase) OrElse _childrenByPath.ContainsKey(normalizedPath)
        End Function

        Public Function FileExists(ByVal path As String) As Boolean Implements Privarex.UI.FileSystem.IFileSystemProvider.FileExists
            ' Nothing entries and folders are skipped. The cost grows with the total number of
            ' listed entries.
            Dim normalizedPath As String = NormalizePath(path)
            ' This scans every listed entry and normalizes each stored path, so a file is found
            ' however the caller spells slashes or case.
            Return _childrenByPath.
                Values.
                Any(Function(entries) entries.Any(Function(entry) entry IsNot Nothing AndAlso entry.IsFile AndAlso String.Equals(NormalizePath(entry.FullPath), normalizedPath, StringComparison.OrdinalIgnoreCase)))
        End Function

        Public Function GetParentPath(ByVal path As String) As String Implements Privarex.UI.FileSystem.IFileSystemProvider.GetParentPath
            Dim normalizedPath As String = NormalizePath(path)
            ' An empty path and the root itself have no parent and give String.Empty.
            If String.IsNullOrWhiteSpace(normalizedPath) OrElse String.Equals(normalizedPath, RootPath, StringComparison.OrdinalIgnoreCase) Then
                Return String.Empty
            End If

            Dim slashIndex As Integer = normalizedPath.LastIndexOf("/"c)
            If slashIndex <= RootPath.Length Then
                Return RootPath
            End If

            Return normalizedPath.Substring(0, slashIndex)
        End Function

        Public Function CombinePath(ByVal basePath As String, ByVal childName As String) As String Implements Privarex.UI.FileSystem.IFileSystemProvider.CombinePath
            Dim normalizedBase As String = NormalizePath(basePath)
            ' Whitespace and outer slashes are trimmed from the child. Backslashes inside it are
            ' left as they are.
            Dim normalizedChild As String = (If(childName, String.Empty)).Trim().Trim("/"c, "\"c)
            ' With no base, the child is returned on its own as a relative path.
            If String.IsNullOrWhiteSpace(normalizedBase) Then
                Return normalizedChild
            End If

            ' A child that trims to nothing, such as " / ", returns the normalized base unchanged.
            If String.IsNullOrWhiteSpace(normalizedChild) Then
                Return normalizedBase
            End If

            Return normalizedBase.TrimEnd("/"c) & "/" & normalizedChild
        End Function

        Public Function NormalizePath(ByVal path As String) As String Implements Privarex.UI.FileSystem.IFileSystemProvider.NormalizePath
            ' A null path is treated as empty. Backslashes are mapped to forward slashes before
            ' any slash handling.
            Dim normalizedPath As String = (If(path, String.Empty)).Trim().Replace("\"c, "/"c)
            If normalizedPath.Length = 0 Then
                Return String.Empty
            End If

            While normalizedPath.Contains("//") AndAlso Not normalizedPath.StartsWith("dravolio-render://", StringComparison.OrdinalIgnoreCase)
                normalizedPath = normalizedPath.Replace("//", "/")
            End While

            If normalizedPath.StartsWith("dravolio-render:/", StringComparison.OrdinalIgnoreCase) AndAlso Not normalizedPath.StartsWith("dravolio-render://", StringComparison.OrdinalIgnoreCase) Then
                normalizedPath = "dravolio-render://" & normalizedPath.Substring("dravolio-render:/".Length)
            End If

            ' Trailing slashes are dropped so "…/Source/" and "…/Source" share one dictionary key.
            Return normalizedPath.TrimEnd("/"c)
        End Function

        Private Sub BuildFixtureTree()
            ' The folder paths are computed once and used both as dictionary keys and as the
            ' folder entries' FullPath. This keeps GetChildren, DirectoryExists and GetParentPath
            ' consistent with what the listings show.
            Dim sourcePath As String = CombinePath(RootPath, "Source")
            Dim docsPath As String = CombinePath(RootPath, "docs")
            Dim assetsPath As String = CombinePath(RootPath, "Assets")

            ' The root's list mixes three folders and two files. Each file path goes through
            ' CombinePath, so FileExists finds it under the same normalized form.
            _childrenByPath(RootPath) = New List(Of Privarex.UI.FileSystem.FileSystemEntry) From {
                CreateFolder("Source", sourcePath),
                CreateFolder("docs", docsPath),
                CreateFolder("Assets", assetsPath),
                CreateFile("DRAVOLIORenderVerification.vb", CombinePath(RootPath, "DRAVOLIORenderVerification.vb"), ".vb", 18420),
                CreateFile("GalleryMatrix.md", CombinePath(RootPath, "GalleryMatrix.md"), ".md", 6420)
            }

            ' Every child path is combined from its parent's key, so GetParentPath on any of these
            ' files gives back the key of the list that holds it.
            _childrenByPath(sourcePath) = New List(Of Privarex.UI.FileSystem.FileSystemEntry) From {
                CreateFile("DRAVOLIOButton.vb", CombinePath(sourcePath, "DRAVOLIOButton.vb"), ".vb", 32140),
                CreateFile("DRAVOLIODataGrid.vb", CombinePath(sourcePath, "DRAVOLIODataGrid.vb"), ".vb", 88410),
                CreateFile("DRAVOLIORenderVerificationRunner.vb", CombinePath(sourcePath, "DRAVOLIORenderVerificationRunner.vb"), ".vb", 14200)
            }

            _childrenByPath(docsPath) = New List(Of Privarex.UI.FileSystem.FileSystemEntry) From {
                CreateFile("ARCHITECTURE.md", CombinePath(docsPath, "ARCHITECTURE.md"), ".md", 7200),
                CreateFile("CURRENT_BASELINE.md", CombinePath(docsPath, "CURRENT_BASELINE.md"), ".md", 5100)
            }

            _childrenByPath(assetsPath) = New List(Of Privarex.UI.FileSystem.FileSystemEntry) From {
                CreateFile("showcase-real-buttons-light-1x.png", CombinePath(assetsPath, "showcase-real-buttons-light-1x.png"), ".png", 38400),
                CreateFile("showcase-real-file-picker-light-1x.png", CombinePath(assetsPath, "showcase-real-file-picker-light-1x.png"), ".png", 41200)
            }
        End Sub

        ''' <summary>
        ''' The entry type defaults to Folder. GetRoots passes Drive for the root entry instead.
        ''' </summary>
        Private Shared Function CreateFolder(ByVal name As String, ByVal fullPath As String, Optional ByVal entryType As Privarex.UI.FileSystem.FileSystemEntryType = Privarex.UI.FileSystem.FileSystemEntryType.Folder) As Privarex.UI.FileSystem.FileSystemEntry
            Return New Privarex.UI.FileSystem.FileSystemEntry() With {
                .Name = If(name, String.Empty),
                .FullPath = If(fullPath, String.Empty),
                .EntryType = entryType,
                .CreatedUtc = StableCreatedUtc,
                .ModifiedUtc = StableModifiedUtc
            }
        End Function

        ''' <summary>
        ''' The extension is passed in separately rather than taken from the name. A negative size
        ''' is clamped to 0 by Math.Max.
        ''' </summary>
        Private Shared Function CreateFile(ByVal name As String, ByVal fullPath As String, ByVal [extension] As String, ByVal sizeBytes As Long) As Privarex.UI.FileSystem.FileSystemEntry
            Return New Privarex.UI.FileSystem.FileSystemEntry() With {
                .Name = If(name, String.Empty),
                .FullPath = If(fullPath, String.Empty),
                .EntryType = Privarex.UI.FileSystem.FileSystemEntryType.FileItem,
                .Extension = If([extension], String.Empty),
                .SizeBytes = Math.Max(0L, sizeBytes),
                .CreatedUtc = StableCreatedUtc,
                .ModifiedUtc = StableModifiedUtc
            }
        End Function

        ''' <summary>
        ''' The copy sets the nine properties listed below. Any other FileSystemEntry property keeps
        ''' its default on the copy. A Nothing entry passes through as Nothing.
        ''' </summary>
        Private Shared Function CloneEntry(ByVal entry As Privarex.UI.FileSystem.FileSystemEntry) As Privarex.UI.FileSystem.FileSystemEntry
            If entry Is Nothing Then
                Return Nothing
            End If

            Return New Privarex.UI.FileSystem.FileSystemEntry() With {
                .Name = entry.Name,
                .FullPath = entry.FullPath,
                .EntryType = entry.EntryType,
                .Extension = entry.Extension,
                .SizeBytes = entry.SizeBytes,
                .CreatedUtc = entry.CreatedUtc,
                .ModifiedUtc = entry.ModifiedUtc,
                .IsHidden = entry.IsHidden,
                .IsReadOnly = entry.IsReadOnly
            }
        End Function

    End Class

End Namespace
