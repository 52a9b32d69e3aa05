' Carries out the picker's context-menu commands on files and folders. An item command or a
' background command arrives as a string id and is dispatched to one of these actions: open,
' reveal in Explorer, copy, cut, copy path, delete, rename, properties, paste or refresh. Commands
' that touch the disk or the shell first resolve the entry's FullPath and check that it still
' exists. Rename, cut and delete also require CanModifyPhysicalEntry, which admits only file and
' folder entries that are not a drive root. Copy and cut put a file drop list plus a "Preferred
' DropEffect" value on the clipboard, and paste reads both back to choose between copying and
' moving. Exceptions caught around file system, clipboard and shell calls go to
' DRAVOLIOExceptionSilencer, and operations that change a folder end with RefreshItems.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Windows.Forms

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem

Namespace Components
    Partial Public Class DRAVOLIOFilePickerControl

        ''' <summary>
        ''' Runs a command chosen on a specific item. Nothing happens when the control is disposed
        ''' or disabled, when there is no entry, or when the id is blank after trimming. So "
        ''' filePicker.copy " still copies, while an unrecognised id falls through the Select Case
        ''' and is ignored.
        ''' </summary>
        Friend Sub ExecuteItemContextMenuCommand(commandId As String, entry As FileSystemEntry)
            If _disposedLocal OrElse Not Me.Enabled OrElse entry Is Nothing Then
                Return
            End If

            Dim id As String = If(commandId, String.Empty).Trim()

            If id.Length = 0 Then
                Return
            End If

            Select Case id
                Case "filePicker.open"
                    OpenEntry(entry)

                Case "filePicker.openInWindows"
                    OpenEntryInWindowsShell(entry)

                Case "filePicker.copy"
                    CopyEntryToClipboard(entry, cut:=False)

                Case "filePicker.cut"
                    CopyEntryToClipboard(entry, cut:=True)

                Case "filePicker.copyPath"
                    CopyEntryPathToClipboard(entry)

                Case "filePicker.delete"
                    DeleteEntryToRecycleBin(entry)

                Case "filePicker.properties"
                    ShowEntryProperties(entry)

                Case "filePicker.rename"
                    BeginInlineRenameEntry(entry)

            End Select
        End Sub

        ''' <summary>
        ''' Runs a command chosen on empty space in the list, where there is no entry. Only paste
        ''' and refresh are recognised, and any other id is ignored.
        ''' </summary>
        Friend Sub ExecuteBackgroundContextMenuCommand(commandId As String)
            If _disposedLocal OrElse Not Me.Enabled Then
                Return
            End If

            Dim id As String = If(commandId, String.Empty).Trim()

            If id.Length = 0 Then
                Return
            End If

            Select Case id
                Case "filePicker.paste"
                    PasteClipboardIntoCurrentFolder()

                Case "filePicker.refresh"
                    RefreshItems()
            End Select
        End Sub

        ''' <summary>
        ''' Starts in-place renaming in the browser. It returns False without touching the selection
        ''' when the control is unavailable, there is no browser, or the entry can't be modified
        ''' (wrong type, missing on disk, or a drive root). Otherwise the entry is selected and
        ''' scrolled into view, and the browser's own result is returned. The new name reaches the
        ''' disk later through TryRenameEntry, when the browser raises InlineRenameCommitted.
        ''' </summary>
        Friend Function BeginInlineRenameEntry(entry As FileSystemEntry) As Boolean
            If _disposedLocal OrElse Not Me.Enabled Then
                Return False
            End If

            If entry Is Nothing Then
                Return False
            End If

            If _browser Is Nothing Then
                Return False
            End If

            If Not CanModifyPhysicalEntry(entry) Then
                Return False
            End If

            SelectBrowserEntry(entry)

            Return _browser.BeginInlineRenameEntry(entry)
        End Function

        ''' <summary>
        ''' Renames a file or folder inside its own parent folder and reports a user-facing message
        ''' through errorMessage on failure. Example: entry C:\x\a.txt with newName " b.txt " trims
        ''' to "b.txt", passes ValidateFileSystemName and targets C:\x\b.txt. The rename fails if
        ''' that file or folder already exists; otherwise the item is moved, the list is refreshed
        ''' and "b.txt" is reselected by name. ValidateFileSystemName rejects separators and other
        ''' invalid file-name characters, so cleanName is a single name segment.
        ''' </summary>
        Friend Function TryRenameEntry(entry As FileSystemEntry,
                                       newName As String,
                                       ByRef errorMessage As String) As Boolean
            ' Cleared up front so that a True result comes back with an empty message.
            errorMessage = String.Empty

            If _disposedLocal OrElse Not Me.Enabled Then
                errorMessage = "File Picker is not available."
                Return False
            End If

            If entry Is Nothing Then
                errorMessage = "No item was selected for rename."
                Return False
            End If

            If Not CanModifyPhysicalEntry(entry) Then
                errorMessage = "This item cannot be renamed from File Picker."
                Return False
            End If

            ' Empty means FullPath is blank or no longer exists on disk as either a file or a
            ' folder.
            Dim sourcePath As String = ResolveExistingPhysicalPath(entry)

            If sourcePath.Length <= 0 Then
                errorMessage = "The selected item no longer exists."
                Return False
            End If

            Dim cleanName As String = If(newName, String.Empty).Trim()

            If Not ValidateFileSystemName(cleanName, errorMessage) Then
                Return False
            End If

            Dim parentFolder As String = String.Empty

            Try
                ' GetDirectoryName returns Nothing for a root path, and the check below turns that
                ' into the same parent-folder error.
                parentFolder = Path.GetDirectoryName(sourcePath)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(TryRenameEntry))

                errorMessage = "Could not resolve the parent folder."
                Return False
            End Try

            If String.IsNullOrWhiteSpace(parentFolder) OrElse
               Not Directory.Exists(parentFolder) Then
                errorMessage = "Could not resolve the parent folder."
                Return False
            End If

            Dim targetPath As String = Path.Combine(parentFolder, cleanName)

            ' An identical name returns True without touching the disk. A change only in letter
            ' case, such as C:\x\a.txt to "A.TXT", is applied.
            If String.Equals(sourcePath, targetPath, StringComparison.Ordinal) Then
                Return True
            End If

            ' True only when source and target differ in letter case alone, as in C:\x\a.txt and
            ' C:\x\A.TXT; the ordinal check above has already returned for an exact match.
            Dim caseOnlyChange As Boolean =
                String.Equals(sourcePath, targetPath, StringComparison.OrdinalIgnoreCase)

            ' An existing file or folder with the target name, other than the item itself, blocks
            ' the rename. Nothing is overwritten.
            If Not caseOnlyChange AndAlso
               (File.Exists(targetPath) OrElse Directory.Exists(targetPath)) Then
                errorMessage = "An item with the same name already exists."
                Return False
            End If

            Try

                ' If the item was removed after ResolveExistingPhysicalPath ran, neither test
                ' passes and the Else branch reports it as gone.
                If File.Exists(sourcePath) Then
                    File.Move(sourcePath, targetPath)

                ElseIf Directory.Exists(sourcePath) Then
                    ' Directory.Move refuses a change only in letter case, so that goes through a
                    ' temporary name.
                    If caseOnlyChange Then
                        ' The temporary name is the target plus "." and a 32-digit hex GUID, which
                        ' makes a clash with a sibling very unlikely. sourcePath is repointed so
                        ' the second move starts from the temporary folder.
                        Dim temporaryPath As String = targetPath & "." & Guid.NewGuid().ToString("N")
                        Directory.Move(sourcePath, temporaryPath)
                        sourcePath = temporaryPath
                    End If
                    Directory.Move(sourcePath, targetPath)

                Else
                    errorMessage = "The selected item no longer exists."
                    Return False
                End If

                ' The list is reloaded so the item appears under its new name. It is then selected
                ' by name, because RestoreSelectionByName matches on Name rather than on the old
                ' entry instance.
                RefreshItems()
                RestoreSelectionByName(cleanName)

                Return True

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(TryRenameEntry))

                ' The exception's own message is handed back for display, with "Rename failed."
                ' used when that message is blank.
                errorMessage = If(String.IsNullOrWhiteSpace(ex.Message),
                                  "Rename failed.",
                                  ex.Message)

                Return False
            End Try
        End Function

        ''' <summary>
        ''' Handles the open command. An existing folder-like entry is navigated into. Otherwise, in
        ''' SaveFile mode a file entry only fills in FileName, which updates the controller and the
        ''' name box, and nothing is accepted. In any other mode the controller's AcceptSelection
        ''' runs. Without a controller, non-folder entries do nothing.
        ''' </summary>
        Private Sub OpenEntry(entry As FileSystemEntry)
            If entry Is Nothing Then
                Return
            End If

            ' SelectBrowserEntry matches by reference, so an entry object that is not in the
            ' browser's Items leaves the selection unchanged.
            SelectBrowserEntry(entry)

            Dim entryPath As String = ResolveEntryPath(entry)

            ' A folder-like entry whose path is blank or missing on disk is not navigated; it
            ' falls through to the accept logic below.
            If entry.IsFolderLike AndAlso
               entryPath.Length > 0 AndAlso
               Directory.Exists(entryPath) Then
                NavigateTo(entryPath)
                Return
            End If

            If _controller IsNot Nothing Then
                If CurrentOptions.Mode = DRAVOLIOFilePickerMode.SaveFile Then

                    If entry.IsFile Then
                        FileName = entry.Name
                    End If

                Else
                    _controller.AcceptSelection()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Opens Windows Explorer on the entry. For a file the arguments are /select, followed by
        ''' the quoted path, as in /select,"C:\My Docs\a.txt"; this opens the containing folder with
        ''' the file highlighted. For a folder only the quoted path is passed, so Explorer opens the
        ''' folder itself. A failure to start the process goes to SwallowNativeInterop.
        ''' </summary>
        Private Shared Sub OpenEntryInWindowsShell(entry As FileSystemEntry)
            If entry Is Nothing Then
                Return
            End If

            Dim entryPath As String = ResolveExistingPhysicalPath(entry)

            If entryPath.Length <= 0 Then
                Return
            End If

            Try
                Dim arguments As String

                If File.Exists(entryPath) Then
                    arguments = "/select," & QuoteShellPath(entryPath)
                Else
                    arguments = QuoteShellPath(entryPath)
                End If

                Process.Start(
                New ProcessStartInfo() With {
                    .FileName = "explorer.exe",
                    .Arguments = arguments,
                    .UseShellExecute = True
                }
            )
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(
                ex,
                context:=Nothing,
                memberName:=NameOf(OpenEntryInWindowsShell))
            End Try
        End Sub

        ''' <summary>
        ''' Shows the shell Properties dialog. DRAVOLIOWindowsShellProperties.ShowProperties is
        ''' tried first. Only when it returns False does the code start the path with the shell
        ''' "properties" verb, and exceptions from that attempt are swallowed.
        ''' </summary>
        Private Shared Sub ShowEntryProperties(entry As FileSystemEntry)
            If entry Is Nothing Then
                Return
            End If

            Dim entryPath As String = ResolveExistingPhysicalPath(entry)

            If entryPath.Length <= 0 Then
                Return
            End If

            If DRAVOLIOWindowsShellProperties.ShowProperties(entryPath) Then
                Return
            End If

            Try
                Process.Start(
                New ProcessStartInfo(entryPath) With {
                    .Verb = "properties",
                    .UseShellExecute = True
                }
            )
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(ShowEntryProperties))
            End Try
        End Sub

        ''' <summary>
        ''' Puts the entry's path text on the clipboard. It uses ResolveEntryPath without an
        ''' existence check, so a path that no longer exists is still copied, while a blank path
        ''' copies nothing.
        ''' </summary>
        Private Shared Sub CopyEntryPathToClipboard(entry As FileSystemEntry)
            If entry Is Nothing Then
                Return
            End If

            Dim entryPath As String = ResolveEntryPath(entry)

            If entryPath.Length > 0 Then
                Try
                    Clipboard.SetText(entryPath)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(CopyEntryPathToClipboard))
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Places one existing file or folder on the clipboard, where
        ''' PasteClipboardIntoCurrentFolder can later pick it up. A cut of an entry that fails
        ''' CanModifyPhysicalEntry puts nothing on the clipboard, not even a copy.
        ''' </summary>
        Private Shared Sub CopyEntryToClipboard(entry As FileSystemEntry, cut As Boolean)
            If entry Is Nothing Then
                Return
            End If

            Dim sourcePath As String = ResolveExistingPhysicalPath(entry)
            If sourcePath.Length <= 0 Then
                Return
            End If

            ' Cut is allowed only for modifiable physical entries, the same rule as rename/delete.
            If cut AndAlso Not CanModifyPhysicalEntry(entry) Then
                Return
            End If

            Try
                Dim files As New StringCollection()
                files.Add(sourcePath)

                Dim data As New DataObject()
                data.SetFileDropList(files)

                Dim dropEffect As Integer = If(cut, 2, 1) ' 2 = Move, 1 = Copy
                ' Written as the 4-byte Int32 that IsClipboardCutOperation reads back with
                ' BitConverter.ToInt32; for example, a cut gives bytes 02 00 00 00 on a
                ' little-endian machine.
                Dim bytes() As Byte = BitConverter.GetBytes(dropEffect)
                data.SetData("Preferred DropEffect", New MemoryStream(bytes))

                ' Passing True keeps the data on the clipboard after the application exits.
                Clipboard.SetDataObject(data, True)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(CopyEntryToClipboard))
            End Try
        End Sub

        ''' <summary>
        ''' Sends an item to the Recycle Bin through the system's confirmation and progress dialogs.
        ''' Only modifiable entries that still exist are deleted. The list is refreshed only after
        ''' the delete call returns without an exception, so any exception from the delete leaves
        ''' the list as it was.
        ''' </summary>
        Private Sub DeleteEntryToRecycleBin(entry As FileSystemEntry)
            If entry Is Nothing Then
                Return
            End If

            If Not CanModifyPhysicalEntry(entry) Then
                Return
            End If

            Dim entryPath As String = ResolveExistingPhysicalPath(entry)

            If entryPath.Length <= 0 Then
                Return
            End If

            Try
                If File.Exists(entryPath) Then
                    FileIO.FileSystem.DeleteFile(
                    entryPath,
                    FileIO.UIOption.AllDialogs,
                    FileIO.RecycleOption.SendToRecycleBin)

                ElseIf Directory.Exists(entryPath) Then
                    FileIO.FileSystem.DeleteDirectory(
                    entryPath,
                    FileIO.UIOption.AllDialogs,
                    FileIO.RecycleOption.SendToRecycleBin)
                End If

                RefreshItems()

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(DeleteEntryToRecycleBin))
            End Try
        End Sub
        ''' <summary>
        ''' Pastes the clipboard's file drop list into the folder currently shown. The target must
        ''' be an existing directory, and the clipboard must hold a file drop list. Each non-blank
        ''' entry is copied or moved by CopyOrMoveFileSystemEntry; successes are counted and any
        ''' failure is noted. Blank entries are skipped and do not count as failures.
        ''' </summary>
        Private Sub PasteClipboardIntoCurrentFolder()
            Dim targetFolder As String = ResolveCurrentFolderPhysicalPath()

            If targetFolder.Length <= 0 Then
                Return
            End If

            Dim files As StringCollection = Nothing
            Dim cutOperation As Boolean = False

            ' Clipboard reads can throw, for example while another process holds the clipboard
            ' open. Both reads therefore share one guarded block, and any failure abandons the
            ' paste.
            Try
                If Not Clipboard.ContainsFileDropList Then
                    Return
                End If

                files = Clipboard.GetFileDropList()
                cutOperation = IsClipboardCutOperation()

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(PasteClipboardIntoCurrentFolder))
                Return
            End Try

            If files Is Nothing OrElse files.Count = 0 Then
                Return
            End If

            Dim processedCount As Integer = 0
            Dim hasFailures As Boolean = False
            For Each item As String In files
                Dim sourcePath As String = If(item, String.Empty).Trim()

                If sourcePath.Length <= 0 Then
                    Continue For
                End If

                If CopyOrMoveFileSystemEntry(
                sourcePath,
                targetFolder,
                cutOperation
            ) Then
                    processedCount += 1
                Else
                    hasFailures = True
                End If
            Next

            ' A cut is cleared from the clipboard only when at least one item moved and none
            ' failed. For example, 3 of 3 moved clears it, while 2 of 3 leaves all three paths on
            ' the clipboard so the paste can be retried.
            If cutOperation AndAlso
               processedCount > 0 AndAlso
               Not hasFailures Then
                Try
                    Clipboard.Clear()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(PasteClipboardIntoCurrentFolder))
                End Try
            End If

            ' RefreshItems also runs after a partial success, since some items did change on disk;
            ' with nothing processed the list is left alone.
            If processedCount > 0 Then
                RefreshItems()
            End If
        End Sub

        ''' <summary>
        ''' Copies or moves one file or folder into targetFolder under its existing name, returning
        ''' True only after the FileIO call completes. Trailing backslashes are trimmed before the
        ''' name is taken, so D:\docs\ gives "docs" and a target of targetFolder\docs. The FileIO
        ''' calls show the system dialogs, and UICancelOption.ThrowException turns a user cancel
        ''' into an exception that is swallowed here. A cancelled item therefore returns False and
        ''' counts as a failure for the caller, as does a source that is neither an existing file
        ''' nor an existing directory.
        ''' </summary>
        Private Shared Function CopyOrMoveFileSystemEntry(sourcePath As String,
                                                          targetFolder As String,
                                                          cutOperation As Boolean) As Boolean
            If String.IsNullOrWhiteSpace(sourcePath) Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(targetFolder) Then
                Return False
            End If

            If Not Directory.Exists(targetFolder) Then
                Return False
            End If

            Try
                Dim targetName As String =
                Path.GetFileName(sourcePath.TrimEnd("\"c))

                If String.IsNullOrWhiteSpace(targetName) Then
                    Return False
                End If

                Dim targetPath As String =
                Path.Combine(targetFolder, targetName)

                If File.Exists(sourcePath) Then
                    If cutOperation Then
                        FileIO.FileSystem.MoveFile(
                        sourcePath,
                        targetPath,
                        FileIO.UIOption.AllDialogs,
                        FileIO.UICancelOption.ThrowException)
                    Else
                        FileIO.FileSystem.CopyFile(
                        sourcePath,
                        targetPath,
                        FileIO.UIOption.AllDialogs,
                        FileIO.UICancelOption.ThrowException)
                    End If

                    Return True
                End If

                If Directory.Exists(sourcePath) Then
                    If cutOperation Then
                        FileIO.FileSystem.MoveDirectory(
                        sourcePath,
                        targetPath,
                        FileIO.UIOption.AllDialogs,
                        FileIO.UICancelOption.ThrowException)
                    Else
                        FileIO.FileSystem.CopyDirectory(
                        sourcePath,
                        targetPath,
                        FileIO.UIOption.AllDialogs,
                        FileIO.UICancelOption.ThrowException)
                    End If

                    Return True
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(CopyOrMoveFileSystemEntry))
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Returns the trimmed CurrentPath only when it names an existing directory. A blank,
        ''' missing or unreadable path gives an empty string, which makes paste do nothing.
        ''' </summary>
        Private Function ResolveCurrentFolderPhysicalPath() As String
            Dim currentFolder As String = If(CurrentPath, String.Empty).Trim()

            If currentFolder.Length <= 0 Then
                Return String.Empty
            End If

            Try
                If Directory.Exists(currentFolder) Then
                    Return currentFolder
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(ResolveCurrentFolderPhysicalPath))
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' Decides whether the clipboard content was placed there as a cut. The "Preferred
        ''' DropEffect" value is accepted as a MemoryStream, a byte array or an Integer. Arrays
        ''' shorter than 4 bytes and any other type leave the effect at 0. Only a value of exactly 2
        ''' counts as a cut, so 1, 0 or a combined value such as 3 are treated as copy.
        ''' </summary>
        Private Shared Function IsClipboardCutOperation() As Boolean
            Try
                Dim data As IDataObject = Clipboard.GetDataObject()

                If data Is Nothing Then
                    Return False
                End If

                Dim dropEffectValue As Object =
                data.GetData("Preferred DropEffect")

                If dropEffectValue Is Nothing Then
                    Return False
                End If

                Dim dropEffect As Integer = 0

                If TypeOf dropEffectValue Is MemoryStream Then
                    ' The Using disposes the stream taken from the clipboard data object once its
                    ' bytes have been copied out.
                    Using stream As MemoryStream =
                    DirectCast(dropEffectValue, MemoryStream)
                        Dim bytes() As Byte =
                        stream.ToArray()

                        If bytes.Length >= 4 Then
                            dropEffect = BitConverter.ToInt32(bytes, 0)
                        End If
                    End Using

                ElseIf TypeOf dropEffectValue Is Byte() Then
                    Dim bytes() As Byte =
                    DirectCast(dropEffectValue, Byte())

                    If bytes.Length >= 4 Then
                        dropEffect = BitConverter.ToInt32(bytes, 0)
                    End If

                ElseIf TypeOf dropEffectValue Is Integer Then
                    dropEffect = DirectCast(dropEffectValue, Integer)
                End If

                Return dropEffect = 2

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(IsClipboardCutOperation))

                Return False
            End Try
        End Function

        ''' <summary>
        ''' Checks a single file or folder name. Blank input, "." and "..", and names containing any
        ''' character from Path.GetInvalidFileNameChars are refused with a message; "a/b.txt", for
        ''' instance, fails the character test. On success errorMessage is left empty.
        ''' </summary>
        Private Shared Function ValidateFileSystemName(name As String,
                                                       ByRef errorMessage As String) As Boolean
            errorMessage = String.Empty

            Dim cleanName As String = If(name, String.Empty).Trim()

            If cleanName.Length = 0 Then
                errorMessage = "Name cannot be empty."
                Return False
            End If

            If cleanName = "." OrElse
               cleanName = ".." Then
                errorMessage = "This name is reserved."
                Return False
            End If

            If cleanName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then
                errorMessage =
                "The name contains characters that are not allowed in file names."

                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Decides whether an entry may be renamed, cut or deleted. Only FileItem and Folder
        ''' entries qualify, and they must still exist on disk and must not be a drive root. The
        ''' root test trims trailing backslashes from both the path and its root. So C:\ compares
        ''' "C:" with "C:" and is refused, while C:\Users compares "C:\Users" with "C:" and is
        ''' allowed. Any exception while computing the root also refuses the entry.
        ''' </summary>
        Private Shared Function CanModifyPhysicalEntry(entry As FileSystemEntry) As Boolean
            If entry Is Nothing Then
                Return False
            End If

            Select Case entry.EntryType
                ' The empty case lets file and folder entries continue to the path checks; every
                ' other entry type returns False.
                Case FileSystemEntryType.FileItem,
                 FileSystemEntryType.Folder

                Case Else
                    Return False
            End Select

            Dim entryPath As String = ResolveExistingPhysicalPath(entry)
            If entryPath.Length <= 0 Then
                Return False
            End If

            Try
                Dim root As String = Path.GetPathRoot(entryPath)
                Dim trimmedPath As String = entryPath.TrimEnd("\"c)
                Dim trimmedRoot As String = If(root, String.Empty).TrimEnd("\"c)

                If trimmedRoot.Length > 0 AndAlso String.Equals(trimmedPath, trimmedRoot, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(CanModifyPhysicalEntry))

                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Returns the trimmed FullPath only when it currently exists as a file or a directory, and
        ''' an empty string otherwise. It never returns Nothing, which is why callers test Length
        ''' &lt;= 0.
        ''' </summary>
        Private Shared Function ResolveExistingPhysicalPath(entry As FileSystemEntry) As String
            Dim entryPath As String = ResolveEntryPath(entry)

            If entryPath.Length <= 0 Then
                Return String.Empty
            End If

            Try
                If File.Exists(entryPath) OrElse
                   Directory.Exists(entryPath) Then
                    Return entryPath
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(ResolveExistingPhysicalPath))
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' A missing entry or FullPath gives an empty string; otherwise the path is returned with
        ''' surrounding whitespace trimmed.
        ''' </summary>
        Private Shared Function ResolveEntryPath(entry As FileSystemEntry) As String
            If entry Is Nothing Then
                Return String.Empty
            End If

            Return If(entry.FullPath, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Wraps the path in double quotes so Explorer receives a path containing spaces as one
        ''' argument; for example, C:\My Docs becomes "C:\My Docs".
        ''' </summary>
        Private Shared Function QuoteShellPath(path As String) As String
            Dim value As String = If(path, String.Empty)
            Return """" & value & """"
        End Function

        ''' <summary>
        ''' Selects the entry in the browser list and scrolls to it. Items are matched by reference,
        ''' so only the exact object from the browser's Items is found. The first match wins, and no
        ''' match changes nothing.
        ''' </summary>
        Private Sub SelectBrowserEntry(entry As FileSystemEntry)
            If entry Is Nothing OrElse _browser Is Nothing Then
                Return
            End If

            For i As Integer = 0 To _browser.Items.Count - 1
                If ReferenceEquals(_browser.Items(i), entry) Then
                    _browser.SelectIndex(i)
                    _browser.EnsureVisible(i)
                    Return
                End If
            Next
        End Sub

    End Class
End Namespace
