' Lets application code change the title, status and percent of a progress float on the root host,
' and close it. Update queues its work through PostToUiThreadCore, while IsOpen and Close go
' through InvokeOnUiThreadCore. A lock-guarded closed flag is checked before dispatch and again
' inside the UI-thread delegate, so an update queued before Close does nothing once it runs. Close
' sets the flag once, then on the UI thread closes the float, disposes the content and presents a
' frame. If that invoke reports failure, the content is disposed on the calling thread instead.
' Dispose simply calls Close.
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports System

Namespace Application
''' <summary>
''' Lightweight application-facing handle for owner progress floats.
''' 应用视图层持有的轻量控制柄，用于更新 owner progress float。
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationProgressHandle
    Implements IDisposable

    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
    Private ReadOnly _floatHandle As DRAVOLIOFloatHandle
    Private ReadOnly _content As DRAVOLIOFloatControlsContent
    Private ReadOnly _progressBox As DRAVOLIOOperationProgressBox
    ''' <summary>
    ''' Lock object that guards only _closed. The float handle and the progress box are used only
    ''' inside UI-thread delegates.
    ''' </summary>
    Private ReadOnly _gate As New Object()
    ''' <summary>
    ''' Set once by TryMarkClosed and never cleared, so a closed handle cannot be reopened.
    ''' </summary>
    Private _closed As Boolean

    ''' <summary>
    ''' Takes ownership of content, which Close disposes. All four arguments are required.
    ''' </summary>
    Friend Sub New(rootHost As DRAVOLIOSkiaRootHost,
                   floatHandle As DRAVOLIOFloatHandle,
                   content As DRAVOLIOFloatControlsContent,
                   progressBox As DRAVOLIOOperationProgressBox)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        If floatHandle Is Nothing Then Throw New ArgumentNullException(NameOf(floatHandle))
        If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))
        If progressBox Is Nothing Then Throw New ArgumentNullException(NameOf(progressBox))

        _rootHost = rootHost
        _floatHandle = floatHandle
        _content = content
        _progressBox = progressBox
    End Sub

    ''' <summary>
    ''' Returns False at once when the handle is closed, without dispatching. Otherwise it asks the
    ''' float runtime on the UI thread, checking the flag again because Close may run in between.
    ''' </summary>
    Public ReadOnly Property IsOpen As Boolean
        Get
            If IsClosed() Then
                Return False
            End If

            Return _rootHost.InvokeOnUiThreadCore(Of Boolean)(
                Function()
                    Return Not IsClosed() AndAlso _rootHost.FloatRuntimeCore.IsOpen(_floatHandle)
                End Function,
                False,
                "DRAVOLIOApplicationProgressHandle.IsOpen")
        End Get
    End Property

    ''' <summary>
    ''' A null status becomes an empty string. The percent is passed to WithPercent unchanged. The
    ''' title is left as it is.
    ''' </summary>
    Public Sub Update(statusText As String, percent As Double)
        ' Avoids queuing work for a handle that is already closed; the UI-side check in
        ' UpdateOnUiThread covers a Close that lands after this point.
        If IsClosed() Then Return

        Dim safeStatus As String = If(statusText, String.Empty)
        Dim safePercent As Double = percent
        _rootHost.PostToUiThreadCore(
            Sub()
                UpdateOnUiThread(Nothing, safeStatus, safePercent, updateTitle:=False)
            End Sub,
            "DRAVOLIOApplicationProgressHandle.Update")
    End Sub

    ''' <summary>
    ''' Also sets the title. A null or whitespace-only title keeps the current one while status and
    ''' percent still apply. For example, Update("  ", "Copying", 40) changes only the status and
    ''' the percent.
    ''' </summary>
    Public Sub Update(titleText As String, statusText As String, percent As Double)
        If IsClosed() Then Return

        Dim safeTitle As String = titleText
        Dim safeStatus As String = If(statusText, String.Empty)
        Dim safePercent As Double = percent
        _rootHost.PostToUiThreadCore(
            Sub()
                UpdateOnUiThread(safeTitle, safeStatus, safePercent, updateTitle:=True)
            End Sub,
            "DRAVOLIOApplicationProgressHandle.UpdateWithTitle")
    End Sub

    Public Sub Close()
        ' Only the first call gets past this line, so the float close and the content dispose
        ' happen at most once. The flag is set before dispatch, so updates still in the queue skip
        ' their work.
        If Not TryMarkClosed() Then Return
        If Not _rootHost.InvokeOnUiThreadCore(
            Sub()
                CloseOnUiThread()
            End Sub,
            "DRAVOLIOApplicationProgressHandle.Close") Then
            DisposeContentBoundary("DRAVOLIOApplicationProgressHandle.Close.DispatchFailed")
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    Private Function IsClosed() As Boolean
        SyncLock _gate
            Return _closed
        End SyncLock
    End Function

    ''' <summary>
    ''' Atomic test-and-set under the lock; it returns True only for the first caller.
    ''' </summary>
    Private Function TryMarkClosed() As Boolean
        SyncLock _gate
            If _closed Then Return False
            _closed = True
            Return True
        End SyncLock
    End Function

    Private Sub UpdateOnUiThread(titleText As String,
                                 statusText As String,
                                 percent As Double,
                                 updateTitle As Boolean)
        ' Leaves the box untouched once the handle is closed or the root host is disposed.
        If IsClosed() OrElse _rootHost.IsDisposed Then Return

        If updateTitle AndAlso Not String.IsNullOrWhiteSpace(titleText) Then
            _progressBox.TitleText = titleText
        End If

        _progressBox.StatusText = If(statusText, String.Empty)
        _progressBox.WithPercent(percent)
        ' Presents a frame right away so the new text and percent are drawn.
        _rootHost.PresentFrameNow()
    End Sub

    ''' <summary>
    ''' Three steps, each isolated so a failure in one does not skip the others. First the float is
    ''' closed with the Programmatic reason, then the content is disposed, then a frame is presented
    ''' so the removal is drawn. The runtime and present steps are skipped when the root host is
    ''' already disposed. Their exceptions are swallowed as diagnostic-only.
    ''' </summary>
    Private Sub CloseOnUiThread()
        Try
            If Not _rootHost.IsDisposed Then
                _rootHost.FloatRuntimeCore.Close(_floatHandle, DRAVOLIOFloatCloseReason.Programmatic)
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "DRAVOLIOApplicationProgressHandle.Close.FloatRuntime",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try

        DisposeContentBoundary("DRAVOLIOApplicationProgressHandle.Close.Content")
        Try
            If Not _rootHost.IsDisposed Then
                _rootHost.PresentFrameNow()
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(
                ex,
                "DRAVOLIOApplicationProgressHandle.Close.Present",
                DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Exceptions from Dispose are swallowed through SwallowDisposeCleanup under boundaryName, or
    ''' under a fixed name when boundaryName is null.
    ''' </summary>
    Private Sub DisposeContentBoundary(boundaryName As String)
        Try
            _content.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, If(boundaryName, "DRAVOLIOApplicationProgressHandle.DisposeContent"))
        End Try
    End Sub
End Class
End Namespace
