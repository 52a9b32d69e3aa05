' Carries out the explorer's context-menu commands on the file or folder behind a
' DRAVOLIOFileExplorerItem, using the Windows shell, the clipboard and the file system. Every
' command first turns the item into a path through ResolveItemPath, which uses EffectivePath or
' else BuildCanonicalPath. Commands that touch the disk also go through
' ResolveExistingPhysicalPath, which returns an empty string when nothing exists at that path.
' Commands that change the disk must also pass CanModifyPhysicalItem, which accepts only folders
' and files and refuses drive roots. Copy and cut write a file drop list and a drop-effect value
' to the clipboard, and paste reads both back to copy or move each entry into the current folder.
' Failures go to DRAVOLIOExceptionSilencer and are not rethrown, and a successful change to the
' disk ends with RefreshCurrentFolder.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Specialized
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons
Imports System.Windows.Forms
Imports System.IO

Namespace Components

Partial Public NotInheritable Class DRAVOLIOFileExplorerView

    ''' <summary>
    ''' Dispatches an item command after trimming its id. A null, blank or unknown id does nothing.
    ''' The match is case-sensitive, so " fileExplorer.item.copy " runs copy but
    ''' "FileExplorer.Item.Copy" does nothing. No command runs once the view is disposed or
    ''' disabled.
    ''' </summary>
    Friend Sub ExecuteItemContextMenuCommand(commandId As String, item As DRAVOLIOFileExplorerItem)
        If _isDisposed OrElse Not Enabled OrElse item Is Nothing Then
            Return
        End If

        Dim normalized = If(commandId, String.Empty).Trim()
        If normalized.Length = 0 Then
            Return
        End If

        Select Case normalized
            Case "fileExplorer.item.open"
                OpenItem(item)
            Case "fileExplorer.item.openInWindows"
                OpenItemInWindowsShell(item)
            Case "fileExplorer.item.copy"
                CopyItemToClipboard(item, cut:=False)
            Case "fileExplorer.item.cut"
                CopyItemToClipboard(item, cut:=True)
            Case "fileExplorer.item.copyPath"
                CopyItemPathToClipboard(item)
            Case "fileExplorer.item.delete"
                DeleteItemToRecycleBin(item)
            Case "fileExplorer.item.properties"
                ShowItemProperties(item)
            Case "fileExplorer.item.rename"
                BeginInlineRenameItem(item)
        End Select
    End Sub

    ''' <summary>
    ''' Counterpart for the list's empty space, with the same trimming and disposed/disabled checks.
    ''' Paste is the only id it recognises.
    ''' </summary>
    Friend Sub ExecuteBackgroundContextMenuCommand(commandId As String)
        If _isDisposed OrElse Not Enabled Then
            Return
        End If

        Dim normalized = If(commandId, String.Empty).Trim()
        If normalized.Length = 0 Then
            Return
        End If

        Select Case normalized
            Case "fileExplorer.folder.paste"
                PasteClipboardIntoCurrentFolder()
        End Select
    End Sub

    ''' <summary>
    ''' Starts inline editing on the list row whose Tag is this very item instance, compared by
    ''' reference and not by value. Focus moves to the list before the edit begins. Returns False
    ''' when the item may not be modified or when no row carries it. The edited name comes back
    ''' through OnListInlineRenameCommitted, which calls TryRenameItem.
    ''' </summary>
    Friend Function BeginInlineRenameItem(item As DRAVOLIOFileExplorerItem) As Boolean
        If _isDisposed OrElse Not Enabled OrElse item Is Nothing OrElse Not CanModifyPhysicalItem(item) Then
            Return False
        End If

        For Each listItem In _list.Items
            If listItem Is Nothing OrElse Not ReferenceEquals(TryCast(listItem.Tag, DRAVOLIOFileExplorerItem), item) Then
                Continue For
            End If

            RequestFocus(_list)
            Return _list.BeginInlineRename(listItem, True)
        Next

        Return False
    End Function

    ''' <summary>
    ''' Renames the item inside its own folder and reports why a rename was refused through
    ''' errorMessage, which is set to empty on entry. The checks run in order: availability, item,
    ''' modifiability, existence, name validity, parent folder. The first check that fails sets its
    ''' message and returns False. A successful move refreshes the current folder. An unchanged name
    ''' returns True without touching the disk.
    ''' </summary>
    Friend Function TryRenameItem(item As DRAVOLIOFileExplorerItem, newName As String, ByRef errorMessage As String) As Boolean
        errorMessage = String.Empty

        If _isDisposed OrElse Not Enabled Then
            errorMessage = "File Explorer is not available."
            Return False
        End If

        If item Is Nothing Then
            errorMessage = "No item was selected for rename."
            Return False
        End If

        If Not CanModifyPhysicalItem(item) Then
            errorMessage = "This item cannot be renamed from File Explorer."
            Return False
        End If

        Dim sourcePath = ResolveExistingPhysicalPath(item)
        If sourcePath.Length <= 0 Then
            errorMessage = "The selected item no longer exists."
            Return False
        End If

        ' The name is trimmed before validation, so " notes.txt " becomes "notes.txt". That
        ' trimmed name is also the one combined into the destination path.
        Dim normalizedName = If(newName, String.Empty).Trim()
        If Not ValidateFileSystemName(normalizedName, errorMessage) Then
            Return False
        End If

        Dim parentFolder = String.Empty
        Try
            ' Path.GetDirectoryName can throw on a malformed path, and it returns Nothing for a
            ' root such as C:\. The check below rejects both outcomes.
            parentFolder = IO.Path.GetDirectoryName(sourcePath)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(TryRenameItem))
            errorMessage = "Could not resolve the parent folder."
            Return False
        End Try

        If String.IsNullOrWhiteSpace(parentFolder) OrElse Not IO.Directory.Exists(parentFolder) Then
            errorMessage = "Could not resolve the parent folder."
            Return False
        End If

        Dim destinationPath = IO.Path.Combine(parentFolder, normalizedName)
        ' An identical name returns True without renaming. A case-only change such as "a.txt" to
        ' "A.txt" is still renamed.
        If String.Equals(sourcePath, destinationPath, StringComparison.Ordinal) Then
            Return True
        End If

        ' Example: renaming C:\docs\a.txt to A.txt gives the destination C:\docs\A.txt. The
        ' ordinal test above sees a difference, but this ignore-case test matches, so
        ' caseOnlyChange is True. The existence check below, which would otherwise find the item
        ' itself, is then skipped.
        Dim caseOnlyChange = String.Equals(sourcePath, destinationPath, StringComparison.OrdinalIgnoreCase)

        ' An existing file or folder with the target name, other than the item itself, is refused.
        ' Nothing is overwritten.
        If Not caseOnlyChange AndAlso (IO.File.Exists(destinationPath) OrElse IO.Directory.Exists(destinationPath)) Then
            errorMessage = "An item with the same name already exists."
            Return False
        End If

        Try
            ' Whether the item is a file or a folder is decided again here, because the disk may
            ' have changed since ResolveExistingPhysicalPath looked.
            If IO.File.Exists(sourcePath) Then
                IO.File.Move(sourcePath, destinationPath)
            ElseIf IO.Directory.Exists(sourcePath) Then
                ' Directory.Move refuses a case-only change, so that goes through a temporary name.
                If caseOnlyChange Then
                    ' Example: renaming C:\docs\Photos to photos first moves the folder to
                    ' C:\docs\photos.<32 hex digits> and then to C:\docs\photos.
                    Dim temporaryPath = destinationPath & "." & Guid.NewGuid().ToString("N")
                    IO.Directory.Move(sourcePath, temporaryPath)
                    sourcePath = temporaryPath
                End If
                IO.Directory.Move(sourcePath, destinationPath)
            Else
                errorMessage = "The selected item no longer exists."
                Return False
            End If

            ' Runs only after a successful move, so the list is rebuilt with the new name.
            RefreshCurrentFolder()
            Return True
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(TryRenameItem))
            ' The system's own exception text becomes the error message when it is not blank, so
            ' the inline editor can show the real reason.
            errorMessage = If(String.IsNullOrWhiteSpace(ex.Message), "Rename failed.", ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Makes the same three-way choice as OnListItemActivated. Locations the coordinator treats as
    ''' external shell folders open outside the view, and folders are navigated into. Anything else
    ''' goes to BeginSafeFileActivation, which raises ExplorerItemActivated and does not launch the
    ''' file itself.
    ''' </summary>
    Private Sub OpenItem(item As DRAVOLIOFileExplorerItem)
        If item Is Nothing Then
            Return
        End If

        If _coordinator.IsExternalShellFolder(item) Then
            OpenExternalShellFolder(item)
            Return
        End If

        If item.IsFolder Then
            NavigateToFolder(item)
            Return
        End If

        BeginSafeFileActivation(item)
    End Sub

    ''' <summary>
    ''' A Shared method, so it reads no view state. Here external locations are judged by IconKind
    ''' through IsExternalShellLocation, while OpenItem asks the coordinator.
    ''' </summary>
    Private Shared Sub OpenItemInWindowsShell(item As DRAVOLIOFileExplorerItem)
        If item Is Nothing Then
            Return
        End If

        If IsExternalShellLocation(item) Then
            OpenExternalShellFolder(item)
            Return
        End If

        Dim physicalPath = ResolveExistingPhysicalPath(item)
        If physicalPath.Length <= 0 Then
            Return
        End If

        Try
            Dim arguments As String
            ' For a file, explorer is started with /select, so it opens the parent folder with the
            ' file highlighted. A folder is opened directly. Example: C:\docs\a.txt gives the
            ' arguments /select,"C:\docs\a.txt".
            If IO.File.Exists(physicalPath) Then
                arguments = "/select," & QuoteShellPath(physicalPath)
            Else
                arguments = QuoteShellPath(physicalPath)
            End If

            Process.Start(New ProcessStartInfo() With {
                .FileName = "explorer.exe",
                .Arguments = arguments,
                .UseShellExecute = True
            })
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, NameOf(OpenItemInWindowsShell))
        End Try
    End Sub

    ''' <summary>
    ''' Tries DRAVOLIOWindowsShellProperties first. Only when that returns False does it fall back
    ''' to starting the path with the "properties" verb, and errors from that fallback are
    ''' swallowed.
    ''' </summary>
    Private Shared Sub ShowItemProperties(item As DRAVOLIOFileExplorerItem)
        If item Is Nothing Then
            Return
        End If

        Dim physicalPath = ResolveExistingPhysicalPath(item)
        If physicalPath.Length <= 0 Then
            Return
        End If

        If DRAVOLIOWindowsShellProperties.ShowProperties(physicalPath) Then
            Return
        End If

        Try
            Process.Start(New ProcessStartInfo(physicalPath) With {
                .Verb = "properties",
                .UseShellExecute = True
            })
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(ShowItemProperties))
        End Try
    End Sub

    ''' <summary>
    ''' Copy and cut need an existing path, but this method only needs a non-blank resolved path. An
    ''' item whose path is not present on disk can still have its path text copied.
    ''' </summary>
    Private Shared Sub CopyItemPathToClipboard(item As DRAVOLIOFileExplorerItem)
        If item Is Nothing Then
            Return
        End If

        Dim itemPath = ResolveItemPath(item)
        If itemPath.Length <= 0 Then
            Return
        End If

        Try
            Clipboard.SetText(itemPath)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, NameOf(CopyItemPathToClipboard))
        End Try
    End Sub

    ''' <summary>
    ''' Puts the single path on the clipboard as a file drop list, together with a "Preferred
    ''' DropEffect" stream holding a 4-byte integer: 2 for cut, 1 for copy. IsClipboardCutOperation
    ''' reads the same value back when pasting. Cut is refused for items that CanModifyPhysicalItem
    ''' rejects, such as drive roots, but copy is allowed for them.
    ''' </summary>
    Private Shared Sub CopyItemToClipboard(item As DRAVOLIOFileExplorerItem, cut As Boolean)
        If item Is Nothing Then
            Return
        End If

        Dim physicalPath = ResolveExistingPhysicalPath(item)
        If physicalPath.Length <= 0 OrElse (cut AndAlso Not CanModifyPhysicalItem(item)) Then
            Return
        End If

        Try
            Dim fileNames = New StringCollection()
            fileNames.Add(physicalPath)

            Dim clipboardData As New DataObject()
            clipboardData.SetFileDropList(fileNames)

            ' BitConverter.GetBytes on an Integer gives 4 bytes in the machine's byte order. On a
            ' little-endian machine, 2 becomes 02 00 00 00. This matches the 4-byte read in
            ' IsClipboardCutOperation.
            Dim effectBytes = BitConverter.GetBytes(If(cut, 2, 1))
            clipboardData.SetData("Preferred DropEffect", New IO.MemoryStream(effectBytes))
            ' Passing True keeps the data on the clipboard after the application exits.
            Clipboard.SetDataObject(clipboardData, True)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, NameOf(CopyItemToClipboard))
        End Try
    End Sub

    ''' <summary>
    ''' Sends the item to the Recycle Bin with the system dialogs shown (AllDialogs). Rename's
    ''' modifiability gate applies here too, so drive roots and non-file locations are never
    ''' deleted.
    ''' </summary>
    Private Sub DeleteItemToRecycleBin(item As DRAVOLIOFileExplorerItem)
        If item Is Nothing OrElse Not CanModifyPhysicalItem(item) Then
            Return
        End If

        Dim physicalPath = ResolveExistingPhysicalPath(item)
        If physicalPath.Length <= 0 Then
            Return
        End If

        Try
            If IO.File.Exists(physicalPath) Then
                FileIO.FileSystem.DeleteFile(
                    physicalPath,
                    FileIO.UIOption.AllDialogs,
                    FileIO.RecycleOption.SendToRecycleBin)
            ElseIf IO.Directory.Exists(physicalPath) Then
                FileIO.FileSystem.DeleteDirectory(
                    physicalPath,
                    FileIO.UIOption.AllDialogs,
                    FileIO.RecycleOption.SendToRecycleBin)
            End If

            ' This refresh runs even when the path turned out to be neither a file nor a folder by
            ' the time of the checks above.
            RefreshCurrentFolder()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(DeleteItemToRecycleBin))
        End Try
    End Sub

    ''' <summary>
    ''' Reads the clipboard inside one Try, so a busy or unreadable clipboard ends the paste
    ''' quietly. The transfers run outside that Try, and each one reports success or failure through
    ''' CopyOrMoveFileSystemEntry.
    ''' </summary>
    Private Sub PasteClipboardIntoCurrentFolder()
        Dim targetFolder = ResolveCurrentFolderPhysicalPath()
        If targetFolder.Length <= 0 Then
            Return
        End If

        Dim sourcePaths As StringCollection = Nothing
        Dim cutOperation = False
        Try
            If Not Clipboard.ContainsFileDropList() Then
                Return
            End If

            sourcePaths = Clipboard.GetFileDropList()
            cutOperation = IsClipboardCutOperation()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, NameOf(PasteClipboardIntoCurrentFolder))
            Return
        End Try

        If sourcePaths Is Nothing OrElse sourcePaths.Count = 0 Then
            Return
        End If

        Dim transferredCount = 0
        Dim hasFailure = False
        ' Blank entries are skipped and do not count as failures. Example: with three paths where
        ' one move fails, transferredCount is 2 and hasFailure is True.
        For Each sourcePath As String In sourcePaths
            Dim normalizedSource = If(sourcePath, String.Empty).Trim()
            If normalizedSource.Length <= 0 Then
                Continue For
            End If

            If CopyOrMoveFileSystemEntry(normalizedSource, targetFolder, cutOperation) Then
                transferredCount += 1
            Else
                hasFailure = True
            End If
        Next

        ' After a cut, the clipboard is cleared only when no entry failed, so the entries left
        ' behind by a partly failed cut can be pasted again. Copies never clear it.
        If cutOperation AndAlso transferredCount > 0 AndAlso Not hasFailure Then
            Try
                Clipboard.Clear()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, NameOf(PasteClipboardIntoCurrentFolder))
            End Try
        End If

        ' The folder is refreshed once per paste, and only when at least one entry arrived.
        If transferredCount > 0 Then
            RefreshCurrentFolder()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the entry's own name inside the target folder. Returns True only when the copy or move
    ''' call completes. A missing source, a missing target or an empty entry name returns False.
    ''' Dialogs are shown, and a user cancel throws (ThrowException), which the Catch turns into
    ''' False.
    ''' </summary>
    Private Shared Function CopyOrMoveFileSystemEntry(sourcePath As String,
                                                      targetFolder As String,
                                                      cutOperation As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(sourcePath) OrElse String.IsNullOrWhiteSpace(targetFolder) OrElse
           Not IO.Directory.Exists(targetFolder) Then
            Return False
        End If

        Try
            ' Trailing backslashes are stripped before taking the name, because GetFileName of
            ' C:\data\ is empty. C:\data\ becomes C:\data, whose name is data. A bare drive such
            ' as C:\ still has no name and is refused.
            Dim normalizedSourcePath = sourcePath.TrimEnd("\"c)
            Dim entryName = IO.Path.GetFileName(normalizedSourcePath)
            If String.IsNullOrWhiteSpace(entryName) Then
                Return False
            End If

            ' Example: C:\src\a.txt pasted into D:\dst gives the destination D:\dst\a.txt.
            Dim destinationPath = IO.Path.Combine(targetFolder, entryName)
            If IO.File.Exists(sourcePath) Then
                If cutOperation Then
                    FileIO.FileSystem.MoveFile(
                        sourcePath,
                        destinationPath,
                        FileIO.UIOption.AllDialogs,
                        FileIO.UICancelOption.ThrowException)
                Else
                    FileIO.FileSystem.CopyFile(
                        sourcePath,
                        destinationPath,
                        FileIO.UIOption.AllDialogs,
                        FileIO.UICancelOption.ThrowException)
                End If

                Return True
            End If

            If IO.Directory.Exists(sourcePath) Then
                If cutOperation Then
                    FileIO.FileSystem.MoveDirectory(
                        sourcePath,
                        destinationPath,
                        FileIO.UIOption.AllDialogs,
                        FileIO.UICancelOption.ThrowException)
                Else
                    FileIO.FileSystem.CopyDirectory(
                        sourcePath,
                        destinationPath,
                        FileIO.UIOption.AllDialogs,
                        FileIO.UICancelOption.ThrowException)
                End If

                Return True
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, NameOf(CopyOrMoveFileSystemEntry))
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Finds the paste target. Returns an empty string unless a current folder exists, is marked as
    ''' a folder, and resolves to a directory that exists on disk.
    ''' </summary>
    Private Function ResolveCurrentFolderPhysicalPath() As String
        Dim folder = CurrentFolder
        If folder Is Nothing OrElse Not folder.IsFolder Then
            Return String.Empty
        End If

        Dim path = ResolveItemPath(folder)
        If path.Length <= 0 Then
            Return String.Empty
        End If

        Try
            If IO.Directory.Exists(path) Then
                Return path
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(ResolveCurrentFolderPhysicalPath))
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Decodes the drop-effect value in whichever form the clipboard returns it: stream, byte array
    ''' or integer. Exactly 2 means cut. Anything else counts as copy, including a missing value, a
    ''' payload shorter than 4 bytes, or a read failure.
    ''' </summary>
    Private Shared Function IsClipboardCutOperation() As Boolean
        Try
            Dim clipboardData = Clipboard.GetDataObject()
            If clipboardData Is Nothing Then
                Return False
            End If

            Dim value = clipboardData.GetData("Preferred DropEffect")
            If value Is Nothing Then
                Return False
            End If

            Dim effect = 0
            If TypeOf value Is IO.MemoryStream Then
                ' The Using disposes the stream once its bytes have been copied out.
                Using stream = CType(value, IO.MemoryStream)
                    Dim bytes = stream.ToArray()
                    If bytes.Length >= 4 Then
                        effect = BitConverter.ToInt32(bytes, 0)
                    End If
                End Using
            ElseIf TypeOf value Is Byte() Then
                Dim bytes = CType(value, Byte())
                If bytes.Length >= 4 Then
                    effect = BitConverter.ToInt32(bytes, 0)
                End If
            ElseIf TypeOf value Is Integer Then
                effect = CInt(value)
            End If

            Return effect = 2
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowClipboardBoundary(ex, Nothing, NameOf(IsClipboardCutOperation))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks only for an empty name, the two dot names and characters invalid in file names.
    ''' Examples: "" and "   " fail as empty, ".." is reserved, and "a*b" fails on its characters.
    ''' </summary>
    Private Shared Function ValidateFileSystemName(candidateName As String, ByRef errorMessage As String) As Boolean
        errorMessage = String.Empty

        Dim normalizedName = If(candidateName, String.Empty).Trim()
        If normalizedName.Length = 0 Then
            errorMessage = "Name cannot be empty."
            Return False
        End If

        If normalizedName = "." OrElse normalizedName = ".." Then
            errorMessage = "This name is reserved."
            Return False
        End If

        If normalizedName.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            errorMessage = "The name contains characters that are not allowed in file names."
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Prefers EffectivePath and falls back to BuildCanonicalPath when that is blank. The result is
    ''' trimmed and never Nothing, so callers test Length instead of checking for null.
    ''' </summary>
    Private Shared Function ResolveItemPath(item As DRAVOLIOFileExplorerItem) As String
        If item Is Nothing Then
            Return String.Empty
        End If

        Dim itemPath = item.EffectivePath
        If String.IsNullOrWhiteSpace(itemPath) Then
            itemPath = item.BuildCanonicalPath()
        End If

        Return If(itemPath, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Returns the path only when a file or directory exists there at that moment. Otherwise it
    ''' returns an empty string, including when the existence check throws.
    ''' </summary>
    Private Shared Function ResolveExistingPhysicalPath(item As DRAVOLIOFileExplorerItem) As String
        Dim itemPath = ResolveItemPath(item)
        If itemPath.Length <= 0 Then
            Return String.Empty
        End If

        Try
            If IO.File.Exists(itemPath) OrElse IO.Directory.Exists(itemPath) Then
                Return itemPath
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(ResolveExistingPhysicalPath))
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Gate for rename, cut and delete. A missing item, any location kind other than a folder or
    ''' file, a path that is not on disk, or a drive root all return False.
    ''' </summary>
    Private Shared Function CanModifyPhysicalItem(item As DRAVOLIOFileExplorerItem) As Boolean
        If item Is Nothing Then
            Return False
        End If

        ' Only folders and files can be modified. Every other location kind is refused.
        Select Case item.LocationKind
            Case DRAVOLIOFileExplorerLocationKind.Folder,
                 DRAVOLIOFileExplorerLocationKind.FileItem
            Case Else
                Return False
        End Select

        Dim itemPath = ResolveExistingPhysicalPath(item)
        If itemPath.Length <= 0 Then
            Return False
        End If

        Try
            ' Drive roots are refused by comparing the path with its root, both without trailing
            ' backslashes. C:\ reduces to C:, which equals the root C:, so it is refused. C:\docs
            ' does not match and is allowed. When the path has no root, the root is empty and the
            ' comparison is skipped.
            Dim rootPath = IO.Path.GetPathRoot(itemPath)
            Dim canonicalItemPath = itemPath.TrimEnd("\"c)
            Dim canonicalRootPath = If(rootPath, String.Empty).TrimEnd("\"c)

            If canonicalRootPath.Length > 0 AndAlso
               String.Equals(canonicalItemPath, canonicalRootPath, StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(CanModifyPhysicalItem))
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Only the RecycleBin, ControlPanel and Network icon kinds count as external. The decision
    ''' rests on IconKind and never on the path.
    ''' </summary>
    Private Shared Function IsExternalShellLocation(item As DRAVOLIOFileExplorerItem) As Boolean
        If item Is Nothing Then
            Return False
        End If

        Select Case item.IconKind
            Case DRAVOLIOIconObjectKind.RecycleBin,
                 DRAVOLIOIconObjectKind.ControlPanel,
                 DRAVOLIOIconObjectKind.Network
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Wraps the path in double quotes so a path with spaces stays one argument. Example: C:\My
    ''' Docs becomes "C:\My Docs".
    ''' </summary>
    Private Shared Function QuoteShellPath(path As String) As String
        Dim safePath = If(path, String.Empty)
        Return """" & safePath & """"
    End Function
End Class

End Namespace
