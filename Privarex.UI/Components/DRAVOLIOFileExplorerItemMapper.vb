' Converts in both directions between the file-system layer's FileSystemEntry and the explorer's
' item model. FromFileSystemEntry derives the item's location kind and icon kind from the entry
' type. ToFileSystemEntry recovers an entry type from the item's icon kind first, then its
' location kind, then its folder flag. The round trip keeps types such as RecycleBin, Computer or
' Drive. However, it writes no timestamp back, turns a missing size into 0, and returns entry
' types that neither switch lists as plain Folder or FileItem.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports Privarex.UI.Diagnostics

Namespace Components

    Friend NotInheritable Class DRAVOLIOFileExplorerItemMapper

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing when the entry is Nothing. Otherwise it builds one new item from the
        ''' entry's name, path, type, size, time and extension.
        ''' </summary>
        Friend Shared Function FromFileSystemEntry(entry As FileSystem.FileSystemEntry) As DRAVOLIOFileExplorerItem
            If entry Is Nothing Then
                Return Nothing
            End If

            ' VB applies initializer members in order. LocationKind runs after the constructor and
            ' can override the kind chosen from IsFolderLike; for example, a Drive entry always
            ' ends up a folder, and a Computer entry becomes a virtual folder. CanHaveChildren and
            ' ChildrenLoaded are then restated from IsFolderLike. ParsingPath receives the raw
            ' path, while FullPath gets the slash-normalized copy.
            Dim item As New DRAVOLIOFileExplorerItem(If(entry.Name, String.Empty), If(entry.IsFolderLike, DRAVOLIOFileExplorerItemKind.Folder, DRAVOLIOFileExplorerItemKind.FileItem)) With {
                .DisplayName = If(entry.Name, String.Empty),
                .FullPath = If(entry.FullPath, String.Empty),
                .ParsingPath = If(entry.FullPath, String.Empty),
                .LocationKind = ResolveLocationKind(entry),
                .IconKind = ResolveIconKind(entry),
                .CanHaveChildren = entry.IsFolderLike,
                .ChildrenLoaded = Not entry.IsFolderLike,
                .SizeBytes = If(entry.IsFile, CType(entry.SizeBytes, Long?), Nothing),
                .LastWriteTime = ResolveLastWriteTime(entry),
                .FileExtension = If(entry.Extension, String.Empty)
            }

            Return item

        End Function

        ''' <summary>
        ''' Maps each listed entry type to its matching icon kind. Special and any unlisted type get
        ''' Unknown, and ResolveEntryType then falls back to the location kind for those items.
        ''' </summary>
        Private Shared Function ResolveIconKind(entry As FileSystem.FileSystemEntry) As Privarex.UI.Icons.DRAVOLIOIconObjectKind
            If entry Is Nothing Then
                Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.Unknown
            End If

            Select Case entry.EntryType
                Case FileSystem.FileSystemEntryType.Computer
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.Computer
                Case FileSystem.FileSystemEntryType.RecycleBin
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.RecycleBin
                Case FileSystem.FileSystemEntryType.ControlPanel
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.ControlPanel
                Case FileSystem.FileSystemEntryType.Network
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.Network
                Case FileSystem.FileSystemEntryType.UserProfile
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.UserProfile
                Case FileSystem.FileSystemEntryType.Desktop
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.Desktop
                Case FileSystem.FileSystemEntryType.Documents
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.Documents
                Case FileSystem.FileSystemEntryType.Downloads
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.Downloads
                Case FileSystem.FileSystemEntryType.Drive
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.Drive
                Case FileSystem.FileSystemEntryType.Folder
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.Folder
                Case FileSystem.FileSystemEntryType.FileItem
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.File
                Case Else
                    Return Privarex.UI.Icons.DRAVOLIOIconObjectKind.Unknown
            End Select
        End Function

        ''' <summary>
        ''' Returns Nothing when the item is Nothing. A missing size is written as 0L, and no
        ''' modification time is set on the new entry.
        ''' </summary>
        Friend Shared Function ToFileSystemEntry(item As DRAVOLIOFileExplorerItem) As FileSystem.FileSystemEntry
            If item Is Nothing Then
                Return Nothing
            End If

            Dim entry As New FileSystem.FileSystemEntry With {
                .Name = If(item.DisplayName, String.Empty),
                .FullPath = If(item.FullPath, item.BuildCanonicalPath()),
                .EntryType = ResolveEntryType(item),
                .Extension = If(item.FileExtension, String.Empty),
                .SizeBytes = If(item.SizeBytes, 0L)
            }

            Return entry

        End Function

        ''' <summary>
        ''' Folds the shell-location types and Special into SpecialFolder, and Computer into
        ''' VirtualRoot. Unlisted types give Unknown, which the item's LocationKind setter stores
        ''' without touching Kind.
        ''' </summary>
        Private Shared Function ResolveLocationKind(entry As FileSystem.FileSystemEntry) As DRAVOLIOFileExplorerLocationKind
            If entry Is Nothing Then
                Return DRAVOLIOFileExplorerLocationKind.Unknown
            End If

            Select Case entry.EntryType
                Case FileSystem.FileSystemEntryType.Computer
                    Return DRAVOLIOFileExplorerLocationKind.VirtualRoot
                Case FileSystem.FileSystemEntryType.Drive
                    Return DRAVOLIOFileExplorerLocationKind.DriveRoot
                Case FileSystem.FileSystemEntryType.Special,
                     FileSystem.FileSystemEntryType.RecycleBin,
                     FileSystem.FileSystemEntryType.ControlPanel,
                     FileSystem.FileSystemEntryType.Network,
                     FileSystem.FileSystemEntryType.UserProfile,
                     FileSystem.FileSystemEntryType.Desktop,
                     FileSystem.FileSystemEntryType.Documents,
                     FileSystem.FileSystemEntryType.Downloads
                    Return DRAVOLIOFileExplorerLocationKind.SpecialFolder
                Case FileSystem.FileSystemEntryType.Folder
                    Return DRAVOLIOFileExplorerLocationKind.Folder
                Case FileSystem.FileSystemEntryType.FileItem
                    Return DRAVOLIOFileExplorerLocationKind.FileItem
                Case Else
                    Return DRAVOLIOFileExplorerLocationKind.Unknown
            End Select
        End Function

        ''' <summary>
        ''' Checks the icon kind first, because SpecialFolder alone cannot tell Desktop from
        ''' Downloads. It then checks the location kind, and finally IsFolder. Computer is recovered
        ''' only through the icon, since VirtualRoot is not in the second switch. For example,
        ''' IconKind Desktop gives Desktop, and IconKind Folder with LocationKind DriveRoot gives
        ''' Drive.
        ''' </summary>
        Private Shared Function ResolveEntryType(item As DRAVOLIOFileExplorerItem) As FileSystem.FileSystemEntryType
            If item Is Nothing Then
                Return FileSystem.FileSystemEntryType.FileItem
            End If

            Select Case item.IconKind
                Case Privarex.UI.Icons.DRAVOLIOIconObjectKind.Computer
                    Return FileSystem.FileSystemEntryType.Computer
                Case Privarex.UI.Icons.DRAVOLIOIconObjectKind.RecycleBin
                    Return FileSystem.FileSystemEntryType.RecycleBin
                Case Privarex.UI.Icons.DRAVOLIOIconObjectKind.ControlPanel
                    Return FileSystem.FileSystemEntryType.ControlPanel
                Case Privarex.UI.Icons.DRAVOLIOIconObjectKind.Network
                    Return FileSystem.FileSystemEntryType.Network
                Case Privarex.UI.Icons.DRAVOLIOIconObjectKind.UserProfile
                    Return FileSystem.FileSystemEntryType.UserProfile
                Case Privarex.UI.Icons.DRAVOLIOIconObjectKind.Desktop
                    Return FileSystem.FileSystemEntryType.Desktop
                Case Privarex.UI.Icons.DRAVOLIOIconObjectKind.Documents
                    Return FileSystem.FileSystemEntryType.Documents
                Case Privarex.UI.Icons.DRAVOLIOIconObjectKind.Downloads
                    Return FileSystem.FileSystemEntryType.Downloads
            End Select

            Select Case item.LocationKind
                Case DRAVOLIOFileExplorerLocationKind.DriveRoot
                    Return FileSystem.FileSystemEntryType.Drive
                Case DRAVOLIOFileExplorerLocationKind.SpecialFolder
                    Return FileSystem.FileSystemEntryType.Special
                Case DRAVOLIOFileExplorerLocationKind.Folder
                    Return FileSystem.FileSystemEntryType.Folder
                Case DRAVOLIOFileExplorerLocationKind.FileItem
                    Return FileSystem.FileSystemEntryType.FileItem
            End Select

            Return If(item.IsFolder, FileSystem.FileSystemEntryType.Folder, FileSystem.FileSystemEntryType.FileItem)

        End Function

        ''' <summary>
        ''' Converts the entry's ModifiedUtc to local time. A DateTime.MinValue timestamp means
        ''' unknown and gives Nothing. Any exception from the conversion is handed to the silencer
        ''' and also gives Nothing.
        ''' </summary>
        Private Shared Function ResolveLastWriteTime(entry As FileSystem.FileSystemEntry) As DateTime?
            If entry Is Nothing Then
                Return Nothing
            End If

            If entry.ModifiedUtc = DateTime.MinValue Then
                Return Nothing
            End If

            Try
                Return entry.ModifiedUtc.ToLocalTime()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
