Imports System
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

    Partial Friend NotInheritable Class DRAVOLIOFileBrowser

        ''' <summary>
        ''' Returning True lets the browser take focus, which OnGotKeyboardFocus then hands on to
        ''' the list.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Focus is forwarded so keyboard input reaches the list rows.
        ''' </summary>
        Protected Overrides Sub OnGotKeyboardFocus()
            ' The base handler runs before focus moves on to the list.
            MyBase.OnGotKeyboardFocus()

            If _list IsNot Nothing Then
                RequestFocus(_list)
            End If
        End Sub

        ''' <summary>
        ''' Draws nothing itself. It lays out the list on each render and falls back to pixelBounds
        ''' when the layout bounds are degenerate.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas,
                                       ctx As DRAVOLIOThemeContext,
                                       pixelBounds As SKRect)
            ' A missing canvas or theme context skips layout for this frame.
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            ' Bounds of half a pixel or less in either dimension are treated as empty, and the
            ' list keeps its previous layout.
            If pixelBounds.Width <= 0.5F OrElse pixelBounds.Height <= 0.5F Then
                Return
            End If

            ' The same scale is used to fetch the content bounds and by ApplyListLayout to convert
            ' them to DIPs.
            Dim scale = PixelSnap.SafeDpi(ctx.Dpi)

            Dim layoutBounds = GetLayoutContentBoundsPxInternal(scale)

            If layoutBounds.Width <= 0.5F OrElse layoutBounds.Height <= 0.5F Then
                layoutBounds = pixelBounds
            End If

            ' Layout is re-applied on every render, so bounds changes take effect once
            ' OnBoundsChanged causes a redraw.
            ApplyListLayout(layoutBounds, scale)
        End Sub

        Protected Overrides Function HitTest(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then
                Return False
            End If

            ' ptPx is compared directly with the pixel hit bounds, so both must be in the same
            ' pixel space.
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Invalidating makes Render run again, which re-applies the list layout for the new
        ''' bounds.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            SafeInvalidate()
        End Sub

        ''' <summary>
        ''' The flag is set before cancelling so queued completions bail out. Each cleanup step is
        ''' guarded separately so one failure does not skip the rest.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            _disposedLocal = True
            ' Pending loads are cancelled on both the disposing and non-disposing paths.
            CancelPendingItemLoad()

            ' The list is touched only when disposing is True.
            If disposing Then
                Try
                    ' These five removals mirror the subscriptions made in ConfigureList.
                    RemoveHandler _list.SelectedIndexChanged, AddressOf OnListSelectionChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _list.ItemActivated, AddressOf OnListItemActivated
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    RemoveHandler _list.ItemContextMenuRequested, AddressOf OnListItemContextMenuRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
                Try
                    RemoveHandler _list.EmptySpaceContextMenuRequested, AddressOf OnListEmptySpaceContextMenuRequested
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
                Try
                    RemoveHandler _list.InlineRenameCommitted, AddressOf OnListInlineRenameCommitted
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try

                Try
                    ' The list is unregistered before it is disposed. A failure here still lets
                    ' the Dispose call below run.
                    UnregisterChild(_list)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
                Try
                    _list.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            ' The base class is always disposed last, after the browser's own cleanup.
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
