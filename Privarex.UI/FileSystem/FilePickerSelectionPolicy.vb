' Turns picker options into a flag-based policy that decides, for each file system entry, three
' things: whether it can be selected, whether it can be returned as a result and whether invoking
' it navigates into it. CreateForOptions fills the policy once from the picker mode. The three Can
' methods each map the entry through GetKind to a single kind flag and then test that flag against
' the policy.
Option Strict On
Option Explicit On
Option Infer Off

Namespace FileSystem
Friend NotInheritable Class FilePickerSelectionPolicy
    ''' <summary>
    ''' Bit set of the kinds the user may highlight, tested with And in CanSelect.
    ''' </summary>
    Friend Property SelectableKinds As DRAVOLIOFileSystemSelectionKinds = DRAVOLIOFileSystemSelectionKinds.None

    ''' <summary>
    ''' Bit set of the kinds that may be handed back as a result; it can differ from
    ''' SelectableKinds, as it does in SaveFile mode.
    ''' </summary>
    Friend Property ResultKinds As DRAVOLIOFileSystemSelectionKinds = DRAVOLIOFileSystemSelectionKinds.None

    Friend Property AllowMultiSelect As Boolean = False

    Friend Property AcceptCurrentPathWhenNoSelection As Boolean = False

    Friend Property InvokeNavigatesIntoFolders As Boolean = True

    Friend Property InvokeNavigatesIntoDrives As Boolean = True

    Friend Property InvokeNavigatesIntoSpecial As Boolean = True

    Friend Function CanSelect(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then Return False
        ' GetKind yields a single flag, so the And is non-zero only if that flag is in the set;
        ' for example a Drive entry tested against Folder Or Drive gives Drive and returns True.
        Return (SelectableKinds And GetKind(entry)) <> DRAVOLIOFileSystemSelectionKinds.None
    End Function

    Friend Function CanReturn(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then Return False
        Return (ResultKinds And GetKind(entry)) <> DRAVOLIOFileSystemSelectionKinds.None
    End Function

    Friend Function CanNavigateInto(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then Return False

        ' Only the Folder, Drive and Special kinds can be entered, each behind its own switch;
        ' files and unmapped entry types never navigate.
        Select Case GetKind(entry)
            Case DRAVOLIOFileSystemSelectionKinds.Folder
                Return InvokeNavigatesIntoFolders
            Case DRAVOLIOFileSystemSelectionKinds.Drive
                Return InvokeNavigatesIntoDrives
            Case DRAVOLIOFileSystemSelectionKinds.Special
                Return InvokeNavigatesIntoSpecial
            Case Else
                Return False
        End Select
    End Function

    Friend Shared Function CreateForOptions(options As DRAVOLIOFilePickerOptions) As FilePickerSelectionPolicy
        ' Every setting below is read from what SafeClone returns, never from the options argument
        ' directly.
        Dim state As DRAVOLIOFilePickerOptions =
            DRAVOLIOFilePickerOptions.SafeClone(options)

        Dim policy As New FilePickerSelectionPolicy() With {
            .AllowMultiSelect = state.AllowMultiSelect,
            .AcceptCurrentPathWhenNoSelection = state.AcceptCurrentPathWhenNoSelection,
            .InvokeNavigatesIntoFolders = True,
            .InvokeNavigatesIntoDrives = True,
            .InvokeNavigatesIntoSpecial = True
        }

        Select Case state.Mode
            Case DRAVOLIOFilePickerMode.OpenFile
                policy.SelectableKinds = DRAVOLIOFileSystemSelectionKinds.FileItem
                policy.ResultKinds = DRAVOLIOFileSystemSelectionKinds.FileItem

            Case DRAVOLIOFilePickerMode.SaveFile
                policy.SelectableKinds = DRAVOLIOFileSystemSelectionKinds.FileItem
                ' Save mode lets files be highlighted but returns none of them, and it forces
                ' single selection without the current-path fallback whatever the options say.
                policy.ResultKinds = DRAVOLIOFileSystemSelectionKinds.None
                policy.AllowMultiSelect = False
                policy.AcceptCurrentPathWhenNoSelection = False

            Case DRAVOLIOFilePickerMode.PickTargets
                Dim targetKinds As DRAVOLIOFileSystemSelectionKinds = state.TargetKinds
                ' An empty target set falls back to folders plus drives, so PickTargets always has
                ' something to pick.
                If targetKinds = DRAVOLIOFileSystemSelectionKinds.None Then
                    targetKinds = DRAVOLIOFileSystemSelectionKinds.Folder Or DRAVOLIOFileSystemSelectionKinds.Drive
                End If

                policy.SelectableKinds = targetKinds
                policy.ResultKinds = targetKinds

                ' This is an exact equality, so only a drives-only target set turns off navigation
                ' into every kind; any combination that includes other kinds keeps navigation on.
                If targetKinds = DRAVOLIOFileSystemSelectionKinds.Drive Then
                    policy.InvokeNavigatesIntoFolders = False
                    policy.InvokeNavigatesIntoDrives = False
                    policy.InvokeNavigatesIntoSpecial = False
                Else
                    policy.InvokeNavigatesIntoFolders = True
                    policy.InvokeNavigatesIntoDrives = True
                    policy.InvokeNavigatesIntoSpecial = True
                End If

            Case Else
                ' Unknown modes leave nothing selectable or returnable.
                policy.SelectableKinds = DRAVOLIOFileSystemSelectionKinds.None
                policy.ResultKinds = DRAVOLIOFileSystemSelectionKinds.None
        End Select

        Return policy
    End Function

    Friend Shared Function GetKind(entry As FileSystemEntry) As DRAVOLIOFileSystemSelectionKinds
        If entry Is Nothing Then Return DRAVOLIOFileSystemSelectionKinds.None

        Select Case entry.EntryType
            Case FileSystemEntryType.FileItem
                Return DRAVOLIOFileSystemSelectionKinds.FileItem

            ' Known user folders are treated as ordinary folders, while the virtual locations in
            ' the next case map to Special.
            Case FileSystemEntryType.Folder,
                 FileSystemEntryType.UserProfile,
                 FileSystemEntryType.Desktop,
                 FileSystemEntryType.Documents,
                 FileSystemEntryType.Downloads
                Return DRAVOLIOFileSystemSelectionKinds.Folder

            Case FileSystemEntryType.Drive
                Return DRAVOLIOFileSystemSelectionKinds.Drive

            Case FileSystemEntryType.Special,
                 FileSystemEntryType.Computer,
                 FileSystemEntryType.RecycleBin,
                 FileSystemEntryType.ControlPanel,
                 FileSystemEntryType.Network
                Return DRAVOLIOFileSystemSelectionKinds.Special

            Case Else
                Return DRAVOLIOFileSystemSelectionKinds.None
        End Select
    End Function
End Class
End Namespace
