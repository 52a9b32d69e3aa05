' Turns the objects that list rows and tree nodes carry into typed icon requests, each holding a
' path, a display name, an object kind, a size in DIPs and a DPI. FromListItem and FromTreeNode
' look at the host's Tag first and hand off to FromExplorerItem or FromFileSystemEntry when they
' recognize it. Otherwise they build a request from the host's own text and folder flag, with no
' path. Each entry point turns a null input into an Unknown request with an empty path and name,
' so callers never get Nothing back.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Components
Imports Privarex.UI.FileSystem
Imports Privarex.UI.Icons
Imports System

Namespace Components
''' <summary>
''' Builds <see cref="DRAVOLIOIconRequest"/> instances from shell-object-rich UI hosts.
''' Explorer-facing controls should resolve their object first, then ask this mapper
''' for a typed icon request instead of manually remapping names and kinds.
''' </summary>
Friend NotInheritable Class DRAVOLIOIconRequestMapper
    ''' <summary>
    ''' The private constructor means the class cannot be created, so callers use only its shared
    ''' functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The Tag takes priority over the row's own fields, because it carries the real path and kind.
    ''' Only a row with no recognized Tag falls back to Text and IsFolder, with an empty path.
    ''' </summary>
    Friend Shared Function FromListItem(item As DRAVOLIOListViewItem, sizeDip As Single, dpi As Single) As DRAVOLIOIconRequest
        ' Even the empty Unknown request keeps the requested size and DPI, so a null row still
        ' yields a request that can be rendered.
        If item Is Nothing Then Return New DRAVOLIOIconRequest(String.Empty, String.Empty, DRAVOLIOIconObjectKind.Unknown, sizeDip, dpi)

        ' An explorer item is checked before a file system entry. If a Tag could match both types,
        ' the explorer mapping would win.
        Dim explorerItem As DRAVOLIOFileExplorerItem = TryCast(item.Tag, DRAVOLIOFileExplorerItem)
        If explorerItem IsNot Nothing Then Return FromExplorerItem(explorerItem, sizeDip, dpi)

        Dim entry As FileSystemEntry = TryCast(item.Tag, FileSystemEntry)
        If entry IsNot Nothing Then Return FromFileSystemEntry(entry, sizeDip, dpi)

        Return New DRAVOLIOIconRequest(String.Empty, item.Text, If(item.IsFolder, DRAVOLIOIconObjectKind.Folder, DRAVOLIOIconObjectKind.File), sizeDip, dpi)
    End Function

    ''' <summary>
    ''' This works like FromListItem, except the fallback kind comes from HasChildren. An untagged
    ''' folder node with no children therefore maps to File.
    ''' </summary>
    Friend Shared Function FromTreeNode(node As DRAVOLIOTreeNode, sizeDip As Single, dpi As Single) As DRAVOLIOIconRequest
        If node Is Nothing Then Return New DRAVOLIOIconRequest(String.Empty, String.Empty, DRAVOLIOIconObjectKind.Unknown, sizeDip, dpi)

        Dim explorerItem As DRAVOLIOFileExplorerItem = TryCast(node.Tag, DRAVOLIOFileExplorerItem)
        If explorerItem IsNot Nothing Then Return FromExplorerItem(explorerItem, sizeDip, dpi)

        Dim entry As FileSystemEntry = TryCast(node.Tag, FileSystemEntry)
        If entry IsNot Nothing Then Return FromFileSystemEntry(entry, sizeDip, dpi)

        Return New DRAVOLIOIconRequest(String.Empty, node.Text, If(node.HasChildren, DRAVOLIOIconObjectKind.Folder, DRAVOLIOIconObjectKind.File), sizeDip, dpi)
    End Function

    ''' <summary>
    ''' EffectivePath is used as the request path, and DisplayName rather than the path is used as
    ''' the label.
    ''' </summary>
    Friend Shared Function FromExplorerItem(item As DRAVOLIOFileExplorerItem, sizeDip As Single, dpi As Single) As DRAVOLIOIconRequest
        If item Is Nothing Then Return New DRAVOLIOIconRequest(String.Empty, String.Empty, DRAVOLIOIconObjectKind.Unknown, sizeDip, dpi)
        Return New DRAVOLIOIconRequest(item.EffectivePath, item.DisplayName, ResolveExplorerKind(item), sizeDip, dpi)
    End Function

    Friend Shared Function FromFileSystemEntry(entry As FileSystemEntry, sizeDip As Single, dpi As Single) As DRAVOLIOIconRequest
        If entry Is Nothing Then Return New DRAVOLIOIconRequest(String.Empty, String.Empty, DRAVOLIOIconObjectKind.Unknown, sizeDip, dpi)
        Return New DRAVOLIOIconRequest(entry.FullPath, entry.Name, ResolveEntryKind(entry), sizeDip, dpi)
    End Function

    ''' <summary>
    ''' The kind is resolved in three tiers: an explicit IconKind, then LocationKind, then the
    ''' IsFolder and IsFile flags. For example, IconKind Unknown with LocationKind DriveRoot gives
    ''' Drive, and VirtualRoot gives Computer.
    ''' </summary>
    Private Shared Function ResolveExplorerKind(item As DRAVOLIOFileExplorerItem) As DRAVOLIOIconObjectKind
        If item Is Nothing Then Return DRAVOLIOIconObjectKind.Unknown
        If item.IconKind <> DRAVOLIOIconObjectKind.Unknown Then Return item.IconKind

        Select Case item.LocationKind
            Case DRAVOLIOFileExplorerLocationKind.DriveRoot
                Return DRAVOLIOIconObjectKind.Drive
            Case DRAVOLIOFileExplorerLocationKind.VirtualRoot
                Return DRAVOLIOIconObjectKind.Computer
            Case DRAVOLIOFileExplorerLocationKind.Folder
                Return DRAVOLIOIconObjectKind.Folder
            Case DRAVOLIOFileExplorerLocationKind.FileItem
                Return DRAVOLIOIconObjectKind.File
            Case DRAVOLIOFileExplorerLocationKind.SpecialFolder
                Return DRAVOLIOIconObjectKind.Special
        End Select

        ' This point is reached only for location kinds the Select does not list. IsFolder is
        ' checked before IsFile, so an item with both flags set maps to Folder.
        If item.IsFolder Then Return DRAVOLIOIconObjectKind.Folder
        If item.IsFile Then Return DRAVOLIOIconObjectKind.File
        Return DRAVOLIOIconObjectKind.Unknown
    End Function

    ''' <summary>
    ''' Each listed entry type maps one to one onto an icon kind. Any entry type not listed,
    ''' including ones added later, falls through to Unknown.
    ''' </summary>
    Private Shared Function ResolveEntryKind(entry As FileSystemEntry) As DRAVOLIOIconObjectKind
        If entry Is Nothing Then Return DRAVOLIOIconObjectKind.Unknown

        Select Case entry.EntryType
            Case FileSystemEntryType.Drive
                Return DRAVOLIOIconObjectKind.Drive
            Case FileSystemEntryType.Folder
                Return DRAVOLIOIconObjectKind.Folder
            Case FileSystemEntryType.Special
                Return DRAVOLIOIconObjectKind.Special
            Case FileSystemEntryType.FileItem
                Return DRAVOLIOIconObjectKind.File
            Case FileSystemEntryType.Computer
                Return DRAVOLIOIconObjectKind.Computer
            Case FileSystemEntryType.RecycleBin
                Return DRAVOLIOIconObjectKind.RecycleBin
            Case FileSystemEntryType.ControlPanel
                Return DRAVOLIOIconObjectKind.ControlPanel
            Case FileSystemEntryType.Network
                Return DRAVOLIOIconObjectKind.Network
            Case FileSystemEntryType.UserProfile
                Return DRAVOLIOIconObjectKind.UserProfile
            Case FileSystemEntryType.Desktop
                Return DRAVOLIOIconObjectKind.Desktop
            Case FileSystemEntryType.Documents
                Return DRAVOLIOIconObjectKind.Documents
            Case FileSystemEntryType.Downloads
                Return DRAVOLIOIconObjectKind.Downloads
        End Select

        Return DRAVOLIOIconObjectKind.Unknown
    End Function
End Class
End Namespace
