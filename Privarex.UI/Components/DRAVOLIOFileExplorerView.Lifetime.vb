Option Strict On
Option Explicit On

Imports System
Imports Privarex.UI.Diagnostics

Namespace Components

Partial Public NotInheritable Class DRAVOLIOFileExplorerView

    ''' <summary>
    ''' The flag is set before any cleanup, so a posted activation or async load completion arriving
    ''' during disposal returns early.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Once this is set, ExecuteItemContextMenuCommand, ExecuteBackgroundContextMenuCommand and
        ' BeginInlineRenameItem return without acting, and TryRenameItem fails with "File Explorer
        ' is not available." Those calls can still arrive from posted work after disposal has
        ' begun.
        _isDisposed = True

        ' Every step has its own Try, so one failing unhook or dispose does not skip the rest.
        ' Failures are swallowed.
        If disposing Then
            ' This block runs only when disposing is True. With False the method only sets the
            ' flag and goes on to MyBase.Dispose, leaving the handlers, the coordinator and the
            ' children as they are.
            Try
                ' Unhooked before the coordinator is disposed, so a completion raised during its
                ' disposal does not reach the view.
                RemoveHandler _coordinator.FolderAsyncLoadCompleted, AddressOf OnCoordinatorFolderAsyncLoadCompleted
            Catch ex As Exception
                ' Every Catch in this method passes the same source name, Dispose, whichever step
                ' threw.
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                ' The coordinator was built with _tree and _list and is disposed here while both
                ' panes still exist, before their own Dispose calls below.
                _coordinator.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                ' The handlers attached in New are removed here, grouped by source: the two tree
                ' events, the six list events, the six command bar events, then the GotFocus
                ' handlers of the command bar, tree and list. Their order differs from the order
                ' in New, which has no effect, since each RemoveHandler stands alone.
                RemoveHandler _tree.NodeActivated, AddressOf OnTreeNodeActivated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _tree.SelectedNodeChanged, AddressOf OnTreeSelectionChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _list.ItemActivated, AddressOf OnListItemActivated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _list.ColumnHeaderClicked, AddressOf OnListColumnHeaderClicked
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _list.ItemContextMenuRequested, AddressOf OnListItemContextMenuRequested
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _list.EmptySpaceContextMenuRequested, AddressOf OnListEmptySpaceContextMenuRequested
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _list.InlineRenameCommitted, AddressOf OnListInlineRenameCommitted
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _commandBar.BackRequested, AddressOf OnBackClick
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _commandBar.ForwardRequested, AddressOf OnForwardClick
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _commandBar.UpRequested, AddressOf OnUpClick
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _commandBar.RefreshRequested, AddressOf OnRefreshClick
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _commandBar.SearchTextChanged, AddressOf OnCommandBarSearchTextChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _commandBar.ViewRequested, AddressOf OnViewRequested
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _commandBar.GotFocus, AddressOf OnCommandBarGotFocus
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _tree.GotFocus, AddressOf OnTreeGotFocus
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                RemoveHandler _list.GotFocus, AddressOf OnListGotFocus
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try

            ' Children are disposed only after all their handlers have been removed.
            Try
                _splitterControl.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                _tree.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                ' After this call _list is a disposed object, but the _isDisposed check at the top
                ' of BeginInlineRenameItem returns before that method walks _list.Items.
                _list.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
            Try
                _commandBar.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
        End If

        ' Always reached, including when disposing is False.
        MyBase.Dispose(disposing)
    End Sub

End Class

End Namespace
