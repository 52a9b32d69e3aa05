' Shows a drop-down menu as a transient popup through a shared Float runtime and tracks whether
' that popup is still open. A menu comes in either as a builder callback or as a ready model with
' a command executor. The service checks the anchor, theme context and viewport, then submits one
' request under a fixed owner key and float key. It records the returned handle, content and open
' flag. Each request's close callback compares the handle's id and generation, so a late close
' from an earlier popup cannot reset the state of a newer one.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Performance
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components.DropDownMenu
    ''' <summary>
    ''' Binds <see cref="DRAVOLIODropDownMenuBuilder"/> and the shared Float runtime into one component-local transient popup flow.
    ''' </summary>
    Friend NotInheritable Class DropDownMenuPopupService
        ' Runtime-owned DropDownMenu popups are owned by the owner key, not by the menu component instance.
        ' The runtime closes only popups of the same owner before showing a new one.
        Private Const DefaultOwnerKey As String = "DRAVOLIO.DropDownMenu.PopupService"

        ''' <summary>
        ''' Shared runtime that actually places, shows and closes the popup; this class only keeps
        ''' the handle it returns.
        ''' </summary>
        Private ReadOnly _runtime As DRAVOLIOFloatRuntime
        Private ReadOnly _getContext As Func(Of DRAVOLIOThemeContext)
        ''' <summary>
        ''' Queried on every Show and SetViewportBounds call, so the popup always uses the viewport
        ''' size current at that moment.
        ''' </summary>
        Private ReadOnly _getViewportBoundsPx As Func(Of SKRect)
        Private ReadOnly _ownerKey As String
        Private ReadOnly _floatKey As String

        ''' <summary>
        ''' Handle of the latest successful Show; together with _isOpen it decides
        ''' HasActivePopupVisual, and it is cleared by Close or by the matching close callback.
        ''' </summary>
        Private _handle As DRAVOLIOFloatHandle
        Private _content As DropDownMenuFloatContent
        Private _isOpen As Boolean

        ''' <summary>
        ''' All three delegates and the runtime are required; blank or whitespace keys fall back to
        ''' the defaults below.
        ''' </summary>
        Friend Sub New(runtime As DRAVOLIOFloatRuntime, getContext As Func(Of DRAVOLIOThemeContext), getViewportBoundsPx As Func(Of SKRect), Optional ownerKey As String = Nothing, Optional floatKey As String = Nothing)
            If runtime Is Nothing Then
                Throw New ArgumentNullException(NameOf(runtime))
            End If

            If getContext Is Nothing Then
                Throw New ArgumentNullException(NameOf(getContext))
            End If

            If getViewportBoundsPx Is Nothing Then
                Throw New ArgumentNullException(NameOf(getViewportBoundsPx))
            End If

            _runtime = runtime
            _getContext = getContext
            _getViewportBoundsPx = getViewportBoundsPx
            _ownerKey = NormalizeOwnerKey(ownerKey)
            _floatKey = NormalizeFloatKey(floatKey)
        End Sub

        Friend Event Closed As EventHandler

        ''' <summary>
        ''' Unlike HasActivePopupVisual, this also asks the runtime, so it turns False when the
        ''' runtime has already dismissed the popup but no close callback has reset local state yet;
        ''' a runtime failure is logged and reported as closed.
        ''' </summary>
        Friend ReadOnly Property IsOpen As Boolean
            Get
                If Not _isOpen OrElse _handle Is Nothing Then

                    Return False
                End If

                Try
                    Return _runtime.IsOpen(_handle)

                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DropDownMenuPopupService.IsOpen.RuntimeState")
                    Return False

                End Try
            End Get
        End Property

        ''' <summary>
        ''' Uses local state only and never calls the runtime, so it is cheap and cannot fail.
        ''' </summary>
        Friend ReadOnly Property HasActivePopupVisual As Boolean
            Get
                Return _isOpen AndAlso _handle IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Builds the model from the caller's configuration and uses the builder's own executor,
        ''' with fallbackCommand passed in for commands the builder does not resolve itself.
        ''' </summary>
        Friend Sub Show(anchorRectPx As SKRect, configure As Action(Of DRAVOLIODropDownMenuBuilder), Optional fallbackCommand As Action(Of String) = Nothing, Optional presentation As DRAVOLIOFloatPresentation = Nothing)
            If configure Is Nothing Then
                Throw New ArgumentNullException(NameOf(configure))
            End If

            Dim builder As New DRAVOLIODropDownMenuBuilder()
            configure(builder)

            Dim model As DRAVOLIODropDownMenuModel = builder.Build()
            Show(anchorRectPx, model, builder.CreateCommandExecutor(fallbackCommand), presentation)
        End Sub

        ''' <summary>
        ''' Every early return below leaves any popup that is already open untouched, because Close
        ''' is only reached once all inputs have passed.
        ''' </summary>
        Friend Sub Show(anchorRectPx As SKRect, model As DRAVOLIODropDownMenuModel, executeCommand As Action(Of String), Optional presentation As DRAVOLIOFloatPresentation = Nothing)
            If model Is Nothing Then
                Throw New ArgumentNullException(NameOf(model))
            End If

            If executeCommand Is Nothing Then
                Throw New ArgumentNullException(NameOf(executeCommand))
            End If

            If model.IsEmpty Then
                Return
            End If

            DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(DRAVOLIOPerformanceConsumerKind.DropDownMenu, "DropDownMenuPopupService.ShowModel")

            ' Anchors of 1 px or less in either direction are rejected, so a 1.0 by 20.0 rectangle
            ' shows nothing.
            If anchorRectPx.IsEmpty OrElse anchorRectPx.Width <= 1.0F OrElse anchorRectPx.Height <= 1.0F Then
                Return
            End If

            Dim context As DRAVOLIOThemeContext = Nothing

            Try
                context = _getContext()

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DropDownMenuPopupService.Show.ResolveThemeContext")
                Return
            End Try

            If context Is Nothing Then
                Return
            End If

            Dim viewportBoundsPx As SKRect

            Try
                viewportBoundsPx = _getViewportBoundsPx()

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DropDownMenuPopupService.Show.ResolveViewportBounds")
                Return

            End Try

            If viewportBoundsPx.IsEmpty OrElse viewportBoundsPx.Width <= 1.0F OrElse viewportBoundsPx.Height <= 1.0F Then
                Return
            End If

            ' Local close first, so this service's state is cleared before the new request is
            ' made.
            If HasActivePopupVisual Then
                Close()
            End If

            ' This content object and previousHandle are captured by the close callback, which
            ' uses them to recognise which request it belongs to.
            Dim previousContent As DropDownMenuFloatContent = New DropDownMenuFloatContent(context, model, anchorRectPx, executeCommand, _getContext)
            ' Stays Nothing until _runtime.Show returns, so a close callback delivered during Show
            ' matches no handle and is ignored.
            Dim previousHandle As DRAVOLIOFloatHandle = Nothing
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = _floatKey,
                .OwnerKey = _ownerKey,
                .Content = previousContent,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .RequestedPresentation = If(presentation, CreateMenuPresentation(_floatKey)),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .AnchorRectPx = anchorRectPx,
                .AvailableBoundsPx = viewportBoundsPx,
                .InitialBoundsPx = viewportBoundsPx,
                .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                ' Content is cleared only if no newer Show has replaced it.
                                If ReferenceEquals(_content, previousContent) Then
                                    _content = Nothing
                                End If

                                Dim closedCurrentGeneration As Boolean = False

                                ' Without args, the callback counts as current when there is no
                                ' handle or the stored handle is this request's.
                                If args IsNot Nothing Then
                                    closedCurrentGeneration = IsSameHandle(args.Handle, previousHandle)
                                Else
                                    closedCurrentGeneration = _handle Is Nothing OrElse IsSameHandle(_handle, previousHandle)
                                End If

                                If closedCurrentGeneration Then
                                    ' Closed is raised for this request's handle, but the open
                                    ' state is reset only if a newer popup has not taken its
                                    ' place.
                                    If _handle Is Nothing OrElse IsSameHandle(_handle, previousHandle) Then
                                        _handle = Nothing
                                        _isOpen = False
                                    End If

                                    RaiseClosedSafe()
                                End If
                            End Sub
            }

            Try
                ' The open state is set before Show so the popup counts as open while the runtime
                ' shows it.
                _runtime.SetAvailableBoundsPx(viewportBoundsPx)
                _content = previousContent
                _isOpen = True

                previousHandle = _runtime.Show(request)
                _handle = previousHandle

                ' A null handle means the runtime did not show the popup, so the state is rolled
                ' back without raising Closed.
                If _handle Is Nothing Then
                    _content = Nothing
                    _isOpen = False
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DropDownMenuPopupService.Show.RuntimeShow")
                _content = Nothing
                _handle = Nothing
                _isOpen = False
                ' The exception is logged and the state reset first, then passed on to the caller.
                Throw

            End Try

        End Sub

        ''' <summary>
        ''' Handler exceptions are logged as diagnostic only, so a failing subscriber cannot break
        ''' the runtime's close callback.
        ''' </summary>
        Private Sub RaiseClosedSafe()
            Try
                RaiseEvent Closed(Me, EventArgs.Empty)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DropDownMenuPopupService.Closed", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)

            End Try
        End Sub

        ''' <summary>
        ''' Local state is cleared before the runtime is told, so IsOpen and HasActivePopupVisual
        ''' read closed even if the runtime close throws.
        ''' </summary>
        Friend Sub Close()
            DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(DRAVOLIOPerformanceConsumerKind.DropDownMenu, "DropDownMenuPopupService.Close")

            Dim handle As DRAVOLIOFloatHandle = _handle
            _content = Nothing
            _handle = Nothing
            _isOpen = False

            If handle IsNot Nothing Then
                Try
                    _runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DropDownMenuPopupService.Close.RuntimeClose")
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Pushes the current viewport to the runtime; if the viewport cannot be read or is 1 px or
        ''' less in either direction, an open popup is closed instead.
        ''' </summary>
        Friend Sub SetViewportBounds()
            Dim viewportBoundsPx As SKRect

            Try
                viewportBoundsPx = _getViewportBoundsPx()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DropDownMenuPopupService.SetViewportBounds.ResolveViewport")
                If HasActivePopupVisual Then
                    Close()
                End If
                Return
            End Try

            If viewportBoundsPx.IsEmpty OrElse viewportBoundsPx.Width <= 1.0F OrElse viewportBoundsPx.Height <= 1.0F Then
                If HasActivePopupVisual Then
                    Close()
                End If
                Return
            End If

            Try
                _runtime.SetAvailableBoundsPx(viewportBoundsPx)
            Catch ex As Exception
                ' A failed bounds update is logged and the popup is left as it is.
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DropDownMenuPopupService.SetViewportBounds.ApplyRuntimeBounds")
            End Try
        End Sub

        ''' <summary>
        ''' Used only when Show receives no presentation.
        ''' </summary>
        Private Shared Function CreateMenuPresentation(floatKey As String) As DRAVOLIOFloatPresentation
            ' The presentation profile is resolved from the float key recorded on the shared runtime request.
            Return DRAVOLIOFloatPresentationProfiles.ForKey(floatKey)
        End Function

        ''' <summary>
        ''' Both id and generation must match, so a handle with id 7 and generation 2 does not match
        ''' one with id 7 and generation 3; Nothing never matches.
        ''' </summary>
        Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
            If left Is Nothing OrElse right Is Nothing Then
                Return False
            End If

            Return left.Id = right.Id AndAlso left.Generation = right.Generation
        End Function

        ''' <summary>
        ''' Trims the input, so "  Tools " becomes "Tools", and an empty or whitespace key becomes
        ''' DefaultOwnerKey.
        ''' </summary>
        Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
            Dim value As String = If(ownerKey, String.Empty).Trim()

            If value.Length = 0 Then
                Return DefaultOwnerKey
            End If

            Return value
        End Function

        ''' <summary>
        ''' Same trimming as the owner key, with its own fallback key.
        ''' </summary>
        Private Shared Function NormalizeFloatKey(floatKey As String) As String
            Dim value As String = If(floatKey, String.Empty).Trim()

            If value.Length = 0 Then
                Return "DRAVOLIO.DropDownMenu"
            End If

            Return value
        End Function

    End Class
End Namespace
