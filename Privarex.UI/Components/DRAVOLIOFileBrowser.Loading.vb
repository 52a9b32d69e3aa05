' Loads a folder's children off the UI thread and keeps the selection state consistent with the
' loaded items and the embedded list view. BeginAsyncItemLoad cancels any earlier load and bumps a
' generation counter under _loadGate. It then clears the items and runs the fetch, filter and sort
' on a pool task, posting the result back to the UI thread. There, CompleteAsyncItemLoad drops the
' result unless its generation and path are still current. Selection is held as a case-insensitive
' set of full paths plus a primary index; each mutation marks the cached sorted snapshot and
' signature dirty, reconciliation prunes paths that no longer match selectable items, and the
' index is pushed into the list while _syncingListSelection is raised.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading
Imports System.Threading.Tasks
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FileSystem
Imports Privarex.UI.Performance

Namespace Components

    Partial Friend NotInheritable Class DRAVOLIOFileBrowser

        ''' <summary>
        ''' Starts a cancellable background load of the children of path; a null or whitespace path
        ''' returns at once and leaves the current items and any pending load untouched.
        ''' </summary>
        Private Sub BeginAsyncItemLoad(path As String, showHidden As Boolean, filter As String)
            Dim safePath As String = If(path, String.Empty)

            If String.IsNullOrWhiteSpace(safePath) Then
                Return
            End If

            Dim generation As Integer
            Dim ct As CancellationToken
            Dim cts As CancellationTokenSource

            ' Cancelling, bumping the generation and creating the new source happen together under
            ' the lock, so an older load's completion compares against the new generation and is
            ' discarded; e.g. if load 3 is running and this call makes the generation 4, load 3's
            ' completion sees 3 <> 4 and returns.
            SyncLock _loadGate
                CancelPendingItemLoadNoLock()
                _loadGeneration += 1
                generation = _loadGeneration
                cts = New CancellationTokenSource()
                _loadCancellation = cts
                _isLoadingItems = True
            End SyncLock

            ' The visible items are cleared right away, so the list shows empty while loading
            ' rather than the previous folder's entries.
            _items.Clear()
            PopulateListFromItems()
            SafeInvalidate()

            ' Captured into a local so the task body and Task.Run use this load's token, not
            ' whatever _loadCancellation holds by the time they run.
            ct = cts.Token
            DRAVOLIOPerformanceSystem.RecordAsyncLoadStarted()

            ' Passing ct to Task.Run means that if the load is cancelled before the task starts,
            ' the body does not run at all.
            Task.Run(Sub()
                         Dim loadedChildren As List(Of FileSystemEntry) = Nothing
                         Dim loadCanceled As Boolean = False

                         Try
                             ct.ThrowIfCancellationRequested()

                             ' The parent is built as a folder entry from the path string alone,
                             ' because the children loader takes an entry rather than a path.
                             Dim parentEntry As New FileSystemEntry() With {
                .Name = safePath,
                .FullPath = safePath,
                .EntryType = FileSystemEntryType.Folder
            }

                             loadedChildren = _childrenLoader.GetChildren(parentEntry, showHidden, ct)
                             ' Checked again after the fetch so that a load superseded during
                             ' enumeration skips filtering and sorting.
                             ct.ThrowIfCancellationRequested()
                             loadedChildren = ApplyFilter(loadedChildren, filter)

                             ' Folder-like entries come before everything else, then entries sort
                             ' by name in the current culture ignoring case; e.g. folder "zeta"
                             ' sorts before file "alpha", and "B.txt" comes after "a.txt".
                             loadedChildren = loadedChildren.
                    OrderBy(Function(x) If(x.IsFolderLike, 0, 1)).
                    ThenBy(Function(x) x.Name, StringComparer.CurrentCultureIgnoreCase).
                    ToList()

                             ' A final check so that a load cancelled during the sort is recorded
                             ' as cancelled rather than completed.
                             ct.ThrowIfCancellationRequested()
                             DRAVOLIOPerformanceSystem.RecordAsyncLoadCompleted()

                         Catch ex As OperationCanceledException
                             ' The flag makes CompleteAsyncItemLoad return without touching the
                             ' items, whatever loadedChildren holds at this point.
                             loadCanceled = True
                             DRAVOLIOPerformanceSystem.RecordAsyncLoadCancelled()
                         Catch ex As Exception
                             ' Any other failure is swallowed and replaced with an empty list, so
                             ' the folder shows as empty instead of the exception escaping the
                             ' pool thread.
                             DRAVOLIOPerformanceSystem.RecordAsyncLoadFailed()
                             DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
                             loadedChildren = New List(Of FileSystemEntry)()
                         End Try

                         ' The completion is posted in every outcome the body reaches, including
                         ' cancellation and failure, so the UI-thread side decides what to keep.
                         PostToUi(Sub()
                                      CompleteAsyncItemLoad(generation, safePath, loadedChildren, loadCanceled)
                                  End Sub)
                     End Sub, ct)
        End Sub

        ''' <summary>
        ''' Runs on the UI thread. It applies a finished load only if the control is not disposed,
        ''' the load's generation is still the latest, it was not cancelled, and the browser still
        ''' shows the same path.
        ''' </summary>
        Private Sub CompleteAsyncItemLoad(generation As Integer,
                                          path As String,
                                          children As List(Of FileSystemEntry),
                                          canceled As Boolean)
            If _disposedLocal Then
                Return
            End If

            SyncLock _loadGate
                If generation <> _loadGeneration Then
                    Return
                End If

                ' A cancelled load changes nothing, even when its generation still matches.
                If canceled Then
                    Return
                End If

                ' Only the current, successful load clears the loading flag and disposes its own
                ' token source.
                _isLoadingItems = False

                If _loadCancellation IsNot Nothing Then
                    _loadCancellation.Dispose()
                    _loadCancellation = Nothing
                End If
            End SyncLock

            ' Guard: path may have changed before this completion arrived
            If Not String.Equals(_currentPath, path, StringComparison.OrdinalIgnoreCase) Then
                ' The comparison is case-insensitive, matching how the CurrentPath setter detects
                ' an unchanged path.
                Return
            End If

            ' Items are replaced wholesale; a null children list yields an empty folder.
            _items.Clear()

            If children IsNot Nothing Then
                _items.AddRange(children)
            End If

            ' Reconciling before repopulating drops selected paths that are missing from the new
            ' folder and re-points the index into the new items. Its own notification is off
            ' because SelectionChanged is raised below whether or not the selection changed.
            ReconcileSelectionWithItems(False)
            PopulateListFromItems()
            SyncListSelectionFromSelectionState()
            RaiseEvent ItemsChanged(Me, EventArgs.Empty)
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Cancels any running load and also bumps the generation, so a completion already queued
        ''' to the UI thread is rejected as well.
        ''' </summary>
        Private Sub CancelPendingItemLoad()
            SyncLock _loadGate
                CancelPendingItemLoadNoLock()
                _loadGeneration += 1
                _isLoadingItems = False
            End SyncLock
        End Sub

        ''' <summary>
        ''' Expects the caller to hold _loadGate. The source is detached from the field before
        ''' cancelling so it is cancelled and disposed at most once, and exceptions from either step
        ''' are swallowed.
        ''' </summary>
        Private Sub CancelPendingItemLoadNoLock()
            Dim cts = _loadCancellation
            _loadCancellation = Nothing

            If cts Is Nothing Then
                Return
            End If

            Try
                cts.Cancel()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex)
            Finally
                Try
                    cts.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Marshals an action to the UI thread through the runtime services. If they are absent or
        ''' PostToUiThread returns False, the action is reported as dropped instead of being run on
        ''' the calling thread.
        ''' </summary>
        Private Sub PostToUi(action As Action)
            If action Is Nothing Then
                Return
            End If

            If _runtimeServices IsNot Nothing AndAlso _runtimeServices.PostToUiThread(action, "DRAVOLIOFileBrowser.AsyncCompletion") Then
                Return
            End If

            DRAVOLIOControlRuntimeServices.ReportDroppedUiPostWithoutFallback(
            "DRAVOLIOFileBrowser.AsyncCompletion",
            "File browser async completion was dropped because the owning host UI dispatcher was unavailable; stale SynchronizationContext fallback is not permitted.")
        End Sub

        ''' <summary>
        ''' Moves to the provider's parent path; when the provider returns no parent, the computer
        ''' roots are shown instead.
        ''' </summary>
        Friend Sub NavigateUp()
            If _provider Is Nothing OrElse String.IsNullOrWhiteSpace(_currentPath) Then
                Return
            End If

            Dim parent As String = _provider.GetParentPath(_currentPath)

            If String.IsNullOrWhiteSpace(parent) Then
                LoadRoots()
                Return
            End If

            ' Assigning through the property normalizes the path, clears the selection and starts
            ' a reload.
            CurrentPath = parent
        End Sub

        ''' <summary>
        ''' -1 means "clear selection"; any other out-of-range index is ignored.
        ''' </summary>
        Friend Sub SelectIndex(index As Integer)
            If index < -1 OrElse index >= _items.Count Then
                Return
            End If

            If index = -1 Then
                ClearSelection()
                Return
            End If

            SelectOnly(index)
        End Sub

        ''' <summary>
        ''' Makes index the sole selection. An item the policy cannot select, or one without a full
        ''' path, is ignored without clearing the existing selection.
        ''' </summary>
        Friend Sub SelectOnly(index As Integer)
            If index < 0 OrElse index >= _items.Count Then
                Return
            End If

            Dim item = _items(index)

            If item Is Nothing OrElse Not CanSelect(item) Then
                Return
            End If

            Dim changed As Boolean = False
            Dim itemPath As String = If(item.FullPath, String.Empty)

            If String.IsNullOrWhiteSpace(itemPath) Then
                Return
            End If

            ' The set is rewritten only when it differs, so reselecting the item that is already
            ' the sole selection raises no event.
            If _selectedPaths.Count <> 1 OrElse Not _selectedPaths.Contains(itemPath) Then
                _selectedPaths.Clear()
                _selectedPaths.Add(itemPath)
                changed = True
            End If

            If _selectedIndex <> index Then
                _selectedIndex = index
                changed = True
            End If

            If changed Then
                MarkFileBrowserSelectionSnapshotDirty()
            End If

            ' The list is resynced even when nothing changed, so a list selection that drifted
            ' from the state is pulled back.
            SyncListSelectionFromSelectionState()

            If changed Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' In single-select mode this acts like selecting the item alone; in multi-select mode it
        ''' adds or removes the item's path and always counts as a change.
        ''' </summary>
        Friend Sub ToggleSelection(index As Integer)
            If index < 0 OrElse index >= _items.Count Then
                Return
            End If

            Dim item = _items(index)

            If item Is Nothing OrElse Not CanSelect(item) Then
                Return
            End If

            Dim changed As Boolean = False
            Dim itemPath As String = If(item.FullPath, String.Empty)

            If String.IsNullOrWhiteSpace(itemPath) Then
                Return
            End If

            If _selectionPolicy Is Nothing OrElse Not _selectionPolicy.AllowMultiSelect Then
                If _selectedPaths.Count <> 1 OrElse Not _selectedPaths.Contains(itemPath) Then
                    _selectedPaths.Clear()
                    _selectedPaths.Add(itemPath)
                    changed = True
                End If
            Else
                If _selectedPaths.Contains(itemPath) Then
                    _selectedPaths.Remove(itemPath)
                Else
                    _selectedPaths.Add(itemPath)
                End If

                changed = True
            End If

            If changed Then
                MarkFileBrowserSelectionSnapshotDirty()
            End If

            ' Reconcile recomputes _selectedIndex as the first item in list order whose path is
            ' selected. E.g. with items [a,b,c], toggling c gives index 2, then toggling a gives
            ' 0, then toggling a off gives 2 again.
            ReconcileSelectionWithItems(False)
            SyncListSelectionFromSelectionState()

            If changed Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' ClearSelectionInternal raises SelectionChanged itself; the list sync and redraw happen
        ''' only when something was actually selected.
        ''' </summary>
        Friend Sub ClearSelection()
            If ClearSelectionInternal(True) Then
                SyncListSelectionFromSelectionState()
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Tests by full path, so it reflects the path set rather than _selectedIndex.
        ''' </summary>
        Friend Function IsSelected(index As Integer) As Boolean
            If index < 0 OrElse index >= _items.Count Then
                Return False
            End If

            Dim item = _items(index)

            If item Is Nothing Then
                Return False
            End If

            Return _selectedPaths.Contains(If(item.FullPath, String.Empty))
        End Function

        ''' <summary>
        ''' Writes the list's selected index with _syncingListSelection raised so the change is
        ''' flagged as coming from the browser; the browser's own selection state is not touched.
        ''' </summary>
        Friend Sub EnsureVisible(index As Integer)
            If index < 0 OrElse index >= _items.Count Then
                Return
            End If

            If _list Is Nothing Then
                Return
            End If

            If _list.SelectedIndex = index Then
                Return
            End If

            _syncingListSelection = True

            Try
                _list.SelectedIndex = index
            Finally
                _syncingListSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' Finds the list row whose Tag is this exact entry instance (reference equality, not
        ''' path), focuses the list and starts an inline rename on that row. Returns False if the
        ''' entry is not renameable or no row matches.
        ''' </summary>
        Friend Function BeginInlineRenameEntry(entry As FileSystemEntry) As Boolean
            If entry Is Nothing OrElse _list Is Nothing OrElse Not CanInlineRename(entry) Then
                Return False
            End If

            For Each item In _list.Items
                Dim fileItem = TryCast(item?.Tag, FileSystemEntry)
                If item Is Nothing OrElse Not ReferenceEquals(fileItem, entry) Then
                    Continue For
                End If

                RequestFocus(_list)
                Return _list.BeginInlineRename(item, True)
            Next

            Return False
        End Function

        ''' <summary>
        ''' Rebuilds the selection state from the list's current selection, the reverse direction of
        ''' SyncListSelectionFromSelectionState. SelectionChanged is raised only when the
        ''' index-plus-paths signature differs from before.
        ''' </summary>
        Private Sub RebuildSelectionFromList()
            If _list Is Nothing Then
                Return
            End If

            ' Taken before clearing so that the comparison at the end detects real changes only.
            Dim beforeSignature As String = BuildSelectionSignature()

            _selectedPaths.Clear()
            _selectedIndex = -1
            MarkFileBrowserSelectionSnapshotDirty()

            Dim selectedListItems = _list.SelectedItems

            If _selectionPolicy Is Nothing OrElse Not _selectionPolicy.AllowMultiSelect Then
                Dim selectedListItem = _list.SelectedItem

                If selectedListItem IsNot Nothing Then
                    Dim selectedEntry = TryCast(selectedListItem.Tag, FileSystemEntry)
                    ' The index follows the list row even when the policy rejects the entry; only
                    ' selectable entries with a full path enter the path set.
                    Dim selectedIndex = _items.IndexOf(selectedEntry)

                    If selectedEntry IsNot Nothing AndAlso selectedIndex >= 0 Then
                        _selectedIndex = selectedIndex

                        If CanSelect(selectedEntry) AndAlso Not String.IsNullOrWhiteSpace(selectedEntry.FullPath) Then
                            _selectedPaths.Add(selectedEntry.FullPath)
                        End If
                    End If
                End If

                ' In single-select mode, a multi-row list selection is collapsed back to the one
                ' recorded index.
                If selectedListItems IsNot Nothing AndAlso selectedListItems.Count > 1 Then
                    SyncListSelectionFromSelectionState()
                End If
            Else
                If selectedListItems IsNot Nothing Then
                    For Each listItem In selectedListItems
                        Dim entry = TryCast(listItem.Tag, FileSystemEntry)
                        Dim index = _items.IndexOf(entry)
                        If entry Is Nothing OrElse index < 0 Then
                            Continue For
                        End If

                        ' The first usable row in the list's selected-items order becomes the
                        ' primary index.
                        If _selectedIndex < 0 Then
                            _selectedIndex = index
                        End If

                        If CanSelect(entry) AndAlso Not String.IsNullOrWhiteSpace(entry.FullPath) Then
                            _selectedPaths.Add(entry.FullPath)
                        End If
                    Next
                End If
            End If

            ' Ensures BuildSelectionSignature recomputes from the rebuilt state instead of
            ' returning a cached value.
            MarkFileBrowserSelectionSnapshotDirty()
            If Not String.Equals(beforeSignature, BuildSelectionSignature(), StringComparison.Ordinal) Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
                SafeInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' The flag is raised for the whole call and reset in Finally, so it cannot stay set if the
        ''' list throws.
        ''' </summary>
        Private Sub SyncListSelectionFromSelectionState()
            If _list Is Nothing Then
                Return
            End If

            _syncingListSelection = True

            Try
                SyncListSelectionFromSelectionStateCore()
            Finally
                _syncingListSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' Only the primary index is pushed into the list; other selected paths in multi-select
        ''' mode are not applied to the list here.
        ''' </summary>
        Private Sub SyncListSelectionFromSelectionStateCore()
            If _list Is Nothing Then
                Return
            End If

            If _selectedIndex >= 0 AndAlso _selectedIndex < _items.Count Then
                _list.SelectedIndex = _selectedIndex
            Else
                _list.SelectedIndex = -1
            End If
        End Sub

        ''' <summary>
        ''' Only drive and folder entries that have a full path can be renamed inline.
        ''' </summary>
        Private Shared Function CanInlineRename(item As FileSystemEntry) As Boolean
            If item Is Nothing Then
                Return False
            End If

            Return (item.EntryType = FileSystemEntryType.Drive OrElse item.EntryType = FileSystemEntryType.Folder) AndAlso
               Not String.IsNullOrWhiteSpace(item.FullPath)
        End Function

        ''' <summary>
        ''' With no policy nothing is selectable; otherwise the policy decides.
        ''' </summary>
        Private Function CanSelect(item As FileSystemEntry) As Boolean
            If item Is Nothing Then
                Return False
            End If

            If _selectionPolicy Is Nothing Then
                Return False
            End If

            Return _selectionPolicy.CanSelect(item)
        End Function

        ''' <summary>
        ''' Returns whether anything was selected. Callers pass False when they raise
        ''' SelectionChanged themselves afterwards.
        ''' </summary>
        Private Function ClearSelectionInternal(notifySelectionChanged As Boolean) As Boolean
            Dim changed = _selectedPaths.Count > 0 OrElse _selectedIndex <> -1

            _selectedPaths.Clear()
            _selectedIndex = -1
            If changed Then
                MarkFileBrowserSelectionSnapshotDirty()
            End If

            If changed AndAlso notifySelectionChanged Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If

            Return changed
        End Function

        ''' <summary>
        ''' Brings the selection back in line with _items in three steps. First it keeps only
        ''' selected paths that match a current selectable item. Next it trims to one path when
        ''' multi-select is off. Last it sets the index to the first item whose path is still
        ''' selected, or -1.
        ''' </summary>
        Private Sub ReconcileSelectionWithItems(notifySelectionChanged As Boolean)
            Dim changed As Boolean = False

            If _selectedPaths.Count > 0 Then
                ' Uses the same case-insensitive comparer as _selectedPaths so that SetEquals
                ' compares like with like.
                Dim reconciledSelectedPaths As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

                For Each item In _items
                    If item Is Nothing Then
                        Continue For
                    End If

                    Dim itemPath As String = If(item.FullPath, String.Empty)

                    If Not String.IsNullOrWhiteSpace(itemPath) AndAlso
                   _selectedPaths.Contains(itemPath) AndAlso
                   CanSelect(item) Then
                        reconciledSelectedPaths.Add(itemPath)
                    End If
                Next

                ' Reconciled paths are drawn from the selected set, so a smaller count already
                ' shows that some paths were dropped.
                If reconciledSelectedPaths.Count <> _selectedPaths.Count OrElse Not _selectedPaths.SetEquals(reconciledSelectedPaths) Then
                    _selectedPaths.Clear()

                    For Each path In reconciledSelectedPaths
                        _selectedPaths.Add(path)
                    Next

                    changed = True
                    MarkFileBrowserSelectionSnapshotDirty()
                End If
            End If

            If _selectionPolicy Is Nothing OrElse Not _selectionPolicy.AllowMultiSelect Then
                If _selectedPaths.Count > 1 Then
                    ' Keeps the primary index's path if it is selected, otherwise the first
                    ' selected path in item order.
                    Dim primaryPath As String = GetPrimarySelectedPath()
                    _selectedPaths.Clear()

                    If Not String.IsNullOrWhiteSpace(primaryPath) Then
                        _selectedPaths.Add(primaryPath)
                    End If

                    changed = True
                    MarkFileBrowserSelectionSnapshotDirty()
                End If
            End If

            ' E.g. items [a,b,c] with paths {c} give index 2; an empty path set gives -1.
            Dim rebuiltIndex As Integer = -1

            If _selectedPaths.Count > 0 Then
                For i As Integer = 0 To _items.Count - 1
                    Dim item = _items(i)
                    If item Is Nothing Then
                        Continue For
                    End If

                    If _selectedPaths.Contains(If(item.FullPath, String.Empty)) Then
                        rebuiltIndex = i
                        Exit For
                    End If
                Next
            End If

            If _selectedIndex <> rebuiltIndex Then
                _selectedIndex = rebuiltIndex
                changed = True
                MarkFileBrowserSelectionSnapshotDirty()
            End If

            If notifySelectionChanged AndAlso changed Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' Prefers the item at _selectedIndex when its path is in the set, otherwise the first item
        ''' in list order whose path is selected. Returns an empty string when none match, which
        ''' callers treat as nothing to keep.
        ''' </summary>
        Private Function GetPrimarySelectedPath() As String
            If _selectedIndex >= 0 AndAlso _selectedIndex < _items.Count Then
                Dim selectedItem = _items(_selectedIndex)
                If selectedItem IsNot Nothing Then
                    Dim selectedPath As String = If(selectedItem.FullPath, String.Empty)
                    If _selectedPaths.Contains(selectedPath) Then
                        Return selectedItem.FullPath
                    End If
                End If
            End If

            For Each item In _items
                If item Is Nothing Then
                    Continue For
                End If

                Dim itemPath As String = If(item.FullPath, String.Empty)
                If _selectedPaths.Contains(itemPath) Then
                    Return item.FullPath
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Returns a cached read-only copy of the selected paths, rebuilt only after
        ''' MarkFileBrowserSelectionSnapshotDirty. Blanks are skipped and the rest are sorted
        ''' case-insensitively, so the order does not depend on hash set enumeration.
        ''' </summary>
        Private Function EnsureSelectedPathSnapshot() As IReadOnlyList(Of String)
            If Not _selectedPathsSnapshotDirty Then
                Return _selectedPathsSnapshot
            End If

            Dim snapshot As New List(Of String)(_selectedPaths.Count)
            For Each pathValue In _selectedPaths
                If String.IsNullOrWhiteSpace(pathValue) Then
                    Continue For
                End If

                snapshot.Add(pathValue)
            Next

            snapshot.Sort(StringComparer.OrdinalIgnoreCase)
            _selectedPathsSnapshot = snapshot.AsReadOnly()
            _selectedPathsSnapshotDirty = False
            Return _selectedPathsSnapshot
        End Function

        ''' <summary>
        ''' Both caches are invalidated together because the signature is built from the path
        ''' snapshot.
        ''' </summary>
        Private Sub MarkFileBrowserSelectionSnapshotDirty()
            _selectedPathsSnapshotDirty = True
            _selectionSignatureDirty = True
        End Sub

        Private Function BuildSelectionSignature() As String
            If Not _selectionSignatureDirty Then
                Return _selectionSignatureSnapshot
            End If

            ' E.g. index 1 with paths {b.txt, A.txt} gives "1|A.txt;b.txt".
            _selectionSignatureSnapshot = $"{_selectedIndex}|{String.Join(";", EnsureSelectedPathSnapshot())}"
            _selectionSignatureDirty = False
            Return _selectionSignatureSnapshot
        End Function
    End Class

End Namespace
