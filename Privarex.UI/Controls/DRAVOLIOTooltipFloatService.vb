' Keeps a tooltip shown over the root host inside one Float, which is opened on demand and closed
' by the immediate-hide and clear calls. Show calls check the pointer, create the content if
' needed, and open or reuse the Float; only then do they forward to the content and request a
' repaint. Pointer moves and a plain hide only forward to existing content and never open or close
' the Float. The stored handle is shared with the runtime's close callback and with
' CloseCurrentHandle, and each clears it only while it still matches the handle they know. Runtime
' failures and rejected shows are logged and turn into a no-op rather than an exception.
Imports System
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Controls

    ''' <summary>
    ''' Holds at most one content object for its lifetime and one Float handle at a time.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipFloatService
        Implements IDisposable

        ''' <summary>
        ''' Used whenever the caller passes a null, empty or whitespace owner key.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.RootHost.Tooltip"

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _ownerKey As String
        Private _content As DRAVOLIOTooltipFloatContent
        Private _handle As DRAVOLIOFloatHandle
        Private _disposed As Boolean
        ''' <summary>
        ''' Kept even before content exists, so EnsureContent can apply it to new content.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost,
                       Optional ownerKey As String = DefaultOwnerKey)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
            _ownerKey = If(String.IsNullOrWhiteSpace(ownerKey), DefaultOwnerKey, ownerKey)
        End Sub

        ''' <summary>
        ''' A change is stored, forwarded to the content if one exists, and followed by a host
        ''' repaint. A value that normalizes to the current key, compared case-insensitively,
        ''' changes nothing.
        ''' </summary>
        Friend Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then Return
                _surfaceMaterialKey = normalized
                If _content IsNot Nothing Then _content.SurfaceMaterial = normalized
                If _rootHost IsNot Nothing Then _rootHost.RequestInvalidate()
            End Set
        End Property

        ''' <summary>
        ''' False after Dispose, after the host is disposed, when no handle is held, or when the
        ''' runtime throws; otherwise the runtime decides.
        ''' </summary>
        Friend ReadOnly Property IsOpen As Boolean
            Get
                If _disposed OrElse _rootHost.IsDisposed OrElse _handle Is Nothing Then Return False

                Try
                    Return _rootHost.FloatRuntimeCore.IsOpen(_handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOTooltipFloatService.IsOpen", NameOf(IsOpen))
                    Return False
                End Try
            End Get
        End Property

        Friend Sub ShowAt(clientX As Single, clientY As Single, Optional text As String = Nothing)
            ' Non-finite coordinates, such as NaN, make the call a no-op before anything is
            ' created.
            If _disposed OrElse _rootHost.IsDisposed OrElse Not IsFinite(clientX) OrElse Not IsFinite(clientY) Then Return

            ' The content must exist first because the Float request carries it. If the Float
            ' cannot be opened, the tooltip state is left untouched.
            EnsureContent()

            If Not EnsureFloatOpen() Then Return

            _content.ShowAt(clientX, clientY, text)
            _rootHost.RequestInvalidate()
        End Sub

        Friend Sub ShowForRect(hoverRectClientPx As SKRect, clientX As Single, clientY As Single, Optional text As String = Nothing)
            If _disposed OrElse _rootHost.IsDisposed OrElse Not IsFinite(clientX) OrElse Not IsFinite(clientY) Then Return

            EnsureContent()

            If Not EnsureFloatOpen() Then Return

            _content.ShowForRect(hoverRectClientPx, clientX, clientY, text)
            _rootHost.RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Never opens the Float. Before the first show there is no content, so the call is
        ''' ignored.
        ''' </summary>
        Friend Sub UpdatePointer(clientX As Single, clientY As Single)
            If _disposed OrElse _rootHost.IsDisposed OrElse Not IsFinite(clientX) OrElse Not IsFinite(clientY) Then Return
            If _content Is Nothing Then Return

            _content.UpdatePointer(clientX, clientY)
            _rootHost.RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Leaves the Float handle open, unlike HideTooltipImmediate and ClearTooltip, which also
        ''' close it.
        ''' </summary>
        Friend Sub HideTooltip()
            If _disposed OrElse _rootHost.IsDisposed OrElse _content Is Nothing Then Return

            _content.HideTooltip()
            _rootHost.RequestInvalidate()
        End Sub

        Friend Sub HideTooltipImmediate()
            If _disposed OrElse _rootHost.IsDisposed OrElse _content Is Nothing Then Return

            ' The content is hidden before the Float is closed, and the repaint comes last so the
            ' next frame reflects both steps.
            _content.HideTooltipImmediate()
            CloseCurrentHandle("DRAVOLIOTooltipFloatService.HideTooltipImmediate")
            _rootHost.RequestInvalidate()
        End Sub

        Friend Sub ClearTooltip()
            If _disposed OrElse _rootHost.IsDisposed OrElse _content Is Nothing Then Return

            _content.ClearTooltip()
            CloseCurrentHandle("DRAVOLIOTooltipFloatService.ClearTooltip")
            _rootHost.RequestInvalidate()
        End Sub

        ''' <summary>
        ''' The stored material and the host's runtime services are applied right after creation, so
        ''' a material set before the first show still takes effect.
        ''' </summary>
        Private Sub EnsureContent()
            If _content IsNot Nothing Then Return

            _content = New DRAVOLIOTooltipFloatContent(
                Sub()
                    _rootHost.RequestInvalidate()
                End Sub)
            _content.SurfaceMaterial = _surfaceMaterialKey
            _content.Tooltip.SetRuntimeServicesInternal(_rootHost.ControlRuntimeServicesCore)
        End Sub

        Private Function EnsureFloatOpen() As Boolean
            ' Reuses only a handle the runtime still reports as open. IsOpen also returns False if
            ' the runtime throws, and that leads to a new request.
            If _handle IsNot Nothing AndAlso IsOpen Then Return True

            ' The viewport is read once and used for both the available and the initial bounds.
            Dim availableBoundsPx As SKRect = _rootHost.GetSurfaceViewportPx(0F)
            Dim currentHandle As DRAVOLIOFloatHandle = Nothing
            Dim request As DRAVOLIOFloatRequest = New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.Tooltip",
                .Content = _content,
                .OwnerKey = _ownerKey,
                .RequestedSlot = DRAVOLIOFloatSlot.Tooltip,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Passive,
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.Tooltip(),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.ReuseIfSameOwner,
                .AvailableBoundsPx = availableBoundsPx,
                .InitialBoundsPx = availableBoundsPx,
                .OnClosed =
                Sub(args As DRAVOLIOFloatClosedEventArgs)
                    ' currentHandle is captured by reference and assigned after ShowEx returns. A
                    ' close for an earlier Float with the same Id but a different Generation
                    ' therefore does not clear the newer handle.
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

            ' ShowEx failures and Rejected results both clear the handle and return False, so
            ' callers skip updating the content.
            Dim result As DRAVOLIOFloatShowResult = Nothing
            Try
                result = _rootHost.FloatRuntimeCore.ShowEx(request)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOTooltipFloatService.EnsureFloatOpen.ShowEx", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(EnsureFloatOpen))
                _handle = Nothing
                Return False
            End Try

            ' A rejection is logged as a recoverable InvalidOperationException carrying the
            ' runtime's reason; nothing is thrown to the caller.
            If result IsNot Nothing AndAlso result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    New InvalidOperationException("Tooltip Float show rejected: " & result.Reason),
                    "DRAVOLIOTooltipFloatService.EnsureFloatOpen.Rejected",
                    NameOf(EnsureFloatOpen))
                _handle = Nothing
                Return False
            End If

            ' A null result, or a non-rejected result without a handle, leaves _handle as Nothing
            ' and returns False.
            currentHandle = If(result Is Nothing, Nothing, result.Handle)
            _handle = currentHandle
            Return _handle IsNot Nothing
        End Function

        ''' <summary>
        ''' The handle is copied to a local first, because Close may run the OnClosed callback and
        ''' clear _handle while Close is still running.
        ''' </summary>
        Private Sub CloseCurrentHandle(context As String)
            If _handle Is Nothing Then Return

            Dim handle As DRAVOLIOFloatHandle = _handle
            Try
                _rootHost.FloatRuntimeCore.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, context, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(CloseCurrentHandle))
            Finally
                ' Clears _handle only if it still equals the closed handle. If the callback
                ' already set it to Nothing, or another handle was stored in the meantime, it is
                ' left as is.
                If IsSameHandle(_handle, handle) Then
                    _handle = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' False for NaN and for positive or negative infinity; any other value, such as -3.5 or
        ''' 1E+30, passes.
        ''' </summary>
        Private Shared Function IsFinite(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
        End Function

        ''' <summary>
        ''' Null on either side never matches; otherwise both Id and Generation must agree.
        ''' </summary>
        Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return False
            Return left.Id = right.Id AndAlso left.Generation = right.Generation
        End Function

        ''' <summary>
        ''' _disposed is set first so later calls return at once. CloseCurrentHandle logs its own
        ''' failures, so disposing the content still runs after a failed close.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            CloseCurrentHandle("DRAVOLIOTooltipFloatService.Dispose.CloseHandle")

            Try
                If _content IsNot Nothing Then _content.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOTooltipFloatService.Dispose.Content", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(Dispose))
            End Try

            _handle = Nothing
            _content = Nothing
        End Sub

    End Class

End Namespace
