Imports System.Runtime.CompilerServices
Imports System.Threading

Imports Privarex.UI.Diagnostics

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOFilePickerControl

        ''' <summary>
        ''' Public operations such as GoBack and GoForward use this, so their callers get
        ''' ObjectDisposedException. The internal event handlers check _disposedLocal and return
        ''' instead.
        ''' </summary>
        Private Sub ThrowIfDisposed()
            If _disposedLocal Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOFilePickerControl))
            End If
        End Sub

        ''' <summary>
        ''' Exceptions from a repaint request are swallowed, so property setters never throw from
        ''' invalidation.
        ''' </summary>
        Private Sub SafeInvalidate()
            Try
                ' Handlers in this control call SafeInvalidate rather than InvalidateVisual
                ' directly, so a failed repaint request cannot undo the syncs and events raised
                ' before it.
                InvalidateVisual()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(SafeInvalidate))
            End Try
        End Sub

        ''' <summary>
        ''' With a SynchronizationContext the action is queued through Post and runs after the
        ''' current call stack unwinds. Without one it runs inline before this returns. In both
        ''' cases its exceptions are swallowed and never reach the raiser.
        ''' </summary>
        Private Shared Sub PostFluentCallback(action As Action)
            ' A Nothing action is ignored without looking at the context.
            If action Is Nothing Then Return

            ' The context is read on the thread that raised the event, so Post targets that
            ' thread's context.
            Dim context = SynchronizationContext.Current
            If context IsNot Nothing Then
                ' Continue listener work after the raising FilePickerController chain returns.
                context.Post(Sub(state)
                                 Try
                                     action()
                                 Catch ex As Exception
                                     DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                                     ex,
                                     context:=Nothing,
                                     memberName:=NameOf(PostFluentCallback))
                                 End Try
                             End Sub, Nothing)
                ' Returning here keeps the action from also running inline. It runs once, on one
                ' path or the other.
                Return
            End If

            ' Fallback: no SynchronizationContext — call directly on the current thread.
            Try
                ' In the inline case the OnAccepted wrappers run inside the Accepted raise, before
                ' OnPickerAccepted goes on to raise StateChanged.
                action()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                ex,
                context:=Nothing,
                memberName:=NameOf(PostFluentCallback))
            End Try
        End Sub


        ''' <summary>
        ''' The flag is set first so that handlers triggered during teardown return early. The
        ''' controller is destroyed before the permanent children. A second call skips everything up
        ''' to MyBase.Dispose.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' With disposing False, or on a repeat call, only the base disposal at the end runs.
            If disposing AndAlso Not _disposedLocal Then
                _disposedLocal = True
                ' Runs before the permanent children are touched. It unwires the controller,
                ' browser and file-name box events, removes the box, unregisters the browser,
                ' disposes the controller, and then clears both fields.
                DestroyController()

                ' These two removals undo the AddHandler calls in ConfigureButtons, so a late
                ' click cannot reach OnPrimaryButtonClick or OnCancelButtonClick after teardown.
                Try : RemoveHandler _primaryButton.Click, AddressOf OnPrimaryButtonClick : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                Try : RemoveHandler _cancelButton.Click, AddressOf OnCancelButtonClick : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                ' The four navigation-bar handlers come from ConfigureNavigationBar and are
                ' removed one at a time, each in its own Try, so a failure on one still detaches
                ' the rest.
                Try : RemoveHandler _navigationBar.UpRequested, AddressOf OnNavigationUpRequested : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                Try : RemoveHandler _navigationBar.RefreshRequested, AddressOf OnNavigationRefreshRequested : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                Try : RemoveHandler _navigationBar.BackRequested, AddressOf OnNavigationBackRequested : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                Try : RemoveHandler _navigationBar.ForwardRequested, AddressOf OnNavigationForwardRequested : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try

                ' Children are unregistered before they are disposed. Each step is guarded so a
                ' failure cannot stop the rest of the teardown.
                Try : UnregisterChild(_navigationBar) : Catch ex As Exception
                        ' The children are unregistered in the same order in which
                        ' RegisterPermanentChildren registered them.
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                Try : UnregisterChild(_primaryButton) : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                Try : UnregisterChild(_cancelButton) : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                Try : UnregisterChild(_footerLabel) : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try

                ' Disposal of the permanent children starts only after all four are unregistered,
                ' so none is disposed while still registered as a child.
                Try : _primaryButton.Dispose() : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                Try : _cancelButton.Dispose() : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                ' The navigation bar is disposed after both buttons, and its handlers were already
                ' removed above.
                Try : _navigationBar.Dispose() : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                Try : _footerLabel.Dispose() : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
                ' The content renderer is never registered as a child, so disposal is its only
                ' cleanup step. It runs last among the owned objects.
                Try : _contentRenderer.Dispose() : Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                    ex,
                    context:=Nothing,
                    memberName:=NameOf(Dispose))
                End Try
            End If
            ' This is reached on every call, including repeat calls and disposing False, so the
            ' base class sees each Dispose.
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
