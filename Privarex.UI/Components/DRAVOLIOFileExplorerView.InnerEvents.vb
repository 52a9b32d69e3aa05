' Connects events from the inner tree, list, command bar and coordinator to the view's own events,
' its navigation methods and its focus controller. Tree and list activation follow one rule:
' external shell locations open outside the view, folders are navigated into, and other items are
' announced through ExplorerItemActivated. That announcement is guarded by _activationInProgress,
' so only one can be pending at a time, and it is posted to the current SynchronizationContext
' when there is one. An inline rename commit runs through TryRenameItem, and a refusal both
' cancels the edit with a message and raises InlineRenameFailed.
Option Strict On
Option Explicit On

Imports System
Imports System.Diagnostics
Imports System.Threading
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Icons

Namespace Components

Partial Public NotInheritable Class DRAVOLIOFileExplorerView

    ''' <summary>
    ''' The coordinator decides whether the tree selection changed the current folder, and only then
    ''' are the folder and navigation events raised. SelectedItemChanged is raised on every tree
    ''' selection change either way.
    ''' </summary>
    Private Sub OnTreeSelectionChanged(sender As Object, e As EventArgs)
        If _coordinator.TryHandleTreeSelectionChanged() Then
            RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        End If

        RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Private Sub OnTreeNodeActivated(sender As Object, e As EventArgs)
        Dim node = _tree.SelectedNode
        If node Is Nothing Then
            Return
        End If

        ' Only folder nodes respond to activation in the tree. Other nodes are ignored here.
        Dim item = TryCast(node.Tag, DRAVOLIOFileExplorerItem)
        If item Is Nothing OrElse Not item.IsFolder Then
            Return
        End If

        NavigateToFolder(item)
    End Sub

    Private Sub OnListItemContextMenuRequested(sender As Object, e As DRAVOLIOListViewItemContextMenuRequestedEventArgs)
        If e Is Nothing OrElse e.Item Is Nothing Then
            Return
        End If

        ' A row whose Tag is not a DRAVOLIOFileExplorerItem raises nothing. The anchor rectangle
        ' and the point are passed on unchanged for placing the menu.
        Dim item = TryCast(e.Item.Tag, DRAVOLIOFileExplorerItem)
        If item Is Nothing Then
            Return
        End If

        RaiseEvent ItemContextMenuRequested(
            Me,
            New DRAVOLIOFileExplorerItemContextMenuRequestedEventArgs(item, e.AnchorRectPx, e.PointPx))
    End Sub

    Private Sub OnListEmptySpaceContextMenuRequested(sender As Object, e As DRAVOLIOListViewEmptySpaceContextMenuRequestedEventArgs)
        If e Is Nothing Then
            Return
        End If

        RaiseEvent EmptySpaceContextMenuRequested(
            Me,
            New DRAVOLIOFileExplorerEmptySpaceContextMenuRequestedEventArgs(e.AnchorRectPx, e.PointPx))
    End Sub

    ''' <summary>
    ''' Setting e.Cancel marks the commit as refused. e.ErrorMessage is never left blank, because it
    ''' falls back to "Rename failed.".
    ''' </summary>
    Private Sub OnListInlineRenameCommitted(sender As Object, e As DRAVOLIOListViewInlineRenameCommittedEventArgs)
        If e Is Nothing OrElse e.Item Is Nothing Then
            Return
        End If

        Dim item = TryCast(e.Item.Tag, DRAVOLIOFileExplorerItem)
        If item Is Nothing Then
            e.Cancel = True
            e.ErrorMessage = "The selected item is no longer available."
            Return
        End If

        Dim errorMessage = String.Empty
        If Not TryRenameItem(item, e.NewText, errorMessage) Then
            e.Cancel = True
            e.ErrorMessage = If(String.IsNullOrWhiteSpace(errorMessage), "Rename failed.", errorMessage)
            RaiseEvent InlineRenameFailed(
                Me,
                New DRAVOLIOFileExplorerInlineRenameFailedEventArgs(
                    item,
                    e.NewText,
                    e.ErrorMessage))
        End If
    End Sub

    Private Sub OnListSelectionChanged(sender As Object, e As EventArgs)
        RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Mirrors OpenItem, but takes the item from the coordinator's current list selection and
    ''' returns early when the view is disposed or disabled.
    ''' </summary>
    Private Sub OnListItemActivated(sender As Object, e As EventArgs)
        If _isDisposed OrElse Not Enabled Then
            Return
        End If

        Dim item = _coordinator.GetSelectedListModel()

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
    ''' Interlocked.Exchange stores 1 and returns the previous value. A second activation that
    ''' arrives while one is pending therefore sees 1 and is dropped. RaiseExplorerItemActivated
    ''' resets the flag to 0 in its Finally.
    ''' </summary>
    Private Sub BeginSafeFileActivation(model As DRAVOLIOFileExplorerItem)
        If _isDisposed OrElse model Is Nothing Then
            Return
        End If

        If Interlocked.Exchange(_activationInProgress, 1) = 1 Then
            Return
        End If

        Dim snapshot = model
        ' When a SynchronizationContext exists, such as a WinForms UI thread, the event is queued
        ' and raised later. Without one, the event is raised at once on this thread.
        Dim syncContext = SynchronizationContext.Current
        If syncContext IsNot Nothing Then
            syncContext.Post(Sub(state)
                                 RaiseExplorerItemActivated(snapshot)
                             End Sub, Nothing)
            Return
        End If

        RaiseExplorerItemActivated(snapshot)
    End Sub

    ''' <summary>
    ''' Disposal is checked again because a posted call can run after the view is gone. The Finally
    ''' clears the in-progress flag even when the view is disposed or a handler throws, so later
    ''' activations are not blocked.
    ''' </summary>
    Private Sub RaiseExplorerItemActivated(snapshot As DRAVOLIOFileExplorerItem)
        Try
            If _isDisposed Then
                Return
            End If

            RaiseEvent ExplorerItemActivated(Me, New DRAVOLIOFileExplorerItemActivatedEventArgs(snapshot))
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(RaiseExplorerItemActivated))
        Finally
            Interlocked.Exchange(_activationInProgress, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Starts the system location that matches IconKind. Any other kind does nothing, and start
    ''' failures are swallowed.
    ''' </summary>
    Private Shared Sub OpenExternalShellFolder(model As DRAVOLIOFileExplorerItem)
        If model Is Nothing Then Return

        Try
            Select Case model.IconKind
                Case DRAVOLIOIconObjectKind.RecycleBin
                    Process.Start(New ProcessStartInfo() With {
                        .FileName = "explorer.exe",
                        .Arguments = "shell:RecycleBinFolder",
                        .UseShellExecute = True
                    })
                Case DRAVOLIOIconObjectKind.ControlPanel
                    Process.Start(New ProcessStartInfo() With {
                        .FileName = "control.exe",
                        .UseShellExecute = True
                    })
                Case DRAVOLIOIconObjectKind.Network
                    Process.Start(New ProcessStartInfo() With {
                        .FileName = "explorer.exe",
                        .Arguments = "shell:NetworkPlacesFolder",
                        .UseShellExecute = True
                    })
            End Select
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(OpenExternalShellFolder))
        End Try
    End Sub

    Private Sub OnBackClick(sender As Object, e As EventArgs)
        GoBack()
    End Sub

    Private Sub OnForwardClick(sender As Object, e As EventArgs)
        GoForward()
    End Sub

    Private Sub OnUpClick(sender As Object, e As EventArgs)
        NavigateUp()
    End Sub

    Private Sub OnRefreshClick(sender As Object, e As EventArgs)
        RefreshCurrentFolder()
    End Sub

    ''' <summary>
    ''' NavigationStateChanged is raised only when the coordinator reports that the query actually
    ''' changed.
    ''' </summary>
    Private Sub OnCommandBarSearchTextChanged(sender As Object, e As EventArgs)
        If _coordinator.SetSearchQuery(_commandBar.SearchText) Then
            RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End If
    End Sub

    Private Sub OnCommandBarGotFocus(sender As Object, e As EventArgs)
        _focusController.NotifyCommandBarGotFocus()
    End Sub

    Private Sub OnTreeGotFocus(sender As Object, e As EventArgs)
        _focusController.NotifyTreeGotFocus()
    End Sub

    ''' <summary>
    ''' The coordinator raises this when a folder finishes loading asynchronously. The folder and
    ''' navigation events are raised again so listeners see the loaded contents, unless the view is
    ''' already disposed.
    ''' </summary>
    Private Sub OnCoordinatorFolderAsyncLoadCompleted(sender As Object, e As EventArgs)
        If _isDisposed Then
            Return
        End If

        RaiseEvent CurrentFolderChanged(Me, EventArgs.Empty)
        RaiseEvent NavigationStateChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    Private Sub OnListGotFocus(sender As Object, e As EventArgs)
        _focusController.NotifyListGotFocus()
    End Sub

End Class

End Namespace
