' Drives a file picker dialog on top of a DRAVOLIOFileBrowser. It turns a
' DRAVOLIOFilePickerOptions into two selection policies, opens the browser at the initial path,
' and builds a DRAVOLIOFilePickerResult when the user accepts. Navigation goes through
' NavigateToCore, which records the path being left in a back/forward history and raises
' StateChanged so the view can refresh its title, buttons and CanAccept. Browser events come back
' through the SelectionChanged, CurrentPathChanged and ItemActivated handlers. These fill in the
' save file name, raise StateChanged again, or raise Accepted directly when an item is activated.
' Public operations throw once the controller is disposed, while the event handlers silently
' ignore late events.
Imports System.IO
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.General

Namespace Components

    Friend NotInheritable Class FilePickerController
        Implements IDisposable

        ''' <summary>
        ''' The controller owns this browser: it creates it in the constructor and disposes it in
        ''' Dispose.
        ''' </summary>
        Private ReadOnly _browser As DRAVOLIOFileBrowser
        ''' <summary>
        ''' Holds the result of SafeClone plus Normalize; every mode check in the class reads this
        ''' instance rather than the caller's options object.
        ''' </summary>
        Private ReadOnly _options As DRAVOLIOFilePickerOptions
        ''' <summary>
        ''' Decides what may be returned in a result and which activated entries are navigated into,
        ''' as opposed to what the browser lets the user highlight.
        ''' </summary>
        Private ReadOnly _pickerPolicy As FilePickerSelectionPolicy
        ''' <summary>
        ''' Decides which browser rows can be selected at all; it is built separately from the
        ''' picker policy by CreateBrowserSelectionPolicy.
        ''' </summary>
        Private ReadOnly _browserSelectionPolicy As DRAVOLIOFileBrowserSelectionPolicy
        ''' <summary>
        ''' Back/forward store of paths that were left; the roots list is recorded as String.Empty,
        ''' because NavigateToCore coerces paths before recording them.
        ''' </summary>
        Private ReadOnly _history As New DRAVOLIONavigationHistory(Of String)(Function(path) path Is Nothing)

        ''' <summary>
        ''' Only meaningful in SaveFile mode. Holds the raw, untrimmed text; trimming happens only
        ''' when validating and when building the result.
        ''' </summary>
        Private _saveFileName As String = String.Empty
        Private _disposed As Boolean
        ''' <summary>
        ''' Guards WireEvents and UnwireEvents so handlers are added at most once and are removed
        ''' only if they were added.
        ''' </summary>
        Private _eventsWired As Boolean

        ''' <summary>
        ''' Raised with an accepted result, either from AcceptSelection or when an activated item in
        ''' OpenFile or PickTargets mode qualifies for return on its own.
        ''' </summary>
        Friend Event Accepted As EventHandler(Of DRAVOLIOFilePickerResultEventArgs)
        Friend Event Cancelled As EventHandler
        ''' <summary>
        ''' Raised after navigation, refresh, selection or save-name changes; listeners should
        ''' re-read CanAccept, CurrentPath and the button state.
        ''' </summary>
        Friend Event StateChanged As EventHandler

        Friend Sub New(options As DRAVOLIOFilePickerOptions)
            Me.New(options, provider:=Nothing)
        End Sub

        ''' <summary>
        ''' Order matters. The browser gets its policy, filter and provider before ApplyInitialPath
        ''' loads anything, and handlers are wired only afterwards, so the initial load does not run
        ''' OnBrowserSelectionChanged; a single StateChanged follows. When provider is Nothing, the
        ''' browser keeps whatever provider it already has.
        ''' </summary>
        Friend Sub New(options As DRAVOLIOFilePickerOptions,
                       provider As IFileSystemProvider)

            _options = DRAVOLIOFilePickerOptions.SafeClone(options)
            _options.Normalize()

            _pickerPolicy = FilePickerSelectionPolicy.CreateForOptions(_options)
            _browserSelectionPolicy = CreateBrowserSelectionPolicy(_options)

            _browser = New DRAVOLIOFileBrowser()
            _browser.SelectionPolicy = _browserSelectionPolicy
            _browser.ShowHidden = _options.ShowHidden
            _browser.Filter = _options.Filter

            If provider IsNot Nothing Then
                _browser.Provider = provider
            End If

            ' Seeds the name from the options; ApplyInitialPath may replace it when InitialPath
            ' names an existing file.
            If _options.Mode = DRAVOLIOFilePickerMode.SaveFile Then
                _saveFileName = If(_options.FileName, String.Empty)
            End If

            ApplyInitialPath()
            WireEvents()
            RaiseStateChanged()
        End Sub

        Friend ReadOnly Property Browser As DRAVOLIOFileBrowser
            Get
                Return _browser
            End Get
        End Property

        Friend ReadOnly Property Options As DRAVOLIOFilePickerOptions
            Get
                Return _options
            End Get
        End Property

        Friend ReadOnly Property SelectionPolicy As FilePickerSelectionPolicy
            Get
                Return _pickerPolicy
            End Get
        End Property

        Friend ReadOnly Property BrowserSelectionPolicy As DRAVOLIOFileBrowserSelectionPolicy
            Get
                Return _browserSelectionPolicy
            End Get
        End Property

        Friend ReadOnly Property CanGoBack As Boolean
            Get
                Return _history.CanGoBack
            End Get
        End Property

        Friend ReadOnly Property CanGoForward As Boolean
            Get
                Return _history.CanGoForward
            End Get
        End Property

        ''' <summary>
        ''' Nothing is stored as String.Empty, and StateChanged fires only on an ordinal change.
        ''' Setting "a.txt" twice notifies once, while then setting "A.txt" notifies again.
        ''' </summary>
        Friend Property SaveFileName As String
            Get
                Return _saveFileName
            End Get
            Set(value As String)
                Dim normalized = If(value, String.Empty)
                If Not String.Equals(_saveFileName, normalized, StringComparison.Ordinal) Then
                    _saveFileName = normalized
                    RaiseStateChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' A whitespace-only Title counts as absent and falls back to a default based on the mode.
        ''' </summary>
        Friend ReadOnly Property DialogTitle As String
            Get
                If Not String.IsNullOrWhiteSpace(_options.Title) Then
                    Return _options.Title
                End If

                Select Case _options.Mode
                    Case DRAVOLIOFilePickerMode.OpenFile
                        Return If(_options.AllowMultiSelect, "Select Files", "Select File")
                    Case DRAVOLIOFilePickerMode.SaveFile
                        Return "Save File"
                    Case DRAVOLIOFilePickerMode.PickTargets
                        Return "Select Targets"
                    Case Else
                        Return "File Picker"
                End Select
            End Get
        End Property

        Friend ReadOnly Property PrimaryButtonText As String
            Get
                If Not String.IsNullOrWhiteSpace(_options.PrimaryButtonTextOverride) Then
                    Return _options.PrimaryButtonTextOverride
                End If

                Select Case _options.Mode
                    Case DRAVOLIOFilePickerMode.OpenFile
                        Return "Select"
                    Case DRAVOLIOFilePickerMode.SaveFile
                        Return "Save"
                    Case DRAVOLIOFilePickerMode.PickTargets
                        Return "Select"
                    Case Else
                        Return "OK"
                End Select
            End Get
        End Property

        Friend ReadOnly Property IsSaveMode As Boolean
            Get
                Return _options.Mode = DRAVOLIOFilePickerMode.SaveFile
            End Get
        End Property

        Friend ReadOnly Property CurrentPath As String
            Get
                If _browser Is Nothing Then
                    Return String.Empty
                End If

                Return _browser.CurrentPath
            End Get
        End Property

        Friend ReadOnly Property SelectedItem As FileSystemEntry
            Get
                If _browser Is Nothing Then
                    Return Nothing
                End If

                Return _browser.SelectedItem
            End Get
        End Property

        ''' <summary>
        ''' Returns a new list from ToList, so callers can modify it without changing the browser's
        ''' selection.
        ''' </summary>
        Friend ReadOnly Property SelectedItems As List(Of FileSystemEntry)
            Get
                If _browser Is Nothing Then
                    Return New List(Of FileSystemEntry)()
                End If

                Return _browser.SelectedItems.ToList()
            End Get
        End Property

        ''' <summary>
        ''' Follows the same branches as BuildResult so the accept button and the built result
        ''' agree. In PickTargets mode, reading it can query the file system through
        ''' CanAcceptCurrentPath every time.
        ''' </summary>
        Friend ReadOnly Property CanAccept As Boolean
            Get
                Select Case _options.Mode
                    Case DRAVOLIOFilePickerMode.OpenFile
                        Return GetAcceptedSelectedEntries().Count > 0

                    Case DRAVOLIOFilePickerMode.PickTargets
                        Return GetAcceptedSelectedEntries().Count > 0 OrElse CanAcceptCurrentPath()

                    Case DRAVOLIOFilePickerMode.SaveFile
                        Return CanAcceptSaveFile()

                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Always returns the built result, including a Cancelled result when nothing qualifies.
        ''' Accepted is raised only for an accepted result, so callers should check result.Accepted
        ''' rather than assume the event fired.
        ''' </summary>
        Friend Function AcceptSelection() As DRAVOLIOFilePickerResult
            ThrowIfDisposed()

            Dim result = BuildResult()

            If result IsNot Nothing AndAlso result.Accepted Then
                RaiseEvent Accepted(Me, New DRAVOLIOFilePickerResultEventArgs(result))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Only raises Cancelled; the browser state and the history are left unchanged.
        ''' </summary>
        Friend Sub CancelSelection()
            ThrowIfDisposed()
            RaiseEvent Cancelled(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Nothing means the roots list, as with LoadRoots. Navigating to the path already shown
        ''' does nothing and records no history.
        ''' </summary>
        Friend Sub NavigateTo(path As String)
            ThrowIfDisposed()
            NavigateToCore(If(path, String.Empty), recordCurrent:=True)
        End Sub

        Friend Sub LoadRoots()
            ThrowIfDisposed()
            NavigateToCore(String.Empty, recordCurrent:=True)
        End Sub

        ''' <summary>
        ''' The current path is handed to the history, and recordCurrent is False so NavigateToCore
        ''' does not record it a second time as a fresh navigation; GoForward works the same way.
        ''' </summary>
        Friend Function GoBack() As Boolean
            ThrowIfDisposed()
            Dim targetPath As String = Nothing

            If Not _history.TryMoveBack(_browser.CurrentPath, targetPath) Then
                Return False
            End If

            NavigateToCore(If(targetPath, String.Empty), recordCurrent:=False)
            Return True
        End Function

        Friend Function GoForward() As Boolean
            ThrowIfDisposed()
            Dim targetPath As String = Nothing

            If Not _history.TryMoveForward(_browser.CurrentPath, targetPath) Then
                Return False
            End If

            NavigateToCore(If(targetPath, String.Empty), recordCurrent:=False)
            Return True
        End Function

        ''' <summary>
        ''' Moves one level up using the provider. When the provider reports no parent, the roots
        ''' list is shown instead. Both branches go through public methods, so the move is recorded
        ''' in history.
        ''' </summary>
        Friend Sub NavigateUp()
            ThrowIfDisposed()
            If _browser Is Nothing OrElse _browser.Provider Is Nothing Then Return
            If String.IsNullOrWhiteSpace(_browser.CurrentPath) Then Return
            Dim parentPath = _browser.Provider.GetParentPath(_browser.CurrentPath)
            If String.IsNullOrWhiteSpace(parentPath) Then
                LoadRoots()
            Else
                NavigateTo(parentPath)
            End If
        End Sub

        ''' <summary>
        ''' Reloads the current listing without touching history, and always raises StateChanged
        ''' because the selection may have changed.
        ''' </summary>
        Friend Sub RefreshItems()
            ThrowIfDisposed()

            If _browser IsNot Nothing Then
                _browser.RefreshItems()
                RaiseStateChanged()
            End If
        End Sub

        ''' <summary>
        ''' Selects the first row the browser policy allows and scrolls to it. For example, if
        ''' CanSelect rejects items 0 and 1 but accepts item 2, only index 2 ends up selected. When
        ''' no row is selectable, or the browser policy is Nothing, the selection is cleared.
        ''' </summary>
        Friend Sub SelectFirst()
            ThrowIfDisposed()

            If _browser Is Nothing Then
                Return
            End If

            If _browser.Items.Count <= 0 Then
                _browser.ClearSelection()
                Return
            End If

            For i = 0 To _browser.Items.Count - 1
                Dim item = _browser.Items(i)
                If _browserSelectionPolicy IsNot Nothing AndAlso
                   _browserSelectionPolicy.CanSelect(item) Then
                    _browser.SelectOnly(i)
                    _browser.EnsureVisible(i)
                    Return
                End If
            Next

            _browser.ClearSelection()
        End Sub

        ''' <summary>
        ''' Goes through the SaveFileName setter so StateChanged fires only when the name actually
        ''' changes; selections that are not files leave the typed name alone.
        ''' </summary>
        Friend Sub UseSelectedFileNameForSave()
            ThrowIfDisposed()

            If _options.Mode <> DRAVOLIOFilePickerMode.SaveFile Then
                Return
            End If

            Dim current = _browser.SelectedItem

            If current Is Nothing OrElse Not current.IsFile Then
                Return
            End If

            SaveFileName = current.Name
        End Sub

        ''' <summary>
        ''' Resolves InitialPath. An existing directory is opened directly, and an existing file
        ''' opens its parent directory and, in SaveFile mode, supplies the file name. Anything else,
        ''' including an exception from the provider, falls through to the roots list. Example:
        ''' "C:\Docs\report.txt" existing as a file opens the provider's parent of it and sets the
        ''' save name to "report.txt".
        ''' </summary>
        Private Sub ApplyInitialPath()
            ' Without a provider nothing can be checked, so the roots are loaded directly.
            If _browser Is Nothing OrElse _browser.Provider Is Nothing Then
                _browser?.LoadRoots()
                Return
            End If

            ' The path is trimmed before probing, so " C:\Docs " is checked as "C:\Docs".
            Dim rawPath = If(_options.InitialPath, String.Empty).Trim()

            If String.IsNullOrWhiteSpace(rawPath) Then
                _browser.LoadRoots()
                Return
            End If

            Dim provider = _browser.Provider

            Try
                If provider.DirectoryExists(rawPath) Then
                    _browser.CurrentPath = rawPath
                    Return
                End If

                If provider.FileExists(rawPath) Then
                    Dim dir = provider.GetParentPath(rawPath)
                    If Not String.IsNullOrWhiteSpace(dir) AndAlso provider.DirectoryExists(dir) Then
                        _browser.CurrentPath = dir

                        If _options.Mode = DRAVOLIOFilePickerMode.SaveFile Then
                            ' Writes the field rather than the property, because the constructor
                            ' raises StateChanged once after this method returns.
                            _saveFileName = Path.GetFileName(rawPath)
                        End If

                        Return
                    End If
                End If
            Catch ex As Exception
                ' Provider failures are swallowed here so a bad initial path does not stop the
                ' picker from opening; control then continues to LoadRoots below.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
            ex,
            Nothing,
            "ApplyInitialPath",
            "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FilePicker\Control\FilePickerController.vb",
            364)
            End Try

            _browser.LoadRoots()
        End Sub

        ''' <summary>
        ''' Central navigation step. It skips a target equal to the current path (ignoring case),
        ''' optionally records the path being left, then shows roots for an empty target or assigns
        ''' the path. Example: at "C:\Docs", NavigateTo("c:\docs") does nothing, while
        ''' NavigateTo("C:\Temp") records "C:\Docs" and then moves.
        ''' </summary>
        Private Sub NavigateToCore(path As String,
                                   recordCurrent As Boolean)
            If _browser Is Nothing Then
                Return
            End If

            Dim targetPath = If(path, String.Empty)
            Dim currentPath = If(_browser.CurrentPath, String.Empty)

            If String.Equals(currentPath, targetPath, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            If recordCurrent Then
                _history.RecordNavigation(currentPath)
            End If

            ' A whitespace-only target is treated like an empty one and loads roots instead of
            ' being assigned as a path.
            If String.IsNullOrWhiteSpace(targetPath) Then
                _browser.LoadRoots()
            Else
                _browser.CurrentPath = targetPath
            End If

            RaiseStateChanged()
        End Sub

        ''' <summary>
        ''' Any mode not listed yields a Cancelled result, matching CanAccept returning False for
        ''' it.
        ''' </summary>
        Private Function BuildResult() As DRAVOLIOFilePickerResult
            Select Case _options.Mode
                Case DRAVOLIOFilePickerMode.OpenFile
                    Return BuildOpenFileResult()
                Case DRAVOLIOFilePickerMode.PickTargets
                    Return BuildTargetsResult()
                Case DRAVOLIOFilePickerMode.SaveFile
                    Return BuildSaveFileResult()
                Case Else
                    Return DRAVOLIOFilePickerResult.Cancelled()
            End Select
        End Function

        Private Function BuildOpenFileResult() As DRAVOLIOFilePickerResult
            Dim entries = GetAcceptedSelectedEntries()

            Return DRAVOLIOFilePickerResult.FromPaths(
            entries.Select(Function(x) x.FullPath))
        End Function

        ''' <summary>
        ''' Explicit selections win. The current folder is used only when nothing selected is
        ''' returnable and the policy allows accepting the current path.
        ''' </summary>
        Private Function BuildTargetsResult() As DRAVOLIOFilePickerResult
            Dim entries = GetAcceptedSelectedEntries()

            If entries.Count > 0 Then
                Return DRAVOLIOFilePickerResult.FromPaths(
                entries.Select(Function(x) x.FullPath))
            End If

            If CanAcceptCurrentPath() Then
                Return DRAVOLIOFilePickerResult.FromPath(_browser.CurrentPath)
            End If

            Return DRAVOLIOFilePickerResult.Cancelled()
        End Function

        ''' <summary>
        ''' Validates again here, since the name or folder may have changed after CanAccept was
        ''' read. Joins the folder and the trimmed name with the provider's CombinePath; for
        ''' example, "C:\Docs" and " notes.txt " are combined as "C:\Docs" with "notes.txt".
        ''' </summary>
        Private Function BuildSaveFileResult() As DRAVOLIOFilePickerResult
            If Not CanAcceptSaveFile() Then
                Return DRAVOLIOFilePickerResult.Cancelled()
            End If

            Dim fileName = If(_saveFileName, String.Empty).Trim()
            Return DRAVOLIOFilePickerResult.FromPath(
            _browser.Provider.CombinePath(_browser.CurrentPath, fileName))
        End Function

        ''' <summary>
        ''' Narrows the browser's selection to entries the picker policy can return, skipping
        ''' Nothing items. With no picker policy the list is empty, so OpenFile mode cannot accept.
        ''' </summary>
        Private Function GetAcceptedSelectedEntries() As List(Of FileSystemEntry)
            Dim result As New List(Of FileSystemEntry)

            If _browser Is Nothing Then Return result

            For Each item In _browser.SelectedItems
                If item Is Nothing Then Continue For
                If _pickerPolicy Is Nothing Then Continue For
                If Not _pickerPolicy.CanReturn(item) Then Continue For

                result.Add(item)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Requires SaveFile mode, a provider, a non-blank current folder (so the roots list is
        ''' excluded) and a valid trimmed name. Whether the target file already exists is not
        ''' checked here.
        ''' </summary>
        Private Function CanAcceptSaveFile() As Boolean
            If _options.Mode <> DRAVOLIOFilePickerMode.SaveFile Then
                Return False
            End If

            If _browser Is Nothing Then
                Return False
            End If

            If _browser.Provider Is Nothing Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(_browser.CurrentPath) Then
                Return False
            End If

            If Not IsValidSaveFileName(If(_saveFileName, String.Empty).Trim()) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Rejects empty names, "." and "..", and any character from Path.GetInvalidFileNameChars,
        ''' which includes the directory separator, so the name cannot carry a subfolder part.
        ''' Example: "  a.txt " passes as "a.txt", while "sub/a.txt" and "." fail.
        ''' </summary>
        Private Shared Function IsValidSaveFileName(fileName As String) As Boolean
            Dim value = If(fileName, String.Empty).Trim()

            If value.Length = 0 Then
                Return False
            End If

            If String.Equals(value, ".", StringComparison.Ordinal) OrElse
                String.Equals(value, "..", StringComparison.Ordinal) Then
                Return False
            End If

            Dim invalidChars = Path.GetInvalidFileNameChars()

            If value.IndexOfAny(invalidChars) >= 0 Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Lets PickTargets accept the folder being shown when nothing is selected. The policy must
        ''' opt in, the provider must report that the folder exists, and a synthetic entry built for
        ''' it must pass CanReturn.
        ''' </summary>
        Private Function CanAcceptCurrentPath() As Boolean
            If _pickerPolicy Is Nothing OrElse Not _pickerPolicy.AcceptCurrentPathWhenNoSelection Then
                Return False
            End If

            If _browser Is Nothing OrElse String.IsNullOrWhiteSpace(_browser.CurrentPath) OrElse _browser.Provider Is Nothing Then
                Return False
            End If

            If Not _browser.Provider.DirectoryExists(_browser.CurrentPath) Then
                Return False
            End If

            Dim currentEntry As New FileSystemEntry() With {
            .Name = _browser.CurrentPath,
            .FullPath = _browser.CurrentPath,
            .EntryType = InferCurrentPathEntryType(_browser.CurrentPath)
        }

            Return _pickerPolicy.CanReturn(currentEntry)
        End Function

        ''' <summary>
        ''' Classifies the current path for the synthetic entry. Exactly three characters, with ':'
        ''' second and a trailing slash or backslash (such as "C:\" or "D:/"), is a Drive; "C:",
        ''' "C:\Docs" and blank paths are Folders.
        ''' </summary>
        Private Shared Function InferCurrentPathEntryType(path As String) As FileSystemEntryType
            If String.IsNullOrWhiteSpace(path) Then Return FileSystemEntryType.Folder

            Dim value = path.Trim()

            If value.Length = 3 AndAlso value(1) = ":"c Then
                If value.EndsWith("\", StringComparison.Ordinal) OrElse
                           value.EndsWith("/", StringComparison.Ordinal) Then
                    Return FileSystemEntryType.Drive
                End If
            End If

            Return FileSystemEntryType.Folder
        End Function

        ''' <summary>
        ''' Clones and normalizes the options on its own, so it does not depend on the instance
        ''' fields already being set. OpenFile allows file selection with the options' multi-select
        ''' setting, and SaveFile forces single file selection.
        ''' </summary>
        Private Shared Function CreateBrowserSelectionPolicy(
        options As DRAVOLIOFilePickerOptions) As DRAVOLIOFileBrowserSelectionPolicy

            Dim cloned = DRAVOLIOFilePickerOptions.SafeClone(options)
            cloned.Normalize()

            Select Case cloned.Mode
                Case DRAVOLIOFilePickerMode.OpenFile
                    Return DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(
                    cloned.AllowMultiSelect)

                Case DRAVOLIOFilePickerMode.SaveFile
                    Return DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(
                    False)

                Case DRAVOLIOFilePickerMode.PickTargets
                    Dim targetKinds = cloned.TargetKinds

                    ' When no target kinds are given, folders and drives are used, so PickTargets
                    ' does not default to nothing being selectable.
                    If targetKinds = DRAVOLIOFileSystemSelectionKinds.None Then
                        targetKinds = DRAVOLIOFileSystemSelectionKinds.Folder Or
                                 DRAVOLIOFileSystemSelectionKinds.Drive
                    End If

                    ' Each Allow flag is set only when all bits of that kind are present in
                    ' targetKinds. For example, Folder Or Drive enables folder and drive selection
                    ' and leaves files and special items off.
                    Return New DRAVOLIOFileBrowserSelectionPolicy() With {
                    .AllowMultiSelect = cloned.AllowMultiSelect,
                    .AllowFileSelection = (targetKinds And DRAVOLIOFileSystemSelectionKinds.FileItem) = DRAVOLIOFileSystemSelectionKinds.FileItem,
                    .AllowFolderSelection = (targetKinds And DRAVOLIOFileSystemSelectionKinds.Folder) = DRAVOLIOFileSystemSelectionKinds.Folder,
                    .AllowDriveSelection = (targetKinds And DRAVOLIOFileSystemSelectionKinds.Drive) = DRAVOLIOFileSystemSelectionKinds.Drive,
                    .AllowSpecialSelection = (targetKinds And DRAVOLIOFileSystemSelectionKinds.Special) = DRAVOLIOFileSystemSelectionKinds.Special
                }

                Case Else
                    Return DRAVOLIOFileBrowserSelectionPolicy.FilesOnly(
                    False)
            End Select
        End Function

        ''' <summary>
        ''' Called from the constructor; the flag makes repeated calls harmless.
        ''' </summary>
        Private Sub WireEvents()
            If _eventsWired OrElse _browser Is Nothing Then
                Return
            End If

            AddHandler _browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
            AddHandler _browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
            AddHandler _browser.ItemActivated, AddressOf OnBrowserItemActivated

            _eventsWired = True
        End Sub

        ''' <summary>
        ''' Each RemoveHandler has its own Try, so a failure removing one handler still lets the
        ''' others be removed during Dispose.
        ''' </summary>
        Private Sub UnwireEvents()
            If Not _eventsWired OrElse _browser Is Nothing Then
                Return
            End If

            Try
                RemoveHandler _browser.SelectionChanged, AddressOf OnBrowserSelectionChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
        ex,
        Nothing,
        "UnwireEvents",
        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FilePicker\Control\FilePickerController.vb",
        558)
            End Try

            Try
                RemoveHandler _browser.CurrentPathChanged, AddressOf OnBrowserCurrentPathChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
        ex,
        Nothing,
        "UnwireEvents",
        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FilePicker\Control\FilePickerController.vb",
        564)
            End Try

            Try
                RemoveHandler _browser.ItemActivated, AddressOf OnBrowserItemActivated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
        ex,
        Nothing,
        "UnwireEvents",
        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FilePicker\Control\FilePickerController.vb",
        570)
            End Try

            _eventsWired = False
        End Sub

        ''' <summary>
        ''' In SaveFile mode, selecting a file copies its name straight into the field, with no
        ''' change check. StateChanged is raised for every selection change either way.
        ''' </summary>
        Private Sub OnBrowserSelectionChanged(sender As Object, e As EventArgs)
            If _disposed Then
                Return
            End If

            If _options.Mode = DRAVOLIOFilePickerMode.SaveFile Then
                Dim current = _browser.SelectedItem

                If current IsNot Nothing AndAlso current.IsFile Then
                    _saveFileName = current.Name
                End If
            End If

            RaiseStateChanged()
        End Sub

        Private Sub OnBrowserCurrentPathChanged(sender As Object, e As EventArgs)
            If _disposed Then
                Return
            End If

            RaiseStateChanged()
        End Sub

        ''' <summary>
        ''' Navigation takes precedence: an entry the picker policy can navigate into is opened,
        ''' even in PickTargets mode where it might also be returnable. Otherwise OpenFile and
        ''' PickTargets accept the single activated entry at once, ignoring any multi-selection, and
        ''' SaveFile only copies a file's name without saving.
        ''' </summary>
        Private Sub OnBrowserItemActivated(sender As Object, e As FileSystemEntryEventArgs)
            If _disposed OrElse e Is Nothing OrElse e.Entry Is Nothing Then
                Return
            End If

            Dim entry = e.Entry

            If _pickerPolicy IsNot Nothing AndAlso
           _pickerPolicy.CanNavigateInto(entry) Then
                ' NavigateTo records history just like a user navigation; it would throw if the
                ' controller were disposed, which the check above prevents.
                NavigateTo(entry.FullPath)
                Return
            End If

            Select Case _options.Mode
                Case DRAVOLIOFilePickerMode.OpenFile
                    If entry.IsFile AndAlso
                       _pickerPolicy IsNot Nothing AndAlso
                       _pickerPolicy.CanReturn(entry) Then

                        Dim result = DRAVOLIOFilePickerResult.FromPath(entry.FullPath)
                        If result IsNot Nothing AndAlso result.Accepted Then
                            RaiseEvent Accepted(Me, New DRAVOLIOFilePickerResultEventArgs(result))
                        End If
                    End If

                Case DRAVOLIOFilePickerMode.SaveFile
                    If entry.IsFile Then
                        SaveFileName = entry.Name
                    End If

                Case DRAVOLIOFilePickerMode.PickTargets
                    If _pickerPolicy IsNot Nothing AndAlso
                       _pickerPolicy.CanReturn(entry) Then

                        Dim result = DRAVOLIOFilePickerResult.FromPath(entry.FullPath)
                        If result IsNot Nothing AndAlso result.Accepted Then
                            RaiseEvent Accepted(Me, New DRAVOLIOFilePickerResultEventArgs(result))
                        End If
                    End If
            End Select
        End Sub

        Private Sub RaiseStateChanged()
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Used by the public operations; the private event handlers check _disposed and return
        ''' instead of throwing.
        ''' </summary>
        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(FilePickerController))
            End If
        End Sub

        ''' <summary>
        ''' Sets the flag before unwiring, so browser events that arrive during teardown are
        ''' ignored, and repeated calls return immediately. Errors from disposing the browser are
        ''' swallowed.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True
            UnwireEvents()

            Try
                _browser?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
        ex,
        Nothing,
        "Dispose",
        "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FilePicker\Control\FilePickerController.vb",
        652)
            End Try
        End Sub

    End Class

End Namespace
