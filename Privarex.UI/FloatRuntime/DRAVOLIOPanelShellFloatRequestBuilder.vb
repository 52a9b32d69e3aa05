' Turns application panel shell options into a float request that describes the panel; nothing is
' shown here. CreateRequestCore first checks its inputs and sizes and centers the float inside the
' available pixel bounds. It then creates the shell host and measures the shell's content
' rectangle inside it. That rectangle is split into toolbar, body and footer strips, and the body
' may be wrapped in a group box before the caller's content builder and the command buttons are
' placed. All pixel rectangles are converted to logical units relative to the full content area
' before they reach the host. The request's close callback turns the close result into a panel
' result for the options' Completed handler.
Imports Privarex.UI.Application
Imports Privarex.UI.Controls
Imports Privarex.UI.Host
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace FloatRuntime

    ''' <summary>
    ''' Holds only shared members, and the private constructor stops any instance from being
    ''' created.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPanelShellFloatRequestBuilder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each failed step throws, so a returned request always has a float at least 1 px wide and
        ''' tall, a usable content area and a usable body. The steps must run in this order: the
        ''' host must be positioned before it can be measured, sections need the measured area, and
        ''' buttons and content need the sections. floatKey and shield default only when they are
        ''' omitted or null. showPolicy and the callbacks pass through unchanged.
        ''' </summary>
        Friend Shared Function CreateRequestCore(rootHost As DRAVOLIOSkiaRootHost,
                                                ownerKey As String,
                                                options As DRAVOLIOApplicationPanelShellOptions,
                                                Optional floatKey As String = "DRAVOLIO.Panel",
                                                Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                                Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                                Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                                Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("PanelShell float requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            If options Is Nothing Then
                Throw New ArgumentNullException(NameOf(options))
            End If

            ' The caller's AvailableBoundsPx wins when it is wider and taller than 1 px. Otherwise
            ' the root host's surface viewport is used, and that too must pass the same check.
            Dim availablePx = If(IsUsableBounds(options.AvailableBoundsPx),
                                options.AvailableBoundsPx,
                                rootHost.GetSurfaceViewportPx(0.0F))
            If Not IsUsableBounds(availablePx) Then
                Throw New InvalidOperationException("PanelShell float requires usable available bounds.")
            End If

            ' ResolveLayout returns an empty rectangle only when its own inputs are unusable. Any
            ' usable available area yields a float of at least 1 px, so this check guards the
            ' inputs rather than the clamping.
            Dim layout = ResolveLayout(options, availablePx)
            If Not layout.IsValid Then
                Throw New InvalidOperationException("PanelShell float layout could not be resolved.")
            End If

            ' Pointer and keyboard input are always accepted. Text input and the Escape and
            ' outside-pointer behavior come from options. The content name falls back when
            ' options.Name is Nothing, and the root host's RequestInvalidate is passed along as
            ' the repaint callback.
            Dim content As New DRAVOLIOFloatControlsContent(If(options.Name, "DRAVOLIOPanelShellFloatContent"),
                                                      rootHost.ThemeHostCore,
                                                      AddressOf rootHost.RequestInvalidate) With {
                                                      .AcceptsPointerInput = True,
                                                      .AcceptsKeyboardInput = True,
                                                      .AcceptsTextInput = options.AcceptsTextInput,
                                                      .CloseOnEscape = options.CloseOnEscape,
                                                      .CloseOnOutsidePointer = options.CloseOnOutsidePointer,
                                                      .SwallowOutsidePointer = options.SwallowOutsidePointer}

            ' The host gets its logical bounds here because ResolveFullContentAreaPx reads
            ' host.BoundsLogical back to measure the shell chrome.
            Dim floatHost = CreateHost(rootHost, options, layout.FloatBoundsPx)
            Dim fullContentAreaPx = ResolveFullContentAreaPx(rootHost, floatHost, options)
            If Not IsUsableBounds(fullContentAreaPx) Then
                Throw New InvalidOperationException("PanelShell content area could not be resolved.")
            End If

            ' A valid sections layout means the body left after the toolbar, footer, gaps and
            ' padding is wider and taller than 1 px. A toolbar or footer that does not fit is
            ' dropped without an error.
            Dim sectionsLayout = ResolveSectionsLayout(options, fullContentAreaPx)
            If Not sectionsLayout.IsValid Then
                Throw New InvalidOperationException("PanelShell section layout could not be resolved.")
            End If
            floatHost.ScrollbarEdgeInsetPx = Math.Max(0.0F, options.Content.ScrollbarEdgeInsetPx)

            ' For a ContentBody group box this adds the group box control to the host and returns
            ' its inner area. In every other case it returns the body area unchanged.
            Dim contentAreaPx = ResolveCallerContentAreaPx(rootHost,
                                                          floatHost,
                                                          options,
                                                          sectionsLayout.BodyAreaPx,
                                                          fullContentAreaPx)
            If Not IsUsableBounds(contentAreaPx) Then
                Throw New InvalidOperationException("PanelShell content body could not be resolved.")
            End If

            ' Both rectangles are converted to logical units and the content origin is subtracted.
            ' With the full content area at left 100, top 50 px and the body at 120, 90 px, the
            ' scrollable area starts at the logical equivalent of 20, 40 px.
            Dim scrollableAreaPx = ToRelativeLogical(rootHost, fullContentAreaPx, contentAreaPx)
            floatHost.SetScrollableArea(scrollableAreaPx)
            ' Only the ScrollableArea placement is configured here. The ContentBody placement was
            ' handled in ResolveCallerContentAreaPx, and a group box has exactly one placement, so
            ' at most one of the two paths runs.
            If ShouldBuildScrollableAreaContentGroupBox(options) Then
                floatHost.ConfigureScrollableAreaGroupBox(options.Content.GroupBox, ResolveDpi(rootHost))
            End If
            If options.ContentBuilder IsNot Nothing Then
                ' The builder gets the size only, as a rectangle at 0,0 in logical units. Its
                ' position comes from the scrollable area held by the content host.
                options.ContentBuilder.Invoke(New DRAVOLIOPanelShellContentHost(floatHost, scrollableAreaPx), ToRelativeSizeLogical(rootHost, contentAreaPx))
            End If

            ' Toolbar buttons report to Completed only when they close the panel. Footer buttons
            ' also report when they leave it open.
            If sectionsLayout.HasToolbar Then
                AddCommandBarButtons(rootHost,
                                     floatHost,
                                     options,
                                     content,
                                     options.Toolbar,
                                     sectionsLayout.ToolbarAreaPx,
                                     fullContentAreaPx,
                                     "DRAVOLIOPanelShellToolbarButton_",
                                     notifyCompletedWhenNonClosing:=False)
            End If

            If sectionsLayout.HasFooter Then
                AddCommandBarButtons(rootHost,
                                     floatHost,
                                     options,
                                     content,
                                     options.Footer,
                                     sectionsLayout.FooterAreaPx,
                                     fullContentAreaPx,
                                     "DRAVOLIOPanelShellFooterButton_",
                                     notifyCompletedWhenNonClosing:=True)
            End If

            ' The host is added to the content only after every fixed child and the caller's
            ' content are in place.
            content.Add(floatHost)

            ' A null floatKey becomes "DRAVOLIO.Panel" and a null shield becomes None. ownerKey is
            ' trimmed, so keys that differ only in outer spaces count as one owner.
            Return New DRAVOLIOFloatRequest With {
                .FloatKey = If(floatKey, "DRAVOLIO.Panel"),
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
                .AvailableBoundsPx = availablePx,
                .InitialBoundsPx = layout.FloatBoundsPx,
                .OnOpened = onOpened,
                .OnClosed = Sub(args)
                                ' The options' Completed handler always runs before the caller's
                                ' onClosed, so onClosed sees a panel whose result has already been
                                ' reported.
                                InvokeCompleted(options, args)
                                onClosed?.Invoke(args)
                            End Sub}
        End Function

        ''' <summary>
        ''' Bounds are converted from pixels to logical units for the host. The drag and close flags
        ''' follow AllowHeaderDrag and ShowCloseButton of the shell options the host holds.
        ''' </summary>
        Private Shared Function CreateHost(rootHost As DRAVOLIOSkiaRootHost,
                                           options As DRAVOLIOApplicationPanelShellOptions,
                                           boundsPx As SKRect) As DRAVOLIOPanelShellFloatHost

            Dim host As New DRAVOLIOPanelShellFloatHost With {
                .Name = If(options.Name, "DRAVOLIOPanelShellFloatHost")}
            host.SetLocalLayoutBoundsInternal(rootHost.PxToLogical(boundsPx))
            host.ShellOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(options.ShellOptions)
            ' Negative pads are raised to zero, the same rule ResolveFullContentAreaPx uses when
            ' it rebuilds the padded rectangle.
            host.VisualPadPx = Math.Max(0.0F, options.VisualPadPx)
            host.TopVisualPadPx = Math.Max(0.0F, options.TopVisualPadPx)
            host.ScrollbarEdgeInsetPx = Math.Max(0.0F, options.Content.ScrollbarEdgeInsetPx)
            host.PanelShellDragEnabled = host.ShellOptions.AllowHeaderDrag
            host.PanelShellCloseEnabled = host.ShellOptions.ShowCloseButton
            Return host
        End Function

        ''' <summary>
        ''' Returns the content rectangle, in root pixels, that the shell chrome leaves inside the
        ''' padded host. It returns SKRect.Empty when an input is Nothing or the measure yields
        ''' nothing, and the caller then throws.
        ''' </summary>
        Private Shared Function ResolveFullContentAreaPx(rootHost As DRAVOLIOSkiaRootHost,
                                                        host As DRAVOLIOPanelShellFloatHost,
                                                        options As DRAVOLIOApplicationPanelShellOptions) As SKRect

            If rootHost Is Nothing OrElse host Is Nothing OrElse options Is Nothing Then
                Return SKRect.Empty
            End If

            Dim shellOptions = DRAVOLIOPanelShellDialogOptions.SafeClone(options.ShellOptions)
            Dim hostBoundsPx = rootHost.LogicalToPx(host.BoundsLogical)
            ' Left, right and bottom use VisualPadPx, while top uses TopVisualPadPx. A host at
            ' 0,0,400,300 px with pads of 8 and 4 gives 8,4,392,292.
            Dim measureBoundsPx As New SKRect(hostBoundsPx.Left + Math.Max(0.0F, options.VisualPadPx),
                                             hostBoundsPx.Top + Math.Max(0.0F, options.TopVisualPadPx),
                                             hostBoundsPx.Right - Math.Max(0.0F, options.VisualPadPx),
                                             hostBoundsPx.Bottom - Math.Max(0.0F, options.VisualPadPx))
            ' When the pads leave 1 px or less in either direction, the unpadded host bounds are
            ' measured instead.
            If measureBoundsPx.Width <= 1.0F OrElse measureBoundsPx.Height <= 1.0F Then
                measureBoundsPx = hostBoundsPx
            End If

            Dim themeContext = rootHost.ThemeHostCore.TryGetContext()
            Dim dpi = If(themeContext Is Nothing, 1.0F, themeContext.Dpi)
            ' A missing theme context or a DPI that is zero, negative, NaN or infinite counts as
            ' 1, the same rule ResolveDpi applies.
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0F
            End If

            Dim measureResult = DRAVOLIOPanelShellDialogHost.Measure(dpi, measureBoundsPx, shellOptions, False, False)
            If measureResult Is Nothing OrElse measureResult.ContentRectPx.IsEmpty Then
                Return SKRect.Empty
            End If

            Return measureResult.ContentRectPx


        End Function

        ''' <summary>
        ''' Takes the toolbar from the top and the footer from the bottom, with each gap after its
        ''' strip, and pads what remains to form the body. With content 0,0,400,300, a toolbar of 40
        ''' with gap 8 and a footer of 48 with gap 8, the toolbar is 0–40, the footer is 252–300 and
        ''' the body is 48–244 before padding.
        ''' </summary>
        Private Shared Function ResolveSectionsLayout(options As DRAVOLIOApplicationPanelShellOptions,
                                                     fullContentAreaPx As SKRect) As PanelShellSectionsLayout

            Dim result As New PanelShellSectionsLayout
            If options Is Nothing OrElse Not IsUsableBounds(fullContentAreaPx) Then
                Return result
            End If

            result.FullContentAreaPx = fullContentAreaPx
            Dim left = fullContentAreaPx.Left
            Dim right = fullContentAreaPx.Right
            Dim top = fullContentAreaPx.Top
            Dim bottom = fullContentAreaPx.Bottom

            If ShouldBuildToolbar(options) Then
                Dim height = SafePositive(options.Toolbar.HeightPx, 0.0F)
                ' A toolbar taller than the whole area is skipped, leaving HasToolbar False, and
                ' no toolbar buttons are added.
                If height > 0.0F AndAlso top + height <= bottom Then
                    result.ToolbarAreaPx = New SKRect(left, top, right, top + height)
                    result.HasToolbar = True
                    top = result.ToolbarAreaPx.Bottom + Math.Max(0.0F, options.Toolbar.ContentGapPx)
                End If
            End If

            If ShouldBuildFooter(options) Then
                Dim height = SafePositive(options.Footer.HeightPx, 0.0F)
                ' The footer is checked against the top edge left after the toolbar, so the
                ' toolbar gets space first.
                If height > 0.0F AndAlso bottom - height >= top Then
                    result.FooterAreaPx = New SKRect(left, bottom - height, right, bottom)
                    result.HasFooter = True
                    bottom = result.FooterAreaPx.Top - Math.Max(0.0F, options.Footer.ContentGapPx)
                End If
            End If

            ' When the gaps use up the remaining height, BodyAreaPx stays empty and IsValid is
            ' False, which CreateRequestCore reports as an exception.
            If bottom <= top Then
                Return result
            End If

            Dim fullBodyAreaPx As New SKRect(left, top, right, bottom)
            result.BodyAreaPx = options.Content.ApplyPadding(fullBodyAreaPx)
            Return result


        End Function

        ''' <summary>
        ''' Returns the rectangle the caller's content should fill. That is the body area unless a
        ''' ContentBody group box is enabled. If the group box's outer inset or inner bounds come
        ''' out unusable, the body area is returned and no group box control is added.
        ''' </summary>
        Private Shared Function ResolveCallerContentAreaPx(rootHost As DRAVOLIOSkiaRootHost,
                                                          host As DRAVOLIOPanelShellFloatHost,
                                                          options As DRAVOLIOApplicationPanelShellOptions,
                                                          bodyAreaPx As SKRect,
                                                          fullContentAreaPx As SKRect) As SKRect

            If rootHost Is Nothing OrElse host Is Nothing OrElse options Is Nothing Then
                Return SKRect.Empty
            End If

            If Not IsUsableBounds(bodyAreaPx) OrElse Not IsUsableBounds(fullContentAreaPx) Then
                Return SKRect.Empty
            End If

            If Not ShouldBuildContentBodyGroupBox(options) Then
                Return bodyAreaPx
            End If

            Dim groupBox = options.Content.GroupBox
            Dim dpi = ResolveDpi(rootHost)
            Dim outerBoundsPx = groupBox.ApplyOuterInset(bodyAreaPx)
            If Not IsUsableBounds(outerBoundsPx) Then
                Return bodyAreaPx
            End If

            Dim innerBoundsPx = groupBox.ResolveInnerContentBoundsPx(outerBoundsPx, dpi)
            If Not IsUsableBounds(innerBoundsPx) Then
                Return bodyAreaPx
            End If

            Dim groupBoxControl = groupBox.CreateControl(dpi)
            groupBoxControl.Name = (If(options.Name, "DRAVOLIOPanelShell")) & "_ContentGroupBox"
            ' The group box goes in as fixed content at its outer bounds, relative to the full
            ' content area like every other fixed child.
            host.AddFixedContent(groupBoxControl, ToRelativeLogical(rootHost, fullContentAreaPx, outerBoundsPx))
            Return innerBoundsPx
        End Function

        Private Shared Function ShouldBuildContentBodyGroupBox(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If Not ShouldBuildContentGroupBox(options) Then
                Return False
            End If

            Return options.Content.GroupBox.Placement = DRAVOLIOApplicationPanelShellContentGroupBox.PlacementKind.ContentBody
        End Function

        Private Shared Function ShouldBuildScrollableAreaContentGroupBox(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If Not ShouldBuildContentGroupBox(options) Then
                Return False
            End If

            Return options.Content.GroupBox.Placement = DRAVOLIOApplicationPanelShellContentGroupBox.PlacementKind.ScrollableArea
        End Function

        ''' <summary>
        ''' A group box is built only when Content and GroupBox both exist and GroupBox.Enabled is
        ''' True. The two placement checks above both start from this test.
        ''' </summary>
        Private Shared Function ShouldBuildContentGroupBox(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If options Is Nothing OrElse options.Content Is Nothing Then
                Return False
            End If

            If options.Content.GroupBox Is Nothing Then
                Return False
            End If

            Return options.Content.GroupBox.Enabled


        End Function

        ''' <summary>
        ''' Lays the visible actions in one row of equal-width buttons, vertically centered in the
        ''' strip. It returns without adding anything when an argument is missing, the area is
        ''' unusable or no action is visible.
        ''' </summary>
        Private Shared Sub AddCommandBarButtons(rootHost As DRAVOLIOSkiaRootHost,
                                               host As DRAVOLIOPanelShellFloatHost,
                                               options As DRAVOLIOApplicationPanelShellOptions,
                                               content As DRAVOLIOFloatControlsContent,
                                               commandBar As DRAVOLIOApplicationPanelShellCommandBar,
                                               areaPx As SKRect,
                                               fullContentAreaPx As SKRect,
                                               namePrefix As String,
                                               notifyCompletedWhenNonClosing As Boolean)

            If rootHost Is Nothing OrElse host Is Nothing OrElse options Is Nothing OrElse content Is Nothing OrElse commandBar Is Nothing OrElse Not IsUsableBounds(areaPx) Then
                Return
            End If

            Dim actions = CollectVisibleActions(commandBar.Actions)
            If actions.Count = 0 Then
                Return
            End If

            ' The button height is the configured height, or the strip height when unset, raised
            ' to at least 24 and never above the strip. A 40 px strip with 0 gives 40, with 20
            ' gives 24, and a 20 px strip always gives 20.
            Dim buttonHeight = Math.Min(areaPx.Height, Math.Max(24.0F, SafePositive(commandBar.ButtonHeightPx, areaPx.Height)))
            ' An unset width becomes 96, and any width is raised to at least 48.
            Dim buttonWidth = Math.Max(48.0F, SafePositive(commandBar.ButtonWidthPx, 96.0F))
            Dim buttonGap = Math.Max(0.0F, commandBar.ButtonGapPx)
            ' Gaps sit only between buttons. Three 96 px buttons with an 8 px gap need 3×96 + 2×8
            ' = 304 px.
            Dim totalWidth = buttonWidth * actions.Count + buttonGap * Math.Max(0, actions.Count - 1)
            Dim x = ResolveCommandBarX(areaPx, commandBar.Alignment, Math.Max(0.0F, commandBar.EdgeInsetPx), totalWidth)
            Dim y = areaPx.Top + (areaPx.Height - buttonHeight) * 0.5F

            ' Buttons follow the order of the action list. Nothing wraps or shrinks, so a row
            ' wider than the strip starts at the strip's left edge and runs past its right edge.
            For i = 0 To actions.Count - 1
                Dim item = actions(i)
                Dim buttonBoundsPx As New SKRect(x, y, x + buttonWidth, y + buttonHeight)
                Dim button = CreateActionButton(item, options, content, namePrefix, notifyCompletedWhenNonClosing)
                host.AddFixedContent(button, ToRelativeLogical(rootHost, fullContentAreaPx, buttonBoundsPx))
                x += buttonWidth + buttonGap
            Next
        End Sub

        ''' <summary>
        ''' The button copies the action's text, look, enabled, visible and default flags. Its name
        ''' is the prefix plus CommandId, and a null prefix or id falls back or becomes empty.
        ''' </summary>
        Private Shared Function CreateActionButton(actionItem As DRAVOLIOApplicationPanelAction,
                                                  options As DRAVOLIOApplicationPanelShellOptions,
                                                  content As DRAVOLIOFloatControlsContent,
                                                  namePrefix As String,
                                                  notifyCompletedWhenNonClosing As Boolean) As DRAVOLIOButton

            If actionItem Is Nothing Then
                Throw New ArgumentNullException(NameOf(actionItem))
            End If

            If options Is Nothing Then
                Throw New ArgumentNullException(NameOf(options))
            End If

            If content Is Nothing Then
                Throw New ArgumentNullException(NameOf(content))
            End If


            Dim button As New DRAVOLIOButton With {
                .Name = If(namePrefix, "DRAVOLIOPanelShellButton_") & If(actionItem.CommandId, String.Empty),
                .Text = If(actionItem.Text, String.Empty),
                .Intent = actionItem.Intent,
                .Personality = actionItem.Personality,
                .Enabled = actionItem.Enabled,
                .Visible = actionItem.Visible,
                .IsDefaultButton = actionItem.IsDefaultButton
            }
            ' Enabled is checked again at click time because the action's state may have changed
            ' since the button was built. The action's own callback always runs before any close
            ' or Completed call.
            AddHandler button.Click, Sub(sender, e)
                                         If actionItem Is Nothing OrElse Not actionItem.Enabled Then
                                             Return
                                         End If

                                         Dim result = DRAVOLIOApplicationPanelResult.FromCommand(actionItem.CommandId, options.UserState)
                                         actionItem.Callback?.Invoke(result)

                                         ' The session is read when the button is clicked, so it
                                         ' is the one attached to the content at that moment.
                                         ' Without a session, a closing action reports straight to
                                         ' Completed.
                                         Dim session = content.Session
                                         If actionItem.CloseOnClick Then
                                             If session IsNot Nothing Then
                                                 session.Accept(result)
                                             ElseIf options.Completed IsNot Nothing Then
                                                 options.Completed.Invoke(result)
                                             End If
                                         ElseIf notifyCompletedWhenNonClosing AndAlso options.Completed IsNot Nothing Then
                                             options.Completed.Invoke(result)
                                         End If
                                     End Sub

            Return button


        End Function

        Private Shared Function ShouldBuildToolbar(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If options Is Nothing Then
                Return False
            End If

            Return ShouldBuildCommandBar(options.Toolbar)
        End Function

        Private Shared Function ShouldBuildFooter(options As DRAVOLIOApplicationPanelShellOptions) As Boolean
            If options Is Nothing Then
                Return False
            End If

            Return ShouldBuildCommandBar(options.Footer)
        End Function

        ''' <summary>
        ''' A hidden bar, or a bar without a visible non-null action, counts as absent, so
        ''' ResolveSectionsLayout reserves no space for it.
        ''' </summary>
        Private Shared Function ShouldBuildCommandBar(commandBar As DRAVOLIOApplicationPanelShellCommandBar) As Boolean
            If commandBar Is Nothing OrElse Not commandBar.Visible Then
                Return False
            End If

            Return CollectVisibleActions(commandBar.Actions).Count > 0
        End Function

        ''' <summary>
        ''' Returns a new list that keeps the original order and skips null and hidden actions. A
        ''' null input gives an empty list.
        ''' </summary>
        Private Shared Function CollectVisibleActions(actions As IList(Of DRAVOLIOApplicationPanelAction)) As List(Of DRAVOLIOApplicationPanelAction)
            Dim result As New List(Of DRAVOLIOApplicationPanelAction)()
            If actions Is Nothing Then
                Return result
            End If

            For Each item In actions
                If item IsNot Nothing AndAlso item.Visible Then
                    result.Add(item)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Sizes the float as a share of the available area, clamps it to the min and max limits
        ''' and the available area, and centers it. With 1000×800 available, unset ratios of 0.72
        ''' and no active limits, the float is 720×576 at left 140, top 112.
        ''' </summary>
        Private Shared Function ResolveLayout(options As DRAVOLIOApplicationPanelShellOptions,
                                             availablePx As SKRect) As PanelShellLayout

            Dim result As New PanelShellLayout
            If options Is Nothing OrElse Not IsUsableBounds(availablePx) Then
                Return result
            End If

            Dim width = availablePx.Width * NormalizeRatio(options.WidthRatio, 0.72F)
            Dim height = availablePx.Height * NormalizeRatio(options.HeightRatio, 0.72F)

            ' The upper limit is the larger of min and max. With MinWidthPx 300 and MaxWidthPx 0
            ' the limit becomes 300, so the width is exactly 300.
            width = Clamp(width, Math.Max(1.0F, options.MinWidthPx), Math.Max(options.MinWidthPx, options.MaxWidthPx))
            height = Clamp(height, Math.Max(1.0F, options.MinHeightPx), Math.Max(options.MinHeightPx, options.MaxHeightPx))
            ' The available area is applied last, so it overrides the minimum sizes.
            width = Math.Min(width, availablePx.Width)
            height = Math.Min(height, availablePx.Height)

            Dim left = availablePx.Left + (availablePx.Width - width) * 0.5F
            Dim top = availablePx.Top + (availablePx.Height - height) * 0.5F
            result.FloatBoundsPx = New SKRect(left, top, left + width, top + height)
            Return result

        End Function

        ''' <summary>
        ''' Start, and any alignment other than Center and End, measures from the left edge plus the
        ''' inset. Center ignores the inset. The result is then kept inside the area where possible.
        ''' With area 0–300, End, inset 12 and a total of 304, x is −16 and is raised to 0.
        ''' </summary>
        Private Shared Function ResolveCommandBarX(areaPx As SKRect,
                                                  alignment As DRAVOLIOApplicationPanelShellAlignment,
                                                  edgeInsetPx As Single,
                                                  totalWidthPx As Single) As Single

            Dim x As Single
            Select Case alignment
                Case DRAVOLIOApplicationPanelShellAlignment.Center
                    x = areaPx.Left + (areaPx.Width - totalWidthPx) * 0.5F
                Case DRAVOLIOApplicationPanelShellAlignment.[End]
                    x = areaPx.Right - edgeInsetPx - totalWidthPx
                Case Else
                    x = areaPx.Left + edgeInsetPx
            End Select

            If x < areaPx.Left Then
                x = areaPx.Left
            End If
            If x + totalWidthPx > areaPx.Right Then
                x = Math.Max(areaPx.Left, areaPx.Right - totalWidthPx)
            End If

            Return x
        End Function

        ''' <summary>
        ''' Divides by the resolved DPI directly, so 600×300 px at DPI 1.5 gives a rectangle of
        ''' 0,0,400,200.
        ''' </summary>
        Private Shared Function ToRelativeSizeLogical(rootHost As DRAVOLIOSkiaRootHost, boundsPx As SKRect) As SKRect
            If rootHost Is Nothing Then
                Return SKRect.Empty
            End If

            Dim dpi = ResolveDpi(rootHost)
            Return New SKRect(0.0F, 0.0F, boundsPx.Width / dpi, boundsPx.Height / dpi)
        End Function

        ''' <summary>
        ''' Both rectangles go through the root host's pixel-to-logical conversion first, and the
        ''' origin's left and top are then subtracted from every edge.
        ''' </summary>
        Private Shared Function ToRelativeLogical(rootHost As DRAVOLIOSkiaRootHost,
                                                  originPx As SKRect,
                                                  boundsPx As SKRect) As SKRect
            If rootHost Is Nothing Then
                Return SKRect.Empty
            End If

            Dim boundsLogical = rootHost.PxToLogical(boundsPx)
            Dim originLogical = rootHost.PxToLogical(originPx)
            Return New SKRect(boundsLogical.Left - originLogical.Left,
                             boundsLogical.Top - originLogical.Top,
                             boundsLogical.Right - originLogical.Left,
                             boundsLogical.Bottom - originLogical.Top)
        End Function

        ''' <summary>
        ''' Uses the theme context's DPI, or 1 when there is no root host, no context, or a DPI that
        ''' is zero, negative, NaN or infinite. Callers can therefore divide by it.
        ''' </summary>
        Private Shared Function ResolveDpi(rootHost As DRAVOLIOSkiaRootHost) As Single
            If rootHost Is Nothing Then
                Return 1.0F
            End If

            Dim themeContext = rootHost.ThemeHostCore.TryGetContext()
            Dim dpi = If(themeContext Is Nothing, 1.0F, themeContext.Dpi)
            If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                Return 1.0F
            End If

            Return dpi
        End Function

        ''' <summary>
        ''' Usable means non-empty and strictly more than 1 px in both directions, so a 1×100
        ''' rectangle is rejected.
        ''' </summary>
        Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
            Return Not bounds.IsEmpty AndAlso bounds.Width > 1.0F AndAlso bounds.Height > 1.0F
        End Function

        ''' <summary>
        ''' Invalid or non-positive ratios take the fallback, and the others are limited to 0.05–1.
        ''' For example, 1.4 gives 1, 0.01 gives 0.05 and −1 gives the fallback.
        ''' </summary>
        Private Shared Function NormalizeRatio(value As Single, fallback As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return fallback
            End If

            Return Math.Max(0.05F, Math.Min(1.0F, value))
        End Function

        ''' <summary>
        ''' Zero, negative, NaN and infinite values give the fallback, and any finite positive value
        ''' is returned unchanged.
        ''' </summary>
        Private Shared Function SafePositive(value As Single, fallback As Single) As Single
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return fallback
            End If

            Return value
        End Function

        ''' <summary>
        ''' The minimum is applied last, so when minValue is above maxValue the result is minValue.
        ''' </summary>
        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            Return Math.Max(minValue, Math.Min(maxValue, value))
        End Function

        ''' <summary>
        ''' Sends every close to Completed exactly once through the request's OnClosed. The result
        ''' is used only when args.Result.Value is a DRAVOLIOApplicationPanelResult.
        ''' </summary>
        Private Shared Sub InvokeCompleted(options As DRAVOLIOApplicationPanelShellOptions,
                                           args As DRAVOLIOFloatClosedEventArgs)
            If options Is Nothing OrElse options.Completed Is Nothing Then
                Return
            End If

            Dim result As DRAVOLIOApplicationPanelResult = Nothing
            If args IsNot Nothing AndAlso args.Result IsNot Nothing AndAlso args.Result.Value IsNot Nothing Then
                result = TryCast(args.Result.Value, DRAVOLIOApplicationPanelResult)
            End If
            ' A close that carries no DRAVOLIOApplicationPanelResult, such as Escape, an outside
            ' pointer or a result of another type, becomes Cancel with the caller's UserState.
            If result Is Nothing Then
                result = DRAVOLIOApplicationPanelResult.Cancel(options.UserState)
            End If
            options.Completed.Invoke(result)
        End Sub

        ''' <summary>
        ''' The default value has an empty FloatBoundsPx, so IsValid is False until ResolveLayout
        ''' sets the bounds.
        ''' </summary>
        Private Structure PanelShellLayout
            Friend FloatBoundsPx As SKRect

            Friend ReadOnly Property IsValid As Boolean
                Get
                    Return Not FloatBoundsPx.IsEmpty AndAlso FloatBoundsPx.Width > 1.0F AndAlso FloatBoundsPx.Height > 1.0F
                End Get
            End Property
        End Structure

        ''' <summary>
        ''' Only the body decides validity. ToolbarAreaPx and FooterAreaPx matter only when their
        ''' Has flag is True, and they stay empty otherwise.
        ''' </summary>
        Private Structure PanelShellSectionsLayout
            Friend FullContentAreaPx As SKRect
            Friend ToolbarAreaPx As SKRect
            Friend BodyAreaPx As SKRect
            Friend FooterAreaPx As SKRect
            Friend HasToolbar As Boolean
            Friend HasFooter As Boolean

            Friend ReadOnly Property IsValid As Boolean
                Get
                    Return Not BodyAreaPx.IsEmpty AndAlso BodyAreaPx.Width > 1.0F AndAlso BodyAreaPx.Height > 1.0F
                End Get
            End Property
        End Structure

    End Class

End Namespace
