' Subclasses a control's native window so a managed callback sees each Win32 message before the
' control's own processing. The sink follows the control's handle: it assigns an existing handle
' at construction, re-assigns when a new handle is created, releases on handle destruction and
' disposes itself when the control is disposed. A message the callback reports as handled is not
' passed on; otherwise, or when the callback throws, normal processing continues.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Privarex.UI.Diagnostics

Namespace Host
    Friend NotInheritable Class DRAVOLIOWin32MessageSink
        Inherits NativeWindow
        Implements IDisposable

        Private ReadOnly _control As Control
        Private ReadOnly _messageHandler As Func(Of Message, Boolean)
        Private _disposed As Boolean

        Friend Sub New(control As Control, messageHandler As Func(Of Message, Boolean))
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            If messageHandler Is Nothing Then Throw New ArgumentNullException(NameOf(messageHandler))

            _control = control
            _messageHandler = messageHandler

            AddHandler _control.HandleCreated, AddressOf OnHandleCreated
            AddHandler _control.HandleDestroyed, AddressOf OnHandleDestroyed
            AddHandler _control.Disposed, AddressOf OnControlDisposed

            If _control.IsHandleCreated Then
                AssignHandle(_control.Handle)
            End If
        End Sub

        Protected Overrides Sub WndProc(ByRef m As Message)
            ' Once disposed, every message goes straight to the base window procedure.
            If Not _disposed Then
                Dim handled As Boolean = False
                Try
                    handled = _messageHandler(m)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
                    ' A throwing handler counts as unhandled, so the message still reaches default
                    ' processing.
                    handled = False
                End Try

                If handled Then Return
            End If

            MyBase.WndProc(m)
        End Sub

        Private Sub OnHandleCreated(sender As Object, e As EventArgs)
            If _disposed Then Return
            Try
                ' A recreated control gets a new window handle, so assigning again keeps the hook
                ' on the live window.
                AssignHandle(_control.Handle)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try
        End Sub

        Private Sub OnHandleDestroyed(sender As Object, e As EventArgs)
            Try
                ReleaseHandle()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try
        End Sub

        Private Sub OnControlDisposed(sender As Object, e As EventArgs)
            Dispose()
        End Sub

        ''' <summary>
        ''' Unsubscribing drops the control's references to this sink, and releasing the handle
        ''' returns message processing to the control.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                RemoveHandler _control.HandleCreated, AddressOf OnHandleCreated
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try

            Try
                RemoveHandler _control.HandleDestroyed, AddressOf OnHandleDestroyed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try

            Try
                RemoveHandler _control.Disposed, AddressOf OnControlDisposed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try

            Try
                ReleaseHandle()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex)
            End Try
        End Sub
    End Class
End Namespace
