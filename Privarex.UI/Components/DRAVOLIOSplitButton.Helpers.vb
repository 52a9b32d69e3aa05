' Supporting routines for the split button: building the drop-down popup service on demand,
' resolving the theme context, DPI and viewport bounds through fallback chains, passing menu
' commands on, resetting state when the menu closes, and running the press-release pulse
' animation. The popup service is cached per float runtime and receives ResolveThemeContext and
' ResolveViewportBoundsPx as callbacks rather than fixed values. The pulse records its segment in
' _motionPressedSegment, and Render reads that field to draw the segment as pressed until the
' timeline completes or is stopped. Exceptions from host lookups and user callbacks are swallowed
' through DRAVOLIOExceptionSilencer and replaced by neutral defaults such as Nothing, an empty
' rect or a DPI of 1.
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Controls
Imports SkiaSharp

Namespace Components
Partial Public NotInheritable Class DRAVOLIOSplitButton

    ''' <summary>
    ''' Returns the cached popup service while the float runtime is the same object it was built
    ''' for. Otherwise it builds a new service for the current runtime and subscribes
    ''' MenuServiceClosed, so a popup closed by the service itself also clears the button's menu
    ''' state. It returns Nothing when no runtime is available, and ShowMenu then does nothing.
    ''' </summary>
    Private Function EnsureMenuService() As DropDownMenuPopupService
        Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
        If runtime Is Nothing Then
            Return Nothing
        End If

        ' The service stays valid only for the runtime it was created with.
        ' BindControlRuntimeServices clears both fields, which forces a rebuild on the next call.
        If _menuService IsNot Nothing AndAlso ReferenceEquals(_menuRuntime, runtime) Then
            Return _menuService
        End If

        _menuRuntime = runtime
        _menuService = New DropDownMenuPopupService(
            runtime,
            AddressOf ResolveThemeContext,
            AddressOf ResolveViewportBoundsPx,
            "DRAVOLIO.SplitButton.Menu",
            "DRAVOLIO.DropDownMenu")
        AddHandler _menuService.Closed, AddressOf MenuServiceClosed
        Return _menuService
    End Function

    ''' <summary>
    ''' With no runtime services bound there is no float runtime, so no menu can be shown.
    ''' </summary>
    Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
        If _runtimeServices IsNot Nothing Then
            Return _runtimeServices.TryGetFloatRuntime()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Prefers the context captured by the last Render or input event over the host's current
    ''' context. A failing host lookup yields Nothing instead of an exception.
    ''' </summary>
    Private Function ResolveThemeContext() As DRAVOLIOThemeContext
        If _lastContext IsNot Nothing Then
            Return _lastContext
        End If

        Dim themeHost As ThemeHost = Me.Host
        If themeHost Is Nothing Then
            Return Nothing
        End If

        Try
            Return themeHost.Context
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOSplitButton.ResolveThemeContext")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gives the popup the area it may occupy. A surface larger than 1 px in both directions is
    ''' used whole from the origin. Otherwise the area is derived from the control's own pixel
    ''' bounds, or SKRect.Empty if those are degenerate.
    ''' </summary>
    Private Function ResolveViewportBoundsPx() As SKRect
        Dim surfaceSize As SKSizeI = SKSizeI.Empty
        If _runtimeServices IsNot Nothing Then
            surfaceSize = _runtimeServices.TryGetSurfaceSizePx()
        End If

        If surfaceSize.Width > 1 AndAlso surfaceSize.Height > 1 Then
            Return New SKRect(0.0F, 0.0F, CSng(surfaceSize.Width), CSng(surfaceSize.Height))
        End If

        Dim pixelBounds As SKRect = GetPixelBoundsSafe()
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return SKRect.Empty
        End If

        ' Example: bounds (10, 20, 150, 62), width 140, give (0, 0, 154, 66). The Max with
        ' Width/Height only matters when Left or Top is more than 4 px negative.
        Return New SKRect(
            0.0F,
            0.0F,
            Math.Max(pixelBounds.Right + 4.0F, pixelBounds.Width),
            Math.Max(pixelBounds.Bottom + 4.0F, pixelBounds.Height))
    End Function

    Private Function GetPixelBoundsSafe() As SKRect
        Dim ctx As DRAVOLIOThemeContext = ResolveThemeContext()
        If ctx Is Nothing Then
            Return SKRect.Empty
        End If

        Try
            Return GetPixelBounds(ctx)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOSplitButton.GetPixelBoundsSafe")
            Return SKRect.Empty
        End Try
    End Function

    ''' <summary>
    ''' Fallback order is the resolved context's DPI, then the host's DPI, then 1.0. Each value is
    ''' passed through PixelSnap.SafeDpi.
    ''' </summary>
    Private Function ResolveDpi() As Single
        Dim ctx As DRAVOLIOThemeContext = ResolveThemeContext()
        If ctx IsNot Nothing Then
            Return PixelSnap.SafeDpi(ctx.Dpi)
        End If

        Dim themeHost As ThemeHost = Me.Host
        If themeHost Is Nothing Then
            Return 1.0F
        End If

        Try
            Return PixelSnap.SafeDpi(themeHost.Dpi)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOSplitButton.ResolveDpi")
            Return 1.0F
        End Try
    End Function

    ''' <summary>
    ''' The menu invokes this callback with the chosen item's id. Ids that are null or only
    ''' whitespace are dropped. A trimmed id is handed to CommandHandler, and any exception it
    ''' throws is swallowed so it cannot escape into the popup.
    ''' </summary>
    Private Sub InvokeMenuCommand(ByVal commandId As String)
        Dim normalizedCommandId As String = If(commandId, String.Empty).Trim()
        If normalizedCommandId.Length = 0 Then
            Return
        End If

        Try
            If _commandHandler IsNot Nothing Then
                _commandHandler.Invoke(normalizedCommandId)
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOSplitButton.CommandHandler", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(InvokeMenuCommand))
        End Try
    End Sub

    Private Sub MenuServiceClosed(ByVal sender As Object, ByVal e As EventArgs)
        OnMenuClosedInternal()
    End Sub

    ''' <summary>
    ''' Runs after both an explicit CloseMenu and the service's Closed event. It resets the menu
    ''' flag, the pressed-menu flag and the keyboard segment back to Main. MenuClosed is raised only
    ''' if the flag was set, so a second call after the first has cleared it raises nothing.
    ''' </summary>
    Private Sub OnMenuClosedInternal()
        Dim wasMenuOpen As Boolean = _isMenuOpen
        _isMenuOpen = False
        _pressedMenu = False
        _keyboardSegment = DRAVOLIOSplitButtonSegment.Main

        If wasMenuOpen Then
            Try
                RaiseEvent MenuClosed(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOSplitButton.MenuClosed", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(OnMenuClosedInternal))
            End Try
        End If

        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Clears all hover and press flags and cancels any running pulse, including its pressed
    ''' segment. It is used when the pointer is cancelled or the host loses focus.
    ''' </summary>
    Private Sub ResetPointerState()
        _hoverMain = False
        _hoverMenu = False
        _pressedMain = False
        _pressedMenu = False
        StopPressMotion(True)
    End Sub

    ''' <summary>
    ''' Plays a short press-release animation from 0 to 1 on one segment. It does nothing for a
    ''' disabled or hidden button and for any segment other than Main or Menu. A pulse already
    ''' running is disposed first, keeping its segment field, which is overwritten on the next line.
    ''' </summary>
    Private Sub PulsePressReleaseMotion(ByVal segment As DRAVOLIOSplitButtonSegment)
        If Not CanActivate() Then
            Return
        End If

        If segment <> DRAVOLIOSplitButtonSegment.Main AndAlso segment <> DRAVOLIOSplitButtonSegment.Menu Then
            Return
        End If

        StopPressMotion(False)
        _motionPressedSegment = segment

        Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(
            DRAVOLIOMotionTokenId.PressRelease,
            0.0F,
            1.0F)
        _pressPulseRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me,
            "DRAVOLIOSplitButton.PressReleasePulse",
            plan,
            AddressOf InvalidateVisual,
            AddressOf ApplyPressMotionFrame,
            AddressOf CompletePressMotionFrame,
            Nothing)
        _pressPulseRunner.Start()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' The frame value is not read here. Each frame only triggers a repaint, and Render shows the
    ''' pressed look from _motionPressedSegment.
    ''' </summary>
    Private Sub ApplyPressMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then
            Return
        End If

        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' When the timeline completes, the runner is disposed and the segment is cleared, so the
    ''' pressed look ends on the next paint.
    ''' </summary>
    Private Sub CompletePressMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
        StopPressMotion(True)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Pass clearSegment False only when a new segment is about to be assigned. Passing True also
    ''' removes the pressed look that Render derives from _motionPressedSegment.
    ''' </summary>
    Private Sub StopPressMotion(ByVal clearSegment As Boolean)
        If _pressPulseRunner IsNot Nothing Then
            _pressPulseRunner.Dispose()
            _pressPulseRunner = Nothing
        End If

        If clearSegment Then
            _motionPressedSegment = DRAVOLIOSplitButtonSegment.None
        End If
    End Sub

    Private Shared Function NormalizeIntent(ByVal value As DRAVOLIOButtonIntent) As DRAVOLIOButtonIntent
        Return DRAVOLIOSplitButtonSegmentPolicy.NormalizeIntent(value)
    End Function

    Private Shared Function NormalizeIconPlacement(ByVal value As DRAVOLIOButtonIconPlacement) As DRAVOLIOButtonIconPlacement
        Return DRAVOLIOSplitButtonSegmentPolicy.NormalizeIconPlacement(value)
    End Function

End Class
End Namespace
