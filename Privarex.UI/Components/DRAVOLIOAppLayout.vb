' Draws a card-style application shell with a header band, navigation, content and details regions
' and a status bar, and lets other controls be hosted in those named slots. Render asks a layout
' plan for padding, metric DPI and a mode text ("Compact", "Balanced", or anything else for the
' three-column wide layout). It paints the header, then the body for that mode, then the status
' bar, and each region's draw ends by placing the hosted child for its slot into the region's
' inset bounds. Text and visibility live in private fields set through normalizing properties, and
' the properties that change the arrangement also request a size-layout refresh. Hosted children
' sit in a dictionary keyed by canonical slot names, and each host, unhost or clear that changes
' it bumps a generation counter carried into the snapshots built by the Friend snapshot and
' self-check methods.
Option Strict On
Option Explicit On
Option Infer On

Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    Public NotInheritable Class DRAVOLIOAppLayout
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' One painter instance is reused on every render to draw the card surface behind the whole
        ''' shell.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter
        ''' <summary>
        ''' Create and the Title setter pass values through NormalizeTitle, but
        ''' RestoreLayoutSnapshot assigns snapshot values straight into this and the fields below
        ''' without normalizing them.
        ''' </summary>
        Private _title As String = "App layout"
        ''' <summary>
        ''' These default strings are repeated as the fallback arguments in the property setters and
        ''' again in ResetLayoutSlots, so a change to one default has to be made in all three
        ''' places.
        ''' </summary>
        Private _navigationTitle As String = "Navigation"
        Private _navigationText As String = "Primary sections and rail context"
        Private _contentTitle As String = "Workspace"
        Private _contentText As String = "Main product content and task surface"
        Private _detailTitle As String = "Details"
        Private _detailText As String = "Preview, inspector, or supporting context"
        Private _statusText As String = "Ready • responsive layout preview"
        Private _showNavigation As Boolean = True
        Private _showDetails As Boolean = True
        Private _showStatusBar As Boolean = True
        ''' <summary>
        ''' Written by Render from the layout plan and read by the header badge and LayoutModeText.
        ''' It keeps "Wide" until the first render whose padded content area is larger than one
        ''' pixel each way.
        ''' </summary>
        Private _lastMode As String = "Wide"
        ''' <summary>
        ''' These five constants are the canonical slot keys. NormalizeAppLayoutSlotKey maps every
        ''' accepted alias onto one of them, so the dictionary only ever holds these keys.
        ''' </summary>
        Private Const AppSlotHeader As String = "header"
        Private Const AppSlotNavigation As String = "navigation"
        Private Const AppSlotContent As String = "content"
        Private Const AppSlotDetails As String = "details"
        Private Const AppSlotStatus As String = "status"
        ''' <summary>
        ''' The comparer ignores case, but keys are already lowercased by NormalizeAppLayoutSlotKey.
        ''' AddAppLayoutSlotSnapshot looks up the raw constants, which works only because insertion
        ''' always uses the normalized form.
        ''' </summary>
        Private ReadOnly _hostedAppLayoutContent As New Dictionary(Of String, DRAVOLIOControlBase)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Incremented on each change to the hosted-child dictionary and copied into every slot
        ''' snapshot and the contract snapshot, so observers can tell whether the hosted set changed
        ''' between two snapshots.
        ''' </summary>
        Private _hostedAppLayoutLifecycleGeneration As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The object initializer writes the field directly, so this path normalizes the title but
        ''' does not request a layout refresh or repaint the way the Title setter does.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOAppLayout
            Return New DRAVOLIOAppLayout() With {._title = DRAVOLIOAppLayoutPolicy.NormalizeTitle(title)}
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Compares against the normalized value with ordinal rules. A new value that
                ' normalizes to the current title is therefore a no-op and triggers neither
                ' refresh nor repaint.
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return

                _title = normalized
                ' Title is the only text property that requests a size-layout refresh. The section
                ' and status texts below only repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property NavigationTitle As String
            Get
                Return _navigationTitle
            End Get
            Set(value As String)
                ' The fallback passed here is the same string as the field's default, so a reset
                ' through this setter and ResetLayoutSlots agree.
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionTitle(value, "Navigation")
                If String.Equals(_navigationTitle, normalized, StringComparison.Ordinal) Then Return
                _navigationTitle = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property NavigationText As String
            Get
                Return _navigationText
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionText(value, "Primary sections and rail context")
                If String.Equals(_navigationText, normalized, StringComparison.Ordinal) Then Return
                _navigationText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContentTitle As String
            Get
                Return _contentTitle
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionTitle(value, "Workspace")
                If String.Equals(_contentTitle, normalized, StringComparison.Ordinal) Then Return
                _contentTitle = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ContentText As String
            Get
                Return _contentText
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionText(value, "Main product content and task surface")
                If String.Equals(_contentText, normalized, StringComparison.Ordinal) Then Return
                _contentText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property DetailTitle As String
            Get
                Return _detailTitle
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionTitle(value, "Details")
                If String.Equals(_detailTitle, normalized, StringComparison.Ordinal) Then Return
                _detailTitle = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property DetailText As String
            Get
                Return _detailText
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeSectionText(value, "Preview, inspector, or supporting context")
                If String.Equals(_detailText, normalized, StringComparison.Ordinal) Then Return
                _detailText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property StatusText As String
            Get
                Return _statusText
            End Get
            Set(value As String)
                ' Status text has its own normalizer, without a fallback argument.
                Dim normalized = DRAVOLIOAppLayoutPolicy.NormalizeStatusText(value)
                If String.Equals(_statusText, normalized, StringComparison.Ordinal) Then Return
                _statusText = normalized
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowNavigation As Boolean
            Get
                Return _showNavigation
            End Get
            Set(value As Boolean)
                ' The visibility toggles change how regions are arranged, so each one requests a
                ' size-layout refresh as well as a repaint. Setting the current value is a no-op.
                If _showNavigation = value Then Return
                _showNavigation = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.ShowNavigation")
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowDetails As Boolean
            Get
                Return _showDetails
            End Get
            Set(value As Boolean)
                If _showDetails = value Then Return
                _showDetails = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.ShowDetails")
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowStatusBar As Boolean
            Get
                Return _showStatusBar
            End Get
            Set(value As Boolean)
                If _showStatusBar = value Then Return
                _showStatusBar = value
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.ShowStatusBar")
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property LayoutModeText As String
            Get
                ' Reports the mode from the most recent successful render, not one computed from
                ' the current size.
                Return _lastMode
            End Get
        End Property

        ''' <summary>
        ''' The fixed 980 is the same width MeasureIntrinsicSize reports as preferred. The summary
        ''' therefore depends only on the three visibility flags, not on the real bounds or
        ''' _lastMode.
        ''' </summary>
        Public ReadOnly Property SummaryText As String
            Get
                ' Summary uses the representative wide viewport width.
                Return DRAVOLIOAppLayoutPolicy.BuildSummary(980.0F, _showNavigation, _showDetails, _showStatusBar)
            End Get
        End Property

        ''' <summary>
        ''' Goes through the properties, so each value is normalized and change-checked on its own.
        ''' Changing both title and text can repaint twice.
        ''' </summary>
        Public Function SetNavigation(title As String, text As String) As DRAVOLIOAppLayout
            NavigationTitle = title
            NavigationText = text
            Return Me
        End Function

        Public Function SetContent(title As String, text As String) As DRAVOLIOAppLayout
            ContentTitle = title
            ContentText = text
            Return Me
        End Function

        Public Function SetDetails(title As String, text As String) As DRAVOLIOAppLayout
            DetailTitle = title
            DetailText = text
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOAppLayout
            Title = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOAppLayout
            ' Delegates to the base SetSize and returns the instance for chaining.
            SetSize(sizeIntent)
            Return Me
        End Function


        ''' <summary>
        ''' Converts the layout measure context into a size context and measures against the current
        ''' SizeIntent. The explicit interface implementations below only forward to this method and
        ''' GetMinLayoutSize.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' With no measure context, a default size context comes from EnsureContext(Nothing)
            ' instead of dereferencing null.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' The measured sizes are constants: preferred 980×520, minimum 540×320, maximum 1500 wide
        ''' with unbounded height, and 18 units of padding on each side. Titles, texts and
        ''' visibility flags do not affect the result; only the intent and the context do.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(980.0F, 520.0F),
                New SKSize(540.0F, 320.0F),
                New SKSize(1500.0F, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                True,
                New DRAVOLIOLayoutInset(18.0F, 18.0F, 18.0F, 18.0F),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Returns early when the bounds are one pixel or less in either dimension, before any
            ' drawing or mode update.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' Snaps the outer rect with a sanitized DPI. Sizes inside the shell use the plan's
            ' MetricDpi instead.
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim fullRect = PixelSnap.SnapRect(pixelBounds, dpi)
            ' The plan receives the visibility fields, and DrawBody reads the plan's
            ' ShowNavigation, ShowDetails and ShowStatusBar rather than the fields. Any adjustment
            ' the plan makes to visibility wins over the properties.
            Dim layoutPlan = DRAVOLIOAppLayoutLayoutPlan.Create(ctx, fullRect, SizeIntent, _showNavigation, _showDetails, _showStatusBar)
            Dim metricDpi = layoutPlan.MetricDpi

            ' The surface is drawn before the content-size check, so a shell too small for its
            ' padding still gets its background.
            _primitives.DrawCardSurface(canvas, ctx, fullRect, dpi, ArchitectureContract, DRAVOLIOCardVisualStyle.Secondary)

            Dim content = PixelSnap.SnapRect(Inset(fullRect, layoutPlan.PaddingPx), dpi)
            ' The padding may use up the whole rect. Inset does not clamp, so the result can be
            ' inverted, and this check stops drawing there with _lastMode left unchanged.
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return
            Dim isRtl = DRAVOLIOAppLayoutPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIOAppLayoutPolicy.ResolveAccentColor(ctx)
            ' Must come before DrawHeader, because the header badge draws _lastMode.
            _lastMode = layoutPlan.ModeText

            DrawHeader(canvas, ctx, content, metricDpi, accent, isRtl)
            DrawBody(canvas, ctx, content, metricDpi, accent, isRtl, _lastMode, layoutPlan)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean)
            ' The header band is 52 logical units tall. DrawBody uses the same 52 to place the
            ' body, so change both together.
            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + 52.0F * dpi)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(34)}
                canvas.DrawRoundRect(headerRect, 18.0F * dpi, 18.0F * dpi, fill)
            End Using
            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(52)}
                canvas.DrawRoundRect(headerRect, 18.0F * dpi, 18.0F * dpi, stroke)
            End Using

            ' The badge is 96 units wide unless that exceeds 32% of the header. Example at dpi 1:
            ' a 250-wide header gives min(96, 80) = 80, and a 944-wide header gives 96.
            Dim badgeW = Math.Min(96.0F * dpi, headerRect.Width * 0.32F)
            Dim badgeH = 24.0F * dpi
            ' The badge sits 12 units in from the trailing edge and is vertically centered: on the
            ' right for left-to-right text, on the left for right-to-left text.
            Dim badgeRect As SKRect = If(isRtl,
                New SKRect(headerRect.Left + 12.0F * dpi, headerRect.MidY - badgeH / 2.0F, headerRect.Left + 12.0F * dpi + badgeW, headerRect.MidY + badgeH / 2.0F),
                New SKRect(headerRect.Right - 12.0F * dpi - badgeW, headerRect.MidY - badgeH / 2.0F, headerRect.Right - 12.0F * dpi, headerRect.MidY + badgeH / 2.0F))
            Using chipFill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(26)}
                ' Skia clamps corner radii to half the rect size, so 999 turns the badge into a
                ' full pill.
                canvas.DrawRoundRect(badgeRect, 999.0F, 999.0F, chipFill)
            End Using
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _lastMode, badgeRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAppLayoutPolicy.ResolveMutedTextColor(ctx), TypographyTextPrimitives.TextAlign.Center)

            ' The title fills the space between a 16-unit inset from the leading edge and a
            ' 12-unit gap before the badge, mirrored for right-to-left text.
            Dim titleRect As SKRect = If(isRtl,
            New SKRect(badgeRect.Right + 12.0F * dpi, headerRect.Top, headerRect.Right - 16.0F * dpi, headerRect.Bottom),
            New SKRect(headerRect.Left + 16.0F * dpi, headerRect.Top, badgeRect.Left - 12.0F * dpi, headerRect.Bottom))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOAppLayoutPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            ' A hosted header child is placed over the whole header inset by 14, which covers the
            ' area where the title and badge were drawn.
            PlaceAppLayoutHostedContent(AppSlotHeader, Inset(headerRect, 14.0F * dpi), dpi, True)
        End Sub

        Private Sub DrawBody(canvas As SKCanvas, ctx As DRAVOLIOThemeContext,
                             content As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean, mode As String, plan As DRAVOLIOAppLayoutLayoutPlan)
            ' Body geometry example at dpi 1 with content from 18 to 520 vertically: the top is
            ' 18+52+12 = 82, the status bar reserves 34 so bottom becomes 486, and the body ends
            ' at 486-12 = 474.
            Dim gap = 12.0F * dpi
            Dim top = content.Top + 52.0F * dpi + gap
            Dim bottom = content.Bottom
            If plan.ShowStatusBar Then bottom -= 34.0F * dpi
            Dim body = New SKRect(content.Left, top, content.Right, bottom - If(plan.ShowStatusBar, gap, 0.0F))
            ' Slots that this mode will not draw are hidden here, because
            ' PlaceAppLayoutHostedContent is only reached for drawn regions. Without this, their
            ' children would keep their last placement. Compact and Balanced never draw details,
            ' so the details child is hidden in both.
            If Not plan.ShowNavigation Then PlaceAppLayoutHostedContent(AppSlotNavigation, SKRect.Empty, dpi, False)
            If Not plan.ShowDetails OrElse mode = "Compact" OrElse mode = "Balanced" Then PlaceAppLayoutHostedContent(AppSlotDetails, SKRect.Empty, dpi, False)
            If Not plan.ShowStatusBar Then PlaceAppLayoutHostedContent(AppSlotStatus, SKRect.Empty, dpi, False)

            ' Mode strings are compared exactly. Any value other than "Compact" or "Balanced"
            ' falls through to the wide layout.
            If mode = "Compact" Then
                DrawCompact(canvas, ctx, body, dpi, accent, isRtl, plan)
            ElseIf mode = "Balanced" Then
                DrawBalanced(canvas, ctx, body, dpi, accent, isRtl, plan)
            Else
                DrawWide(canvas, ctx, body, dpi, accent, isRtl, plan)
            End If

            ' The status bar takes the bottom 34 units, matching the space DrawBody reserved
            ' above.
            If plan.ShowStatusBar Then DrawStatusBar(canvas, ctx, New SKRect(content.Left, content.Bottom - 34.0F * dpi, content.Right, content.Bottom), dpi, accent, isRtl)
        End Sub

        ''' <summary>
        ''' Stacks a 56-unit navigation strip above the content, with a 12-unit gap. Without
        ''' navigation, the content fills the whole body. Details never appear in this mode.
        ''' </summary>
        Private Sub DrawCompact(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, body As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean, plan As DRAVOLIOAppLayoutLayoutPlan)
            Dim y = body.Top
            If plan.ShowNavigation Then
                Dim nav = New SKRect(body.Left, y, body.Right, y + 56.0F * dpi)
                DrawSection(canvas, ctx, nav, _navigationTitle, _navigationText, dpi, accent, isRtl, False, AppSlotNavigation, DRAVOLIOHostedContentSlotKind.AppLayoutNavigation)
                y = nav.Bottom + 12.0F * dpi
            End If
            Dim contentRect As New SKRect(body.Left, y, body.Right, body.Bottom)
            DrawSection(canvas, ctx, contentRect, _contentTitle, _contentText, dpi, accent, isRtl, False, AppSlotContent, DRAVOLIOHostedContentSlotKind.AppLayoutContent)
        End Sub

        Private Sub DrawBalanced(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, body As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean, plan As DRAVOLIOAppLayoutLayoutPlan)
            ' With navigation hidden, the content fills the body and the split below is skipped.
            If Not plan.ShowNavigation Then
                DrawSection(canvas, ctx, body, _contentTitle, _contentText, dpi, accent, isRtl, False, AppSlotContent, DRAVOLIOHostedContentSlotKind.AppLayoutContent)
                Return
            End If

            Dim gap = 12.0F * dpi
            ' The rail is 190 units unless that exceeds 36% of the body. Example at dpi 1: a
            ' 600-wide body gives 190, and a 400-wide body gives 144.
            Dim navW = Math.Min(190.0F * dpi, body.Width * 0.36F)
            ' Navigation takes the leading edge (left for left-to-right, right for right-to-left)
            ' and content gets the rest, minus the 12-unit gap.
            Dim nav As SKRect = If(isRtl,
            New SKRect(body.Right - navW, body.Top, body.Right, body.Bottom),
            New SKRect(body.Left, body.Top, body.Left + navW, body.Bottom))
            Dim contentRect As SKRect = If(isRtl,
            New SKRect(body.Left, body.Top, nav.Left - gap, body.Bottom),
            New SKRect(nav.Right + gap, body.Top, body.Right, body.Bottom))
            DrawSection(canvas, ctx, nav, _navigationTitle, _navigationText, dpi, accent, isRtl, False, AppSlotNavigation, DRAVOLIOHostedContentSlotKind.AppLayoutNavigation)
            DrawSection(canvas, ctx, contentRect, _contentTitle, _contentText, dpi, accent, isRtl, False, AppSlotContent, DRAVOLIOHostedContentSlotKind.AppLayoutContent)
        End Sub

        ''' <summary>
        ''' Up to three columns. Example at dpi 1 with a body from 0 to 944: navigation is min(190,
        ''' 226.56) = 190 and details is min(260, 283.2) = 260. Navigation spans 0–190, content
        ''' spans 202–672 and details spans 684–944.
        ''' </summary>
        Private Sub DrawWide(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, body As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean, plan As DRAVOLIOAppLayoutLayoutPlan)
            Dim gap = 12.0F * dpi
            Dim navW = If(plan.ShowNavigation, Math.Min(190.0F * dpi, body.Width * 0.24F), 0.0F)
            Dim detailW = If(plan.ShowDetails, Math.Min(260.0F * dpi, body.Width * 0.3F), 0.0F)
            Dim contentLeft = body.Left
            Dim contentRight = body.Right

            ' A hidden column keeps an empty rect and zero width, so the content edge on that side
            ' stays at the body edge.
            Dim nav = SKRect.Empty
            If plan.ShowNavigation Then
                nav = If(isRtl,
                         New SKRect(body.Right - navW, body.Top, body.Right, body.Bottom),
                         New SKRect(body.Left, body.Top, body.Left + navW, body.Bottom))
                ' The navigation column takes the leading edge, so content gives up its left edge
                ' in left-to-right text and its right edge in right-to-left text.
                If isRtl Then
                    contentRight = nav.Left - gap
                Else
                    contentLeft = nav.Right + gap
                End If
            End If

            Dim detail = SKRect.Empty
            If plan.ShowDetails Then
                ' Details take the trailing edge, opposite to navigation, so the content edge
                ' moved here is the other one.
                detail = If(isRtl,
                            New SKRect(body.Left, body.Top, body.Left + detailW, body.Bottom),
                            New SKRect(body.Right - detailW, body.Top, body.Right, body.Bottom))
                If isRtl Then
                    contentLeft = detail.Right + gap
                Else
                    contentRight = detail.Left - gap
                End If
            End If

            If plan.ShowNavigation Then
                DrawSection(canvas, ctx, nav, _navigationTitle, _navigationText, dpi, accent, isRtl, False, AppSlotNavigation, DRAVOLIOHostedContentSlotKind.AppLayoutNavigation)
            End If

            ' The content rect is built only after both side columns have adjusted contentLeft and
            ' contentRight.
            Dim contentRect = New SKRect(contentLeft, body.Top, contentRight, body.Bottom)
            DrawSection(canvas, ctx, contentRect, _contentTitle, _contentText, dpi, accent, isRtl, False, AppSlotContent, DRAVOLIOHostedContentSlotKind.AppLayoutContent)
            If plan.ShowDetails Then
                DrawSection(canvas, ctx, detail, _detailTitle, _detailText, dpi, accent, isRtl, False, AppSlotDetails, DRAVOLIOHostedContentSlotKind.AppLayoutDetails)
            End If
        End Sub

        ''' <summary>
        ''' Paints a rounded panel with a 26-unit title row and body text starting 30 units below
        ''' the padded top. It then places the slot's hosted child over the padded panel.
        ''' </summary>
        Private Sub DrawSection(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, title As String, text As String, dpi As Single, accent As SKColor, isRtl As Boolean, isStatus As Boolean,
                                slotKey As String, slotKind As DRAVOLIOHostedContentSlotKind)
            ' Degenerate rects also return before the placement call, so the slot's hosted child
            ' is not repositioned on that render.
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            Dim snapped = PixelSnap.SnapRect(rect, dpi)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(If(isStatus, CByte(26), CByte(26)))}
                canvas.DrawRoundRect(snapped, 18.0F * dpi, 18.0F * dpi, fill)
            End Using
            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(52)}
                canvas.DrawRoundRect(snapped, 18.0F * dpi, 18.0F * dpi, stroke)
            End Using

            ' The 14-unit inset matches the inset used for the hosted child below, so the text and
            ' the child share the same area.
            Dim padded = Inset(snapped, 14.0F * dpi)
            Dim titleRect As New SKRect(padded.Left, padded.Top, padded.Right, padded.Top + 26.0F * dpi)
            Dim bodyRect As New SKRect(padded.Left, padded.Top + 30.0F * dpi, padded.Right, padded.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, title, titleRect, dpi, If(isStatus, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOTypography.DRAVOLIOTextStyle.Label), DRAVOLIOAppLayoutPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            ' The body text uses the muted color at alpha 172, or 140 when isStatus is set.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, bodyRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOAppLayoutPolicy.ResolveMutedTextColor(ctx).WithAlpha(If(isStatus, CByte(140), CByte(172))), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))

            If Not isStatus Then
                ' The hint bars are decoration only and are skipped for status sections.
                DrawSlotHints(canvas, snapped, dpi, accent)
            End If
            ' The hosted child is placed after the panel, title and text are painted, into the
            ' same padded rect.
            PlaceAppLayoutHostedContent(slotKey, Inset(snapped, 14.0F * dpi), dpi, True)
        End Sub

        ''' <summary>
        ''' Uses a 14-unit corner radius and only a horizontal inset of 12, so the text and the
        ''' hosted child keep the bar's full height.
        ''' </summary>
        Private Sub DrawStatusBar(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            Dim snapped = PixelSnap.SnapRect(rect, dpi)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(26)}
                canvas.DrawRoundRect(snapped, 14.0F * dpi, 14.0F * dpi, fill)
            End Using
            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(42)}
                canvas.DrawRoundRect(snapped, 14.0F * dpi, 14.0F * dpi, stroke)
            End Using
            Dim content = InsetHorizontal(snapped, 12.0F * dpi)
            ' The status text gets up to 42% of the bar, capped at 300 units. Example at dpi 1: a
            ' 900-wide content area gives 300, and a 500-wide one gives 210.
            Dim statusW = Math.Min(content.Width * 0.42F, 300.0F * dpi)
            Dim statusRect = If(isRtl,
                New SKRect(content.Right - statusW, content.Top, content.Right, content.Bottom),
                New SKRect(content.Left, content.Top, content.Left + statusW, content.Bottom))
            ' The descriptive note takes the remaining width, after a 12-unit gap, on the side
            ' opposite the status text.
            Dim textRect = If(isRtl,
                New SKRect(content.Left, content.Top, statusRect.Left - 12.0F * dpi, content.Bottom),
                New SKRect(statusRect.Right + 12.0F * dpi, content.Top, content.Right, content.Bottom))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _statusText, statusRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOAppLayoutPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
            ' The note is aligned to the far edge (right for left-to-right, left for
            ' right-to-left), so the two strings sit at opposite ends of the bar.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Visual app-layout surface only — routing, content hosting, persistence, and responsive shell ownership stay outside.", textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOAppLayoutPolicy.ResolveMutedTextColor(ctx).WithAlpha(140), If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right))
            ' A hosted status child covers the whole horizontally inset bar, including both text
            ' areas.
            PlaceAppLayoutHostedContent(AppSlotStatus, content, dpi, True)
        End Sub

        Private Sub DrawSlotHints(canvas As SKCanvas, rect As SKRect, dpi As Single, accent As SKColor)
            ' Hints need at least 120×96 units, and the bars also need their top more than 64
            ' units below the panel top. Since y = bottom−42, a panel must be taller than 106
            ' units. At height 100, y = top+58 and the method returns.
            If rect.Width < 120.0F * dpi OrElse rect.Height < 96.0F * dpi Then Return
            Dim left = rect.Left + 14.0F * dpi
            Dim right = rect.Right - 14.0F * dpi
            Dim y = rect.Bottom - 42.0F * dpi
            If y <= rect.Top + 64.0F * dpi Then Return
            ' The primary bar is 10 units tall and min(54% of the inner width, 190) wide. The
            ' secondary bar starts 8 units below it and is min(38%, 140) wide.
            Dim primary = New SKRect(left, y, left + Math.Min((right - left) * 0.54F, 190.0F * dpi), y + 10.0F * dpi)
            Dim secondary = New SKRect(left, primary.Bottom + 8.0F * dpi, left + Math.Min((right - left) * 0.38F, 140.0F * dpi), primary.Bottom + 8.0F * dpi + 10.0F * dpi)
            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(44)}
                canvas.DrawRoundRect(primary, 999.0F, 999.0F, paint)
            End Using
            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(28)}
                canvas.DrawRoundRect(secondary, 999.0F, 999.0F, paint)
            End Using
        End Sub


        ''' <summary>
        ''' No clamping: an amount larger than half the size yields an inverted rect. Callers catch
        ''' that through their width and height checks of one pixel or less.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        Private Shared Function InsetHorizontal(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top, rect.Right - amount, rect.Bottom)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            ' DRAVOLIOAppLayout is a static visual shell; the shell itself never takes pointer focus.
            Return False
        End Function

        ''' <summary>
        ''' The manifest comes from the policy default and does not read any instance state.
        ''' </summary>
        Friend Function CreateAppLayoutReadinessManifest() As DRAVOLIOAppLayoutReadinessManifest
            Return DRAVOLIOAppLayoutReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' Captures the title, section texts, status text and visibility flags. Hosted children and
        ''' _lastMode are not included.
        ''' </summary>
        Public Function CreateLayoutSnapshot() As DRAVOLIOAppLayoutSnapshot
            Return New DRAVOLIOAppLayoutSnapshot(
                1,
                _title,
                _navigationTitle, _navigationText,
                _contentTitle, _contentText,
                _detailTitle, _detailText,
                _statusText,
                _showNavigation, _showDetails, _showStatusBar)
        End Function

        ''' <summary>
        ''' A null snapshot returns False and changes nothing. Otherwise every field is overwritten
        ''' without normalization or change checks, and refresh and repaint are always requested.
        ''' Hosted children are left alone.
        ''' </summary>
        Public Function RestoreLayoutSnapshot(snapshot As DRAVOLIOAppLayoutSnapshot) As Boolean
            If snapshot Is Nothing Then Return False
            _title = snapshot.Title
            _navigationTitle = snapshot.NavigationTitle
            _navigationText = snapshot.NavigationText
            _contentTitle = snapshot.ContentTitle
            _contentText = snapshot.ContentText
            _detailTitle = snapshot.DetailTitle
            _detailText = snapshot.DetailText
            _statusText = snapshot.StatusText
            _showNavigation = snapshot.ShowNavigation
            _showDetails = snapshot.ShowDetails
            _showStatusBar = snapshot.ShowStatusBar
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.RestoreLayoutSnapshot")
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Restores every section text, the status text and all three flags to their defaults.
        ''' Title and hosted children are kept. Refresh and repaint are requested even if nothing
        ''' differed.
        ''' </summary>
        Public Function ResetLayoutSlots() As DRAVOLIOAppLayout
            _navigationTitle = "Navigation"
            _navigationText = "Primary sections and rail context"
            _contentTitle = "Workspace"
            _contentText = "Main product content and task surface"
            _detailTitle = "Details"
            _detailText = "Preview, inspector, or supporting context"
            _statusText = "Ready • responsive layout preview"
            _showNavigation = True
            _showDetails = True
            _showStatusBar = True
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppLayout.ResetLayoutSlots")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Passes only when the snapshot carries a non-blank title and content title.
        ''' </summary>
        Friend Function HasLayoutSnapshotForTests() As Boolean
            Dim snapshot = CreateLayoutSnapshot()
            Return snapshot IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(snapshot.Title) AndAlso Not String.IsNullOrWhiteSpace(snapshot.ContentTitle)
        End Function

        ''' <summary>
        ''' Returns False for a null child or a key that does not normalize to a slot. Hosting the
        ''' child already in that slot returns True without bumping the generation.
        ''' </summary>
        Friend Function HostSlotContent(slotKey As String, child As DRAVOLIOControlBase) As Boolean
            If child Is Nothing Then Return False

            Dim normalizedSlotKey = NormalizeAppLayoutSlotKey(slotKey)
            If normalizedSlotKey.Length = 0 Then Return False

            Dim previous As DRAVOLIOControlBase = Nothing
            If _hostedAppLayoutContent.TryGetValue(normalizedSlotKey, previous) Then
                If ReferenceEquals(previous, child) Then Return True
                ' The displaced child is unregistered but not disposed, so whoever created it
                ' still has to dispose it.
                If previous IsNot Nothing Then UnregisterChild(previous)
                _hostedAppLayoutContent.Remove(normalizedSlotKey)
            End If

            RegisterChild(child)
            ' A child without a name gets one built from the canonical key. Hosting under "nav",
            ' for example, names it "AppLayoutSlotHost_navigation".
            If String.IsNullOrWhiteSpace(child.Name) Then child.Name = "AppLayoutSlotHost_" & normalizedSlotKey
            _hostedAppLayoutContent.Add(normalizedSlotKey, child)
            _hostedAppLayoutLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        Friend Function UnhostSlotContent(slotKey As String,
                                          Optional disposeChild As Boolean = False) As Boolean
            ' Returns False for an unknown key or an empty slot, and the generation is left
            ' unchanged in that case.
            Dim normalizedSlotKey = NormalizeAppLayoutSlotKey(slotKey)
            If normalizedSlotKey.Length = 0 Then Return False
            Dim child As DRAVOLIOControlBase = Nothing
            If Not _hostedAppLayoutContent.TryGetValue(normalizedSlotKey, child) Then Return False

            _hostedAppLayoutContent.Remove(normalizedSlotKey)
            If child IsNot Nothing Then
                UnregisterChild(child)
                ' Disposal happens only on request. Otherwise the unregistered child stays usable
                ' by its caller.
                If disposeChild Then child.Dispose()
            End If

            _hostedAppLayoutLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        Friend Function ClearHostedSlotContent(Optional disposeChildren As Boolean = False) As Boolean
            ' An empty dictionary returns True without bumping the generation or repainting.
            If _hostedAppLayoutContent.Count = 0 Then Return True

            ' Copies the values before clearing, so unregistering and disposing happen after the
            ' dictionary is already empty.
            Dim children As New List(Of DRAVOLIOControlBase)(_hostedAppLayoutContent.Values)
            _hostedAppLayoutContent.Clear()
            For Each child In children
                If child Is Nothing Then Continue For
                UnregisterChild(child)
                If disposeChildren Then child.Dispose()
            Next

            _hostedAppLayoutLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Always lists all five slots in a fixed order, including empty ones. Header and content
        ''' count as shown, while the other three follow their visibility fields.
        ''' </summary>
        Friend Function CreateHostedSlotContentSnapshot() As DRAVOLIOHostedContentContractSnapshot
            Dim slots As New List(Of DRAVOLIOHostedContentSlotSnapshot)()
            AddAppLayoutSlotSnapshot(slots, AppSlotHeader, DRAVOLIOHostedContentSlotKind.AppLayoutHeader, True)
            AddAppLayoutSlotSnapshot(slots, AppSlotNavigation, DRAVOLIOHostedContentSlotKind.AppLayoutNavigation, _showNavigation)
            AddAppLayoutSlotSnapshot(slots, AppSlotContent, DRAVOLIOHostedContentSlotKind.AppLayoutContent, True)
            AddAppLayoutSlotSnapshot(slots, AppSlotDetails, DRAVOLIOHostedContentSlotKind.AppLayoutDetails, _showDetails)
            AddAppLayoutSlotSnapshot(slots, AppSlotStatus, DRAVOLIOHostedContentSlotKind.AppLayoutStatus, _showStatusBar)
            Return New DRAVOLIOHostedContentContractSnapshot("applayout", _hostedAppLayoutLifecycleGeneration, slots)
        End Function

        Friend Function HasSlotHostingContractForTests() As Boolean
            Dim headerHost As DRAVOLIOControlBase = DRAVOLIOButton.Create("Header host")
            Dim contentHost As DRAVOLIOControlBase = DRAVOLIOButton.Create("Content host")
            ' Hosting replaces any child already in these slots, which is unregistered and not
            ' restored, so this check changes the instance's hosted content.
            If Not HostSlotContent(AppSlotHeader, headerHost) Then Return False
            If Not HostSlotContent(AppSlotContent, contentHost) Then Return False

            ' Places the buttons directly at fixed bounds at dpi 1 instead of rendering, so the
            ' snapshot sees them as visible.
            PlaceAppLayoutHostedContent(AppSlotHeader, New SKRect(0.0F, 0.0F, 260.0F, 56.0F), 1.0F, True)
            PlaceAppLayoutHostedContent(AppSlotContent, New SKRect(0.0F, 64.0F, 320.0F, 240.0F), 1.0F, True)
            Dim hosted = CreateHostedSlotContentSnapshot()
            Dim ok = hosted IsNot Nothing AndAlso
                     hosted.IsStructurallyValid AndAlso
                     hosted.HasHostedSlot(AppSlotHeader) AndAlso
                     hosted.HasVisibleHostedSlot(AppSlotHeader) AndAlso
                     hosted.HasHostedSlot(AppSlotContent) AndAlso
                     hosted.HasVisibleHostedSlot(AppSlotContent)

            ' Unhost is the left operand of AndAlso, so both children are unhosted and disposed
            ' even when an earlier check already failed.
            ok = UnhostSlotContent(AppSlotHeader, True) AndAlso ok
            ok = UnhostSlotContent(AppSlotContent, True) AndAlso ok
            Dim cleared = CreateHostedSlotContentSnapshot()
            Return ok AndAlso cleared IsNot Nothing AndAlso Not cleared.HasHostedSlot(AppSlotHeader) AndAlso Not cleared.HasHostedSlot(AppSlotContent)
        End Function

        ''' <summary>
        ''' Builds one slot record from the dictionary and the shared generation counter.
        ''' </summary>
        Private Sub AddAppLayoutSlotSnapshot(slots As List(Of DRAVOLIOHostedContentSlotSnapshot),
                                             slotKey As String,
                                             slotKind As DRAVOLIOHostedContentSlotKind,
                                             isVisible As Boolean)
            Dim child As DRAVOLIOControlBase = Nothing
            ' The lookup uses the canonical constant, and child stays Nothing when the slot is
            ' empty.
            _hostedAppLayoutContent.TryGetValue(slotKey, child)
            slots.Add(DRAVOLIOHostedContentContractPolicy.CreateSnapshot(
                "applayout",
                slotKey,
                slotKind,
                child,
                isVisible AndAlso child IsNot Nothing AndAlso child.Visible,
                If(child Is Nothing, SKRect.Empty, child.BoundsLogical),
                ResolveHostedContentClip(child),
                _hostedAppLayoutLifecycleGeneration))
        End Sub

        Private Sub PlaceAppLayoutHostedContent(slotKey As String,
                                         boundsPx As SKRect,
                                         dpi As Single,
                                         isVisible As Boolean)
            ' Accepts aliases like the hosting methods, and returns quietly for unknown keys or
            ' empty slots.
            Dim normalizedSlotKey = NormalizeAppLayoutSlotKey(slotKey)
            If normalizedSlotKey.Length = 0 Then Return

            Dim child As DRAVOLIOControlBase = Nothing
            If Not _hostedAppLayoutContent.TryGetValue(normalizedSlotKey, child) Then Return
            ' Hiding only clears Visible and leaves the child's last bounds untouched.
            If Not isVisible Then
                child.Visible = False
                Return
            End If

            ' The same pixel rect is passed as both the bounds and the clip.
            DRAVOLIOHostedContentContractPolicy.PlaceChild(child, boundsPx, dpi, boundsPx)
        End Sub

        Private Shared Function NormalizeAppLayoutSlotKey(slotKey As String) As String
            ' Normalized through the policy with an empty fallback, then lowercased. Example:
            ' "NAV" becomes "nav" and maps to navigation, "Right" maps to details, and "StatusBar"
            ' maps to status. Anything else returns empty, which every caller treats as a rejected
            ' key.
            Dim value As String = DRAVOLIOHostedContentContractPolicy.NormalizeSlotKey(slotKey, String.Empty).ToLowerInvariant()
            Select Case value
                Case AppSlotHeader, AppSlotNavigation, AppSlotContent, AppSlotDetails, AppSlotStatus
                    Return value
                Case "nav"
                    Return AppSlotNavigation
                Case "detail", "right"
                    Return AppSlotDetails
                Case "footer", "statusbar"
                    Return AppSlotStatus
                Case Else
                    Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' An empty slot yields Nothing rather than an empty rect.
        ''' </summary>
        Private Shared Function ResolveHostedContentClip(child As DRAVOLIOControlBase) As SKRect?
            If child Is Nothing Then Return Nothing
            Return child.ClipBoundsLogicalInternal
        End Function

        Friend Function CreateRouteOwnershipBoundarySnapshot() As DRAVOLIORouteShellBoundarySnapshot
            ' The boundary comes entirely from the policy and does not depend on instance state.
            Return DRAVOLIORouteShellBoundaryPolicy.CreateAppLayoutBoundary()
        End Function

        Friend Function HasRouteOwnershipBoundaryForTests() As Boolean
            Dim snapshot = CreateRouteOwnershipBoundarySnapshot()
            ' The boundary must pass the policy's closed-boundary check for these identifiers. It
            ' must also own no router, page host or native shell, expose no public adapter,
            ' observe no external route, and report a purely visual boundary.
            If Not DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(snapshot, "applayout", "AppLayout.RoutingOwnership", DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership) Then Return False
            If snapshot.OwnsRouter OrElse snapshot.OwnsPageHost OrElse snapshot.OwnsNativeShell Then Return False
            If snapshot.ExposesPublicAdapter OrElse snapshot.ObservesExternalRoute Then Return False
            Return snapshot.IsPureVisualBoundary
        End Function

        Friend Function CreateResponsiveShellHostAdoptionSnapshot() As DRAVOLIORouteShellHostAdoptionSnapshot
            ' Combines the route boundary with the current layout and hosted-slot snapshots, so
            ' hosted children at the time of the call are included.
            Return DRAVOLIORouteShellHostAdoptionPolicy.CreateAppLayoutAdoption(
                CreateRouteOwnershipBoundarySnapshot(),
                CreateLayoutSnapshot(),
                CreateHostedSlotContentSnapshot())
        End Function

        Friend Function HasResponsiveShellHostAdoptionForTests() As Boolean
            Dim content As DRAVOLIOControlBase = DRAVOLIOButton.Create("App host adoption content")
            ' Hosting displaces any existing content child, which is not restored after the button
            ' is unhosted and disposed below.
            If Not HostSlotContent(AppSlotContent, content) Then Return False
            PlaceAppLayoutHostedContent(AppSlotContent, New SKRect(0.0F, 72.0F, 480.0F, 320.0F), 1.0F, True)

            Dim snapshot = CreateResponsiveShellHostAdoptionSnapshot()
            Dim ok = DRAVOLIORouteShellHostAdoptionPolicy.IsSafeHostAdoption(snapshot, "applayout", "AppLayout.ResponsiveShellAdoption", DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership) AndAlso
                     snapshot.CapturesResponsiveIntent AndAlso
                     Not snapshot.CapturesFocusIntent AndAlso
                     snapshot.KeepsRouterExternal AndAlso
                     snapshot.KeepsPageHostExternal
            ' Unhosting runs whether or not ok is already False, so the temporary button is always
            ' disposed on this path.
            Dim removed = UnhostSlotContent(AppSlotContent, True)
            Return ok AndAlso removed
        End Function

        Friend Function CreateRealHostAdoptionSampleSnapshot() As DRAVOLIORouteShellHostAdoptionSampleSnapshot
            Dim boundary = CreateRouteOwnershipBoundarySnapshot()
            ' The adoption snapshot builds its own boundary internally, so two boundary snapshots
            ' are created per call.
            Dim adoption = CreateResponsiveShellHostAdoptionSnapshot()
            Return DRAVOLIORouteShellHostAdoptionSamplePolicy.CreateAppLayoutSample(
                boundary,
                adoption,
                CreateLayoutSnapshot(),
                CreateHostedSlotContentSnapshot(),
                True,
                True)
        End Function

        Friend Function HasRealHostAdoptionSampleForTests() As Boolean
            ' Resets texts and visibility to their defaults first. That reset, and the final
            ' ShowDetails = True, persist after the method returns.
            ResetLayoutSlots()
            Dim nav As DRAVOLIOControlBase = DRAVOLIOButton.Create("Host sample navigation")
            Dim content As DRAVOLIOControlBase = DRAVOLIOButton.Create("Host sample content")
            Dim details As DRAVOLIOControlBase = DRAVOLIOButton.Create("Host sample details")
            If Not HostSlotContent(AppSlotNavigation, nav) Then Return False
            If Not HostSlotContent(AppSlotContent, content) Then Return False
            If Not HostSlotContent(AppSlotDetails, details) Then Return False

            ' After the reset, ShowNavigation is already True, so only the ShowDetails change
            ' requests a refresh.
            ShowNavigation = True
            ShowDetails = False
            PlaceAppLayoutHostedContent(AppSlotNavigation, New SKRect(0.0F, 48.0F, 96.0F, 320.0F), 1.0F, True)
            PlaceAppLayoutHostedContent(AppSlotContent, New SKRect(96.0F, 48.0F, 420.0F, 320.0F), 1.0F, True)
            ' The details child is hidden to match ShowDetails being False, giving a two-column
            ' scenario for the first snapshot.
            PlaceAppLayoutHostedContent(AppSlotDetails, New SKRect(0.0F, 0.0F, 0.0F, 0.0F), 1.0F, False)

            Dim before = CreateRealHostAdoptionSampleSnapshot()
            Dim beforeOk = DRAVOLIORouteShellHostAdoptionSamplePolicy.IsSafeRealHostAdoptionSample(before, "applayout", "AppLayout.RealHostAdoptionSample", DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership) AndAlso
                           before.ChecksResponsiveBreakpoints AndAlso
                           before.KeepsRouterExternal AndAlso
                           before.KeepsPageHostExternal

            ' The second scenario shows all three columns side by side with 8-unit gaps (176→184
            ' and 620→628).
            ShowDetails = True
            PlaceAppLayoutHostedContent(AppSlotNavigation, New SKRect(0.0F, 72.0F, 176.0F, 420.0F), 1.0F, True)
            PlaceAppLayoutHostedContent(AppSlotContent, New SKRect(184.0F, 72.0F, 620.0F, 420.0F), 1.0F, True)
            PlaceAppLayoutHostedContent(AppSlotDetails, New SKRect(628.0F, 72.0F, 840.0F, 420.0F), 1.0F, True)
            Dim after = CreateRealHostAdoptionSampleSnapshot()
            Dim afterOk = DRAVOLIORouteShellHostAdoptionSamplePolicy.IsSafeRealHostAdoptionSample(after, "applayout", "AppLayout.RealHostAdoptionSample", DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership) AndAlso
                          after.HostScenarioCount >= 2 AndAlso
                          after.HasHostedContentSnapshot

            ' Each Unhost call comes before AndAlso, so all three buttons are unhosted and
            ' disposed even if one removal reports False.
            Dim cleanupOk = UnhostSlotContent(AppSlotNavigation, True)
            cleanupOk = UnhostSlotContent(AppSlotContent, True) AndAlso cleanupOk
            cleanupOk = UnhostSlotContent(AppSlotDetails, True) AndAlso cleanupOk
            Return beforeOk AndAlso afterOk AndAlso cleanupOk
        End Function
    End Class

End Namespace
