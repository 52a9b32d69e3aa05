' Draws a card-style bar with a title, an optional saved-view pill, a Clear all button, a wrapping
' set of removable filter chips and a summary footer, and turns pointer input on those parts into
' filter removals. Filters live in a private list capped at 32 entries, and only AddFilter,
' RemoveFilterAt and ClearFilters change it. Each of the three starts a short pulse animation,
' requests a size layout refresh, repaints and raises AppliedFiltersChanged. Render rebuilds the
' Clear all rectangle and the list of chip close-button rectangles on each paint, and the mouse
' handlers test only against those stored rectangles, so hit testing follows the last painted
' frame. Pointer state is kept in a hover index, a pressed index and two Clear all flags, with -1
' meaning no chip.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    Public NotInheritable Class DRAVOLIOAppliedFiltersBar
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance. Render passes it to the
        ''' card-surface painter.
        ''' </summary>
        Private Shared ReadOnly _Contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAppliedFiltersBar))
        Private ReadOnly _Primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Ordered filter list; a chip's position in this list is the index carried by hit entries
        ''' and removal events.
        ''' </summary>
        Private ReadOnly _Filters As New List(Of AppliedFilterState)()
        ''' <summary>
        ''' Close-button hit areas from the last DrawFilterChips pass. They are rebuilt on every
        ''' paint and cleared on removal, because removal shifts the indices they hold.
        ''' </summary>
        Private ReadOnly _ChipHits As New List(Of AppliedFilterChipHit)()

        Private _Title As String = "Applied filters"
        Private _SavedViewName As String = "Unsaved view"
        ''' <summary>
        ''' -1 means no close button is hovered; otherwise the index into _Filters whose close
        ''' button is under the pointer.
        ''' </summary>
        Private _HoverRemoveIndex As Integer = -1
        ''' <summary>
        ''' Index of the close button that received a left press, or -1. A removal happens only if
        ''' the release lands on the same close button.
        ''' </summary>
        Private _PressedRemoveIndex As Integer = -1
        Private _HoverClearAll As Boolean
        Private _PressedClearAll As Boolean
        ''' <summary>
        ''' Written by DrawHeader on each paint. It is not reset when filters are cleared, so
        ''' HitTestClearAll also checks the filter count.
        ''' </summary>
        Private _ClearAllRect As SKRect = SKRect.Empty
        Private _MutationMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' 1.0 is the resting value. A mutation animation drives it from 0 to 1, and the pulse
        ''' helpers map it to a size and alpha bump.
        ''' </summary>
        Private _MutationProgress As Single = 1.0F
        Private _HasMutationMotion As Boolean
        ''' <summary>
        ''' Set once by Dispose so that later mutations do not start new animation runners.
        ''' </summary>
        Private _DisposedLocal As Boolean

        ''' <summary>
        ''' Sets the private fields directly through the object initializer instead of the property
        ''' setters, so creation raises no change event and requests no layout or repaint. Both
        ''' values still pass through the same normalization the setters use.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing, Optional savedViewName As String = Nothing) As DRAVOLIOAppliedFiltersBar
            Return New DRAVOLIOAppliedFiltersBar() With {
                ._Title = DRAVOLIOAppliedFiltersBarPolicy.NormalizeTitle(title),
                ._SavedViewName = DRAVOLIOAppliedFiltersBarPolicy.NormalizeSavedViewName(savedViewName)
            }
        End Function

        ''' <summary>
        ''' Raised after any title, saved-view name or filter-list change that actually alters
        ''' state.
        ''' </summary>
        Public Event AppliedFiltersChanged As EventHandler
        ''' <summary>
        ''' Raised only for removals made through a chip's close button, after the filter has
        ''' already left the list.
        ''' </summary>
        Public Event FilterRemoveRequested As EventHandler(Of DRAVOLIOAppliedFilterRemoveRequestedEventArgs)

        Public Property Title As String
            Get
                Return Me._Title
            End Get
            Set(value As String)
                ' Normalizing before comparing means that assigning a value which normalizes to
                ' the current title is a no-op and raises no event.
                Dim newTitle As String = DRAVOLIOAppliedFiltersBarPolicy.NormalizeTitle(value)
                If String.Equals(Me._Title, newTitle, StringComparison.Ordinal) Then
                    Return
                End If

                Me._Title = newTitle
                ' The title can change the measured size, so a layout refresh is requested here,
                ' while the saved-view setter below only repaints.
                Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppliedFiltersBar.Title")
                Me.InvalidateVisual()
                Me.RaiseAppliedFiltersChangedSafe()
            End Set
        End Property

        Public Property SavedViewName As String
            Get
                Return Me._SavedViewName
            End Get
            Set(value As String)
                Dim newSavedViewName As String = DRAVOLIOAppliedFiltersBarPolicy.NormalizeSavedViewName(value)
                If String.Equals(Me._SavedViewName, newSavedViewName, StringComparison.Ordinal) Then
                    Return
                End If

                Me._SavedViewName = newSavedViewName
                Me.InvalidateVisual()
                Me.RaiseAppliedFiltersChangedSafe()
            End Set
        End Property

        Public ReadOnly Property FilterCount As Integer
            Get
                Return Me._Filters.Count
            End Get
        End Property

        Public ReadOnly Property HasFilters As Boolean
            Get
                Return Me._Filters.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' Computed from the current count and saved-view name on each read; the footer reads it
        ''' during paint.
        ''' </summary>
        Public ReadOnly Property SummaryText As String
            Get
                Return DRAVOLIOAppliedFiltersBarPolicy.BuildSummary(Me.FilterCount, Me._SavedViewName)
            End Get
        End Property

        ''' <summary>
        ''' Out-of-range indices return an empty string instead of throwing, so callers can probe
        ''' indices freely.
        ''' </summary>
        Public Function GetFilterDisplayText(index As Integer) As String
            If index < 0 OrElse index >= Me._Filters.Count Then
                Return String.Empty
            End If

            Return Me._Filters(index).DisplayText
        End Function

        ''' <summary>
        ''' Copies the display texts into a new list, so the returned read-only view does not change
        ''' when filters are added or removed later.
        ''' </summary>
        Public Function GetFilterLabels() As IReadOnlyList(Of String)
            Dim labels As New List(Of String)()
            For Each filter As AppliedFilterState In Me._Filters
                labels.Add(filter.DisplayText)
            Next

            Return New ReadOnlyCollection(Of String)(labels)
        End Function

        ''' <summary>
        ''' Returns Me for chaining. Once 32 filters are held, further adds are dropped silently
        ''' with no animation and no event.
        ''' </summary>
        Public Function AddFilter(fieldLabel As String, operatorText As String, valueText As String) As DRAVOLIOAppliedFiltersBar
            If Me._Filters.Count >= 32 Then
                Return Me
            End If

            ' Each part is normalized before storage, and AppliedFilterState builds the chip text
            ' once from the normalized parts.
            Me._Filters.Add(New AppliedFilterState(
                DRAVOLIOAppliedFiltersBarPolicy.NormalizeFieldLabel(fieldLabel),
                DRAVOLIOAppliedFiltersBarPolicy.NormalizeOperatorText(operatorText),
                DRAVOLIOAppliedFiltersBarPolicy.NormalizeValueText(valueText)))
            Me.StartAppliedFiltersMutationMotion(DRAVOLIOMotionTokenId.ItemAdd)
            Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppliedFiltersBar.AddFilter")
            Me.InvalidateVisual()
            Me.RaiseAppliedFiltersChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' An out-of-range index is ignored without raising AppliedFiltersChanged.
        ''' </summary>
        Public Function RemoveFilterAt(index As Integer) As DRAVOLIOAppliedFiltersBar
            If index < 0 OrElse index >= Me._Filters.Count Then
                Return Me
            End If

            Me._Filters.RemoveAt(index)
            Me.StartAppliedFiltersMutationMotion(DRAVOLIOMotionTokenId.ItemRemove)
            ' Hover, pressed and hit data all refer to old indices. After RemoveAt(1) the chip
            ' that was index 2 becomes 1, so stale values would highlight or remove the wrong chip
            ' until the next paint rebuilds them.
            Me._HoverRemoveIndex = -1
            Me._PressedRemoveIndex = -1
            Me._ChipHits.Clear()
            Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppliedFiltersBar.RemoveFilterAt")
            Me.InvalidateVisual()
            Me.RaiseAppliedFiltersChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' An empty list returns early, so clearing twice raises only one change event.
        ''' </summary>
        Public Function ClearFilters() As DRAVOLIOAppliedFiltersBar
            If Me._Filters.Count = 0 Then
                Return Me
            End If

            Me._Filters.Clear()
            Me.StartAppliedFiltersMutationMotion(DRAVOLIOMotionTokenId.ItemRemove)
            Me._HoverRemoveIndex = -1
            Me._PressedRemoveIndex = -1
            Me._ChipHits.Clear()
            Me.RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAppliedFiltersBar.ClearFilters")
            Me.InvalidateVisual()
            Me.RaiseAppliedFiltersChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Chaining wrappers; they go through the property setters and keep the setters' no-op and
        ''' event rules.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOAppliedFiltersBar
            Me.Title = value
            Return Me
        End Function

        Public Function WithSavedViewName(value As String) As DRAVOLIOAppliedFiltersBar
            Me.SavedViewName = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOAppliedFiltersBar
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Runs a full intrinsic measurement and keeps only the desired size; GetMinLayoutSize
        ''' repeats the same measurement for the minimum.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Dim result As DRAVOLIOSizeResult = Me.MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return result.DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Dim result As DRAVOLIOSizeResult = Me.MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent)
            Return result.MinSize
        End Function

        ''' <summary>
        ''' Builds a measurement plan in device-independent units and reports its preferred and
        ''' minimum sizes. Width is capped at the plan's maximum while height is left unbounded, and
        ''' the plan's padding is applied as an equal inset on all four sides.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim plan As DRAVOLIOAppliedFiltersBarLayoutPlan = DRAVOLIOAppliedFiltersBarLayoutPlan.CreateForMeasure(resolvedContext, intent)
            Dim desiredSize As New SKSize(plan.PreferredWidthDip, plan.PreferredHeightDip)
            Dim minimumSize As New SKSize(plan.MinWidthDip, plan.MinHeightDip)
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minimumSize,
                New SKSize(plan.MaxWidthDip, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                False,
                New DRAVOLIOLayoutInset(plan.PaddingDip, plan.PaddingDip, plan.PaddingDip, plan.PaddingDip),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' A missing layout context falls back to the default context that EnsureContext produces
        ''' for Nothing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Paints the card, then the header, chips and footer inside the padded content area.
        ''' DrawHeader must run before any hit test because it writes _ClearAllRect, and
        ''' DrawFilterChips refills _ChipHits. Each size guard returns before drawing anything that
        ''' would be degenerate.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            ' The plan converts sizes to pixels for this DPI and these bounds; every later
            ' geometry value comes from it.
            Dim plan As DRAVOLIOAppliedFiltersBarLayoutPlan = DRAVOLIOAppliedFiltersBarLayoutPlan.Create(ctx, pixelBounds, Me.SizeIntent)
            Dim dpi As Single = plan.Dpi
            Dim controlRect As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If controlRect.Width <= 1.0F OrElse controlRect.Height <= 1.0F Then
                Return
            End If

            Me._Primitives.DrawCardSurface(canvas, ctx, controlRect, dpi, _Contract, DRAVOLIOCardVisualStyle.Secondary)

            ' Inset can yield a negative width when the padding exceeds half the control, which
            ' the following guard catches.
            Dim content As SKRect = PixelSnap.SnapRect(Inset(controlRect, plan.PaddingPx), dpi)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
                Return
            End If

            Dim isRtl As Boolean = DRAVOLIOAppliedFiltersBarPolicy.ResolveRightToLeft()
            Dim accent As SKColor = DRAVOLIOAppliedFiltersBarPolicy.ResolveAccentColor(ctx)
            Me.DrawHeader(canvas, ctx, content, plan, accent, isRtl)
            Me.DrawFilterChips(canvas, ctx, content, plan, accent, isRtl)
            Me.DrawFooter(canvas, ctx, content, plan, isRtl)
        End Sub

        Private Sub DrawHeader(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            content As SKRect,
            plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
            accent As SKColor,
            isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            ' The header is a full-width strip at the top of the content. The chip area and footer
            ' are placed relative to it and to the bottom edge.
            Dim headerRect As SKRect = New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            ' Clear all takes room only while filters exist, and the gap beside it exists only
            ' when the button does.
            Dim clearAllWidth As Single = If(Me._Filters.Count > 0, plan.ClearAllWidthPx, 0.0F)
            Dim headerGap As Single = If(clearAllWidth > 0.0F, plan.HeaderPillGapPx, 0.0F)
            ' The pill is capped at 36% of the header width. Example: a 400px header and a 180px
            ' planned pill give Math.Min(180, 144) = 144px.
            Dim savedViewWidth As Single = If(plan.HideSavedViewPill, 0.0F, Math.Min(plan.SavedViewPillWidthPx, headerRect.Width * 0.36F))
            ' pillHeight also sets the height of the Clear all button. When the saved-view pill is
            ' hidden, its zero width keeps it empty while the button keeps its height.
            Dim pillHeight As Single = plan.SavedViewPillHeightPx
            ' Centers the pills vertically in the header. Math.Max keeps the top from rising above
            ' the header when the pill is taller than the header.
            Dim pillTop As Single = headerRect.Top + Math.Max(0.0F, (headerRect.Height - pillHeight) / 2.0F)

            Dim savedViewRect As SKRect
            ' Right-to-left places Clear all at the left edge with the saved-view pill after it.
            ' Left-to-right mirrors this, with Clear all at the right edge and the pill to its
            ' left, separated by the header gap.
            If isRtl Then
                Me._ClearAllRect = If(clearAllWidth > 0.0F,
                    New SKRect(headerRect.Left, pillTop, headerRect.Left + clearAllWidth, pillTop + pillHeight),
                    SKRect.Empty)
                savedViewRect = If(savedViewWidth > 1.0F AndAlso pillHeight > 1.0F,
                    New SKRect(headerRect.Left + clearAllWidth + headerGap, pillTop, headerRect.Left + clearAllWidth + headerGap + savedViewWidth, pillTop + pillHeight),
                    SKRect.Empty)
            Else
                Me._ClearAllRect = If(clearAllWidth > 0.0F,
                    New SKRect(headerRect.Right - clearAllWidth, pillTop, headerRect.Right, pillTop + pillHeight),
                    SKRect.Empty)
                savedViewRect = If(savedViewWidth > 1.0F AndAlso pillHeight > 1.0F,
                    New SKRect(headerRect.Right - clearAllWidth - headerGap - savedViewWidth, pillTop, headerRect.Right - clearAllWidth - headerGap, pillTop + pillHeight),
                    SKRect.Empty)
            End If

            savedViewRect = PixelSnap.SnapRect(savedViewRect, dpi)
            Me._ClearAllRect = PixelSnap.SnapRect(Me._ClearAllRect, dpi)

            ' The title takes the header space on the reading side of the pill, a pill gap away
            ' from it, and clamps so its rect does not invert. With no pill, the title rect spans
            ' the full header width.
            Dim titleRect As SKRect = If(isRtl,
                New SKRect(If(savedViewRect.IsEmpty, headerRect.Left, Math.Min(savedViewRect.Right + plan.HeaderPillGapPx, headerRect.Right)), headerRect.Top, headerRect.Right, headerRect.Bottom),
                New SKRect(headerRect.Left, headerRect.Top, If(savedViewRect.IsEmpty, headerRect.Right, Math.Max(headerRect.Left, savedViewRect.Left - plan.HeaderPillGapPx)), headerRect.Bottom))

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, Me._Title, titleRect, plan.MetricDpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOAppliedFiltersBarPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            ' The pill is drawn as a translucent accent fill with a slightly stronger accent
            ' outline and the saved-view name centered inside.
            If Not savedViewRect.IsEmpty AndAlso savedViewRect.Width > 1.0F AndAlso savedViewRect.Height > 1.0F Then
                Using pill As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Color = accent.WithAlpha(36)
                    }
                    canvas.DrawRoundRect(savedViewRect, plan.ChipRadiusPx, plan.ChipRadiusPx, pill)
                End Using

                ' The stroke is at least one pixel and scales with DPI, so the outline stays
                ' visible on high-density displays.
                Using border As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, dpi),
                        .Color = accent.WithAlpha(62)
                    }
                    canvas.DrawRoundRect(savedViewRect, plan.ChipRadiusPx, plan.ChipRadiusPx, border)
                End Using

                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, Me._SavedViewName, InsetHorizontal(savedViewRect, plan.SavedViewTextInsetPx), plan.MetricDpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAppliedFiltersBarPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If

            ' The button is drawn only while filters exist, which matches the zero width given to
            ' it above.
            If Me._Filters.Count > 0 Then
                Me.DrawClearAllButton(canvas, ctx, Me._ClearAllRect, plan, accent)
            End If
        End Sub

        Private Sub DrawClearAllButton(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            rect As SKRect,
            plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
            accent As SKColor)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Return
            End If

            ' Press outranks hover, so the fill alpha is 92 while pressed, 66 while hovered and 38
            ' at rest.
            Dim fillAlpha As Byte = If(Me._PressedClearAll, CByte(92), If(Me._HoverClearAll, CByte(66), CByte(38)))
            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(fillAlpha)
                }
                ' A corner radius of half the height gives the button fully rounded ends.
                canvas.DrawRoundRect(rect, rect.Height * 0.5F, rect.Height * 0.5F, fill)
            End Using

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Clear all", InsetHorizontal(rect, plan.ClearAllTextInsetPx), plan.MetricDpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAppliedFiltersBarPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawFilterChips(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            content As SKRect,
            plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
            accent As SKColor,
            isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            ' The hit list is rebuilt from scratch on each paint, so chips that no longer fit
            ' leave no stale close targets.
            Me._ChipHits.Clear()

            ' The chip area lies between the header plus its gap and the footer. The footer gap is
            ' subtracted even when the footer is hidden.
            Dim chipAreaTop As Single = content.Top + plan.HeaderHeightPx + plan.HeaderGapPx
            Dim chipAreaBottom As Single = content.Bottom - If(plan.HideFooter, 0.0F, plan.FooterHeightPx) - plan.FooterGapPx
            Dim chipArea As New SKRect(content.Left, chipAreaTop, content.Right, chipAreaBottom)
            If chipArea.Width <= 1.0F OrElse chipArea.Height <= 1.0F Then
                Return
            End If

            ' With no filters, a muted placeholder is centered in the chip area and no hit entries
            ' are created.
            If Me._Filters.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No active filters", chipArea, plan.MetricDpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, DRAVOLIOAppliedFiltersBarPolicy.ResolveMutedTextColor(ctx).WithAlpha(132), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                Return
            End If

            If plan.MaxVisibleRows <= 0 Then
                Return
            End If

            Dim chipHeight As Single = plan.ChipHeightPx
            Dim chipGap As Single = plan.ChipGapPx
            Dim rowIndex As Integer = 0
            Dim visibleCount As Integer = 0
            ' The cursor starts at the leading edge and moves toward the trailing edge; in
            ' right-to-left mode it moves leftward from the right edge.
            Dim cursorX As Single = If(isRtl, chipArea.Right, chipArea.Left)
            For i As Integer = 0 To Me._Filters.Count - 1
                Dim displayText As String = Me._Filters(i).DisplayText
                ' Width is the estimated text width in DIP scaled to pixels, plus the close box
                ' and its gap. A chip wider than the whole area is clamped to the area width so it
                ' still fits on a row by itself.
                Dim chipWidth As Single = DRAVOLIOAppliedFiltersBarPolicy.EstimateChipWidthDip(displayText) * plan.MetricDpi + plan.ChipCloseBoxPx + plan.ChipCloseGapPx
                If chipWidth > chipArea.Width Then
                    chipWidth = chipArea.Width
                End If

                ' Wraps when the chip would cross the trailing edge. Example: area 300px, chips
                ' 120px and gap 8px: chips sit at 0 and 128, and the third chip would end at 376,
                ' so it moves to the next row. Reaching MaxVisibleRows stops placement, leaving
                ' rowIndex equal to MaxVisibleRows.
                If If(isRtl, (cursorX - chipWidth) < chipArea.Left, (cursorX + chipWidth) > chipArea.Right) Then
                    rowIndex += 1
                    If rowIndex >= plan.MaxVisibleRows Then
                        Exit For
                    End If

                    cursorX = If(isRtl, chipArea.Right, chipArea.Left)
                End If

                Dim chipTop As Single = chipArea.Top + rowIndex * (chipHeight + chipGap)
                ' If a new row would overflow the area's height, placement stops and rowIndex
                ' steps back to the last row that fit, so the overflow chip lands on a visible
                ' row.
                If chipTop + chipHeight > chipArea.Bottom Then
                    rowIndex = Math.Max(0, rowIndex - 1)
                    Exit For
                End If

                Dim chipRect As SKRect = If(isRtl,
                    New SKRect(cursorX - chipWidth, chipTop, cursorX, chipTop + chipHeight),
                    New SKRect(cursorX, chipTop, cursorX + chipWidth, chipTop + chipHeight))
                ' i is the chip's index in _Filters and is what its hit entry and any removal will
                ' refer to.
                Me.DrawChip(canvas, ctx, PixelSnap.SnapRect(chipRect, dpi), displayText, i, True, plan, accent, isRtl)
                cursorX = If(isRtl, (chipRect.Left - chipGap), (chipRect.Right + chipGap))
                visibleCount += 1
            Next

            ' When every filter was drawn, no overflow chip is needed.
            If visibleCount >= Me._Filters.Count Then
                Return
            End If

            ' The overflow chip counts the filters not drawn; for example, 5 filters with 3 drawn
            ' gives "+2 more".
            Dim moreText As String = "+" & (Me._Filters.Count - visibleCount).ToString(CultureInfo.CurrentCulture) & " more"
            Dim moreWidth As Single = DRAVOLIOAppliedFiltersBarPolicy.EstimateChipWidthDip(moreText) * plan.MetricDpi
            ' The row index is clamped to the last allowed row, because an exit by row limit
            ' leaves rowIndex one past it. The chip is anchored to the trailing edge of that row
            ' and is not removable.
            Dim moreTop As Single = chipArea.Top + Math.Min(rowIndex, Math.Max(0, plan.MaxVisibleRows - 1)) * (chipHeight + chipGap)
            Dim moreRect As SKRect = If(isRtl,
                New SKRect(chipArea.Left, moreTop, Math.Min(chipArea.Left + moreWidth, chipArea.Right), moreTop + chipHeight),
                New SKRect(Math.Max(chipArea.Right - moreWidth, chipArea.Left), moreTop, chipArea.Right, moreTop + chipHeight))
            Me.DrawChip(canvas, ctx, PixelSnap.SnapRect(moreRect, dpi), moreText, -1, False, plan, accent, isRtl)
        End Sub

        ''' <summary>
        ''' Paints one chip, animated by the mutation pulse. For removable chips it also draws the
        ''' close glyph, narrows the text rect to keep text clear of it, and records the close hit
        ''' area.
        ''' </summary>
        Private Sub DrawChip(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            rect As SKRect,
            text As String,
            filterIndex As Integer,
            removable As Boolean,
            plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
            accent As SKColor,
            isRtl As Boolean)
            Dim dpi As Single = plan.Dpi
            ' The pulse may enlarge the rect. Hit areas recorded below use the enlarged geometry
            ' of this frame.
            rect = Me.ResolveAppliedFiltersMutationChipRect(rect)

            Dim fillAlpha As Byte = 30
            If Me._HasMutationMotion Then
                ' Math.Min keeps the sum within Byte range before CByte. Example: at progress 0.5
                ' the boost is 16, so the alpha goes from 30 to 46, and to 64 if that chip's close
                ' button is also hovered.
                fillAlpha = CByte(Math.Min(255, CInt(fillAlpha) + Me.ResolveAppliedFiltersMutationAlphaBoost()))
            End If

            ' The overflow chip passes -1 with removable False, so it is never highlighted even
            ' though -1 is also the no-hover value.
            If removable AndAlso filterIndex = Me._HoverRemoveIndex Then
                fillAlpha = CByte(Math.Min(255, CInt(fillAlpha) + 18))
            End If

            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(fillAlpha)
                }
                canvas.DrawRoundRect(rect, plan.ChipRadiusPx, plan.ChipRadiusPx, fill)
            End Using

            Using border As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, dpi),
                    .Color = accent.WithAlpha(58)
                }
                canvas.DrawRoundRect(rect, plan.ChipRadiusPx, plan.ChipRadiusPx, border)
            End Using

            Dim textRect As SKRect = InsetHorizontal(rect, plan.ChipTextInsetPx)
            Dim closeRect As SKRect = SKRect.Empty
            If removable Then
                Dim closeSize As Single = plan.ChipCloseBoxPx
                ' The close box sits on the trailing side, one close gap in from the chip edge,
                ' and is vertically centered.
                Dim closeLeft As Single = If(isRtl, rect.Left + plan.ChipCloseGapPx, rect.Right - plan.ChipCloseGapPx - closeSize)
                closeRect = PixelSnap.SnapRect(New SKRect(closeLeft, rect.MidY - closeSize * 0.5F, closeLeft + closeSize, rect.MidY + closeSize * 0.5F), dpi)

                If isRtl Then
                    textRect.Left = closeRect.Right + plan.ChipCloseGapPx
                Else
                    textRect.Right = closeRect.Left - plan.ChipCloseGapPx
                End If

                DrawCloseGlyph(canvas, closeRect, plan, accent, filterIndex = Me._PressedRemoveIndex)
                ' Hit entries are added in drawing order, and HitTestClose returns the first
                ' match.
                Me._ChipHits.Add(New AppliedFilterChipHit(filterIndex, rect, closeRect))
            End If

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, plan.MetricDpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, DRAVOLIOAppliedFiltersBarPolicy.ResolvePrimaryTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Draws the close button as a filled circle with an X made of two diagonal strokes inset
        ''' by the glyph padding. The fill is stronger while pressed (96 against 58).
        ''' </summary>
        Private Shared Sub DrawCloseGlyph(canvas As SKCanvas, rect As SKRect, plan As DRAVOLIOAppliedFiltersBarLayoutPlan, accent As SKColor, pressed As Boolean)
            Dim fillAlpha As Byte = If(pressed, CByte(96), CByte(58))
            Using fill As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(fillAlpha)
                }
                canvas.DrawOval(rect, fill)
            End Using

            Dim glyphPad As Single = plan.CloseGlyphPadPx
            Using stroke As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = plan.CloseGlyphStrokePx,
                    .StrokeCap = SKStrokeCap.Round,
                    .Color = accent.WithAlpha(210)
                }
                canvas.DrawLine(rect.Left + glyphPad, rect.Top + glyphPad, rect.Right - glyphPad, rect.Bottom - glyphPad, stroke)
                canvas.DrawLine(rect.Right - glyphPad, rect.Top + glyphPad, rect.Left + glyphPad, rect.Bottom - glyphPad, stroke)
            End Using
        End Sub

        Private Sub DrawFooter(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            content As SKRect,
            plan As DRAVOLIOAppliedFiltersBarLayoutPlan,
            isRtl As Boolean)
            ' A hidden footer draws nothing; DrawFilterChips already gave its height back to the
            ' chips.
            If plan.HideFooter Then
                Return
            End If

            Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            Dim footerText As String = Me.SummaryText
            If Me._Filters.Count > 0 Then
                ' The usage hint is added only when there is something to remove or clear.
                footerText += " • remove chips or clear all"
            End If

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, footerText, footerRect, plan.MetricDpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAppliedFiltersBarPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            ' Clear all takes precedence; the chip close buttons are tested only when the pointer
            ' is not over it.
            Dim hoverClearAll As Boolean = Me.HitTestClearAll(ptPx)
            Dim hoveredClose As AppliedFilterChipHit = If(hoverClearAll, Nothing, Me.HitTestClose(ptPx))
            Dim newRemoveIndex As Integer = If(hoveredClose Is Nothing, -1, hoveredClose.FilterIndex)
            ' Repaints only when the hover target actually changed, so ordinary mouse motion
            ' causes no redraws.
            If newRemoveIndex = Me._HoverRemoveIndex AndAlso hoverClearAll = Me._HoverClearAll Then
                Return
            End If

            Me._HoverRemoveIndex = newRemoveIndex
            Me._HoverClearAll = hoverClearAll
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Only the left button is handled. A press records its target and returns True to claim
        ''' the event, while a press elsewhere returns False so it is not consumed.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> MouseButtons.Left Then
                Return False
            End If

            If Me.HitTestClearAll(ptPx) Then
                Me._PressedClearAll = True
                Me._HoverClearAll = True
                Me.InvalidateVisual()
                Return True
            End If

            Dim hitClose As AppliedFilterChipHit = Me.HitTestClose(ptPx)
            If hitClose Is Nothing Then
                Return False
            End If

            Me._PressedRemoveIndex = hitClose.FilterIndex
            Me._HoverRemoveIndex = hitClose.FilterIndex
            Me.InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> MouseButtons.Left Then
                Return False
            End If

            ' Clear all runs only if the release is still inside the button; releasing elsewhere
            ' cancels it and just repaints.
            If Me._PressedClearAll Then
                Me._PressedClearAll = False
                If Me.HitTestClearAll(ptPx) Then
                    Me.ClearFilters()
                    Return True
                End If

                Me.InvalidateVisual()
                Return False
            End If

            If Me._PressedRemoveIndex < 0 Then
                Return False
            End If

            ' The pressed index is cleared before the hit test, so every release path leaves no
            ' chip pressed.
            Dim pressedIndex As Integer = Me._PressedRemoveIndex
            Me._PressedRemoveIndex = -1

            Dim hitClose As AppliedFilterChipHit = Me.HitTestClose(ptPx)
            ' Removal requires the release over the same close button that was pressed; dragging
            ' to another chip's button removes nothing.
            If hitClose IsNot Nothing AndAlso hitClose.FilterIndex = pressedIndex Then
                Me.RequestFilterRemoval(pressedIndex)
                Return True
            End If

            ' On a cancelled press, hover moves to whatever close button is under the pointer now.
            Me._HoverRemoveIndex = If(hitClose Is Nothing, -1, hitClose.FilterIndex)
            Me.InvalidateVisual()
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ' Skips the repaint when nothing was hovered.
            If Me._HoverRemoveIndex < 0 AndAlso Not Me._HoverClearAll Then
                Return
            End If

            Me._HoverRemoveIndex = -1
            Me._HoverClearAll = False
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Resets both hover and press state, so an interrupted gesture cannot complete a removal
        ''' or Clear all later. The early return avoids a repaint when all four values are already
        ''' at rest.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            If Me._PressedRemoveIndex < 0 AndAlso Me._HoverRemoveIndex < 0 AndAlso Not Me._PressedClearAll AndAlso Not Me._HoverClearAll Then
                Return
            End If

            Me._PressedRemoveIndex = -1
            Me._HoverRemoveIndex = -1
            Me._PressedClearAll = False
            Me._HoverClearAll = False
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Same reset as a cancelled gesture: losing host focus drops any pending press.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            If Me._PressedRemoveIndex < 0 AndAlso Me._HoverRemoveIndex < 0 AndAlso Not Me._PressedClearAll AndAlso Not Me._HoverClearAll Then
                Return
            End If

            Me._PressedRemoveIndex = -1
            Me._HoverRemoveIndex = -1
            Me._PressedClearAll = False
            Me._HoverClearAll = False
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Replaces any running animation without resetting it, then restarts the pulse from
        ''' progress 0. The runner invalidates on ticks, feeds each eased frame to
        ''' ApplyAppliedFiltersMutationMotionFrame, and on completion resets progress to 1.
        ''' </summary>
        Private Sub StartAppliedFiltersMutationMotion(tokenId As DRAVOLIOMotionTokenId)
            If Me._DisposedLocal Then
                Return
            End If

            Me.StopAppliedFiltersMutationMotion(False)
            Me._MutationProgress = 0.0F
            Me._HasMutationMotion = True

            Dim transitionPlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(tokenId, 0.0F, 1.0F)
            Me._MutationMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOAppliedFiltersBar." & tokenId.ToString(),
                transitionPlan,
                New Action(AddressOf Me.InvalidateVisual),
                AddressOf Me.ApplyAppliedFiltersMutationMotionFrame,
                AddressOf Me.CompleteAppliedFiltersMutationMotionFrame,
                Nothing)
            Me._MutationMotionRunner.Start()
            Me.InvalidateVisual()
        End Sub

        Private Sub ApplyAppliedFiltersMutationMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            ' The eased progress is clamped before it is stored, so the pulse math below receives
            ' a bounded value.
            Me._MutationProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            Me._HasMutationMotion = True
            Me.InvalidateVisual()
        End Sub

        Private Sub CompleteAppliedFiltersMutationMotionFrame(frame As DRAVOLIOMotionFrame)
            Me.StopAppliedFiltersMutationMotion(True)
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Disposes and drops the runner. Only resetMutation returns the chips to their resting
        ''' look; a restart passes False and sets the progress itself.
        ''' </summary>
        Private Sub StopAppliedFiltersMutationMotion(resetMutation As Boolean)
            If Me._MutationMotionRunner IsNot Nothing Then
                Me._MutationMotionRunner.Dispose()
                Me._MutationMotionRunner = Nothing
            End If

            If resetMutation Then
                Me._MutationProgress = 1.0F
                Me._HasMutationMotion = False
            End If
        End Sub

        Private Function ResolveAppliedFiltersMutationChipRect(rect As SKRect) As SKRect
            If Not Me._HasMutationMotion Then
                Return rect
            End If

            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then
                Return rect
            End If

            ' Sine of progress times pi rises from 0 to 1 at the midpoint and falls back to 0, so
            ' chips grow up to 2.5% and return. Example: a 200x32 chip at progress 0.5 becomes
            ' 205x32.8 about the same center.
            Dim pulse As Single = CSng(Math.Sin(DRAVOLIOMotionSystem.ClampProgress(Me._MutationProgress) * Math.PI))
            Dim scale As Single = 1.0F + 0.025F * pulse
            ' Near the ends of the animation the growth is negligible, so the original rect is
            ' returned unchanged.
            If scale <= 1.0001F Then
                Return rect
            End If

            Dim centerX As Single = rect.MidX
            Dim centerY As Single = rect.MidY
            Dim halfWidth As Single = rect.Width * scale * 0.5F
            Dim halfHeight As Single = rect.Height * scale * 0.5F
            Return New SKRect(centerX - halfWidth, centerY - halfHeight, centerX + halfWidth, centerY + halfHeight)
        End Function

        Private Function ResolveAppliedFiltersMutationAlphaBoost() As Integer
            If Not Me._HasMutationMotion Then
                Return 0
            End If

            Dim pulse As Single = CSng(Math.Sin(DRAVOLIOMotionSystem.ClampProgress(Me._MutationProgress) * Math.PI))
            ' The same sine pulse adds up to 16 alpha to the chip fill at the animation midpoint
            ' and nothing at its ends.
            Return Math.Max(0, CInt(16.0R * pulse))
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Makes Dispose idempotent and blocks new animations once it has run.
            If Me._DisposedLocal Then
                Return
            End If

            Me._DisposedLocal = True
            If disposing Then
                ' Stopping the runner and disposing the painter happen inside a try so that a
                ' cleanup failure still lets the base class dispose.
                Try
                    Me.StopAppliedFiltersMutationMotion(True)
                    Me._Primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        Private Function HitTestClearAll(point As SKPoint) As Boolean
            ' The count check prevents a hit on a Clear all rect left from a paint made before the
            ' list was emptied.
            Return Me._Filters.Count > 0 AndAlso Me._ClearAllRect.Width > 1.0F AndAlso Me._ClearAllRect.Contains(CSng(point.X), CSng(point.Y))
        End Function

        Private Function HitTestClose(point As SKPoint) As AppliedFilterChipHit
            For Each hit As AppliedFilterChipHit In Me._ChipHits
                If hit.CloseRect.Contains(CSng(point.X), CSng(point.Y)) Then
                    Return hit
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' The chip text is captured before removal because the entry is gone afterwards. The
        ''' removal then raises AppliedFiltersChanged, and FilterRemoveRequested follows with the
        ''' former index and text.
        ''' </summary>
        Private Sub RequestFilterRemoval(index As Integer)
            If index < 0 OrElse index >= Me._Filters.Count Then
                Return
            End If

            Dim chipText As String = Me._Filters(index).DisplayText
            Me.RemoveFilterAt(index)
            Me.RaiseFilterRemoveRequestedSafe(index, chipText)
        End Sub

        ''' <summary>
        ''' Shrinks all four sides by the same amount. Too large an amount yields an inverted rect,
        ''' which callers catch with their width checks.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        Private Shared Function InsetHorizontal(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top, rect.Right - amount, rect.Bottom)
        End Function

        ''' <summary>
        ''' Returning False means clicking the bar does not ask for pointer focus.
        ''' </summary>
        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' A handler exception is caught and passed to the silencer so that it does not escape into
        ''' the setter or mutation method that raised the event.
        ''' </summary>
        Private Sub RaiseAppliedFiltersChangedSafe()
            Try
                RaiseEvent AppliedFiltersChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAppliedFiltersBar.AppliedFiltersChanged")
            End Try
        End Sub

        Private Sub RaiseFilterRemoveRequestedSafe(index As Integer, displayText As String)
            Try
                RaiseEvent FilterRemoveRequested(Me, New DRAVOLIOAppliedFilterRemoveRequestedEventArgs(index, displayText))
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAppliedFiltersBar.FilterRemoveRequested")
            End Try
        End Sub

        ''' <summary>
        ''' Returns the default manifest; nothing in this instance's state affects it.
        ''' </summary>
        Friend Function CreateAppliedFiltersBarReadinessManifest() As DRAVOLIOAppliedFiltersBarReadinessManifest
            Return DRAVOLIOAppliedFiltersBarReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' Immutable record of one filter. DisplayText is built once in the constructor, which
        ''' holds because the parts cannot change afterwards.
        ''' </summary>
        Private NotInheritable Class AppliedFilterState

            Friend Sub New(fieldLabelValue As String, operatorTextValue As String, valueTextValue As String)
                Me.FieldLabel = fieldLabelValue
                Me.OperatorText = operatorTextValue
                Me.ValueText = valueTextValue
                Me.DisplayText = DRAVOLIOAppliedFiltersBarPolicy.BuildChipText(fieldLabelValue, operatorTextValue, valueTextValue)
            End Sub

            Friend ReadOnly Property FieldLabel As String
            Friend ReadOnly Property OperatorText As String
            Friend ReadOnly Property ValueText As String
            Friend ReadOnly Property DisplayText As String

        End Class

        ''' <summary>
        ''' One painted close button. FilterIndex refers to a _Filters position at paint time, which
        ''' is why removals clear these entries.
        ''' </summary>
        Private NotInheritable Class AppliedFilterChipHit

            Friend Sub New(filterIndexValue As Integer, chipRectValue As SKRect, closeRectValue As SKRect)
                Me.FilterIndex = filterIndexValue
                Me.ChipRect = chipRectValue
                Me.CloseRect = closeRectValue
            End Sub

            Friend ReadOnly Property FilterIndex As Integer
            Friend ReadOnly Property ChipRect As SKRect
            Friend ReadOnly Property CloseRect As SKRect

        End Class

    End Class

End Namespace
