' Opens a file explorer as a float through the root host's float runtime and counts, per owner
' key, the floats this service has shown. Each public Show variant delegates to an Ex variant that
' returns the full show result. The non-Ex form turns that result into a bare handle and throws
' when the result is Rejected. Requests come from CreateComputerRequest, CreateRequest or
' CreateExplorerRequest and all end in ShowRequestEx. ShowRequestEx wraps the request's OnClosed
' so that the owner count goes down on close, and it raises the count before showing. Owner keys
' are normalized the same way everywhere: a blank key becomes DefaultOwnerKey and any other key is
' trimmed, so register, unregister and close all agree on the key.
Imports Privarex.UI.Components
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Host
Imports Privarex.UI.Layout

Namespace Application

    Partial Friend NotInheritable Class DRAVOLIOFileExplorerService

        ''' <summary>
        ''' Used wherever an owner key is null, empty or whitespace, so floats opened without a key
        ''' all share this one key.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.FileExplorer.Service"

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _ownerGate As New Object()
        ''' <summary>
        ''' Counts how many floats shown through ShowRequestEx are still open under each normalized
        ''' owner key, compared ordinally so case matters. Every read and write holds _ownerGate. A
        ''' key is added or raised before a show. Its count goes down when the show is rejected,
        ''' reused or throws, or when the wrapped OnClosed runs.
        ''' </summary>
        Private ReadOnly _activeOwnerKeys As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Compatibility form: returns only the handle and throws InvalidOperationException instead
        ''' of returning a Rejected result.
        ''' </summary>
        Friend Function ShowComputer(Optional ownerKey As String = DefaultOwnerKey,
                                     Optional onClosed As Action = Nothing,
                                     Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                                     Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowComputerEx(
                    ownerKey,
                    onClosed,
                    onAccepted,
                    onCancelled))
        End Function

        Friend Function ShowComputerEx(Optional ownerKey As String = DefaultOwnerKey,
                                       Optional onClosed As Action = Nothing,
                                       Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                                       Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' The parameterless onClosed is adapted by ToClosedCallback, and default options are
            ' used because none are given.
            Return ShowComputerEx(
                ownerKey,
                DRAVOLIOFileExplorerFloatOptions.CreateDefault(),
                Nothing,
                ToClosedCallback(onClosed),
                onAccepted,
                onCancelled)
        End Function

        Friend Function ShowComputer(ownerKey As String,
                                     options As DRAVOLIOFileExplorerFloatOptions,
                                     Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                     Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                                     Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowComputerEx(
                    ownerKey,
                    options,
                    onOpened,
                    onClosed,
                    onAccepted,
                    onCancelled))
        End Function

        Friend Function ShowComputerEx(ownerKey As String,
                                       options As DRAVOLIOFileExplorerFloatOptions,
                                       Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                       Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                                       Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' onClosed, onAccepted and onCancelled are folded into one closed callback.
            ' ProtectOwnedRequest later wraps it so it runs before the owner count is released.
            Dim request = CreateComputerRequest(
                ownerKey,
                options,
                onOpened,
                ComposeExplorerClosedCallback(onClosed, onAccepted, onCancelled))

            Return ShowRequestEx(request)
        End Function

        Friend Function CreateComputerRequest(Optional ownerKey As String = DefaultOwnerKey,
                                              Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                              Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' From here on the request uses the normalized key, so registration and CloseByOwner
            ' match it.
            Dim normalizedOwnerKey = NormalizeOwnerKey(ownerKey)
            Dim sourceOptions = If(options, DRAVOLIOFileExplorerFloatOptions.CreateDefault())
            ' UseDefaultComputerRoot is set on the Clone() result rather than on the options
            ' passed in.
            Dim computerOptions = sourceOptions.Clone()
            computerOptions.UseDefaultComputerRoot = True

            ' Unlike CreateRequest, options.BoundsPx is ignored here, and the default centered
            ' bounds are always used.
            Return DRAVOLIOFileExplorerFloatRequestBuilder.CreateRequest(
                _rootHost,
                normalizedOwnerKey,
                computerOptions,
                GetDefaultExplorerBoundsPx(),
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                DRAVOLIOFloatShieldOptions.None,
                onOpened,
                onClosed)
        End Function

        Friend Function Show(options As DRAVOLIOFileExplorerFloatOptions,
                             Optional ownerKey As String = DefaultOwnerKey,
                             Optional onClosed As Action = Nothing,
                             Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                             Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowEx(
                    options,
                    ownerKey,
                    onClosed,
                    onAccepted,
                    onCancelled))
        End Function

        Friend Function ShowEx(options As DRAVOLIOFileExplorerFloatOptions,
                               Optional ownerKey As String = DefaultOwnerKey,
                               Optional onClosed As Action = Nothing,
                               Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                               Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' The argument order is swapped so that this call binds to the ShowEx overload taking
            ' ownerKey first, whose extra parameters are opened and typed closed callbacks.
            Return ShowEx(
                ownerKey,
                options,
                Nothing,
                ToClosedCallback(onClosed),
                onAccepted,
                onCancelled)
        End Function

        Friend Function Show(ownerKey As String,
                             options As DRAVOLIOFileExplorerFloatOptions,
                             Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                             Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                             Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                             Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowEx(
                    ownerKey,
                    options,
                    onOpened,
                    onClosed,
                    onAccepted,
                    onCancelled))
        End Function

        Friend Function ShowEx(ownerKey As String,
                               options As DRAVOLIOFileExplorerFloatOptions,
                               Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                               Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                               Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
                               Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' Same composition as ShowComputerEx; only the request builder differs.
            Dim request = CreateRequest(
                ownerKey,
                options,
                onOpened,
                ComposeExplorerClosedCallback(onClosed, onAccepted, onCancelled))

            Return ShowRequestEx(request)
        End Function

        Friend Function CreateRequest(ownerKey As String,
                                      options As DRAVOLIOFileExplorerFloatOptions,
                                      Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                      Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Dim normalizedOwnerKey = NormalizeOwnerKey(ownerKey)
            Dim sourceOptions = If(options, DRAVOLIOFileExplorerFloatOptions.CreateDefault())
            Dim clonedOptions = sourceOptions.Clone()

            ' The caller's BoundsPx is kept when IsUsableRect accepts it. Otherwise the default
            ' centered bounds for the current viewport are used.
            Return DRAVOLIOFileExplorerFloatRequestBuilder.CreateRequest(
                _rootHost,
                normalizedOwnerKey,
                clonedOptions,
                ResolveInitialBoundsPx(clonedOptions.BoundsPx),
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                DRAVOLIOFloatShieldOptions.None,
                onOpened,
                onClosed)
        End Function

        Friend Function ShowExplorer(explorer As DRAVOLIOFileExplorerView,
                                     Optional ownerKey As String = DefaultOwnerKey,
                                     Optional onClosed As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowExplorerEx(
                    explorer,
                    ownerKey,
                    onClosed))
        End Function

        Friend Function ShowExplorerEx(explorer As DRAVOLIOFileExplorerView,
                               Optional ownerKey As String = DefaultOwnerKey,
                               Optional onClosed As Action = Nothing) As DRAVOLIOFloatShowResult

            ' The default bounds are taken from the viewport at call time. If the viewport is
            ' unusable they come back Empty, and ResolveInitialBoundsPx then tries the default
            ' again.
            Return ShowExplorerEx(
                explorer,
                ownerKey,
                GetDefaultExplorerBoundsPx(),
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                Nothing,
                ToClosedCallback(onClosed))
        End Function

        Friend Function ShowExplorer(explorer As DRAVOLIOFileExplorerView,
                                     ownerKey As String,
                                     initialBoundsPx As SkiaSharp.SKRect,
                                     Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                     Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowExplorerEx(
                    explorer,
                    ownerKey,
                    initialBoundsPx,
                    showPolicy,
                    onOpened,
                    onClosed))
        End Function

        Friend Function ShowExplorerEx(explorer As DRAVOLIOFileExplorerView,
                                       ownerKey As String,
                                       initialBoundsPx As SkiaSharp.SKRect,
                                       Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                       Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult

            Dim request = CreateExplorerRequest(
                explorer,
                ownerKey,
                initialBoundsPx,
                showPolicy,
                onOpened,
                onClosed)

            Return ShowRequestEx(request)
        End Function

        Friend Function ShowExplorerAt(explorer As DRAVOLIOFileExplorerView,
                                       explorerBoundsPx As SkiaSharp.SKRect,
                                       Optional ownerKey As String = DefaultOwnerKey,
                                       Optional onClosed As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowExplorerAtEx(
                    explorer,
                    explorerBoundsPx,
                    ownerKey,
                    onClosed))
        End Function

        Friend Function ShowExplorerAtEx(explorer As DRAVOLIOFileExplorerView,
                                         explorerBoundsPx As SkiaSharp.SKRect,
                                         Optional ownerKey As String = DefaultOwnerKey,
                                         Optional onClosed As Action = Nothing) As DRAVOLIOFloatShowResult

            ' The caller-supplied rect is passed as the initial bounds. If it fails IsUsableRect,
            ' CreateExplorerRequest still falls back to the default bounds.
            Return ShowExplorerEx(
                explorer,
                ownerKey,
                explorerBoundsPx,
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                Nothing,
                ToClosedCallback(onClosed))
        End Function

        ''' <summary>
        ''' Wraps a caller-built explorer view in float content and wires its events to child
        ''' floats. An omitted initialBoundsPx has zero size, so it fails IsUsableRect and resolves
        ''' to the default centered bounds.
        ''' </summary>
        Friend Function CreateExplorerRequest(explorer As DRAVOLIOFileExplorerView,
                                              Optional ownerKey As String = DefaultOwnerKey,
                                              Optional initialBoundsPx As SkiaSharp.SKRect = Nothing,
                                              Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                              Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If explorer Is Nothing Then
                Throw New ArgumentNullException(NameOf(explorer))
            End If

            Dim normalizedOwnerKey = NormalizeOwnerKey(ownerKey)
            ' The content draws with the root host's theme and asks the root host to invalidate
            ' when it needs repainting.
            Dim content = New DRAVOLIOFloatControlsContent("DRAVOLIOFileExplorerFloatContent", _rootHost.ThemeHostCore, AddressOf _rootHost.RequestInvalidate)
            content.Layer.SetRuntimeServices(_rootHost.ControlRuntimeServicesCore)
            content.Add(explorer)
            content.AcceptsPointerInput = True
            content.AcceptsKeyboardInput = True
            content.AcceptsTextInput = True
            ' Escape closes the explorer. An outside click neither closes it nor passes through,
            ' because it is swallowed.
            content.CloseOnEscape = True
            content.CloseOnOutsidePointer = False
            content.SwallowOutsidePointer = True

            ' Captured by both the getter passed to WireExplorerToFloat and OnOpened. Child floats
            ' requested before OnOpened runs get a Nothing parent.
            Dim floatHandle As DRAVOLIOFloatHandle = Nothing
            WireExplorerToFloat(explorer, content, normalizedOwnerKey, Function() floatHandle)

            Dim request = New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.FileExplorer",
                .OwnerKey = normalizedOwnerKey,
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = DRAVOLIOFloatShieldOptions.None,
                .InitialBoundsPx = ResolveInitialBoundsPx(initialBoundsPx),
                .OnOpened = _
                    Sub(handle)
                        ' Stored before the caller's onOpened runs, so events raised from inside
                        ' that callback already see the handle.
                        floatHandle = handle
                        If onOpened IsNot Nothing Then
                            onOpened(handle)
                        End If
                    End Sub,
                .OnClosed = onClosed
            }

            ' AvailableBoundsPx is set only for a usable viewport. Otherwise the request keeps
            ' whatever value it has by default.
            Dim viewportBounds = _rootHost.GetSurfaceViewportPx(0.0F)
            If IsUsableRect(viewportBounds) Then
                request.AvailableBoundsPx = viewportBounds
            End If

            Return request
        End Function

        Friend Function GetDefaultExplorerBoundsPx() As SkiaSharp.SKRect
            ' The 0.0F argument is passed as is to GetSurfaceViewportPx.
            Dim availableBoundsPx = _rootHost.GetSurfaceViewportPx(0.0F)
            Return GetDefaultExplorerBoundsPx(availableBoundsPx)
        End Function

        ''' <summary>
        ''' The viewport must be usable first: for example, a 0-wide viewport returns SKRect.Empty,
        ''' not a size.
        ''' </summary>
        Friend Function GetDefaultExplorerBoundsPx(availableBoundsPx As SkiaSharp.SKRect) As SkiaSharp.SKRect
            If Not IsUsableRect(availableBoundsPx) Then
                Return SkiaSharp.SKRect.Empty
            End If

            ' A DPI reported as 0, negative, NaN or infinite is replaced by 1.0 before sizing.
            Dim dpi = SafeDpi(_rootHost.GetDpi())
            Dim defaultSize = DRAVOLIOFloatSurfaceSizeResolver.ResolveCenteredBoundsPixel(
                DRAVOLIOFloatSurfaceKind.FileExplorer,
                availableBoundsPx,
                dpi,
                DRAVOLIOSize.Default,
                DRAVOLIOControlDensity.Default)

            ' This is only the initial centered size, not a Surface-bound clamp.
            If IsUsableRect(defaultSize) Then
                Return defaultSize
            End If

            ' If the resolver yields an unusable rect, the explorer falls back to the whole
            ' available area.
            Return availableBoundsPx
        End Function

        ''' <summary>
        ''' Shared by CreateRequest and CreateExplorerRequest: a usable caller rect wins, and
        ''' otherwise the default centered bounds for the current viewport are used.
        ''' </summary>
        Private Function ResolveInitialBoundsPx(boundsPx As SkiaSharp.SKRect) As SkiaSharp.SKRect
            If IsUsableRect(boundsPx) Then
                Return boundsPx
            End If

            Return GetDefaultExplorerBoundsPx()
        End Function

        ''' <summary>
        ''' Width and height must both exceed one pixel. A 1.0 by 300 rect is rejected, a 1.5 by 300
        ''' rect passes, and an inverted rect with negative width also fails.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SkiaSharp.SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F
        End Function

        ''' <summary>
        ''' Example: 0 or -2 becomes 1.0, NaN becomes 1.0, and 1.25 is returned unchanged.
        ''' </summary>
        Private Shared Function SafeDpi(value As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 1.0F
            End If

            Return value
        End Function

        ''' <summary>
        ''' Used for child floats such as menus and warnings; like the other compatibility forms, it
        ''' throws on a Rejected result.
        ''' </summary>
        Private Function ShowRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowRequestEx(request))
        End Function

        Friend Function ShowRequestEx(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult
            If request Is Nothing Then
                Throw New ArgumentNullException(NameOf(request))
            End If

            ' This mutates the request itself: its OwnerKey is normalized and its OnClosed is
            ' wrapped.
            Dim protectedRequest = ProtectOwnedRequest(request)
            Dim ownerKey = NormalizeOwnerKey(protectedRequest.OwnerKey)
            Dim showResult As DRAVOLIOFloatShowResult = Nothing

            ' The key is counted before ShowEx, so an OnClosed that fires during ShowEx decrements
            ' an existing entry. If the key were counted after, that close would find nothing to
            ' remove and the later increment would stay behind.
            RegisterOwnerKey(ownerKey)

            Try
                showResult = _rootHost.FloatRuntimeCore.ShowEx(protectedRequest)
                If showResult Is Nothing Then
                    UnregisterOwnerKey(ownerKey)
                    ' A null result from the runtime is turned into a Rejected result, which is
                    ' why callers of this method never receive Nothing.
                    Return DRAVOLIOFloatShowResult.Rejected("FloatRuntime returned no show result.")
                End If

                ' A rejected or Reused result gives back the count taken above. Only an accepted,
                ' non-reused show keeps the count until its wrapped OnClosed runs.
                If Not showResult.IsAccepted OrElse showResult.Status = DRAVOLIOFloatShowStatus.Reused Then
                    UnregisterOwnerKey(ownerKey)
                End If
            Catch ex As Exception
                ' The exception is passed to the silencer, and the count is released before the
                ' original exception is rethrown.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(ShowRequestEx))
                UnregisterOwnerKey(ownerKey)
                Throw
            End Try

            ' A repaint is requested only when there is a handle to draw.
            If showResult.HasHandle Then
                _rootHost.RequestInvalidate()
            End If

            Return showResult
        End Function

        ''' <summary>
        ''' A request should pass through here only once: a second pass would chain another wrapper
        ''' and release the owner count twice on close.
        ''' </summary>
        Private Function ProtectOwnedRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatRequest
            If request Is Nothing Then
                Throw New ArgumentNullException(NameOf(request))
            End If

            Dim ownerKey = NormalizeOwnerKey(request.OwnerKey)
            ' The caller's callback is captured before OnClosed is overwritten, so the wrapper can
            ' still call it.
            Dim originalOnClosed = request.OnClosed

            request.OwnerKey = ownerKey
            request.OnClosed =
                Sub(args)
                    Try
                        If originalOnClosed IsNot Nothing Then
                            originalOnClosed(args)
                        End If
                    Finally
                        ' The count is released in Finally, so a throwing callback still releases
                        ' it.
                        UnregisterOwnerKey(ownerKey)
                    End Try
                End Sub

            Return request
        End Function

        ''' <summary>
        ''' Example: for an absent key "A" the count becomes 1, and a second call makes it 2.
        ''' </summary>
        Private Sub RegisterOwnerKey(ownerKey As String)
            Dim normalizedOwnerKey = NormalizeOwnerKey(ownerKey)

            SyncLock _ownerGate
                Dim count = 0
                _activeOwnerKeys.TryGetValue(normalizedOwnerKey, count)
                _activeOwnerKeys(normalizedOwnerKey) = count + 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' Example: a count of 2 becomes 1, and a count of 1 removes the key. An absent key is
        ''' ignored, so an extra call never drives a count below zero.
        ''' </summary>
        Private Sub UnregisterOwnerKey(ownerKey As String)
            Dim normalizedOwnerKey = NormalizeOwnerKey(ownerKey)

            SyncLock _ownerGate
                Dim count = 0
                If Not _activeOwnerKeys.TryGetValue(normalizedOwnerKey, count) Then
                    Return
                End If

                If count <= 1 Then
                    _activeOwnerKeys.Remove(normalizedOwnerKey)
                Else
                    _activeOwnerKeys(normalizedOwnerKey) = count - 1
                End If
            End SyncLock
        End Sub

        Private Function IsActiveOwnerKey(ownerKey As String) As Boolean
            Dim normalizedOwnerKey = NormalizeOwnerKey(ownerKey)

            SyncLock _ownerGate
                Return _activeOwnerKeys.ContainsKey(normalizedOwnerKey)
            End SyncLock
        End Function

        ''' <summary>
        ''' A Nothing result gives Nothing, and Rejected throws with the runtime's reason. Any other
        ''' status returns its Handle, which may itself be Nothing.
        ''' </summary>
        Private Shared Function ToCompatibilityFloatHandle(result As DRAVOLIOFloatShowResult) As DRAVOLIOFloatHandle
            If result Is Nothing Then
                Return Nothing
            End If

            If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                Throw New InvalidOperationException("Float show rejected: " & result.Reason)
            End If

            Return result.Handle
        End Function

        Friend Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
            If handle Is Nothing Then
                Return False
            End If

            ' Returns False for a null handle without asking the runtime.
            Return _rootHost.FloatRuntimeCore.IsOpen(handle)
        End Function

        Friend Sub Close(handle As DRAVOLIOFloatHandle,
                         Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)

            If handle Is Nothing Then
                Return
            End If

            ' A repaint is requested after every non-null Close, whether or not the float was
            ' still open.
            _rootHost.FloatRuntimeCore.Close(handle, reason)
            _rootHost.RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Forwards to the runtime only when this service still counts a float under the key.
        ''' Floats under that key that were not shown through ShowRequestEx, or whose count has
        ''' already dropped to zero, are not closed here.
        ''' </summary>
        Friend Sub CloseByOwner(ownerKey As String,
                                Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)

            Dim normalizedOwnerKey = NormalizeOwnerKey(ownerKey)

            If IsActiveOwnerKey(normalizedOwnerKey) Then
                _rootHost.FloatRuntimeCore.CloseByOwner(normalizedOwnerKey, reason)
                _rootHost.RequestInvalidate()
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing when all three callbacks are Nothing, so the request carries no closed
        ''' callback at all. Otherwise onClosed always runs first, and then at most one of
        ''' onAccepted or onCancelled runs.
        ''' </summary>
        Private Shared Function ComposeExplorerClosedCallback(onClosed As Action(Of DRAVOLIOFloatClosedEventArgs),
                                                              onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult),
                                                              onCancelled As Action) As Action(Of DRAVOLIOFloatClosedEventArgs)
            If onClosed Is Nothing AndAlso onAccepted Is Nothing AndAlso onCancelled Is Nothing Then
                Return Nothing
            End If

            Return _
                Sub(args)
                    If onClosed IsNot Nothing Then
                        onClosed(args)
                    End If

                    Dim explorerResult = TryGetAcceptedExplorerResult(args)
                    If explorerResult IsNot Nothing Then
                        If onAccepted IsNot Nothing Then
                            onAccepted(explorerResult)
                        End If
                        ' An accepted explorer result never also triggers onCancelled, even when
                        ' onAccepted is Nothing.
                        Return
                    End If

                    ' Also reached when the float was accepted but its value is missing or not a
                    ' DRAVOLIOFileExplorerFloatResult.
                    If onCancelled IsNot Nothing Then
                        onCancelled()
                    End If
                End Sub
        End Function

        ''' <summary>
        ''' Example: an args object that is accepted and holds a DRAVOLIOFileExplorerFloatResult
        ''' yields that result. Args that are not accepted, a null Result, a null Value or a Value
        ''' of another type all yield Nothing.
        ''' </summary>
        Private Shared Function TryGetAcceptedExplorerResult(args As DRAVOLIOFloatClosedEventArgs) As DRAVOLIOFileExplorerFloatResult
            If args Is Nothing Then
                Return Nothing
            End If

            If Not args.WasAccepted Then
                Return Nothing
            End If

            If args.Result Is Nothing OrElse args.Result.Value Is Nothing Then
                Return Nothing
            End If

            Return TryCast(args.Result.Value, DRAVOLIOFileExplorerFloatResult)
        End Function

        ''' <summary>
        ''' The closed arguments are discarded, so the callback cannot tell an accept from a cancel.
        ''' </summary>
        Private Shared Function ToClosedCallback(callback As Action) As Action(Of DRAVOLIOFloatClosedEventArgs)
            If callback Is Nothing Then
                Return Nothing
            End If

            Return Sub(args) callback()
        End Function

        ''' <summary>
        ''' Example: "  Main  " becomes "Main", and " " or Nothing becomes DefaultOwnerKey. With
        ''' ordinal comparison, "main" is still a different key from "Main".
        ''' </summary>
        Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
            If String.IsNullOrWhiteSpace(ownerKey) Then
                Return DefaultOwnerKey
            End If

            Return ownerKey.Trim()
        End Function

    End Class

End Namespace
