' Shows toast notifications on the root host through one shared Float that is created on demand
' and reused while it stays open. Each show call creates the toast content if needed, hands the
' options to that content to get a toast id, makes sure the Float is open, and then asks the host
' to repaint. The runtime's close callback clears the stored handle, so the next show opens a
' fresh Float. Dismiss, ClearAll, HasAnyToast and Dispose read the same handle and content. Once
' the service is disposed, show calls report a rejection instead of throwing.
Imports System
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host

Namespace Controls

    ''' <summary>
    ''' Root-host orchestrator for Toast Float display.
    ''' Creation and lifetime of the toast Float are owned here.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastFloatService
        Implements IDisposable

        ''' <summary>
        ''' Supplies the frame clock, repaint requests, viewport bounds and Float runtime that the
        ''' other members use.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        ''' <summary>
        ''' Created on the first show and kept when the Float closes and reopens, so the content is
        ''' not rebuilt for a new Float.
        ''' </summary>
        Private _content As DRAVOLIOToastFloatContent
        ''' <summary>
        ''' Nothing before the first show, after the close callback for this same handle runs, or
        ''' after Dispose.
        ''' </summary>
        Private _handle As DRAVOLIOFloatHandle
        Private _disposed As Boolean

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Returns the id from the content, or 0 when the service is disposed; the show result is
        ''' discarded here.
        ''' </summary>
        Friend Function Show(options As DRAVOLIOToastOptions) As Integer
            Dim toastId As Integer = 0
            ShowWithSurfaceResult(options, toastId)
            Return toastId
        End Function

        ''' <summary>
        ''' The content must exist before EnsureFloatOpen runs, because the Float request carries
        ''' it. The toast id is set even when the Float show is rejected, since the content takes
        ''' the toast first.
        ''' </summary>
        Friend Function ShowWithSurfaceResult(options As DRAVOLIOToastOptions, ByRef toastId As Integer) As DRAVOLIOFloatShowResult
            ' A disposed service returns a Rejected result with id 0 instead of throwing; null
            ' options still throw below.
            If _disposed Then
                toastId = 0
                Return DRAVOLIOFloatShowResult.Rejected("Toast service is disposed.")
            End If

            If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))

            EnsureContent()
            toastId = _content.ShowToast(options)

            Dim showResult As DRAVOLIOFloatShowResult = EnsureFloatOpen()
            _rootHost.RequestInvalidate()
            Return showResult
        End Function

        ''' <summary>
        ''' Info, Success, Warning and Danger differ only in the preset options they build; an empty
        ''' title is passed on unchanged.
        ''' </summary>
        Friend Function Info(message As String, Optional title As String = "") As Integer
            Return Show(DRAVOLIOToastOptions.Info(message, title))
        End Function

        Friend Function Success(message As String, Optional title As String = "") As Integer
            Return Show(DRAVOLIOToastOptions.Success(message, title))
        End Function

        Friend Function Warning(message As String, Optional title As String = "") As Integer
            Return Show(DRAVOLIOToastOptions.Warning(message, title))
        End Function

        Friend Function Danger(message As String, Optional title As String = "") As Integer
            Return Show(DRAVOLIOToastOptions.Danger(message, title))
        End Function

        ''' <summary>
        ''' Returns False before any toast has been shown, because no content exists yet; otherwise
        ''' the content decides.
        ''' </summary>
        Friend Function Dismiss(toastId As Integer) As Boolean
            If _content Is Nothing Then Return False
            Return _content.Dismiss(toastId)
        End Function

        ''' <summary>
        ''' Does nothing before the first show; the Float itself is not closed.
        ''' </summary>
        Friend Sub ClearAll()
            If _content IsNot Nothing Then
                _content.ClearAll()
            End If
        End Sub

        ''' <summary>
        ''' The content requests repaints through the host and runs its motion on the host's frame
        ''' clock.
        ''' </summary>
        Private Sub EnsureContent()
            If _content IsNot Nothing Then Return

            _content = New DRAVOLIOToastFloatContent(
                Sub()
                    _rootHost.RequestInvalidate()
                End Sub,
                _rootHost.MotionFrameClockCore)
        End Sub

        ''' <summary>
        ''' Reuses the Float only while the runtime still reports the stored handle as open;
        ''' otherwise it builds a full request.
        ''' </summary>
        Private Function EnsureFloatOpen() As DRAVOLIOFloatShowResult
            If _handle IsNot Nothing AndAlso _rootHost.FloatRuntimeCore.IsOpen(_handle) Then
                Return DRAVOLIOFloatShowResult.Reused(_handle)
            End If

            Dim currentHandle As DRAVOLIOFloatHandle = Nothing
            Dim request As DRAVOLIOFloatRequest = New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.Toast",
                .Content = _content,
                .OwnerKey = "DRAVOLIO.RootHost.Toast",
                .RequestedSlot = DRAVOLIOFloatSlot.System,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Passive,
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.Toast(),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.ReuseIfSameOwner,
                .AvailableBoundsPx = _rootHost.GetSurfaceViewportPx(0F),
                .InitialBoundsPx = _rootHost.GetSurfaceViewportPx(0F),
                .OnClosed =
                Sub(args As DRAVOLIOFloatClosedEventArgs)
                    ' currentHandle is captured by reference and filled in after ShowEx returns,
                    ' so the callback compares against the handle this request produced. Suppose a
                    ' close arrives for Id 4 Generation 1 after Id 4 Generation 2 was stored: it
                    ' fails the match and leaves the newer handle in place.
                    Dim sameHandle As Boolean = False

                    If args IsNot Nothing Then
                        sameHandle = IsSameHandle(args.Handle, currentHandle)
                    Else
                        sameHandle = _handle Is Nothing OrElse IsSameHandle(_handle, currentHandle)
                    End If

                    If sameHandle Then
                        If _handle Is Nothing OrElse IsSameHandle(_handle, currentHandle) Then
                            _handle = Nothing
                        End If
                    End If
                End Sub
            }

            ' Whatever handle the result carries is stored, even on a Rejected status. A null
            ' result stores Nothing and is replaced by a Rejected result.
            Dim result As DRAVOLIOFloatShowResult = _rootHost.FloatRuntimeCore.ShowEx(request)
            currentHandle = If(result Is Nothing, Nothing, result.Handle)
            _handle = currentHandle
            Return If(result, DRAVOLIOFloatShowResult.Rejected("Toast Float show returned no result."))
        End Function

        ''' <summary>
        ''' Handles match only when both are non-null and their Id and Generation both agree, so a
        ''' reused Id with a new Generation counts as a different Float.
        ''' </summary>
        Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return False
            Return left.Id = right.Id AndAlso left.Generation = right.Generation
        End Function

        ''' <summary>
        ''' False until the first show creates the content.
        ''' </summary>
        Friend ReadOnly Property HasAnyToast As Boolean
            Get
                Return _content IsNot Nothing AndAlso _content.HasAnyToast
            End Get
        End Property

        ''' <summary>
        ''' _disposed is set first so repeat calls return at once. Closing the Float and disposing
        ''' the content are wrapped separately, so a failure in one is logged and the other still
        ''' runs.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                If _handle IsNot Nothing Then
                    _rootHost.FloatRuntimeCore.Close(_handle, DRAVOLIOFloatCloseReason.Programmatic)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(Dispose))
            End Try

            Try
                If _content IsNot Nothing Then _content.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(Dispose))
            End Try

            _handle = Nothing
            _content = Nothing
        End Sub
    End Class

End Namespace
