' Icon vocabulary: arrow directions, project icon groups, image roles, object kinds, icon kinds
' and styles. EditorBrowsable Advanced keeps the marked enums out of normal editor listings.
' DRAVOLIOIconObjectKind and DRAVOLIOIconKind use explicit numeric bases, so their numbers have
' gaps.
Imports System.ComponentModel

Namespace Icons

    Friend Enum DRAVOLIOIconArrowDirection
        Left
        Right
        Up
        Down
    End Enum

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOSvgProjectIconKind
        All
        UI
        Files
        Media
        Communication
        Security
        Network
        Devices
        System
        Unsorted
    End Enum

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOIconImageRole
        Icon
        Thumbnail
    End Enum

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOIconObjectKind
        Unknown
        File
        Folder
        Drive
        Special

        ''' <summary>
        ''' Computer restarts at 10, so 5 to 9 name no object kind. RecycleBin to Network are 11 to
        ''' 13, and UserProfile to Downloads are 14 to 17.
        ''' </summary>
        Computer = 10
        RecycleBin
        ControlPanel
        Network

        UserProfile
        Desktop
        Documents
        Downloads

        ''' <summary>
        ''' ThisPc and CloudDrive continue at 18 and 19.
        ''' </summary>
        ThisPc
        CloudDrive
    End Enum

    ''' <summary>
    ''' Each group starts at a fixed base: navigation 10 to 15, search and view 30 to 37, files 50
    ''' to 58, editing 70 to 81, transforms 90 to 95, and status 110 to 115.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public Enum DRAVOLIOIconKind

        '#<explain-tag>
        ''' <summary>No icon requested.</summary>
        '#</explain-tag>
        None

        ' Computer / System
        Computer = 1

        ' Navigation
        Back = 10
        Forward
        Up
        Home
        Refresh
        Stopaction

        ' Search & view
        Search = 30
        Filter
        Sort
        More

        ''' <summary>
        ''' Settings through DetailsView take 34 to 37, following More with no new base.
        ''' </summary>
        Settings
        GridView
        ListView
        DetailsView

        ' File & folder operations
        Folder = 50
        File
        Drive
        NewFolder
        OpenFolder
        Save
        SaveAs
        Upload
        Export

        ' Content editing
        Plus = 70
        Minus
        Edit
        Rename
        Delete
        Copy
        Cut
        Paste
        Check
        Clear
        Undo
        Close

        ' Media & transforms
        RotateLeft = 90
        RotateRight
        ZoomIn
        ZoomOut
        ResetView
        Expand

        ' Status
        Info = 110
        Success
        Warning
        Failure
        Question
        Security
    End Enum

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Enum DRAVOLIOIconStyle
        Outline
        Colored
    End Enum

End Namespace
