Imports System

Namespace FileSystem

    Friend Enum FileSystemEntryType
        FileItem
        Folder
        Drive
        Special
        ''' <summary>
        ''' Computer restarts at 10, giving RecycleBin 11 through Downloads 17. From Computer on
        ''' these match DRAVOLIOIconObjectKind, but below that they are one lower.
        ''' </summary>
        Computer = 10
        RecycleBin
        ControlPanel
        Network
        UserProfile
        Desktop
        Documents
        Downloads
    End Enum

    ''' <summary>
    ''' Flags that select which element kinds a dialog accepts.
    ''' Combine values with Or to express multi-kind selection (e.g. Folder Or FileItem).
    ''' </summary>
    <Flags()> Public Enum DRAVOLIOFileSystemSelectionKinds
        None = 0
        FileItem = 1
        Folder = 2
        Drive = 4
        Special = 8
        ''' <summary>
        ''' All is 15 and must be widened whenever a new kind bit is added.
        ''' </summary>
        All = FileItem Or Folder Or Drive Or Special
    End Enum

    ''' <summary>
    ''' Operating mode of the DRAVOLIOFilePickerDialog.
    ''' </summary>
    Public Enum DRAVOLIOFilePickerMode
        OpenFile
        SaveFile
        PickTargets
    End Enum

End Namespace
