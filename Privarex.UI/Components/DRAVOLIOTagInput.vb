' Implements a tag entry control drawn with SkiaSharp: typed characters collect in a pending
' string, and a comma, semicolon, tab or line break, or the Tab and Enter keys, turn it into a
' tag. Tags are trimmed, cut to 96 characters, deduplicated ignoring case and limited to 64. The
' public API and the keyboard and mouse handlers route through shared helpers that clamp the
' selection, start the selection motion, request a size-affecting layout refresh, raise the
' changed events and invalidate. Measurement and render both wrap chips into rows in list order,
' mirrored for right-to-left cultures, and the chip rectangles saved by render drive hit testing
' and the selection overlay.
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Composition
Imports Privarex.UI.Architecture
Imports Privarex.UI.Motion
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values
Imports Privarex.UI.Controls
Imports Privarex.UI.Localization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Values.DRAVOLIOTypography

Namespace Components
''' <summary>
''' Multi-value tag input control for DRAVOLIO with wrapped tag chips, deterministic
''' keyboard selection, guarded mutation events, and theme-driven visual states.
''' </summary>
Partial Public NotInheritable Class DRAVOLIOTagInput
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once per type; Render calls AssertConsumable on it and both focus policies receive
    ''' it.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTagInput))

    Public Event TagsChanged As EventHandler
    Public Event SelectedIndexChanged As EventHandler

#Region "Public API"

    ''' <summary>
    ''' Initial tags go through SetTags, so they are normalized, deduplicated and capped like any
    ''' other input.
    ''' </summary>
    Public Shared Function Create(Optional tags As IEnumerable(Of String) = Nothing) As DRAVOLIOTagInput
        Dim control As New DRAVOLIOTagInput()
        If tags IsNot Nothing Then control.SetTags(tags)
        Return control
    End Function

    Public ReadOnly Property TagCount As Integer
        Get
            Return _tags.Count
        End Get
    End Property

    Public Property Placeholder As String
        Get
            Return _placeholder
        End Get
        Set(value As String)
            ' Blank or whitespace-only values fall back to "Add tags"; the ordinal comparison
            ' skips the layout refresh when the stored text would not change.
            Dim normalized = NormalizePlaceholder(value)
            If String.Equals(_placeholder, normalized, StringComparison.Ordinal) Then Return

            _placeholder = normalized
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.Placeholder")
            InvalidateVisual()
        End Set
    End Property

    Public Property SelectedIndex As Integer
        Get
            Return _selectedIndex
        End Get
        Set(value As Integer)
            ' Out-of-range values are clamped by NormalizeIndex, e.g. 10 with three tags selects
            ' index 2, and any negative value clears the selection.
            SetSelectedIndexInternal(value, True)
        End Set
    End Property

    Public ReadOnly Property SelectedText As String
        Get
            If _selectedIndex < 0 OrElse _selectedIndex >= _tags.Count Then Return String.Empty
            Return _tags(_selectedIndex)
        End Get
    End Property

    Public Function SetTags(tags As IEnumerable(Of String)) As DRAVOLIOTagInput
        ' A running selection move is cut and reset first, because the indices it animates between
        ' belong to the old list.
        StopTagInputSelectionMotion(True)
        _tags.Clear()
        _pendingInput = String.Empty
        If tags IsNot Nothing Then
            For Each item In tags
                ' Empty or whitespace entries and case-insensitive duplicates are skipped, and the
                ' loop stops once 64 tags are kept, so later items are dropped without notice.
                Dim normalized = NormalizeTagText(item)
                If normalized.Length = 0 Then Continue For
                If ContainsTag(normalized) Then Continue For
                _tags.Add(normalized)
                If _tags.Count >= 64 Then Exit For
            Next
        End If

        ' The previous selection index survives when still in range; otherwise it is clamped to
        ' the last tag or cleared when the list is empty.
        NormalizeSelectionAfterCollectionChange()
        ResetPointerState()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.SetTags")
        RaiseTagsChangedSafe()
        InvalidateVisual()
        Return Me
    End Function

    Public Function AddTag(text As String) As DRAVOLIOTagInput
        Dim normalized = NormalizeTagText(text)
        ' Pending typed text is discarded. When the add fails (empty, duplicate or at capacity)
        ' but pending text was visible, a refresh is still needed because the pending chip
        ' disappears; a successful add refreshes inside TryAddTagInternal.
        Dim hadPendingInput = _pendingInput.Length > 0
        _pendingInput = String.Empty
        If Not TryAddTagInternal(normalized, "DRAVOLIOTagInput.AddTag") AndAlso hadPendingInput Then
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.AddTag")
            InvalidateVisual()
        End If
        Return Me
    End Function

    Public Function RemoveTag(text As String) As DRAVOLIOTagInput
        Dim normalized = NormalizeTagText(text)
        If normalized.Length = 0 Then Return Me

        ' Matching ignores case with an ordinal comparison, and only the first match is removed.
        For i = 0 To _tags.Count - 1
            If String.Equals(_tags(i), normalized, StringComparison.OrdinalIgnoreCase) Then
                Return RemoveTagAt(i)
            End If
        Next
        Return Me
    End Function

    Public Function RemoveTagAt(index As Integer) As DRAVOLIOTagInput
        ' Out-of-range indices return without raising any event.
        If index < 0 OrElse index >= _tags.Count Then Return Me

        ' Snapshot the pre-mutation selection before
        ' NormalizeSelectionAfterCollectionChange() collapses or clamps the index.
        Dim previousIndex = _selectedIndex

        ' Removing an earlier tag shifts the selected index down, so the same tag stays selected.
        ' Otherwise it is only clamped, so removing the last tag while it is selected moves the
        ' selection to the new last tag.
        _tags.RemoveAt(index)
        ' Example: five tags with index 3 selected; removing index 1 shifts the selection to 2,
        ' while removing index 3 itself leaves 3, which now names the following tag.
        If index < _selectedIndex Then _selectedIndex -= 1
        NormalizeSelectionAfterCollectionChange()
        ' The move runs from the snapshot slot to the new slot, both looked up in the rects of the
        ' next render; when removal empties the list the new index is -1 and no move starts.
        StartTagInputSelectionMotion(previousIndex, _selectedIndex)
        ResetPointerState()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.RemoveTagAt")
        RaiseTagsChangedSafe()
        RaiseSelectedIndexChangedSafe()
        InvalidateVisual()
        Return Me
    End Function

    Public Function ClearTags() As DRAVOLIOTagInput
        ' An empty list returns early, so clearing it again raises no events.
        If _tags.Count = 0 Then Return Me
        StopTagInputSelectionMotion(True)

        _tags.Clear()
        _selectedIndex = -1
        _pendingInput = String.Empty
        ResetPointerState()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.ClearTags")
        RaiseTagsChangedSafe()
        RaiseSelectedIndexChangedSafe()
        InvalidateVisual()
        Return Me
    End Function

    Public Function GetTagText(index As Integer) As String
        If index < 0 OrElse index >= _tags.Count Then Return String.Empty
        Return _tags(index)
    End Function

    ''' <summary>
    ''' The With methods return the control for chaining and go through the same setters as the
    ''' properties.
    ''' </summary>
    Public Function WithSelectedIndex(index As Integer) As DRAVOLIOTagInput
        SelectedIndex = index
        Return Me
    End Function

    Public Function WithPlaceholder(text As String) As DRAVOLIOTagInput
        Placeholder = text
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTagInput
        SetSize(sizeIntent)
        Return Me
    End Function
#End Region

    ''' <summary>
    ''' Both layout-participant sizes come from one intrinsic measurement; a missing measure context
    ''' falls back to default size metrics.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' The plan is created with a 720 DIP measure width, and the tags are then wrapped against
        ' the plan's preferred maximum width.
        Dim plan = DRAVOLIOTagInputLayoutPlan.CreateForMeasure(sizeContext, 720.0F, intent)
        Dim measuredDip = MeasureTagsDip(sizeContext, plan, plan.PreferredMaxWidthDip)
        ' The desired width is the wrapped content width clamped into the preferred min/max range,
        ' and the height into MinHeightDip..MaxMeasuredHeightDip; e.g. content 40 DIP wide with a
        ' preferred minimum of 120 reports 120.
        Dim desiredWidth = Math.Max(plan.PreferredMinWidthDip, Math.Min(plan.PreferredMaxWidthDip, measuredDip.Width))
        Dim desiredHeight = Math.Max(plan.MinHeightDip, Math.Min(plan.MaxMeasuredHeightDip, measuredDip.Height))
        Dim desiredDip As New SKSize(desiredWidth, desiredHeight)
        Dim minDip As New SKSize(plan.MinWidthDip, plan.MinHeightDip)
        Dim padding As New DRAVOLIOLayoutInset(plan.PaddingHorizontalDip, plan.PaddingVerticalDip, plan.PaddingHorizontalDip, plan.PaddingVerticalDip)
        ' Width has no upper bound while height is capped at MaxMeasuredHeightDip, and the plan's
        ' horizontal and vertical padding is reported on both sides.
        Return DRAVOLIOSizeResolver.FromMeasured(
            desiredDip,
            minDip,
            New SKSize(Single.PositiveInfinity, plan.MaxMeasuredHeightDip),
            intent,
            sizeContext,
            True,
            True,
            padding,
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOLayoutInset.Empty,
            False)
    End Function

    Private Function MeasureTagsDip(context As DRAVOLIOSizeContext, plan As DRAVOLIOTagInputLayoutPlan, maxWidthDip As Single) As SKSize
        Dim layoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.CreateForMeasure(context, maxWidthDip, SizeIntent))
        ' With no tags and no pending text the size is the placeholder width plus padding, at
        ' least MinWidthDip, on a single row of MinHeightDip.
        If _tags.Count = 0 AndAlso _pendingInput.Length = 0 Then
            Dim placeholderWidth = MeasureTextDip(context, _placeholder)
            Return New SKSize(Math.Max(layoutPlan.MinWidthDip, placeholderWidth + layoutPlan.PaddingHorizontalDip * 2.0F), layoutPlan.MinHeightDip)
        End If

        ' Each line starts at the two horizontal paddings so its width compares directly with
        ' widthLimit, which never drops below MinWidthDip.
        Dim widthLimit = Math.Max(layoutPlan.MinWidthDip, maxWidthDip)
        Dim lineWidth = layoutPlan.PaddingHorizontalDip * 2.0F
        Dim maxLineWidth = lineWidth
        Dim lineCount As Integer = 1
        ' Chips wrap in list order and the pending text counts as one more chip after them, the
        ' same order DrawTags uses.
        For Each itemText In _tags
            ApplyMeasuredChipWidth(context, layoutPlan, itemText, widthLimit, lineWidth, maxLineWidth, lineCount)
        Next
        If _pendingInput.Length > 0 Then
            ApplyMeasuredChipWidth(context, layoutPlan, _pendingInput, widthLimit, lineWidth, maxLineWidth, lineCount)
        End If

        maxLineWidth = Math.Max(maxLineWidth, lineWidth)
        ' Rows stack with gaps between them, e.g. two rows of 24 with a 6 gap and 4 vertical
        ' padding give 8 + 48 + 6 = 62.
        Dim desiredHeight = layoutPlan.PaddingVerticalDip * 2.0F + lineCount * layoutPlan.TagHeightDip +
                (lineCount - 1) * layoutPlan.RowGapDip
        ' Width is capped at widthLimit because a single oversized chip can push a line past it.
        Return New SKSize(Math.Min(widthLimit, maxLineWidth), desiredHeight)
    End Function

    Private Sub ApplyMeasuredChipWidth(context As DRAVOLIOSizeContext,
                                       plan As DRAVOLIOTagInputLayoutPlan,
                                       text As String,
                                       widthLimit As Single,
                                       ByRef lineWidth As Single,
                                       ByRef maxLineWidth As Single,
                                       ByRef lineCount As Integer)
        Dim chipWidth = MeasureChipWidthDip(context, plan, text)
        Dim lineStartWidth = plan.PaddingHorizontalDip * 2.0F
        ' The first chip on a line adds no gap. Example with 8 padding per side (line start 16),
        ' limit 100, gap 4 and two 50-wide chips: the first gives 66, the second would give 120,
        ' so a new line starts at 66 and the first line's 66 goes into maxLineWidth.
        Dim prospectiveWidth = If(lineWidth <= lineStartWidth, lineWidth + chipWidth, lineWidth + plan.TagGapDip + chipWidth)
        ' A chip on an empty line does not wrap even when wider than the limit, so an oversized
        ' chip takes a row of its own instead of opening endless new lines.
        If prospectiveWidth > widthLimit AndAlso lineWidth > lineStartWidth Then
            maxLineWidth = Math.Max(maxLineWidth, lineWidth)
            lineCount += 1
            lineWidth = lineStartWidth + chipWidth
            Return
        End If
        lineWidth = prospectiveWidth
    End Sub

    Private Function MeasureChipWidthDip(context As DRAVOLIOSizeContext, plan As DRAVOLIOTagInputLayoutPlan, text As String) As Single
        Dim layoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.CreateForMeasure(context, 720.0F, SizeIntent))
        ' Text width is clamped to between 1 and TagTextMaxWidthDip before padding, the remove gap
        ' and the remove glyph width are added, and the chip never goes below TagMinWidthDip.
        Dim textWidth = Math.Min(layoutPlan.TagTextMaxWidthDip, Math.Max(1.0F, MeasureTextDip(context, text)))
        Return Math.Max(layoutPlan.TagMinWidthDip, textWidth + layoutPlan.TagPaddingHorizontalDip * 2.0F + layoutPlan.TagRemoveGapDip + layoutPlan.TagRemoveWidthDip)
    End Function

    Private Shared Function MeasureTextDip(context As DRAVOLIOSizeContext, text As String) As Single
        ' Measures in the Small text style on one unbounded line, the same style the chips are
        ' drawn with.
        Return DRAVOLIOLayoutTextMeasureGateway.Measure(
            context?.IntegrationContext,
            If(text, String.Empty),
            DRAVOLIOTextStyle.Small,
            Single.PositiveInfinity,
            False).Size.Width
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        ' When the canvas or context is missing or the bounds are 1 px or less, nothing is drawn
        ' and the saved rects keep their previous values.
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
        _contract.AssertConsumable()

        Dim plan = DRAVOLIOTagInputLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
        _lastLayoutPlan = plan
        Dim dpi = plan.Dpi
        Dim boundsPx = PixelSnap.SnapRect(pixelBounds, dpi)
        Dim radiusPx = PixelSnap.SafeRadius(plan.RadiusPx)
        DrawSurface(canvas, ctx, boundsPx, radiusPx, plan)

        Dim contentPx = plan.ResolveContentBounds(boundsPx)
        ' When padding leaves no usable content area the saved rects are cleared, so clicks hit
        ' nothing.
        If contentPx.IsEmpty OrElse contentPx.Width <= 1.0F OrElse contentPx.Height <= 1.0F Then
            _lastTagRects = Array.Empty(Of SKRect)()
            _lastPendingInputRect = New SKRect(0.0F, 0.0F, 0.0F, 0.0F)
            Return
        End If

        ' The placeholder path also clears the saved rects, so no stale chip stays hittable after
        ' the list empties.
        If _tags.Count = 0 AndAlso _pendingInput.Length = 0 Then
            _lastTagRects = Array.Empty(Of SKRect)()
            _lastPendingInputRect = New SKRect(0.0F, 0.0F, 0.0F, 0.0F)
            DrawPlaceholder(canvas, ctx, contentPx, plan)
            Return
        End If

        DrawTags(canvas, ctx, contentPx, plan)
        ' The capacity hint is drawn right-aligned over the same content area, after the chips.
        DrawCapacityHint(canvas, ctx, contentPx, plan)
    End Sub

    Private Sub DrawSurface(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, radius As Single, plan As DRAVOLIOTagInputLayoutPlan)
        Dim accent = ResolveAccentColor(ctx)
        ' Fill alpha is 28 when enabled and 92 when disabled; the border is the accent at alpha
        ' 48, stroked at the plan's focus-stroke width, or one DPI-scaled pixel without a plan.
        Dim fillColor = ResolveSurfaceColor(ctx).WithAlpha(If(Enabled, CByte(28), CByte(92)))
        Dim borderColor = accent.WithAlpha(48)
        Dim focusStrokePx = If(plan Is Nothing, Math.Max(1.0F, PixelSnap.SafeDpi(ctx.Dpi)), plan.FocusStrokePx)
        Using fillPaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = fillColor
        }
            canvas.DrawRoundRect(bounds, radius, radius, fillPaint)
        End Using
        Using strokePaint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = focusStrokePx,
            .Color = borderColor
        }
            canvas.DrawRoundRect(bounds, radius, radius, strokePaint)
        End Using
    End Sub

    Private Sub DrawPlaceholder(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIOTagInputLayoutPlan)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _placeholder, content,
                 If(plan Is Nothing, PixelSnap.SafeDpi(ctx.Dpi), plan.MetricDpi),
                 DRAVOLIOTextStyle.Small,
                 ResolveMutedTextColor(ctx).WithAlpha(If(Enabled, CByte(142), CByte(92))),
                 TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawCapacityHint(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, plan As DRAVOLIOTagInputLayoutPlan)
        ' Shown only at the 64-tag cap, and a plan can hide it.
        If _tags.Count < 64 Then Return
        If plan IsNot Nothing AndAlso plan.HideCapacityHint Then Return
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Maximum tags reached", bounds,
                 If(plan Is Nothing, PixelSnap.SafeDpi(ctx.Dpi), plan.MetricDpi),
                 DRAVOLIOTextStyle.Tiny,
                 ResolveMutedTextColor(ctx).WithAlpha(CByte(168)),
                 TypographyTextPrimitives.TextAlign.Right, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawTags(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, plan As DRAVOLIOTagInputLayoutPlan)
        Dim rects As New List(Of SKRect)()
        ' Without a given plan, one is built from the content rect alone, with no theme context.
        Dim layoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.Create(CType(Nothing, DRAVOLIOThemeContext), content, SizeIntent))
        Dim dpi = layoutPlan.Dpi
        ' The direction is stored so the Left and Right keys later follow the visual order as last
        ' drawn.
        Dim renderRtl = ResolveRightToLeft()
        _lastRenderedRtl = renderRtl
        Dim cursorX = If(renderRtl, content.Right, content.Left)
        Dim cursorY = content.Top
        Dim bottom = content.Bottom

        For i = 0 To _tags.Count - 1
            ' Chip width is clamped between TagMinWidthPx and TagTotalMaxWidthPx.
            Dim chipWidth = Math.Min(layoutPlan.TagTotalMaxWidthPx, Math.Max(layoutPlan.TagMinWidthPx, MeasureChipWidthPx(ctx, layoutPlan, _tags(i))))
            If renderRtl Then
                ' A row breaks only when the chip would cross the edge and the cursor is not
                ' already at the row start, so an oversized chip sits alone on its row; RTL
                ' mirrors this from the right edge.
                If cursorX - chipWidth < content.Left AndAlso cursorX < content.Right Then
                    cursorY += layoutPlan.TagHeightPx + layoutPlan.RowGapPx
                    cursorX = content.Right
                End If
            ElseIf cursorX + chipWidth > content.Right AndAlso cursorX > content.Left Then
                cursorY += layoutPlan.TagHeightPx + layoutPlan.RowGapPx
                cursorX = content.Left
            End If

            ' Layout stops at the first chip whose row would pass the bottom, with 0.5 px
            ' tolerance; exiting rather than skipping keeps rect i matched to tag i, so later tags
            ' are neither drawn nor hittable.
            If cursorY + layoutPlan.TagHeightPx > bottom + 0.5F Then Exit For
            Dim chipBounds As SKRect
            If renderRtl Then
                chipBounds = New SKRect(cursorX - chipWidth, cursorY, cursorX, cursorY + layoutPlan.TagHeightPx)
                cursorX = chipBounds.Left - layoutPlan.TagGapPx
            Else
                chipBounds = New SKRect(cursorX, cursorY, cursorX + chipWidth, cursorY + layoutPlan.TagHeightPx)
                cursorX = chipBounds.Right + layoutPlan.TagGapPx
            End If
            DrawTag(canvas, ctx, chipBounds, _tags(i), i, layoutPlan, renderRtl)
            rects.Add(chipBounds)
        Next

        ' The rects are saved before the overlay because the overlay reads them, and the overlay
        ' comes after every chip so the capsule paints on top.
        _lastTagRects = rects.ToArray()
        DrawTagInputSelectionMotionOverlay(canvas, ctx, layoutPlan)

        ' The pending chip continues from the same cursor as one more chip after the last tag and
        ' wraps by the same rule; when its row does not fit it is not drawn and its rect stays
        ' empty.
        _lastPendingInputRect = New SKRect(0.0F, 0.0F, 0.0F, 0.0F)
        If _pendingInput.Length = 0 Then Return

        Dim pendingWidth = Math.Min(layoutPlan.TagTotalMaxWidthPx, Math.Max(layoutPlan.TagMinWidthPx,
                                   MeasureChipWidthPx(ctx, layoutPlan, _pendingInput)))
        If renderRtl Then
            If cursorX - pendingWidth < content.Left AndAlso cursorX < content.Right Then
                cursorY += layoutPlan.TagHeightPx + layoutPlan.RowGapPx
                cursorX = content.Right
            End If
        ElseIf cursorX + pendingWidth > content.Right AndAlso cursorX > content.Left Then
            cursorY += layoutPlan.TagHeightPx + layoutPlan.RowGapPx
            cursorX = content.Left
        End If

        If cursorY + layoutPlan.TagHeightPx <= bottom + 0.5F Then
            Dim pendingBounds As SKRect
            If renderRtl Then
                pendingBounds = New SKRect(cursorX - pendingWidth, cursorY, cursorX, cursorY + layoutPlan.TagHeightPx)
            Else
                pendingBounds = New SKRect(cursorX, cursorY, cursorX + pendingWidth, cursorY + layoutPlan.TagHeightPx)
            End If
            _lastPendingInputRect = pendingBounds
            DrawPendingInputChip(canvas, ctx, pendingBounds, layoutPlan, renderRtl)
        End If
    End Sub

    Private Function MeasureChipWidthPx(ctx As DRAVOLIOThemeContext, plan As DRAVOLIOTagInputLayoutPlan, text As String) As Single
        Dim layoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.Create(ctx, SKRect.Empty, SizeIntent))
        ' Same formula as MeasureChipWidthDip, but in pixels from the theme typography.
        Dim textWidth = MeasureTextWidthPx(ctx, text)
        textWidth = Math.Min(layoutPlan.TagTextMaxWidthPx, Math.Max(1.0F, textWidth))
        Return Math.Max(layoutPlan.TagMinWidthPx, textWidth + layoutPlan.TagPaddingHorizontalPx * 2.0F + layoutPlan.TagRemoveGapPx + layoutPlan.TagRemoveWidthPx)
    End Function

    Private Sub DrawTag(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, text As String, index As Integer, plan As DRAVOLIOTagInputLayoutPlan, isRtl As Boolean)
        Dim layoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.Create(ctx, bounds, SizeIntent))
        Dim dpi = layoutPlan.Dpi
        Dim boundsPx = PixelSnap.SnapRect(bounds, dpi)
        Dim selected = index = _selectedIndex
        ' During a selection move the newly selected chip suppresses its static
        ' selected fill here; the overlay draws the moving fill and stroke instead.
        If selected AndAlso ShouldSuppressTagInputSelectionFill(index) Then selected = False
        Dim hovered = index = _hoverIndex
        Dim pressed = index = _pressedIndex
        ' Priority is pressed 76, then hover 54, then selected 95, otherwise 34, so a hovered
        ' selected chip shows the hover alpha; a disabled control uses 92 for every chip.
        Dim alpha As Byte = 34
        If pressed Then
            alpha = 76
        ElseIf hovered Then
            alpha = 54
        ElseIf selected Then
            alpha = 95
        End If

        Dim radiusPx = PixelSnap.SafeRadius(layoutPlan.TagRadiusPx)
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolveAccentColor(ctx).WithAlpha(If(Enabled, alpha, CByte(92)))
        }
            canvas.DrawRoundRect(boundsPx, radiusPx, radiusPx, paint)
        End Using

        Dim removeWidth = layoutPlan.TagRemoveWidthPx
        Dim removeGap = layoutPlan.TagRemoveGapPx
        Dim removeBounds As SKRect
        Dim textBounds As SKRect
        ' The remove area is mirrored: in RTL it sits at the left padding with the text to its
        ' right, otherwise at the right padding with the text to its left, separated by the remove
        ' gap.
        If isRtl Then
            removeBounds = New SKRect(
                boundsPx.Left + layoutPlan.TagPaddingHorizontalPx,
                boundsPx.Top,
                boundsPx.Left + layoutPlan.TagPaddingHorizontalPx + removeWidth,
                boundsPx.Bottom)
            textBounds = New SKRect(
                removeBounds.Right + removeGap,
                boundsPx.Top,
                boundsPx.Right - layoutPlan.TagPaddingHorizontalPx,
                boundsPx.Bottom)
        Else
            removeBounds = New SKRect(
                boundsPx.Right - layoutPlan.TagPaddingHorizontalPx - removeWidth,
                boundsPx.Top,
                boundsPx.Right - layoutPlan.TagPaddingHorizontalPx,
                boundsPx.Bottom)
            textBounds = New SKRect(
                boundsPx.Left + layoutPlan.TagPaddingHorizontalPx,
                boundsPx.Top,
                removeBounds.Left - removeGap,
                boundsPx.Bottom)
        End If

        ' Chip text is left-aligned in both directions; the pending chip below switches to right
        ' alignment in RTL.
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textBounds, layoutPlan.MetricDpi, DRAVOLIOTextStyle.Small,
                 ResolvePrimaryTextColor(ctx).WithAlpha(If(Enabled, CByte(226), CByte(92))),
                 TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        ' The remove glyph is centered in the remove area at a lighter alpha than the text.
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "×", removeBounds, layoutPlan.MetricDpi, DRAVOLIOTextStyle.Small,
                 ResolvePrimaryTextColor(ctx).WithAlpha(If(Enabled, CByte(182), CByte(92))),
                 TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawPendingInputChip(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, plan As DRAVOLIOTagInputLayoutPlan, isRtl As Boolean)
        Dim layoutPlan = If(plan, DRAVOLIOTagInputLayoutPlan.Create(ctx, bounds, SizeIntent))
        Dim dpi = layoutPlan.Dpi
        Dim boundsPx = PixelSnap.SnapRect(bounds, dpi)
        Dim radiusPx = PixelSnap.SafeRadius(layoutPlan.TagRadiusPx)
        ' The pending chip is faint (alpha 24) with no remove area, and its text spans the chip
        ' minus padding on both sides.
        Using paint As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = ResolveAccentColor(ctx).WithAlpha(If(Enabled, CByte(24), CByte(92)))
        }
            canvas.DrawRoundRect(boundsPx, radiusPx, radiusPx, paint)
        End Using

        Dim textBounds = New SKRect(
            boundsPx.Left + layoutPlan.TagPaddingHorizontalPx,
            boundsPx.Top,
            boundsPx.Right - layoutPlan.TagPaddingHorizontalPx,
            boundsPx.Bottom)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _pendingInput, textBounds, layoutPlan.MetricDpi, DRAVOLIOTextStyle.Small,
                 ResolvePrimaryTextColor(ctx).WithAlpha(If(Enabled, CByte(185), CByte(92))),
                 If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                 False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        ' Hover only invalidates when the chip under the pointer changes; -1 means no chip.
        Dim index = HitIndex(ptPx)
        If index = _hoverIndex Then Return
        _hoverIndex = index
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> MouseButtons.Left Then Return False
        ' Focus is requested for any left press, even on empty space, so typing can start after
        ' clicking anywhere in the control.
        RequestFocus()
        Dim hit = HitIndex(ptPx)
        _pressedIndex = hit
        _hoverIndex = hit
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> MouseButtons.Left Then Return False
        Dim pressed = _pressedIndex
        _pressedIndex = -1
        Dim hit = HitIndex(ptPx)
        ' A selection is made only when the release lands on the chip that was pressed; a drag off
        ' the chip or a press on empty space just clears the pressed state, and the left button is
        ' consumed either way.
        If pressed >= 0 AndAlso pressed = hit Then
            SetSelectedIndexInternal(hit, True)
            InvalidateVisual()
            Return True
        End If
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ' Skips the repaint when no hover or press state is set.
        If _hoverIndex = -1 AndAlso _pressedIndex = -1 Then Return
        ResetPointerState()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        ResetPointerState()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Losing host focus clears hover and press, so no chip stays highlighted.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        ResetPointerState()
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        ' A disabled control leaves every key unhandled.
        If Not Enabled Then Return False

        Select Case keyCode
            ' Tab and Enter are handled only when non-blank pending text exists; otherwise they
            ' fall through and return False. Escape likewise only acts on pending text.
            Case Keys.Tab, Keys.Enter
                If CommitPendingInput() Then Return True
            Case Keys.Escape
                If ClearPendingInput() Then Return True
            Case Keys.Left
                ' Arrow direction follows the last rendered layout: in RTL, Left moves to a higher
                ' index because later chips sit further left.
                MoveSelection(If(_lastRenderedRtl, 1, -1))
                Return True
            Case Keys.Right
                MoveSelection(If(_lastRenderedRtl, -1, 1))
                Return True
            Case Keys.Home
                ' Home and End go through NormalizeIndex, so with no tags they leave the selection
                ' at -1.
                SetSelectedIndexInternal(0, True)
                Return True
            Case Keys.End
                SetSelectedIndexInternal(_tags.Count - 1, True)
                Return True
            Case Keys.Back, Keys.Delete
                ' Backspace and Delete first trim the last pending character, then, with no
                ' pending text, remove the selected tag; with neither they return False.
                If RemovePendingInputCharacter() Then Return True
                If _selectedIndex >= 0 Then
                    RemoveTagAt(_selectedIndex)
                    Return True
                End If
        End Select

        Return False
    End Function

    Protected Overrides Function OnTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
        If Not Enabled Then Return False
        If String.IsNullOrEmpty(text) Then Return False

        RequestFocus()
        ' Each character of the input string is routed through ApplyPendingTextInput.
        Return ApplyPendingTextInput(text)
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        ' Both focus checks defer to the composite focus policy with the type contract and the
        ' current visibility and enablement.
        Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
    End Function

    Protected Overrides Function WantsPointerFocus() As Boolean
        Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, True)
    End Function

    Private Function ApplyPendingTextInput(text As String) As Boolean
        Dim changed As Boolean = False
        ' Characters are handled in order, so "ab,cd" commits "ab" as a tag and leaves "cd"
        ' pending. Other control characters are dropped, and characters past the 96 limit leave
        ' the text unchanged and do not count as a change.
        For Each ch In text
            If IsCommitCharacter(ch) Then
                If CommitPendingInput() Then changed = True
            ElseIf Not Char.IsControl(ch) Then
                Dim nextValue = NormalizePendingInput(_pendingInput & ch.ToString())
                If String.Equals(_pendingInput, nextValue, StringComparison.Ordinal) Then Continue For
                _pendingInput = nextValue
                changed = True
            End If
        Next
        ' One refresh covers the whole string; a commit has already refreshed through
        ' TryAddTagInternal.
        If changed Then
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.PendingInput")
            InvalidateVisual()
        End If
        Return changed
    End Function

    Private Function CommitPendingInput() As Boolean
        ' Returns True whenever there was non-blank pending text, even if the add is rejected as a
        ' duplicate or over the cap; the text is discarded either way. Whitespace-only pending
        ' text is kept and False is returned.
        Dim normalized = NormalizeTagText(_pendingInput)
        If normalized.Length = 0 Then Return False
        _pendingInput = String.Empty
        If Not TryAddTagInternal(normalized, "DRAVOLIOTagInput.CommitPendingInput") Then
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.CommitPendingInput")
            InvalidateVisual()
        End If
        Return True
    End Function

    Private Function ClearPendingInput() As Boolean
        If _pendingInput.Length = 0 Then Return False
        _pendingInput = String.Empty
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.ClearPendingInput")
        InvalidateVisual()
        Return True
    End Function

    Private Function RemovePendingInputCharacter() As Boolean
        If _pendingInput.Length = 0 Then Return False
        _pendingInput = _pendingInput.Substring(0, _pendingInput.Length - 1)
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOTagInput.PendingBackspace")
        InvalidateVisual()
        Return True
    End Function

    Private Shared Function IsCommitCharacter(ByVal ch As Char) As Boolean
        ' Commit characters are CR, LF, tab, comma and semicolon; they end the pending text
        ' instead of being appended to it.
        Return ch = ControlChars.Cr OrElse ch = ControlChars.Lf OrElse ch = ControlChars.Tab OrElse ",;".IndexOf(ch) >= 0
    End Function

    Private Shared Function NormalizePendingInput(ByVal value As String) As String
        ' Line breaks are removed and the text is cut to 96 characters; unlike NormalizeTagText it
        ' is not trimmed, so spaces can be typed between words.
        Dim normalized = (If(value, String.Empty)).Replace(vbCr, String.Empty).Replace(vbLf, String.Empty)
        If normalized.Length > 96 Then normalized = normalized.Substring(0, 96)
        Return normalized
    End Function

    Private Function TryAddTagInternal(normalized As String, layoutReason As String) As Boolean
        ' The text is normalized again so raw text from any caller is handled alike; a rejection
        ' leaves the selection untouched and raises no events.
        normalized = NormalizeTagText(normalized)
        If normalized.Length = 0 Then Return False
        If _tags.Count >= 64 Then Return False
        If ContainsTag(normalized) Then Return False

        Dim previousIndex = _selectedIndex
        _tags.Add(normalized)
        ' A newly added tag becomes the selection, and the motion runs from the old selection to
        ' it; from no selection (-1) nothing animates.
        _selectedIndex = _tags.Count - 1
        StartTagInputSelectionMotion(previousIndex, _selectedIndex)
        RequestSizeLayoutRefreshForSizeAffectingChange(layoutReason)
        RaiseTagsChangedSafe()
        RaiseSelectedIndexChangedSafe()
        InvalidateVisual()
        Return True
    End Function

    Private Function ContainsTag(text As String) As Boolean
        For Each item In _tags
            ' The duplicate check ignores case using the current culture.
            If String.Equals(item, text, StringComparison.CurrentCultureIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Shared Function NormalizeTagText(value As String) As String
        Dim normalized = (If(value, String.Empty)).Trim()
        ' Trimmed first, then cut to 96 characters, so the limit counts only visible content.
        If normalized.Length > 96 Then normalized = normalized.Substring(0, 96)
        Return normalized
    End Function

    Private Shared Function NormalizePlaceholder(value As String) As String
        Dim normalized = (If(value, String.Empty)).Trim()
        If normalized.Length = 0 Then Return "Add tags"
        If normalized.Length > 96 Then normalized = normalized.Substring(0, 96)
        Return normalized
    End Function

    Private Sub MoveSelection(delta As Integer)
        If _tags.Count <= 0 Then Return
        ' With no selection, a forward step starts from -1 and a backward step from Count, so
        ' Right selects index 0 and Left the last tag, e.g. 4 tags and delta -1 give 4 - 1 = 3.
        ' Results clamp at the ends instead of wrapping.
        Dim targetIndex = (If(_selectedIndex < 0, If(delta >= 0, -1, _tags.Count), _selectedIndex)) + delta
        If targetIndex < 0 Then targetIndex = 0
        If targetIndex >= _tags.Count Then targetIndex = _tags.Count - 1
        SetSelectedIndexInternal(targetIndex, True)
    End Sub

    Private Sub SetSelectedIndexInternal(value As Integer, raiseChanged As Boolean)
        Dim normalizedIndex = NormalizeIndex(value)
        ' An unchanged index returns early, so a repeated value starts no motion and raises no
        ' event.
        If _selectedIndex = normalizedIndex Then Return
        ' Snapshot the previous selection, update, then start the motion toward the
        ' newly selected chip.
        Dim previousIndex = _selectedIndex
        _selectedIndex = normalizedIndex
        StartTagInputSelectionMotion(previousIndex, normalizedIndex)
        If raiseChanged Then RaiseSelectedIndexChangedSafe()
        InvalidateVisual()
    End Sub

    Private Function NormalizeIndex(value As Integer) As Integer
        ' Any negative value means no selection; values past the end clamp to the last tag instead
        ' of being rejected.
        If _tags.Count <= 0 Then Return -1
        If value < 0 Then Return -1
        If value >= _tags.Count Then Return _tags.Count - 1
        Return value
    End Function

    Private Sub NormalizeSelectionAfterCollectionChange()
        ' Only clamps from above; a valid index or -1 stays as it is.
        If _tags.Count <= 0 Then
            _selectedIndex = -1
        ElseIf _selectedIndex >= _tags.Count Then
            _selectedIndex = _tags.Count - 1
        End If
    End Sub

    Private Sub ResetPointerState()
        _hoverIndex = -1
        _pressedIndex = -1
    End Sub

    Private Function HitIndex(ptPx As SKPoint) As Integer
        ' Tests the chips in order against the last render's rects and returns -1 outside all of
        ' them, including over the pending chip, which is not in that array.
        If _lastTagRects Is Nothing Then Return -1
        For i = 0 To _lastTagRects.Length - 1
            If _lastTagRects(i).Contains(ptPx.X, ptPx.Y) Then Return i
        Next
        Return -1
    End Function

    Private Shared Function ResolveRightToLeft() As Boolean
        ' Read on each render from the current localization culture.
        Return DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

End Class
End Namespace
