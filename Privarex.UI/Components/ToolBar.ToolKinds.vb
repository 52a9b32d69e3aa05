' Numbers toolbar tool kinds in spaced groups; each member without an explicit value is one more
' than the member above it.
Namespace Components
    Friend Enum DRAVOLIOToolbarToolKind
        None = 0

        ' Navigation (10-19)
        Back = 10
        ''' <summary>
        ''' So Forward is 11 and StopAction, the last navigation kind, is 15.
        ''' </summary>
        Forward
        Up
        Home
        Refresh
        StopAction

        ' Search / Filter (30-39)
        Search = 30
        Filter
        Sort
        More
        Settings

        ' Actions — file ops (50-69)
        NewFolder = 50
        OpenFolder
        Save
        SaveAs
        Upload
        Export

        ' Actions — data ops (70-89)
        Edit = 70
        Rename
        Delete
        Copy
        Cut
        Paste
        Check
        Clear

        ' Display mode (90-99)
        GridView = 90
        ''' <summary>
        ''' ListView is 91 and DetailsView 92.
        ''' </summary>
        ListView
        DetailsView
    End Enum
End Namespace
