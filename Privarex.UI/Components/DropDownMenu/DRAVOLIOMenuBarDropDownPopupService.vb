' Lets a menu bar show one drop-down popup through a shared float runtime and learn when it
' closes. Show builds float content from a menu model or a builder callback. It checks the anchor,
' theme context and viewport, closes any popup it still tracks, and then requests a popup-slot
' float. _handle, _content and _isOpen are the shared state: Show sets them, while Close and the
' request's OnClosed callback clear them. The callback clears them only when the closing handle
' matches the one it tracks. SetViewportBounds keeps the runtime's available bounds in step with
' the host viewport.
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Performance

Namespace Components.DropDownMenu
Friend NotInheritable Class DRAVOLIOMenuBarDropDownPopupService
    ''' <summary>
    ''' Used as the owner key on every request when the caller passes Nothing or only whitespace.
    ''' </summary>
    Private Const DefaultOwnerKey As String = "DRAVOLIO.MenuBar.DropDown.PopupService"

    Private ReadOnly _runtime As DRAVOLIOFloatRuntime
    Private ReadOnly _getContext As Func(Of DRAVOLIOThemeContext)
    Private ReadOnly _getViewportBoundsPx As Func(Of SKRect)
    Private ReadOnly _ownerKey As String
    Private ReadOnly _floatKey As String

    ''' <summary>
    ''' Compared by Id and Generation through IsSameHandle, never by reference.
    ''' </summary>
    Private _handle As DRAVOLIOFloatHandle
    Private _content As DRAVOLIOMenuBarDropDownFloatContent
    Private _isOpen As Boolean

    Friend Sub New(runtime As DRAVOLIOFloatRuntime,
                   getContext As Func(Of DRAVOLIOThemeContext),
                   getViewportBoundsPx As Func(Of SKRect),
                   Optional ownerKey As String = Nothing,
                   Optional floatKey As String = Nothing)
        If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
        If getContext Is Nothing Then Throw New ArgumentNullException(NameOf(getContext))
        If getViewportBoundsPx Is Nothing Then Throw New ArgumentNullException(NameOf(getViewportBoundsPx))

        _runtime = runtime
        _getContext = getContext
        _getViewportBoundsPx = getViewportBoundsPx
        _ownerKey = NormalizeOwnerKey(ownerKey)
        _floatKey = NormalizeFloatKey(floatKey)
    End Sub

    Friend Event Closed As EventHandler

    ''' <summary>
    ''' Asks the runtime for the real state, so it returns False when nothing is tracked or when the
    ''' runtime query throws.
    ''' </summary>
    Friend ReadOnly Property IsOpen As Boolean
        Get
            If Not _isOpen OrElse _handle Is Nothing Then Return False

            Try
                Return _runtime.IsOpen(_handle)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOMenuBarDropDownPopupService.IsOpen.RuntimeState")
                Return False
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike IsOpen, this never queries the runtime and reflects only what Show, Close and
    ''' OnClosed last recorded.
    ''' </summary>
    Friend ReadOnly Property HasActivePopupVisual As Boolean
        Get
            Return _isOpen AndAlso _handle IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Runs configure on a fresh builder and hands its model and command executor to the model
    ''' overload; fallbackCommand is passed to the executor.
    ''' </summary>
    Friend Sub Show(anchorRectPx As SKRect,
                    configure As Action(Of DRAVOLIODropDownMenuBuilder),
                    Optional fallbackCommand As Action(Of String) = Nothing,
                    Optional presentation As DRAVOLIOFloatPresentation = Nothing)
        If configure Is Nothing Then Throw New ArgumentNullException(NameOf(configure))

        Dim builder As New DRAVOLIODropDownMenuBuilder()
        configure(builder)
        Show(anchorRectPx, builder.Build(), builder.CreateCommandExecutor(fallbackCommand), presentation)
    End Sub

    Friend Sub Show(anchorRectPx As SKRect,
                    model As DRAVOLIODropDownMenuModel,
                    executeCommand As Action(Of String),
                    Optional presentation As DRAVOLIOFloatPresentation = Nothing)
        If model Is Nothing Then Throw New ArgumentNullException(NameOf(model))
        If executeCommand Is Nothing Then Throw New ArgumentNullException(NameOf(executeCommand))
        ' An empty model returns before anything is recorded, and any popup already shown stays
        ' open.
        If model.IsEmpty Then Return

        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(
            DRAVOLIOPerformanceConsumerKind.DropDownMenu,
            "DRAVOLIOMenuBarDropDownPopupService.ShowModel")

        ' Anchors of 1 px or less in either dimension are rejected, so a 0.5 px wide rect returns
        ' and leaves the current popup untouched.
        If anchorRectPx.IsEmpty OrElse anchorRectPx.Width <= 1.0F OrElse anchorRectPx.Height <= 1.0F Then Return

        Dim context As DRAVOLIOThemeContext = ResolveContextOrNothing()
        If context Is Nothing Then Return

        Dim viewportBoundsPx As SKRect = ResolveViewportBoundsOrEmpty()
        ' A missing context or a degenerate viewport also returns early; the viewport here becomes
        ' both the available and initial bounds.
        If viewportBoundsPx.IsEmpty OrElse viewportBoundsPx.Width <= 1.0F OrElse viewportBoundsPx.Height <= 1.0F Then Return

        If HasActivePopupVisual Then Close()

        Dim content As DRAVOLIOMenuBarDropDownFloatContent = New DRAVOLIOMenuBarDropDownFloatContent(
            context,
            model,
            anchorRectPx,
            executeCommand,
            _getContext)

        ' Captured by OnClosed and still Nothing until _runtime.Show returns, so a callback fired
        ' during Show cannot match through IsSameHandle.
        Dim handle As DRAVOLIOFloatHandle = Nothing

        Dim request As DRAVOLIOFloatRequest = New DRAVOLIOFloatRequest() With {
            .FloatKey = _floatKey,
            .OwnerKey = _ownerKey,
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedScope = DRAVOLIOFloatScope.Owner,
            .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
            .RequestedPresentation = If(presentation, CreateMenuBarPresentation(_floatKey)),
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .AnchorRectPx = anchorRectPx,
            .AvailableBoundsPx = viewportBoundsPx,
            .InitialBoundsPx = viewportBoundsPx,
            .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                            ' Clears _content only if it still holds this popup's content, so a
                            ' late close of an older popup leaves a newer popup's content in
                            ' place.
                            If ReferenceEquals(_content, content) Then _content = Nothing
                            Dim matchesHandle As Boolean = False
                            ' With args, the closed handle must equal this request's handle;
                            ' without args, it matches when nothing is tracked or the tracked
                            ' handle is this one.
                            If args IsNot Nothing Then
                                matchesHandle = IsSameHandle(args.Handle, handle)
                            Else
                                matchesHandle = _handle Is Nothing OrElse IsSameHandle(_handle, handle)
                            End If
                            If matchesHandle Then
                                ' If this popup's close arrives after a newer popup is tracked,
                                ' Closed is still raised, but the newer handle and flag are kept.
                                If _handle Is Nothing OrElse IsSameHandle(_handle, handle) Then
                                    _handle = Nothing
                                    _isOpen = False
                                End If
                                RaiseClosedSafe()
                            End If
                        End Sub
        }

        Try
            _runtime.SetAvailableBoundsPx(viewportBoundsPx)
            ' _content and _isOpen are set before the runtime call and _handle after it; a Nothing
            ' result means no popup, so both are rolled back.
            _content = content
            _isOpen = True
            handle = _runtime.Show(request)
            _handle = handle

            If _handle Is Nothing Then
                _content = Nothing
                _isOpen = False
            End If
        Catch ex As Exception
            ' Unlike the other runtime calls here, a failed Show resets state, logs and then
            ' rethrows to the caller.
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOMenuBarDropDownPopupService.Show.RuntimeShow")
            _content = Nothing
            _handle = Nothing
            _isOpen = False
            Throw
        End Try
    End Sub

    Friend Sub Close()
        DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(
            DRAVOLIOPerformanceConsumerKind.DropDownMenu,
            "DRAVOLIOMenuBarDropDownPopupService.Close")

        Dim handle As DRAVOLIOFloatHandle = _handle
        _content = Nothing
        _handle = Nothing
        _isOpen = False

        If handle Is Nothing Then Return

        Try
            ' A failing runtime close is logged and swallowed, because local state is already
            ' reset.
            _runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOMenuBarDropDownPopupService.Close.RuntimeClose")
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads the viewport; a degenerate one closes the tracked popup instead of pushing bounds,
    ''' and other failures are swallowed.
    ''' </summary>
    Friend Sub SetViewportBounds()
        Dim viewportBoundsPx As SKRect = ResolveViewportBoundsOrEmpty()
        If viewportBoundsPx.IsEmpty OrElse viewportBoundsPx.Width <= 1.0F OrElse viewportBoundsPx.Height <= 1.0F Then
            If HasActivePopupVisual Then Close()
            Return
        End If

        Try
            _runtime.SetAvailableBoundsPx(viewportBoundsPx)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOMenuBarDropDownPopupService.SetViewportBounds.ApplyRuntimeBounds")
        End Try
    End Sub

    ''' <summary>
    ''' Turns a throwing callback into Nothing, which makes Show return without showing.
    ''' </summary>
    Private Function ResolveContextOrNothing() As DRAVOLIOThemeContext
        Try
            Return _getContext()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOMenuBarDropDownPopupService.ResolveThemeContext")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A throwing callback yields SKRect.Empty, which Show and SetViewportBounds treat as a
    ''' degenerate viewport.
    ''' </summary>
    Private Function ResolveViewportBoundsOrEmpty() As SKRect
        Try
            Return _getViewportBoundsPx()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOMenuBarDropDownPopupService.ResolveViewportBounds")
            Return SKRect.Empty
        End Try
    End Function

    ''' <summary>
    ''' Handler exceptions are logged as diagnostic-only and do not propagate into Close or the
    ''' runtime's close path.
    ''' </summary>
    Private Sub RaiseClosedSafe()
        Try
            RaiseEvent Closed(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOMenuBarDropDownPopupService.Closed", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
        End Try
    End Sub

    Private Shared Function CreateMenuBarPresentation(floatKey As String) As DRAVOLIOFloatPresentation
        Return DRAVOLIOFloatPresentationProfiles.ForKey(floatKey)
    End Function

    ''' <summary>
    ''' Nothing on either side never matches, and the same Id with a different Generation counts as
    ''' a different handle.
    ''' </summary>
    Private Shared Function IsSameHandle(left As DRAVOLIOFloatHandle, right As DRAVOLIOFloatHandle) As Boolean
        If left Is Nothing OrElse right Is Nothing Then Return False
        Return left.Id = right.Id AndAlso left.Generation = right.Generation
    End Function

    Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
        ' Trims the key, so "  A " becomes "A", while Nothing or whitespace falls back to
        ' DefaultOwnerKey.
        Dim value As String = If(ownerKey, String.Empty).Trim()
        If value.Length = 0 Then Return DefaultOwnerKey
        Return value
    End Function

    Private Shared Function NormalizeFloatKey(floatKey As String) As String
        ' Same trimming as NormalizeOwnerKey; the resulting key also selects the default
        ' presentation profile in CreateMenuBarPresentation.
        Dim value As String = If(floatKey, String.Empty).Trim()
        If value.Length = 0 Then Return "DRAVOLIO.MenuBar.DropDownMenu"
        Return value
    End Function

End Class
End Namespace
