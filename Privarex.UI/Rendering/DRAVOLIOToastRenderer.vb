' Lays out and paints a stack of toast notifications with SkiaSharp. Arrange measures each visible
' item, stacks panels outward from one corner of the viewport, and returns a dictionary of layout
' rectangles keyed by toast id. Render then walks the same items and draws each one that has an
' entry in that dictionary: surface, accent strip, text, action button, undo and close glyph
' buttons, and lifetime bar, in that order. The instance owns paints, clip paths and gradient
' color arrays that the drawing methods overwrite on every call. Dispose releases them, and after
' that Arrange returns an empty dictionary and Render draws nothing.
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Rendering
    ''' <summary>
    ''' Arrange must run before Render with the same items and theme context, because Render draws
    ''' only the ids that Arrange laid out.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastRenderer
        Implements IDisposable

        ''' <summary>
        ''' Resolved once for the type. The toast contract drives the render scope and the corner
        ''' radius, and the button contract is handed to the action button renderer.
        ''' </summary>
        Private Shared ReadOnly _toastContract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToastFloatContract))
        Private Shared ReadOnly _buttonContract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))
        ''' <summary>
        ''' Stop positions for the three-color accent gradient; the length must match
        ''' _accentGradientColors.
        ''' </summary>
        Private Shared ReadOnly _accentGradientPositions() As Single = {0.0F, 0.48F, 1.0F}
        ''' <summary>
        ''' Stop positions for the lifetime fill gradient; the length must match
        ''' _lifetimeFillGradientColors.
        ''' </summary>
        Private Shared ReadOnly _lifetimeFillGradientPositions() As Single = {0.0F, 0.54F, 1.0F}

        ''' <summary>
        ''' Lifetime bar geometry in device-independent units, multiplied by dpi where used. At dpi
        ''' 1 the 7-unit vertical reserve that MeasureToast adds equals the 7-unit bottom inset that
        ''' BuildLayout uses, so the bar sits inside the extra height.
        ''' </summary>
        Private Const LifetimeBarHorizontalInsetDip As Single = 2.0F
        Private Const LifetimeBarBottomInsetDip As Single = 7.0F
        Private Const LifetimeBarVerticalReserveDip As Single = 7.0F

        ''' <summary>
        ''' Child renderers are owned by this instance and released in Dispose.
        ''' </summary>
        Private ReadOnly _frameSurface As New DRAVOLIOSurfaceFramePainter()
        Private ReadOnly _smallButton As New GlyphButtonRenderer()
        Private ReadOnly _actionButton As New DRAVOLIOButtonRenderer()
        ''' <summary>
        ''' Reused color buffers that the draw methods refill on every call before building a
        ''' shader, so no array is allocated per frame.
        ''' </summary>
        Private ReadOnly _accentGradientColors() As SKColor = {SKColors.Transparent, SKColors.Transparent, SKColors.Transparent}
        Private ReadOnly _lifetimeFillGradientColors() As SKColor = {SKColors.Transparent, SKColors.Transparent, SKColors.Transparent}
        ''' <summary>
        ''' Reused clip paths, reset before each use.
        ''' </summary>
        Private ReadOnly _accentClipPath As New SKPath()
        Private ReadOnly _lifetimeClipPath As New SKPath()
        ''' <summary>
        ''' Reused paints. The two gradient paints get a shader only for the length of one draw
        ''' call, and every other paint has its Color set before each draw.
        ''' </summary>
        Private ReadOnly _accentPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        Private ReadOnly _lifetimeTrackPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        Private ReadOnly _lifetimeTrackShinePaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        Private ReadOnly _lifetimeFillPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        Private ReadOnly _lifetimeFillShinePaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        Private ReadOnly _lifetimeCapPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        ''' <summary>
        ''' Set by Dispose; Arrange and Render check it and do nothing once it is True.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Result of MeasureToast that BuildLayout consumes. Sizes are in pixels and snapped to
        ''' half pixels, and the Has flags record which optional parts the panel reserves room for.
        ''' </summary>
        Private Structure ToastMeasure
            Friend WidthPx As Single
            Friend HeightPx As Single
            Friend HasTitle As Boolean
            Friend HasAction As Boolean
            Friend HasUndo As Boolean
            Friend HasClose As Boolean
            Friend TitleHeightPx As Single
            Friend MessageHeightPx As Single
            Friend ActionWidthPx As Single
        End Structure

        ''' <summary>
        ''' Null-tolerant disposal that swallows exceptions, so one failing resource does not stop
        ''' Dispose from releasing the rest.
        ''' </summary>
        Private Shared Sub DisposeOwnedSkiaResource(ByVal resource As IDisposable)
            If resource Is Nothing Then
                Return
            End If

            Try
                resource.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Idempotent. The flag is set first, shaders are detached, then paints, paths and child
        ''' renderers are released, each guarded so that a failure cannot skip the later steps.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True
            Try
                ' The draw methods already clear these shaders in Finally blocks; clearing them
                ' here means no paint still refers to a shader when the paint is disposed.
                _accentPaint.Shader = Nothing
                _lifetimeFillPaint.Shader = Nothing
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
            DisposeOwnedSkiaResource(_accentPaint)
            DisposeOwnedSkiaResource(_lifetimeTrackPaint)
            DisposeOwnedSkiaResource(_lifetimeTrackShinePaint)
            DisposeOwnedSkiaResource(_lifetimeFillPaint)
            DisposeOwnedSkiaResource(_lifetimeFillShinePaint)
            DisposeOwnedSkiaResource(_lifetimeCapPaint)
            DisposeOwnedSkiaResource(_accentClipPath)
            DisposeOwnedSkiaResource(_lifetimeClipPath)
            Try
                _actionButton.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
            Try
                _smallButton.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
            Try
                _frameSurface.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns one layout per visible item, keyed by Id. Items are visited from last to first,
        ''' so if two items share an Id, the entry for the lower index is written last and wins.
        ''' </summary>
        Friend Function Arrange(ByVal ctx As DRAVOLIOThemeContext,
            ByVal viewportPx As SKRect,
            ByVal items As IList(Of DRAVOLIOToastItem),
            ByVal placement As DRAVOLIOToastPlacement) As Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)
            ' Initial capacity is the item count; the early returns below still give back this
            ' empty dictionary, never Nothing, so callers can always call TryGetValue.
            Dim layouts As New Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)(Math.Max(0, If(items Is Nothing, 0, items.Count)))
            If _disposed OrElse ctx Is Nothing OrElse items Is Nothing OrElse items.Count = 0 Then
                Return layouts
            End If
            ' A viewport of 1 px or less in either dimension produces no layouts.
            If viewportPx.Width <= 1.0F OrElse viewportPx.Height <= 1.0F Then
                Return layouts
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim margin As Single = 18.0F * dpi
            Dim gap As Single = 10.0F * dpi
            ' Example at dpi 1: a 1000 px viewport gives Min(420, Max(160, 420)) = 420, and a 600
            ' px viewport gives Min(420, 252) = 252. The 160 floor is in raw pixels and is not
            ' scaled by dpi.
            Dim maxWidth As Single = Math.Min(420.0F * dpi, Math.Max(160.0F, viewportPx.Width * 0.42F))
            ' Capped at maxWidth, so minWidth never exceeds it; MeasureToast depends on this when
            ' it picks the width.
            Dim minWidth As Single = Math.Min(280.0F * dpi, maxWidth)
            ' Bottom placements start at the bottom edge minus the margin and stack upward. All
            ' other placements start at the top edge and stack downward.
            Dim cursorY As Single = If(placement = DRAVOLIOToastPlacement.BottomLeft OrElse placement = DRAVOLIOToastPlacement.BottomRight, viewportPx.Bottom - margin, viewportPx.Top + margin)

            ' Reverse order puts the last item in the list nearest the anchor corner, with earlier
            ' items stacked farther away.
            For i As Integer = items.Count - 1 To 0 Step -1
                Dim item As DRAVOLIOToastItem = items(i)
                If item Is Nothing Then
                    Continue For
                End If

                ' Opening and closing progress multiply, so OpenProgress 1 with CloseProgress 0.25
                ' gives 0.75. Items at or below 0.001 are skipped and take no stack space, so the
                ' remaining toasts close the gap.
                Dim effectiveOpacity As Single = item.OpenProgress * (1.0F - item.CloseProgress)
                If effectiveOpacity <= 0.001F Then
                    Continue For
                End If

                ' The clamped value is only used for painting; the slide offset below uses the raw
                ' product.
                Dim clampedOpacity As Single = Math.Max(0.0F, Math.Min(1.0F, effectiveOpacity))
                ' The slide distance shrinks to zero as the toast becomes fully visible. At
                ' opacity 0.75 and dpi 1 it is 3 px. Because cursorY is advanced from the shifted
                ' panel edge, the offset also pushes every toast stacked after this one.
                Dim yOffset As Single = (1.0F - effectiveOpacity) * (12.0F * dpi)
                Dim measure As ToastMeasure = MeasureToast(ctx, item.Title, item.Message, item.ActionText, item.UndoCallback IsNot Nothing, item.Dismissible, item.ShowLifetimeBar, item.DurationMs > 0, maxWidth, minWidth)
                Dim panelRect As SKRect
                Select Case placement
                    Case DRAVOLIOToastPlacement.BottomRight
                        ' Right-aligned at the margin. The slide offset moves the panel up, away
                        ' from the bottom edge, and the next panel starts one gap above this
                        ' panel's top.
                        panelRect = New SKRect(viewportPx.Right - margin - measure.WidthPx, cursorY - measure.HeightPx - yOffset, viewportPx.Right - margin, cursorY - yOffset)
                        cursorY = panelRect.Top - gap
                    Case DRAVOLIOToastPlacement.BottomLeft
                        panelRect = New SKRect(viewportPx.Left + margin, cursorY - measure.HeightPx - yOffset, viewportPx.Left + margin + measure.WidthPx, cursorY - yOffset)
                        cursorY = panelRect.Top - gap
                    Case DRAVOLIOToastPlacement.TopRight
                        ' The slide offset moves the panel down, away from the top edge, and the
                        ' next panel starts one gap below.
                        panelRect = New SKRect(viewportPx.Right - margin - measure.WidthPx, cursorY + yOffset, viewportPx.Right - margin, cursorY + measure.HeightPx + yOffset)
                        cursorY = panelRect.Bottom + gap
                    ' Any other placement value is laid out from the top-left.
                    Case Else
                        panelRect = New SKRect(viewportPx.Left + margin, cursorY + yOffset, viewportPx.Left + margin + measure.WidthPx, cursorY + measure.HeightPx + yOffset)
                        cursorY = panelRect.Bottom + gap
                End Select

                ' Untimed items (DurationMs of zero or less) keep a ratio of 0, which makes
                ' BuildLayout leave the lifetime bar empty. For example, RemainingMs 1500 of
                ' DurationMs 5000 gives 0.3, and the result is clamped to 0..1.
                Dim remainingRatio As Single = 0.0F
                If item.DurationMs > 0 Then
                    remainingRatio = CSng(Math.Max(0.0R, Math.Min(1.0R, item.RemainingMs / Math.Max(1, item.DurationMs))))
                End If

                ' The panel rectangle is snapped to half pixels before the inner rectangles are
                ' derived from it.
                layouts(item.Id) = BuildLayout(ctx, item.Id, PixelSnap.SnapRectHalf(panelRect), measure, clampedOpacity, remainingRatio, item.Dismissible, item.ShowLifetimeBar)
            Next

            Return layouts
        End Function

        ''' <summary>
        ''' The width always comes out as maxWidthPx, because minWidthPx is never larger. The height
        ''' is the sum of padding, wrapped title (up to 2 lines), wrapped message (up to 4 lines),
        ''' the optional action row and the optional lifetime reserve, and is at least 76 dip.
        ''' </summary>
        Private Function MeasureToast(ByVal ctx As DRAVOLIOThemeContext,
            ByVal title As String,
            ByVal message As String,
            ByVal actionText As String,
            ByVal hasUndo As Boolean,
            ByVal dismissible As Boolean,
            ByVal showLifetimeBar As Boolean,
            ByVal hasTimedLifetime As Boolean,
            ByVal maxWidthPx As Single,
            ByVal minWidthPx As Single) As ToastMeasure
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim padX As Single = 14.0F * dpi
            Dim padY As Single = 12.0F * dpi
            Dim lineGap As Single = 4.0F * dpi
            Dim actionGap As Single = 10.0F * dpi
            Dim glyphCellGap As Single = 5.0F * dpi
            Dim glyphButtonSize As Single = ResolveCompactGlyphButtonSizePx(dpi)
            ' White is only a placeholder color for these paints; only their text metrics are used
            ' here.
            Dim titlePaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Title, SKColors.White)
            Dim messagePaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.White)
            Dim actionPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Button, SKColors.White)

            Dim hasTitle As Boolean = Not String.IsNullOrWhiteSpace(title)
            Dim hasAction As Boolean = Not String.IsNullOrWhiteSpace(actionText)
            Dim hasCloseButton = dismissible
            Dim glyphButtonCount As Integer = 0
            If hasUndo Then
                glyphButtonCount += 1
            End If
            If hasCloseButton Then
                glyphButtonCount += 1
            End If
            ' Example at dpi 1 with both undo and close: 26 + 26 + 6 gap + 7 content gap = 65 px
            ' reserved.
            Dim glyphReservePx As Single = ResolveCompactGlyphGroupReservePx(dpi, glyphButtonCount)
            ' Continuing the example with a 420 px width: 420 - 5 - 28 - 65 = 322 px. BuildLayout
            ' arrives at the same 322 px text column, since the 5 dip subtracted here matches its
            ' 5 dip accent strip.
            Dim textMaxWidth As Single = maxWidthPx - glyphCellGap - (padX * 2.0F) - glyphReservePx
            ' The 80 px floor is in raw pixels, so very narrow toasts still wrap at a usable
            ' width.
            If textMaxWidth < 80.0F Then
                textMaxWidth = 80.0F
            End If

            ' The line caps of 2 and 4 match the ones DrawText passes to DrawWrappedText, so the
            ' measured height fits what gets drawn.
            Dim titleLines As List(Of String) = WrapLines(title, titlePaint, textMaxWidth, 2)
            Dim messageLines As List(Of String) = WrapLines(message, messagePaint, textMaxWidth, 4)
            ' The 1.25 line height is the same factor DrawWrappedText uses to advance baselines.
            Dim titleLineHeight As Single = titlePaint.TextSize * 1.25F
            Dim messageLineHeight As Single = messagePaint.TextSize * 1.25F
            Dim titleHeight As Single = 0.0F
            If hasTitle AndAlso titleLines.Count > 0 Then
                titleHeight = titleLines.Count * titleLineHeight
            End If
            ' The message always reserves at least one line, even when the message is empty.
            Dim messageHeight As Single = Math.Max(messageLineHeight, messageLines.Count * messageLineHeight)

            Dim actionWidth As Single = 0.0F
            If hasAction Then
                Dim actionHPadding As Single = 14.0F * dpi
                Dim actionTextMeasureSession As DRAVOLIOTextWidthMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(actionPaint)
                ' The action button is its text width plus 14 dip of padding on each side, but
                ' never narrower than 76 dip.
                actionWidth = Math.Max(76.0F * dpi, actionTextMeasureSession.Measure(actionText) + (actionHPadding * 2.0F))
            End If

            Dim resolvedWidth As Single = Math.Max(minWidthPx, maxWidthPx)
            Dim resolvedHeight As Single = padY + titleHeight
            If titleHeight > 0.0F Then
                resolvedHeight += lineGap
            End If
            resolvedHeight += messageHeight
            If hasAction Then
                ' The action row is a fixed 28 dip tall, which matches actionHeight in
                ' BuildLayout.
                resolvedHeight += actionGap + (28.0F * dpi)
            End If
            If showLifetimeBar Then
                ' The bar reserve is added only when the bar is requested and the item has a
                ' duration, so untimed toasts do not grow.
                If hasTimedLifetime Then
                    resolvedHeight += Math.Max(4.0F, LifetimeBarVerticalReserveDip * dpi)
                End If
            End If
            If hasCloseButton OrElse hasUndo Then
                resolvedHeight = Math.Max(resolvedHeight, (padY * 2.0F) + glyphButtonSize)
            End If

            resolvedHeight += padY
            If resolvedHeight < (76.0F * dpi) Then
                resolvedHeight = 76.0F * dpi
            End If

            Return New ToastMeasure() With {
                .WidthPx = PixelSnap.SnapHalf(resolvedWidth),
                .HeightPx = PixelSnap.SnapHalf(resolvedHeight),
                .HasTitle = hasTitle,
                .HasAction = hasAction,
                .HasUndo = hasUndo,
                .HasClose = hasCloseButton,
                .TitleHeightPx = PixelSnap.SnapHalf(titleHeight),
                .MessageHeightPx = PixelSnap.SnapHalf(messageHeight),
                .ActionWidthPx = PixelSnap.SnapHalf(actionWidth)
            }
        End Function

        ''' <summary>
        ''' Places the inner rectangles inside an already positioned panel. The close button takes
        ''' the top-right slot and undo sits to its left. Text starts after the accent strip. Parts
        ''' that are absent stay SKRect.Empty, and each draw method skips them through its width
        ''' check.
        ''' </summary>
        Private Function BuildLayout(ByVal ctx As DRAVOLIOThemeContext,
            ByVal toastId As Integer,
            ByVal panelRectPx As SKRect,
            ByVal measure As ToastMeasure,
            ByVal opacity As Single,
            ByVal remainingRatio As Single,
            ByVal dismissible As Boolean,
            ByVal showLifetimeBar As Boolean) As DRAVOLIOToastLayoutInfo
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim padX As Single = 14.0F * dpi
            Dim padY As Single = 12.0F * dpi
            Dim accentWidth As Single = 5.0F * dpi
            Dim glyphButtonSize As Single = ResolveCompactGlyphButtonSizePx(dpi)
            Dim glyphContentGap As Single = ResolveCompactGlyphContentGapPx(dpi)
            Dim glyphButtonGap As Single = ResolveCompactGlyphButtonGapPx(dpi)
            Dim lineGap As Single = 4.0F * dpi
            Dim actionGap As Single = 10.0F * dpi
            Dim actionHeight As Single = 28.0F * dpi

            Dim textLeft As Single = panelRectPx.Left + accentWidth + padX
            Dim contentTop As Single = panelRectPx.Top + padY
            Dim contentRight As Single = panelRectPx.Right - padX
            Dim closeButtonRect As SKRect = SKRect.Empty
            Dim undoButtonRect As SKRect = SKRect.Empty
            Dim glyphGroupTop As Single = panelRectPx.Top + padY
            Dim glyphGroupRight As Single = panelRectPx.Right - padX
            ' After placing close, glyphGroupRight moves left by one button gap so that undo lands
            ' beside it.
            If dismissible Then
                closeButtonRect = PixelSnap.SnapRectHalf(New SKRect(glyphGroupRight - glyphButtonSize, glyphGroupTop, glyphGroupRight, glyphGroupTop + glyphButtonSize))
                glyphGroupRight = closeButtonRect.Left - glyphButtonGap
                contentRight = closeButtonRect.Left - glyphContentGap
            End If
            ' Without a close button, glyphGroupRight is unchanged and undo takes the rightmost
            ' slot. In both cases the text column ends one content gap before the leftmost button.
            If measure.HasUndo Then
                undoButtonRect = PixelSnap.SnapRectHalf(New SKRect(glyphGroupRight - glyphButtonSize, glyphGroupTop, glyphGroupRight, glyphGroupTop + glyphButtonSize))
                contentRight = undoButtonRect.Left - glyphContentGap
            End If
            Dim titleRect As SKRect = SKRect.Empty
            Dim messageRect As SKRect = SKRect.Empty
            Dim actionRowRect As SKRect = SKRect.Empty
            Dim lifetimeBarRect As SKRect = SKRect.Empty

            Dim cursorY As Single = contentTop
            If measure.HasTitle Then
                titleRect = PixelSnap.SnapRectHalf(New SKRect(textLeft, cursorY, contentRight, cursorY + measure.TitleHeightPx))
                cursorY = titleRect.Bottom + lineGap
            End If

            messageRect = PixelSnap.SnapRectHalf(New SKRect(textLeft, cursorY, contentRight, cursorY + measure.MessageHeightPx))
            cursorY = messageRect.Bottom
            ' The action row is left-aligned with the text and uses the measured button width,
            ' independent of contentRight.
            If measure.HasAction Then
                cursorY += actionGap
                actionRowRect = PixelSnap.SnapRectHalf(New SKRect(textLeft, cursorY, textLeft + measure.ActionWidthPx, cursorY + actionHeight))
            End If

            ' The bar is anchored to the panel bottom, not to cursorY, and is inset inside the
            ' text column. At dpi 1 it spans bottom-10 to bottom-7 (a 3 px bar above a 7 px
            ' inset). At dpi 1.5 it is 4.5 px tall above a 10.5 px inset.
            If showLifetimeBar AndAlso remainingRatio > 0.0F Then
                Dim barInset As Single = LifetimeBarHorizontalInsetDip * dpi
                Dim barBottomInset As Single = Math.Max(5.0F, LifetimeBarBottomInsetDip * dpi)
                Dim barHeight As Single = Math.Max(2.0F, 3.0F * dpi)
                Dim barLeft As Single = textLeft + barInset
                Dim barRight As Single = contentRight - barInset
                ' Columns 2 px wide or less get no bar.
                If barRight > barLeft + 2.0F Then
                    lifetimeBarRect = PixelSnap.SnapRectHalf(New SKRect(barLeft, panelRectPx.Bottom - barBottomInset - barHeight, barRight, panelRectPx.Bottom - barBottomInset))
                End If
            End If

            ' The strip spans the full panel height on the left edge. DrawAccentStrip clips it to
            ' the rounded panel so its corners follow the panel radius.
            Dim accentRect As SKRect = PixelSnap.SnapRectHalf(New SKRect(panelRectPx.Left, panelRectPx.Top, panelRectPx.Left + accentWidth, panelRectPx.Bottom))
            Return New DRAVOLIOToastLayoutInfo() With {
                .ToastId = toastId,
                .PanelRectPx = panelRectPx,
                .AccentRectPx = accentRect,
                .TitleRectPx = titleRect,
                .MessageRectPx = messageRect,
                .ActionRectPx = actionRowRect,
                .UndoRectPx = undoButtonRect,
                .CloseRectPx = closeButtonRect,
                .LifetimeBarRectPx = lifetimeBarRect,
                .Opacity = opacity,
                .RemainingRatio = remainingRatio
            }
        End Function

        ''' <summary>
        ''' 26 dip snapped to half pixels and at least 1 px; MeasureToast and BuildLayout both use
        ''' it so their sizes agree.
        ''' </summary>
        Private Shared Function ResolveCompactGlyphButtonSizePx(ByVal dpi As Single) As Single
            Const glyphButtonSizeDip As Single = 26.0F
            Dim resolvedDpi As Single = PixelSnap.SafeDpi(dpi)
            Return PixelSnap.SnapHalf(Math.Max(1.0F, glyphButtonSizeDip * resolvedDpi))
        End Function

        Private Shared Function ResolveCompactGlyphButtonGapPx(ByVal dpi As Single) As Single
            Const glyphButtonGapDip As Single = 6.0F
            Return PixelSnap.SnapHalf(Math.Max(0.0F, glyphButtonGapDip * PixelSnap.SafeDpi(dpi)))
        End Function

        Private Shared Function ResolveCompactGlyphContentGapPx(ByVal dpi As Single) As Single
            Const glyphContentGapDip As Single = 7.0F
            Return PixelSnap.SnapHalf(Math.Max(0.0F, glyphContentGapDip * PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' The reserve is n buttons plus n-1 gaps between them plus the gap before the text. One
        ''' button at dpi 1 gives 26 + 7 = 33. Zero or negative counts reserve nothing.
        ''' </summary>
        Private Shared Function ResolveCompactGlyphGroupReservePx(ByVal dpi As Single, ByVal buttonCount As Integer) As Single
            Dim safeButtonCount As Integer = Math.Max(0, buttonCount)
            If safeButtonCount = 0 Then
                Return 0.0F
            End If

            Dim buttonSize As Single = ResolveCompactGlyphButtonSizePx(dpi)
            Dim gapSize As Single = ResolveCompactGlyphButtonGapPx(dpi)
            Dim totalWidth As Single = (buttonSize * safeButtonCount) + (gapSize * Math.Max(0, safeButtonCount - 1))
            Return PixelSnap.SnapHalf(totalWidth + ResolveCompactGlyphContentGapPx(dpi))
        End Function

        ''' <summary>
        ''' Draws in list order, the reverse of Arrange, so later items paint over earlier ones if
        ''' panels overlap. Items without a layout entry (null, or skipped as invisible) are not
        ''' drawn.
        ''' </summary>
        Friend Sub Render(ByVal canvas As SKCanvas,
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal items As IList(Of DRAVOLIOToastItem),
            ByVal layouts As Dictionary(Of Integer, DRAVOLIOToastLayoutInfo))
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse items Is Nothing OrElse layouts Is Nothing Then
                Return
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            For i As Integer = 0 To items.Count - 1
                Dim item As DRAVOLIOToastItem = items(i)
                If item Is Nothing Then
                    Continue For
                End If

                Dim layout As DRAVOLIOToastLayoutInfo
                layout = Nothing
                If Not layouts.TryGetValue(item.Id, layout) Then
                    Continue For
                End If

                RenderSingle(canvas, ctx, dpi, item, layout)
            Next
        End Sub

        ''' <summary>
        ''' Draws nothing unless the theme provides a frame surface family. Parts are painted in a
        ''' fixed order, so each later part sits on top: surface, accent, text, action, undo, close,
        ''' lifetime bar.
        ''' </summary>
        Private Sub RenderSingle(ByVal canvas As SKCanvas,
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal dpi As Single,
            ByVal item As DRAVOLIOToastItem,
            ByVal layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Theme Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(ctx.Theme).FrameSurface Is Nothing Then
                Return
            End If

            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOToastFloatContract)(
                "DRAVOLIOToastRenderer",
                _toastContract,
                New DRAVOLIORenderLayer() {DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.FloatingChrome, DRAVOLIORenderLayer.Text}
            ).RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.FloatingChrome, DRAVOLIORenderLayer.Text)

            ' One radius drives both the surface and the accent strip clip, so their corners line
            ' up.
            Dim cornerRadiusPx As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(_toastContract, layout.PanelRectPx, dpi)
            ' Three-step fallback: the material gateway for the item's material key, then the
            ' switchable floating surface, then a plain frame draw with the theme's frame surface
            ' family. Each later step runs only when the earlier Try call returns False.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawFloatingToastSurface(canvas, ctx, layout.PanelRectPx, item.SurfaceMaterialKey, dpi, cornerRadiusPx, layout.Opacity) Then
                If Not _frameSurface.TryDrawSwitchableFloatingToastSurface(canvas, ctx, layout.PanelRectPx, cornerRadiusPx, dpi, DRAVOLIOSurfaceFrameStrength.Level6, DRAVOLIOSurfaceFrameStrength.Level6, layout.Opacity) Then
                    _frameSurface.Draw(canvas, layout.PanelRectPx, cornerRadiusPx, dpi, DRAVOLIOAppThemeContracts.Families(ctx.Theme).FrameSurface, DRAVOLIOSurfaceFrameStrength.Level6, DRAVOLIOSurfaceFrameStrength.Level6, layout.Opacity)
                End If
            End If
            DrawAccentStrip(canvas, ctx, item.Tone, layout, cornerRadiusPx)
            DrawText(canvas, ctx, item, layout)
            DrawAction(canvas, ctx, item, layout)
            DrawUndo(canvas, ctx, item, layout)
            DrawClose(canvas, ctx, item, layout)
            DrawLifetimeBar(canvas, ctx, item.Tone, item.ShowLifetimeBar, layout)
        End Sub

        ''' <summary>
        ''' Fills the strip with a vertical three-stop gradient: lighter accent at alpha 144, plain
        ''' accent at 128, darker accent at 112, each scaled by opacity. At opacity 0.5 the alphas
        ''' are 72, 64 and 56.
        ''' </summary>
        Private Sub DrawAccentStrip(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal tone As DRAVOLIOToastTone, ByVal layout As DRAVOLIOToastLayoutInfo, ByVal radius As Single)
            If canvas Is Nothing OrElse layout.AccentRectPx.Width <= 1.0F Then
                Return
            End If

            Dim palette As ToastTonePaletteTheme = ResolveTonePalette(ctx, tone)
            Dim accentCool As SKColor = ColorMath.WithAlpha(ColorMath.Mix(palette.Accent, SKColors.White, 0.18F), ToAlpha(144.0F * layout.Opacity))
            Dim accentMid As SKColor = ColorMath.WithAlpha(palette.Accent, ToAlpha(128.0F * layout.Opacity))
            Dim accentWarm As SKColor = ColorMath.WithAlpha(ColorMath.Mix(palette.Accent, SKColors.Black, 0.12F), ToAlpha(112.0F * layout.Opacity))
            ' Save and Restore sit in Try/Finally so that the rounded clip cannot leak into later
            ' drawing if something throws.
            canvas.Save()
            Try
                _accentClipPath.Reset()
                _accentClipPath.AddRoundRect(layout.PanelRectPx, radius, radius)
                canvas.ClipPath(_accentClipPath, SKClipOperation.Intersect, True)
                _accentGradientColors(0) = accentCool
                _accentGradientColors(1) = accentMid
                _accentGradientColors(2) = accentWarm
                Using shader As SKShader = SKShader.CreateLinearGradient(New SKPoint(layout.AccentRectPx.Left, layout.AccentRectPx.Top),
                    New SKPoint(layout.AccentRectPx.Left, layout.AccentRectPx.Bottom),
                    _accentGradientColors,
                    _accentGradientPositions,
                    SKShaderTileMode.Clamp)
                    Try
                        ' The shader is attached only for this DrawRect and detached in Finally
                        ' before Using disposes it, so the shared paint never holds a disposed
                        ' shader.
                        _accentPaint.Shader = shader
                        canvas.DrawRect(layout.AccentRectPx, _accentPaint)
                    Finally
                        _accentPaint.Shader = Nothing
                    End Try
                End Using
            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' Colors from the toast theme override the general text colors when they are present. The
        ''' title is fully opaque and the message is slightly fainter (236). At opacity 0.5, ToAlpha
        ''' gives 128 (127.5 rounded to even) and 118.
        ''' </summary>
        Private Sub DrawText(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal item As DRAVOLIOToastItem, ByVal layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            Dim titleColor As SKColor = ctx.TextColorTheme.PrimaryText
            Dim messageColor As SKColor = ctx.TextColorTheme.SecondaryText
            If ctx.ToastTheme IsNot Nothing AndAlso ctx.ToastTheme.Text IsNot Nothing Then
                titleColor = ctx.ToastTheme.Text.Title
                messageColor = ctx.ToastTheme.Text.Message
            End If

            Dim finalTitleColor As SKColor = ColorMath.WithAlpha(titleColor, ToAlpha(255.0F * layout.Opacity))
            Dim finalMessageColor As SKColor = ColorMath.WithAlpha(messageColor, ToAlpha(236.0F * layout.Opacity))

            ' The title rectangle is empty when MeasureToast found no title, so the width check
            ' alone also skips it.
            If layout.TitleRectPx.Width > 1.0F AndAlso Not String.IsNullOrWhiteSpace(item.Title) Then
                DrawWrappedText(canvas, ctx, item.Title, layout.TitleRectPx, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, finalTitleColor, 2)
            End If
            If layout.MessageRectPx.Width > 1.0F AndAlso Not String.IsNullOrWhiteSpace(item.Message) Then
                DrawWrappedText(canvas, ctx, item.Message, layout.MessageRectPx, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, finalMessageColor, 4)
            End If
        End Sub

        ''' <summary>
        ''' A button spec and state are built on every frame from the item. The item's IsClosing
        ''' value feeds both, hover and press come from the item, and focus is always off.
        ''' </summary>
        Private Sub DrawAction(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal item As DRAVOLIOToastItem, ByVal layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse item Is Nothing Then
                Return
            End If
            If String.IsNullOrWhiteSpace(item.ActionText) OrElse layout.ActionRectPx.Width <= 1.0F OrElse layout.ActionRectPx.Height <= 1.0F Then
                Return
            End If

            Dim actionComponent As New Components.DRAVOLIOButtonSpec(item.ActionText, Components.DRAVOLIOButtonPersonality.Tal, ResolveActionIntent(item), False, False, Not item.IsClosing)
            Dim actionState As Components.DRAVOLIOButtonState = Components.DRAVOLIOButtonState.CreateDefault(Not item.IsClosing)
            actionState.IsHovered = item.IsActionHovered
            actionState.IsPressed = item.IsActionPressed
            actionState.IsFocused = False
            _actionButton.RenderSingle(canvas, ctx, layout.ActionRectPx, ctx.Dpi, actionComponent, actionState, _buttonContract, Nothing, Nothing, DRAVOLIOButtonIconPlacement.Left)
        End Sub

        ''' <summary>
        ''' Danger toasts get a Danger button; every other tone, and a missing item, gets Primary.
        ''' </summary>
        Private Shared Function ResolveActionIntent(ByVal item As DRAVOLIOToastItem) As DRAVOLIOButtonIntent
            If item Is Nothing Then
                Return DRAVOLIOButtonIntent.Primary
            End If

            Select Case item.Tone
                Case DRAVOLIOToastTone.Danger
                    Return DRAVOLIOButtonIntent.Danger
                Case Else
                    Return DRAVOLIOButtonIntent.Primary
            End Select
        End Function

        ''' <summary>
        ''' Only items with an undo callback get the button. The state precedence is closing, then
        ''' pressed, then hovered, then normal.
        ''' </summary>
        Private Sub DrawUndo(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal item As DRAVOLIOToastItem, ByVal layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse item Is Nothing OrElse item.UndoCallback Is Nothing Then
                Return
            End If
            If layout.UndoRectPx.Width <= 1.0F OrElse layout.UndoRectPx.Height <= 1.0F Then
                Return
            End If

            Dim state As GlyphButtonVisualState = GlyphButtonVisualState.Normal
            If item.IsClosing Then
                state = GlyphButtonVisualState.Disabled
            ElseIf item.IsUndoPressed Then
                state = GlyphButtonVisualState.Pressed
            ElseIf item.IsUndoHovered Then
                state = GlyphButtonVisualState.Hover
            End If
            DrawCompactGlyphButton(canvas, ctx, layout.UndoRectPx, state, layout.Opacity, GlyphButtonIntent.Neutral, DRAVOLIOIconKind.Undo)
        End Sub

        ''' <summary>
        ''' Visibility follows the layout alone: the close rectangle is non-empty only when
        ''' BuildLayout saw the item as dismissible. The state precedence matches DrawUndo.
        ''' </summary>
        Private Sub DrawClose(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal item As DRAVOLIOToastItem, ByVal layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse item Is Nothing Then
                Return
            End If
            If layout.CloseRectPx.Width <= 1.0F OrElse layout.CloseRectPx.Height <= 1.0F Then
                Return
            End If

            Dim state As GlyphButtonVisualState = GlyphButtonVisualState.Normal
            If item.IsClosing Then
                state = GlyphButtonVisualState.Disabled
            ElseIf item.IsClosePressed Then
                state = GlyphButtonVisualState.Pressed
            ElseIf item.IsCloseHovered Then
                state = GlyphButtonVisualState.Hover
            End If
            DrawCompactGlyphButton(canvas, ctx, layout.CloseRectPx, state, layout.Opacity, GlyphButtonIntent.Neutral, DRAVOLIOIconKind.Clear)
        End Sub

        ''' <summary>
        ''' The icon stroke is a fixed 4.5 px, not scaled by dpi. An icon kind of None draws
        ''' nothing.
        ''' </summary>
        Private Sub DrawCompactGlyphButton(ByVal canvas As SKCanvas,
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal boundsPx As SKRect,
            ByVal state As GlyphButtonVisualState,
            ByVal opacity As Single,
            ByVal intent As GlyphButtonIntent,
            ByVal iconKind As DRAVOLIOIconKind)
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then
                Return
            End If
            If iconKind = DRAVOLIOIconKind.None Then
                Return
            End If

            Const compactIconStrokePx As Single = 4.5F

            _smallButton.Draw(canvas, ctx, boundsPx, state, opacity, intent, iconKind, DRAVOLIOIconStyle.Outline, compactIconStrokePx)
        End Sub

        ''' <summary>
        ''' Draws a faint full-width track, a shine over its top 42%, then, clipped to the track
        ''' shape, a gradient fill covering RemainingRatio of the width, a shine over the fill's top
        ''' 44%, and a small highlight dot near the fill's right end.
        ''' </summary>
        Private Sub DrawLifetimeBar(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal tone As DRAVOLIOToastTone, ByVal showLifetimeBar As Boolean, ByVal layout As DRAVOLIOToastLayoutInfo)
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If
            If Not showLifetimeBar OrElse layout.LifetimeBarRectPx.Width <= 1.0F OrElse layout.LifetimeBarRectPx.Height <= 1.0F Then
                Return
            End If

            ' A ratio of 0 draws nothing, not even the track.
            Dim ratio As Single = Math.Max(0.0F, Math.Min(1.0F, layout.RemainingRatio))
            If ratio <= 0.0F Then
                Return
            End If

            Dim palette As ToastTonePaletteTheme = ResolveTonePalette(ctx, tone)
            Dim barColor As SKColor = palette.LifetimeBar
            Dim rect As SKRect = layout.LifetimeBarRectPx
            Dim radius As Single = rect.Height * 0.5F

            _lifetimeTrackPaint.Color = ColorMath.WithAlpha(barColor, ToAlpha(22.0F * layout.Opacity))
            canvas.DrawRoundRect(rect, radius, radius, _lifetimeTrackPaint)

            Dim trackShineRect As SKRect = rect
            trackShineRect.Bottom = trackShineRect.Top + Math.Max(1.0F, rect.Height * 0.42F)
            _lifetimeTrackShinePaint.Color = ColorMath.WithAlpha(SKColors.White, ToAlpha(18.0F * layout.Opacity))
            canvas.DrawRoundRect(trackShineRect, radius, radius, _lifetimeTrackShinePaint)

            Dim fillRect As SKRect = rect
            ' Example: a 300 px bar at ratio 0.3 fills 90 px from the left.
            fillRect.Right = fillRect.Left + (rect.Width * ratio)
            ' A fill of 0.75 px or less is skipped; the track above is already drawn.
            If fillRect.Width <= 0.75F Then
                Return
            End If

            canvas.Save()
            Try
                _lifetimeClipPath.Reset()
                _lifetimeClipPath.AddRoundRect(rect, radius, radius)
                canvas.ClipPath(_lifetimeClipPath, SKClipOperation.Intersect, True)

                ' The horizontal radius is capped at half the fill width, so a very short fill
                ' still forms a valid rounded shape; the vertical radius stays at full height.
                Dim fillRadius As Single = Math.Min(radius, fillRect.Width * 0.5F)
                _lifetimeFillGradientColors(0) = ColorMath.WithAlpha(ColorMath.Mix(barColor, SKColors.White, 0.28F), ToAlpha(170.0F * layout.Opacity))
                _lifetimeFillGradientColors(1) = ColorMath.WithAlpha(barColor, ToAlpha(142.0F * layout.Opacity))
                _lifetimeFillGradientColors(2) = ColorMath.WithAlpha(ColorMath.Mix(barColor, SKColors.Black, 0.12F), ToAlpha(132.0F * layout.Opacity))
                ' The gradient runs diagonally across the fill rectangle, so it stretches as the
                ' fill shrinks.
                Using shader As SKShader = SKShader.CreateLinearGradient(New SKPoint(fillRect.Left, fillRect.Top),
                    New SKPoint(fillRect.Right, fillRect.Bottom),
                    _lifetimeFillGradientColors,
                    _lifetimeFillGradientPositions,
                    SKShaderTileMode.Clamp)
                    Try
                        _lifetimeFillPaint.Shader = shader
                        canvas.DrawRoundRect(fillRect, fillRadius, radius, _lifetimeFillPaint)
                    Finally
                        _lifetimeFillPaint.Shader = Nothing
                    End Try
                End Using

                Dim fillShineRect As SKRect = fillRect
                fillShineRect.Bottom = fillShineRect.Top + Math.Max(1.0F, fillRect.Height * 0.44F)
                _lifetimeFillShinePaint.Color = ColorMath.WithAlpha(SKColors.White, ToAlpha(24.0F * layout.Opacity))
                canvas.DrawRoundRect(fillShineRect, Math.Min(radius, fillShineRect.Width * 0.5F), radius, _lifetimeFillShinePaint)
                ' The dot appears only once the fill is longer than 1.6 times its height. For a 3
                ' px bar that means over 4.8 px, with radius Max(0.75, 0.66) = 0.75 centered 1.38
                ' px from the fill's right end.
                If fillRect.Width > fillRect.Height * 1.6F Then
                    Dim capRadius As Single = Math.Max(0.75F, fillRect.Height * 0.22F)
                    Dim capCenter As New SKPoint(fillRect.Right - (fillRect.Height * 0.46F), fillRect.Top + (fillRect.Height * 0.42F))
                    _lifetimeCapPaint.Color = ColorMath.WithAlpha(SKColors.White, ToAlpha(34.0F * layout.Opacity))
                    canvas.DrawCircle(capCenter, capRadius, _lifetimeCapPaint)
                End If
            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' Wraps the normalized text to the bounds width and draws it line by line, advancing 1.25
        ''' times the text size per line. Right-to-left text is aligned to the right edge by
        ''' measuring each shaped line.
        ''' </summary>
        Private Shared Sub DrawWrappedText(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal text As String, ByVal bounds As SKRect, ByVal style As DRAVOLIOTypography.DRAVOLIOTextStyle, ByVal color As SKColor, ByVal maxLines As Integer)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse bounds.Width <= 2.0F OrElse bounds.Height <= 2.0F OrElse String.IsNullOrWhiteSpace(text) Then
                Return
            End If

            Dim paint As SKPaint = ctx.Typography.GetPaint(style, color)
            If paint Is Nothing Then
                Return
            End If

            Dim lines As List(Of String) = WrapLines(DRAVOLIOToastVisualLifecyclePolicy.NormalizeText(text, String.Empty), paint, bounds.Width, maxLines)
            If lines.Count = 0 Then
                Return
            End If

            Dim lineHeight As Single = paint.TextSize * 1.25F
            ' Skia reports Ascent as a negative number, so subtracting it puts the first baseline
            ' one ascent below the top edge.
            Dim baselineY As Single = bounds.Top - paint.FontMetrics.Ascent
            ' Direction is decided once for the whole original text, not per line.
            Dim textIsRtl As Boolean = DRAVOLIOToastVisualLifecyclePolicy.ResolveTextIsRtl(text, String.Empty)
            For i As Integer = 0 To lines.Count - 1
                ' Text is not clipped. Drawing stops at the first line whose top would lie at or
                ' below the bounds.
                If baselineY + paint.FontMetrics.Ascent >= bounds.Bottom Then
                    Exit For
                End If

                Dim lineX As Single = bounds.Left
                If textIsRtl Then
                    lineX = bounds.Right - DRAVOLIOShapedText.MeasureWidth(lines(i), paint)
                End If
                DRAVOLIOShapedText.Draw(canvas, lines(i), lineX, baselineY, paint)
                baselineY += lineHeight
            Next
        End Sub

        ''' <summary>
        ''' Prefers the toast theme's per-tone palette. Without one, it builds a palette whose two
        ''' colors are both the semantic or brand color for the tone. Unlisted tones map to Info in
        ''' both paths. With no usable theme at all, the palette is transparent, which makes the
        ''' accent and bar invisible.
        ''' </summary>
        Private Shared Function ResolveTonePalette(ByVal ctx As DRAVOLIOThemeContext, ByVal tone As DRAVOLIOToastTone) As ToastTonePaletteTheme
            If ctx IsNot Nothing AndAlso ctx.ToastTheme IsNot Nothing AndAlso ctx.ToastTheme.Tones IsNot Nothing Then
                Select Case tone
                    Case DRAVOLIOToastTone.Neutral
                        Return ctx.ToastTheme.Tones.Neutral
                    Case DRAVOLIOToastTone.Success
                        Return ctx.ToastTheme.Tones.Success
                    Case DRAVOLIOToastTone.Warning
                        Return ctx.ToastTheme.Tones.Warning
                    Case DRAVOLIOToastTone.Danger
                        Return ctx.ToastTheme.Tones.Danger
                    Case Else
                        Return ctx.ToastTheme.Tones.Info
                End Select
            End If

            If ctx Is Nothing OrElse ctx.SemanticTheme Is Nothing OrElse ctx.BrandTheme Is Nothing Then
                Return New ToastTonePaletteTheme(SKColors.Transparent, SKColors.Transparent)
            End If

            Dim toneColor As SKColor
            Select Case tone
                Case DRAVOLIOToastTone.Success
                    toneColor = ctx.SemanticTheme.Success
                Case DRAVOLIOToastTone.Warning
                    toneColor = ctx.SemanticTheme.Warning
                Case DRAVOLIOToastTone.Danger
                    toneColor = ctx.SemanticTheme.Danger
                Case DRAVOLIOToastTone.Neutral
                    toneColor = ctx.BrandTheme.BrandSilver
                Case Else
                    toneColor = ctx.SemanticTheme.Info
            End Select

            Return New ToastTonePaletteTheme(toneColor, toneColor)
        End Function

        ''' <summary>
        ''' CInt rounds half to even before clamping to 0..255. For example, 127.5 becomes 128,
        ''' 126.5 becomes 126, 300 becomes 255 and -5 becomes 0.
        ''' </summary>
        Private Shared Function ToAlpha(ByVal value As Single) As Byte
            Dim alpha As Integer = CInt(value)
            alpha = Math.Max(0, Math.Min(255, alpha))
            Return CByte(alpha)
        End Function

        ''' <summary>
        ''' Greedy word wrap. Words are split on spaces, tabs and line breaks, with runs collapsed.
        ''' A word too wide on its own is ellipsized onto its own line. Wrapping stops at maxLines,
        ''' and the last line gets an ellipsis if words were dropped. Example with maxLines 2, where
        ''' only one of the words "a b c" fits per line: the lines are "a" and "b", "c" is left
        ''' over, so the result is "a", "b…".
        ''' </summary>
        Private Shared Function WrapLines(ByVal text As String, ByVal paint As SKPaint, ByVal maxWidth As Single, ByVal maxLines As Integer) As List(Of String)
            Dim lines As New List(Of String)()
            Dim normalized As String = (If(text, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Return lines
            End If
            ' With no paint or a width of 4 px or less, the trimmed text comes back as a single
            ' unwrapped line.
            If paint Is Nothing OrElse maxWidth <= 4.0F Then
                lines.Add(normalized)
                Return lines
            End If

            ' A maxLines of zero or less is treated as 1.
            Dim safeLines As Integer = Math.Max(1, maxLines)
            Dim words As String() = normalized.Split(New Char() {" "c, ChrW(9), CChar(vbLf), CChar(vbCr)}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length = 0 Then
                lines.Add(normalized)
                Return lines
            End If

            Dim current As String = String.Empty
            Dim truncated As Boolean = False
            Dim measureSession As DRAVOLIOTextWidthMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(paint)
            For i As Integer = 0 To words.Length - 1
                Dim word As String = words(i)
                Dim candidate As String = If(current.Length = 0, word, current & " " & word)
                If measureSession.Measure(candidate) <= maxWidth Then
                    current = candidate
                Else
                    If current.Length > 0 Then
                        lines.Add(current)
                        current = word
                    Else
                        lines.Add(FitEllipsis(word, measureSession, maxWidth))
                        current = String.Empty
                    End If
                End If

                ' Checked after every word, so the loop stops as soon as the cap is reached.
                If lines.Count >= safeLines Then
                    ' Marks truncation when a partial line is still pending or words remain
                    ' unprocessed.
                    truncated = current.Length > 0 OrElse i < words.Length - 1
                    Exit For
                End If
            Next

            If current.Length > 0 AndAlso lines.Count < safeLines Then
                lines.Add(current)
            End If

            If lines.Count > safeLines Then
                lines.RemoveRange(safeLines, lines.Count - safeLines)
            End If

            ' The last line at the cap goes through FitEllipsis, which shortens it if it is too
            ' wide. Dropped words add an ellipsis to it first.
            If lines.Count = safeLines AndAlso lines.Count > 0 Then
                lines(lines.Count - 1) = FitEllipsis(If(truncated, lines(lines.Count - 1) & ChrW(&H2026), lines(lines.Count - 1)), measureSession, maxWidth)
            End If

            Return lines
        End Function

        ''' <summary>
        ''' Returns the text unchanged if it fits. Otherwise it returns the longest prefix that fits
        ''' with an ellipsis appended, or an empty string when even the ellipsis alone is too wide.
        ''' This relies on longer prefixes never measuring narrower.
        ''' </summary>
        Private Shared Function FitEllipsis(ByVal text As String, ByVal measureSession As DRAVOLIOTextWidthMeasureSession, ByVal maxWidth As Single) As String
            Dim trimmed As String = text
            If trimmed Is Nothing Then
                trimmed = String.Empty
            End If
            If trimmed.Length = 0 Then
                Return String.Empty
            End If
            If measureSession Is Nothing Then
                Return trimmed
            End If
            If maxWidth <= 0.0F Then
                Return String.Empty
            End If
            If measureSession.Measure(trimmed) <= maxWidth Then
                Return trimmed
            End If
            If measureSession.Measure(ChrW(&H2026)) > maxWidth Then
                Return String.Empty
            End If

            ' Invariant: the prefix of length low plus an ellipsis fits. For low = 0 that is the
            ' bare ellipsis, which was checked above.
            Dim low As Integer = 0
            Dim high As Integer = trimmed.Length
            While low < high
                ' Rounding mid up ensures that low = mid always makes progress. Example for
                ' "Hello" where "Hel…" fits but "Hell…" does not: mid 3 fits so low = 3; mid 4
                ' fails so high = 3; the result is "Hel…".
                Dim mid As Integer = low + ((high - low + 1) \ 2)
                Dim candidate As String = trimmed.Substring(0, mid) & ChrW(&H2026)
                If measureSession.Measure(candidate) <= maxWidth Then
                    low = mid
                Else
                    high = mid - 1
                End If
            End While

            Return trimmed.Substring(0, low) & ChrW(&H2026)
        End Function

    End Class
End Namespace
