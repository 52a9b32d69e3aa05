' Decides which file system entries a browser lets the user pick, using one flag per kind of entry
' plus a multi-select flag. CanSelect rejects Nothing, then checks IsFile, then sorts the rest by
' EntryType. The shared presets build common flag sets. CanSelect does not read AllowMultiSelect.
Imports System
Imports Privarex.UI.FileSystem

Namespace Components
Friend NotInheritable Class DRAVOLIOFileBrowserSelectionPolicy
    ''' <summary>
    ''' A policy built with New and no presets is single-select and allows files only.
    ''' </summary>
    Friend Property AllowMultiSelect As Boolean = False
    Friend Property AllowFileSelection As Boolean = True
    Friend Property AllowFolderSelection As Boolean = False
    Friend Property AllowDriveSelection As Boolean = False
    Friend Property AllowSpecialSelection As Boolean = False

    Friend Function CanSelect(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then
            Return False
        End If

        ' IsFile is checked before EntryType, so a file is judged only by AllowFileSelection,
        ' whatever its EntryType holds.
        If entry.IsFile Then
            Return AllowFileSelection
        End If

        Select Case entry.EntryType
            Case FileSystemEntryType.Folder
                Return AllowFolderSelection
            Case FileSystemEntryType.Drive
                Return AllowDriveSelection
            Case FileSystemEntryType.Special
                Return AllowSpecialSelection
            ' Any entry type not listed here is never selectable, whatever the flags are.
            Case Else
                Return False
        End Select
    End Function

    Friend Shared Function FilesOnly(Optional allowMultiSelect As Boolean = False) As DRAVOLIOFileBrowserSelectionPolicy
        Return New DRAVOLIOFileBrowserSelectionPolicy() With {
            .AllowMultiSelect = allowMultiSelect,
            .AllowFileSelection = True,
            .AllowFolderSelection = False,
            .AllowDriveSelection = False,
            .AllowSpecialSelection = False
        }
    End Function

    ''' <summary>
    ''' Drives are selectable along with folders here, while special entries stay excluded.
    ''' </summary>
    Friend Shared Function FoldersOnly(Optional allowMultiSelect As Boolean = False) As DRAVOLIOFileBrowserSelectionPolicy
        Return New DRAVOLIOFileBrowserSelectionPolicy() With {
            .AllowMultiSelect = allowMultiSelect,
            .AllowFileSelection = False,
            .AllowFolderSelection = True,
            .AllowDriveSelection = True,
            .AllowSpecialSelection = False
        }
    End Function

    Friend Shared Function FilesAndFolders(Optional allowMultiSelect As Boolean = False) As DRAVOLIOFileBrowserSelectionPolicy
        Return New DRAVOLIOFileBrowserSelectionPolicy() With {
            .AllowMultiSelect = allowMultiSelect,
            .AllowFileSelection = True,
            .AllowFolderSelection = True,
            .AllowDriveSelection = True,
            .AllowSpecialSelection = False
        }
    End Function
End Class
End Namespace
