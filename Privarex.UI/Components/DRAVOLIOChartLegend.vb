' A scrollable, selectable chart legend painted with SkiaSharp. Callers add keyed items, each with
' a label, optional value text and an optional colour, through chainable methods, and the control
' draws a card holding a header, the rows in view and a footer. Each Render builds a layout plan
' from the theme and bounds, works out how many rows fit, and rebuilds the list of painted rows,
' so pointer hits always reflect the last paint. Selection, hover, press and the top visible row
' are indexes into the item list; rendering, keyboard, wheel and the state API all read and clamp
' them. Item and selection changes are reported through two events, and exceptions thrown by their
' handlers are swallowed.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms

Namespace Components
    ''' <summary>
    ''' F102 DRAVOLIOChartLegend.
    ''' ساختمان، Declaration و Signature در Component گسترده ثبت شده‌اند و نسخه نهایی
    ''' بر پایه معماری لایه‌ای، پالت تجمیعی تم، Intrinsic Size، RTL/Touch Target،
    ''' حالت‌های فشرده و Surface متمرکز از Privarex.UI سازگار شده است.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOChartLegend
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

#Region "Fields"

        ''' <summary>
        ''' Resolved once for the type, when the class is first used, so a resolution failure throws
        ''' then rather than for each instance. Render passes it to the card surface painter.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOChartLegend))
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Items in insertion order, and the list position is the index that selection, hover,
        ''' press, scrolling and hits use. AddItem caps the list at 80 and rejects duplicate
        ''' normalized keys.
        ''' </summary>
        Private ReadOnly _items As New List(Of LegendItemState)()
        ''' <summary>
        ''' Rows painted by the last Render, with their pixel rectangles. The list is cleared and
        ''' refilled on each paint, so it is empty before the first paint and holds only rows
        ''' currently scrolled into view.
        ''' </summary>
        Private ReadOnly _hits As New List(Of LegendItemHit)()

        Private _title As String = "Chart legend"
        ''' <summary>
        ''' -1 means no selection. AddItem sets it to 0 when the first item arrives, and ClearItems
        ''' resets it.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Index of the first painted row. DrawItems paints downward from here, and each wheel step
        ''' moves it by one.
        ''' </summary>
        Private _topIndex As Integer
        ''' <summary>
        ''' Number of rows that fit on the last paint. It defaults to 5 so that scrolling and
        ''' EnsureVisibleIndex have a value before the first Render updates it.
        ''' </summary>
        Private _lastVisibleCount As Integer = 5
        ''' <summary>
        ''' Padded content area from the last paint, in pixels. Mouse-down and wheel handling test
        ''' containment against it, so nothing is contained until a Render sets it.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised after AddItem adds an item and after ClearItems empties a non-empty list.
        ''' </summary>
        Public Event LegendChanged As EventHandler
        ''' <summary>
        ''' Raised when SetSelectedIndex moves to a different index, and whenever ClearItems empties
        ''' a non-empty list. The automatic selection of the first added item in AddItem does not
        ''' raise it.
        ''' </summary>
        Public Event SelectedItemChanged As EventHandler

#End Region

#Region "Construction API"

        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOChartLegend
            ' The initializer writes the field directly, which skips the Title setter's layout
            ' refresh and repaint on an instance that has not been shown yet.
            Return New DRAVOLIOChartLegend() With {
                ._title = DRAVOLIOChartLegendPolicy.NormalizeTitle(title)
            }
        End Function

#End Region

#Region "State API"

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOChartLegendPolicy.NormalizeTitle(value)
                ' The comparison is made after normalization, so input that normalizes to the
                ' current title triggers no layout refresh or repaint.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOChartLegend.Title")
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property ItemCount As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedItemKey As String
            Get
                ' An index of -1 or one out of range yields an empty string instead of throwing.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then Return String.Empty
                Return _items(_selectedIndex).Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                Return DRAVOLIOChartLegendPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        Public Function GetItemKeys() As IReadOnlyList(Of String)
            ' The keys are copied into a new list, so the returned read-only view does not follow
            ' later AddItem or ClearItems calls.
            Dim keys As New List(Of String)()
            For Each item As LegendItemState In _items
                keys.Add(item.Key)
            Next

            Return New ReadOnlyCollection(Of String)(keys)
        End Function

        ''' <summary>
        ''' Legend item jدید را ثبت می‌کند؛ داده chart یا renderer به این کنترل بار نمی‌شود.
        ''' </summary>
        Public Function AddItem(itemKey As String, label As String,
                                 Optional valueText As String = Nothing,
                                 Optional colorArgb As UInteger = 0UI) As DRAVOLIOChartLegend
            ' Once 80 items exist, further adds are ignored silently; the method still returns Me
            ' so call chains keep working.
            If _items.Count >= 80 Then Return Me

            ' The third argument is the position the new item will take (the current count plus
            ' one). FindItemIndex passes 1 for the same parameter.
            Dim normalizedKey As String = DRAVOLIOChartLegendPolicy.NormalizeKey(itemKey, "legend", _items.Count + 1)
            ' A key that is already present, compared ordinally after normalization, leaves the
            ' list unchanged and raises no event.
            If FindItemIndex(normalizedKey) >= 0 Then Return Me

            _items.Add(New LegendItemState(
                normalizedKey,
                DRAVOLIOChartLegendPolicy.NormalizeLabel(label),
                DRAVOLIOChartLegendPolicy.NormalizeValueText(valueText),
                colorArgb))

            ' The first item becomes selected without raising SelectedItemChanged. Later adds keep
            ' the current selection.
            If _selectedIndex < 0 Then _selectedIndex = 0

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOChartLegend.AddItem")
            InvalidateVisual()
            RaiseLegendChangedSafe()
            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIOChartLegend
            ' Clearing an already empty legend does nothing, so no events fire.
            If _items.Count = 0 Then Return Me

            _items.Clear()
            ' Hits are dropped as well, so a click before the next paint cannot resolve to an
            ' index that no longer exists.
            _hits.Clear()
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _topIndex = 0

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOChartLegend.ClearItems")
            InvalidateVisual()
            RaiseLegendChangedSafe()
            RaiseSelectedItemChangedSafe()
            Return Me
        End Function

        Public Function SelectItem(itemKey As String) As Boolean
            Dim index As Integer = FindItemIndex(itemKey)
            If index < 0 Then Return False

            ' SelectedItemChanged is raised only when the index actually changes; reselecting the
            ' current item returns True with no event.
            SetSelectedIndex(index, shouldRaiseSelectionEvent:=True)
            Return True
        End Function

        Public Function MovePrevious() As DRAVOLIOChartLegend
            If _items.Count = 0 Then Return Me
            ' At the first item this passes -1. What happens at either end of the list is decided
            ' by ClampIndex inside SetSelectedIndex.
            SetSelectedIndex(_selectedIndex - 1, shouldRaiseSelectionEvent:=True)
            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIOChartLegend
            If _items.Count = 0 Then Return Me
            SetSelectedIndex(_selectedIndex + 1, shouldRaiseSelectionEvent:=True)
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOChartLegend
            Me.Title = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOChartLegend
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) _
            As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout queries run the full intrinsic measure and each keeps one field of the
            ' result.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) _
            As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' With no layout context, EnsureContext is asked to build one from Nothing.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) _
            As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' All sizes here are constants: desired 420 by 300, minimum 180 by 120, maximum width
            ' 680 with unbounded height, and a 16-unit inset on every side. Neither item count nor
            ' title length enters the measure, so extra items scroll instead of growing the
            ' control.
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(420.0F, 300.0F),
                New SKSize(180.0F, 120.0F),
                New SKSize(680.0F, Single.PositiveInfinity),
                intent,
                sizeContext,
                True,
                True,
                New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

#End Region

#Region "Rendering"

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Painting is skipped when the canvas or theme context is missing, or when the area is
            ' one pixel or less in either direction.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Snapping to whole device pixels at the resolved DPI can shrink the rectangle, so the
            ' size check is repeated afterwards.
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' The plan holds every pixel metric used below (padding, header, footer, row height
            ' and gap, swatch and value width) and the flags for which optional parts to show,
            ' chosen by the responsive thresholds for these bounds.
            Dim plan As DRAVOLIOChartLegendLayoutPlan = DRAVOLIOChartLegendLayoutPlan.Create(
                DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOChartLegendLayoutPlan.Thresholds))

            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' The padded rectangle is stored for input handling as well as used for drawing.
            _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' DrawLegendRow rebuilds the hits during this paint. Clearing them first stops rows
            ' that have scrolled out of view from staying clickable.
            _hits.Clear()
            Dim isRtl As Boolean = DRAVOLIOChartLegendPolicy.ResolveRightToLeft()
            Dim accent As SKColor = DRAVOLIOChartLegendPolicy.ResolveAccentColor(ctx)

            ' DrawItems subtracts the plan's header and footer heights, so all three parts share
            ' one content rectangle without overlapping.
            DrawHeader(canvas, ctx, _contentRect, plan, isRtl)
            DrawItems(canvas, ctx, _contentRect, plan, accent, isRtl)
            DrawFooter(canvas, ctx, _contentRect, plan, isRtl)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               plan As DRAVOLIOChartLegendLayoutPlan,
                               isRtl As Boolean)
            ' A hidden or zero-height header draws nothing here, but DrawItems still reserves
            ' plan.HeaderHeightPx above the rows.
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then Return

            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            ' When a summary is shown, the title takes 58% of the header width; for example, a 400
            ' px header gives a 232 px title area. The summary gets the remainder minus a 6-unit
            ' DPI-scaled gap.
            Dim titleWidth As Single = If(plan.ShowSummary, Math.Max(1.0F, headerRect.Width * 0.58F), headerRect.Width)
            ' In right-to-left layout the title is anchored to the right edge and the summary
            ' moves to the left, aligned toward the title.
            Dim titleRect As SKRect = If(isRtl,
                                         New SKRect(headerRect.Right - titleWidth, headerRect.Top, headerRect.Right, headerRect.Bottom),
                                         New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + titleWidth, headerRect.Bottom))

            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, _title, titleRect, plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                DRAVOLIOChartLegendPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            If plan.ShowSummary Then
                Dim statsRect As SKRect = If(isRtl,
                                             New SKRect(headerRect.Left, headerRect.Top, titleRect.Left - (6.0F * plan.Dpi), headerRect.Bottom),
                                             New SKRect(titleRect.Right + (6.0F * plan.Dpi), headerRect.Top, headerRect.Right, headerRect.Bottom))
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas, ctx, SummaryText, statsRect, plan.Dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    DRAVOLIOChartLegendPolicy.ResolveMutedTextColor(ctx),
                    If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                    False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If
        End Sub

        Private Sub DrawItems(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              content As SKRect,
                              plan As DRAVOLIOChartLegendLayoutPlan,
                              accent As SKColor,
                              isRtl As Boolean)
            ' Rows start below the header after a gap of 8 units, scaled by DPI and the responsive
            ' gap scale. The same gap is kept above the footer.
            Dim itemsTop As Single = content.Top + plan.HeaderHeightPx + (8.0F * plan.Dpi * plan.ResponsiveProfile.GapScale)
            Dim itemsBottom As Single = content.Bottom - plan.FooterHeightPx - (8.0F * plan.Dpi * plan.ResponsiveProfile.GapScale)
            Dim itemsRect As New SKRect(content.Left, itemsTop, content.Right, itemsBottom)
            If itemsRect.Width <= 1.0F OrElse itemsRect.Height <= 1.0F Then Return

            ' An empty list shows a centred placeholder instead of rows, and no hits are added.
            If _items.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas, ctx, "No legend items yet", itemsRect, plan.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    DRAVOLIOChartLegendPolicy.ResolveMutedTextColor(ctx).WithAlpha(132),
                    TypographyTextPrimitives.TextAlign.Center,
                    False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                Return
            End If

            ' Selection and the top row are clamped before they index _items, because item changes
            ' since the last paint may have left them out of range.
            NormalizeViewState()

            Dim rowHeight As Single = plan.RowHeightPx
            Dim rowGap As Single = plan.RowGapPx
            ' This counts the whole rows that fit, adding one gap to the height because the last
            ' row needs none after it. For example, height 200, row 36 and gap 4 give floor(204 /
            ' 40) = 5 rows. At least one row is always allowed.
            Dim possibleRows As Integer = Math.Max(1, CInt(Math.Floor((itemsRect.Height + rowGap) /
                                                                      Math.Max(1.0F, rowHeight + rowGap))))
            Dim previousVisibleCount As Integer = _lastVisibleCount
            _lastVisibleCount = Math.Min(plan.MaxVisibleItems, possibleRows)
            ' A new visible count brings the selection back into view; otherwise the top row keeps
            ' the clamp NormalizeViewState gave it, so a wheel scroll stays.
            If _lastVisibleCount <> previousVisibleCount Then
                _topIndex = DRAVOLIOChartLegendPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)
            End If

            ' The loop stops at the last item when fewer items than slots remain below _topIndex.
            ' For example, 12 items, top 9 and 5 slots paint 3 rows.
            For row As Integer = 0 To Math.Min(_lastVisibleCount, _items.Count - _topIndex) - 1
                Dim itemIndex As Integer = _topIndex + row
                Dim top As Single = itemsRect.Top + (row * (rowHeight + rowGap))
                Dim rect As SKRect = PixelSnap.SnapRect(New SKRect(itemsRect.Left, top, itemsRect.Right, top + rowHeight), plan.Dpi)
                DrawLegendRow(canvas, ctx, rect, itemIndex, plan, accent, isRtl)
            Next
        End Sub

        Private Sub DrawLegendRow(canvas As SKCanvas,
                                  ctx As DRAVOLIOThemeContext,
                                  rect As SKRect,
                                  index As Integer,
                                  plan As DRAVOLIOChartLegendLayoutPlan,
                                  accent As SKColor,
                                  isRtl As Boolean)
            ' Later assignments win, so the background priority is pressed, then hovered, then
            ' selected, then the faint base tint.
            Dim selected As Boolean = index = _selectedIndex
            Dim hovered As Boolean = index = _hoverIndex
            Dim pressed As Boolean = index = _pressedIndex
            Dim background As SKColor = accent.WithAlpha(14)
            If selected Then background = accent.WithAlpha(70)
            If hovered Then background = accent.WithAlpha(34)
            If pressed Then background = accent.WithAlpha(52)

            Using bgPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = background
            }
                canvas.DrawRoundRect(rect, plan.RowRadiusPx, plan.RowRadiusPx, bgPaint)
            End Using

            ' The accent border marks the selected row even when hover or press has replaced its
            ' selected fill.
            If selected Then
                Using borderPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                    .Color = accent.WithAlpha(116)
                }
                    canvas.DrawRoundRect(rect, plan.RowRadiusPx, plan.RowRadiusPx, borderPaint)
                End Using
            End If

            Dim item As LegendItemState = _items(index)
            Dim horizontalPadding As Single = plan.RowPaddingPx
            Dim swatchSize As Single = plan.SwatchSizePx
            Dim swatchTop As Single = rect.MidY - (swatchSize / 2.0F)
            ' The swatch sits at the leading edge, on the right in right-to-left layout and on the
            ' left otherwise, and is vertically centred in the row.
            Dim swatchRect As SKRect = If(isRtl,
                                          New SKRect(rect.Right - horizontalPadding - swatchSize,
                                                     swatchTop,
                                                     rect.Right - horizontalPadding,
                                                     swatchTop + swatchSize),
                                          New SKRect(rect.Left + horizontalPadding,
                                                     swatchTop,
                                                     rect.Left + horizontalPadding + swatchSize,
                                                     swatchTop + swatchSize))
            ' The stored ARGB value, the row index and the accent all go to the policy, which
            ' decides the swatch colour.
            Dim swatchColor As SKColor = DRAVOLIOChartLegendPolicy.ResolveSwatchColor(item.ColorArgb, index, accent)

            Using swatchPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = swatchColor.WithAlpha(230)
            }
                canvas.DrawRoundRect(swatchRect, plan.SwatchRadiusPx, plan.SwatchRadiusPx, swatchPaint)
            End Using
            Using swatchStroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                .Color = swatchColor.WithAlpha(120)
            }
                canvas.DrawRoundRect(swatchRect, plan.SwatchRadiusPx, plan.SwatchRadiusPx, swatchStroke)
            End Using

            If selected Then
                Using selectionPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                    .Color = swatchColor.WithAlpha(220)
                }
                    ' A negative inset grows the rectangle, so this draws a ring 3 DPI-scaled
                    ' units outside the swatch, with a corner radius enlarged to match.
                    canvas.DrawRoundRect(Inset(swatchRect, -3.0F * plan.Dpi),
                                         plan.SwatchRadiusPx + (3.0F * plan.Dpi),
                                         plan.SwatchRadiusPx + (3.0F * plan.Dpi),
                                         selectionPaint)
                End Using
            End If

            ' Space for the value column is reserved only when values are shown and this item has
            ' value text; otherwise the label takes the full width.
            Dim valueWidth As Single = If(plan.ShowValues AndAlso item.ValueText.Length > 0, plan.ValueWidthPx, 0.0F)
            Dim textStart As Single
            Dim textEnd As Single
            Dim valueRect As SKRect = SKRect.Empty

            ' Right-to-left mirrors the order: swatch on the right, label in the middle, value
            ' against the left edge.
            If isRtl Then
                textEnd = swatchRect.Left - horizontalPadding
                textStart = rect.Left + horizontalPadding + valueWidth
                If valueWidth > 0.0F Then valueRect = New SKRect(rect.Left + horizontalPadding, rect.Top, rect.Left + horizontalPadding + valueWidth, rect.Bottom)
            Else
                textStart = swatchRect.Right + horizontalPadding
                textEnd = rect.Right - horizontalPadding - valueWidth
                If valueWidth > 0.0F Then valueRect = New SKRect(rect.Right - horizontalPadding - valueWidth, rect.Top, rect.Right - horizontalPadding, rect.Bottom)
            End If

            ' The right edge is kept at least 1 px past the left, so a cramped row still yields a
            ' valid rectangle.
            Dim textRect As New SKRect(textStart, rect.Top, Math.Max(textStart + 1.0F, textEnd), rect.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, item.Label, textRect, plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                DRAVOLIOChartLegendPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            If Not valueRect.IsEmpty Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas, ctx, item.ValueText, valueRect, plan.Dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    DRAVOLIOChartLegendPolicy.ResolveMutedTextColor(ctx),
                    If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                    False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If

            ' The bar reads the item's value text rather than a separate number, so only parseable
            ' text produces a bar.
            If plan.ShowValueBars Then DrawLegendValueBar(canvas, rect, swatchColor, item.ValueText, plan, isRtl)

            ' Only painted rows are recorded, so HitTest can reach only the rows in view.
            _hits.Add(New LegendItemHit(index, rect))
        End Sub

        Private Sub DrawLegendValueBar(canvas As SKCanvas,
                                       row As SKRect,
                                       swatchColor As SKColor,
                                       valueText As String,
                                       plan As DRAVOLIOChartLegendLayoutPlan,
                                       isRtl As Boolean)
            Dim ratio As Single = ResolveLegendValueRatio(valueText)
            If ratio <= 0.0F Then Return

            ' The bar width is 28% of the row, capped at 96 DPI-scaled units. The bar sits 10
            ' units in from the trailing edge and 8 units above the row bottom.
            Dim width As Single = Math.Min(row.Width * 0.28F, 96.0F * plan.Dpi)
            Dim barHeight As Single = 3.0F * plan.Dpi
            Dim left As Single = If(isRtl,
                                    row.Left + (10.0F * plan.Dpi),
                                    row.Right - (10.0F * plan.Dpi) - width)
            Dim track As New SKRect(left, row.Bottom - (8.0F * plan.Dpi), left + width, row.Bottom - (8.0F * plan.Dpi) + barHeight)

            Using trackPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = swatchColor.WithAlpha(34)
            }
                canvas.DrawRoundRect(track, barHeight * 0.5F, barHeight * 0.5F, trackPaint)
            End Using

            ' The fill grows from the track's left end in left-to-right layout and from its right
            ' end in right-to-left layout.
            Dim fill As SKRect = If(isRtl,
                                    New SKRect(track.Right - (track.Width * ratio), track.Top, track.Right, track.Bottom),
                                    New SKRect(track.Left, track.Top, track.Left + (track.Width * ratio), track.Bottom))
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = swatchColor.WithAlpha(180)
            }
                canvas.DrawRoundRect(fill, barHeight * 0.5F, barHeight * 0.5F, fillPaint)
            End Using
        End Sub

        Private Shared Function ResolveLegendValueRatio(valueText As String) As Single
            If String.IsNullOrWhiteSpace(valueText) Then Return 0.0F
            ' Only digits, dots and commas are kept, so signs, units and percent signs are
            ' dropped. For example, "42%" becomes "42" and "-5" becomes "5".
            Dim numericText As String = New String(valueText.Where(
                Function(ch As Char) Char.IsDigit(ch) OrElse ch = "."c OrElse ch = ","c).ToArray())
            If numericText.Length = 0 Then Return 0.0F

            Dim value As Single
            ' Commas become dots before invariant parsing, so "1,234" parses as 1.234. Text with
            ' more than one separator, such as "1.2.3", fails to parse and draws no bar.
            If Not Single.TryParse(numericText.Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then Return 0.0F
            ' Values over 100 clamp to 100. For example, "150" and "200" both give a full bar.
            If value > 100.0F Then value = 100.0F
            ' The ratio is floored at 0.08, so any parsed value, including 0, still shows a short
            ' fill. For example, 42 gives 0.42 and 1.234 gives 0.08.
            Return Math.Max(0.08F, Math.Min(1.0F, value / 100.0F))
        End Function

        Private Sub DrawFooter(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               plan As DRAVOLIOChartLegendLayoutPlan,
                               isRtl As Boolean)
            ' A hidden or zero-height footer draws nothing here, but DrawItems still reserves
            ' plan.FooterHeightPx below the rows.
            If Not plan.ShowFooter OrElse plan.FooterHeightPx <= 0.0F Then Return

            Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas, ctx, "Legend visual surface only • chart data and rendering stay outside this control", footerRect, plan.Dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOChartLegendPolicy.ResolveMutedTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

#End Region

#Region "Input"

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            ' Hover follows the hit rows from the last paint, and a repaint happens only when the
            ' hovered index changes.
            Dim hit As LegendItemHit = HitTest(ptPx)
            Dim newIndex As Integer = If(hit Is Nothing, -1, hit.Index)
            If newIndex = _hoverIndex Then Return

            _hoverIndex = newIndex
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button is handled; other buttons are reported as unhandled.
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim hit As LegendItemHit = HitTest(ptPx)
            ' A press on empty space inside the content area is consumed without changing state. A
            ' press outside the content area is passed on.
            If hit Is Nothing Then Return _contentRect.Contains(ptPx.X, ptPx.Y)

            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim wasPressed As Integer = _pressedIndex
            _pressedIndex = -1
            Dim hit As LegendItemHit = HitTest(ptPx)

            ' Selection requires the press and the release to land on the same row, so dragging
            ' off a row before releasing cancels the click.
            If hit IsNot Nothing AndAlso hit.Index = wasPressed Then
                SetSelectedIndex(hit.Index, shouldRaiseSelectionEvent:=True)
                Return True
            End If

            ' The repaint removes the pressed tint, and the release is reported as unhandled.
            InvalidateVisual()
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ' Leaving the control clears hover and any pending press, so no row stays highlighted.
            _hoverIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ' A cancelled gesture or a lost focus drops the pending press, so a later release
            ' cannot complete a stale click.
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            ' The wheel is claimed only over the content area of a visible, enabled control that
            ' has more items than fit.
            Return Visible AndAlso Enabled AndAlso _contentRect.Contains(ptPx.X, ptPx.Y) AndAlso HasScrollableItemViewport()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            ' The wheel is declined at either end of the scroll range, so the host can route it
            ' elsewhere.
            Return CanScrollItemViewport(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollItemViewport(delta) Then Return
            ' Each call moves one row whatever the size of delta. A negative delta scrolls toward
            ' later items.
            If delta < 0 Then
                _topIndex = Math.Min(ResolveItemViewportMaxTop(), _topIndex + 1)
            ElseIf delta > 0 Then
                _topIndex = Math.Max(0, _topIndex - 1)
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse _items.Count = 0 Then Return False

            Select Case keyCode
                Case Keys.Left, Keys.Up
                    ' In right-to-left layout, Left moves to the next item and Right to the
                    ' previous one, while Up and Down keep their direction. For example, in
                    ' right-to-left with item 2 selected, Left selects item 3.
                    SetSelectedIndex(_selectedIndex + (If(DRAVOLIOChartLegendPolicy.ResolveRightToLeft() AndAlso keyCode = Keys.Left, 1, -1)), True)
                    Return True

                Case Keys.Right, Keys.Down
                    SetSelectedIndex(_selectedIndex + (If(DRAVOLIOChartLegendPolicy.ResolveRightToLeft() AndAlso keyCode = Keys.Right, -1, 1)), True)
                    Return True

                Case Keys.Home
                    SetSelectedIndex(0, True)
                    Return True

                Case Keys.End
                    SetSelectedIndex(_items.Count - 1, True)
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            ' Clicks do not take focus; focus comes only through WantsKeyboardFocus.
            Return False
        End Function


        Private Function HasScrollableItemViewport() As Boolean
            ' True when there are more items than fit. For example, with 5 visible rows, a sixth
            ' item makes the list scrollable.
            Return _items.Count > Math.Max(0, _lastVisibleCount)
        End Function

        Private Function ResolveItemViewportMaxTop() As Integer
            ' Returns the highest top row that still fills the viewport; for example, 12 items
            ' with 5 visible gives 7. A visible count below one is treated as one, which keeps the
            ' result inside the item range.
            Return Math.Max(0, _items.Count - Math.Max(1, _lastVisibleCount))
        End Function

        Private Function CanScrollItemViewport(delta As Integer) As Boolean
            If Not HasScrollableItemViewport() Then Return False

            Dim maxTop As Integer = ResolveItemViewportMaxTop()
            ' A negative delta can scroll while the top row is below the maximum, and a positive
            ' delta while it is above 0. A zero delta never scrolls.
            If delta < 0 Then Return _topIndex < maxTop
            If delta > 0 Then Return _topIndex > 0
            Return False
        End Function

#End Region

#Region "State Helpers"

        Private Sub SetSelectedIndex(index As Integer, shouldRaiseSelectionEvent As Boolean)
            ' The clamped index from the policy may be negative, as with an empty list; that
            ' clears the selection with no repaint and no event.
            Dim normalized As Integer = DRAVOLIOChartLegendPolicy.ClampIndex(index, _items.Count)
            If normalized < 0 Then
                _selectedIndex = -1
                Return
            End If

            Dim changed As Boolean = normalized <> _selectedIndex
            _selectedIndex = normalized
            ' The top row is adjusted so the new selection falls within the _lastVisibleCount rows
            ' measured on the last paint.
            _topIndex = DRAVOLIOChartLegendPolicy.EnsureVisibleIndex(_selectedIndex, _topIndex, _items.Count, _lastVisibleCount)
            InvalidateVisual()
            If changed AndAlso shouldRaiseSelectionEvent Then RaiseSelectedItemChangedSafe()
        End Sub

        Private Sub NormalizeViewState()
            If _items.Count = 0 Then
                _selectedIndex = -1
                _topIndex = 0
                Return
            End If

            _selectedIndex = DRAVOLIOChartLegendPolicy.ClampIndex(_selectedIndex, _items.Count)
            ' This only bounds the top row and does not scroll to the selection, so a wheel
            ' position survives between paints.
            _topIndex = Math.Max(0, Math.Min(_topIndex, ResolveItemViewportMaxTop()))
        End Sub

        Private Function FindItemIndex(itemKey As String) As Integer
            ' The lookup key is normalized the same way as stored keys, so the ordinal comparison
            ' matches what AddItem stored.
            Dim normalizedKey As String = DRAVOLIOChartLegendPolicy.NormalizeKey(itemKey, "legend", 1)

            For i As Integer = 0 To _items.Count - 1
                If String.Equals(_items(i).Key, normalizedKey, StringComparison.Ordinal) Then Return i
            Next

            Return -1
        End Function

        Private Overloads Function HitTest(point As SKPoint) As LegendItemHit
            For Each hit As LegendItemHit In _hits
                ' The first matching row wins, which settles shared edges when the row gap is
                ' zero.
                If hit.Rect.Contains(point.X, point.Y) Then Return hit
            Next

            Return Nothing
        End Function

        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            ' A positive amount shrinks the rectangle on every side; a negative amount grows it,
            ' as the selection ring uses.
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        ''' <summary>
        ''' Handler exceptions are caught here and passed to DRAVOLIOExceptionSilencer, so they do not
        ''' escape AddItem, ClearItems or input handling.
        ''' </summary>
        Private Sub RaiseLegendChangedSafe()
            Try
                RaiseEvent LegendChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOChartLegend.LegendChanged", "RaiseLegendChangedSafe")
            End Try
        End Sub

        ''' <summary>
        ''' Handler exceptions are swallowed here the same way as in RaiseLegendChangedSafe, so a
        ''' failing SelectedItemChanged handler cannot break selection made through input or the
        ''' API.
        ''' </summary>
        Private Sub RaiseSelectedItemChangedSafe()
            Try
                RaiseEvent SelectedItemChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOChartLegend.SelectedItemChanged", "RaiseSelectedItemChangedSafe")
            End Try
        End Sub

#End Region

#Region "Private Types"

        ''' <summary>
        ''' An immutable item record whose values are already normalized when AddItem constructs it.
        ''' </summary>
        Private NotInheritable Class LegendItemState
            Friend Sub New(itemKey As String, labelText As String, itemValueText As String, itemColorArgb As UInteger)
                Key = itemKey
                Label = labelText
                ValueText = itemValueText
                ColorArgb = itemColorArgb
            End Sub

            Friend ReadOnly Property Key As String
            Friend ReadOnly Property Label As String
            Friend ReadOnly Property ValueText As String
            Friend ReadOnly Property ColorArgb As UInteger
        End Class

        ''' <summary>
        ''' Pairs an index into _items with the snapped pixel rectangle that row was painted in.
        ''' </summary>
        Private NotInheritable Class LegendItemHit
            Friend Sub New(itemIndex As Integer, itemRect As SKRect)
                Index = itemIndex
                Rect = itemRect
            End Sub

            Friend ReadOnly Property Index As Integer
            Friend ReadOnly Property Rect As SKRect
        End Class

#End Region

#Region "Runtime Helpers"

        Friend Function CreateChartLegendReadinessManifest() As DRAVOLIOChartLegendReadinessManifest
            ' Returns the default manifest and does not read this legend's items or state.
            Return DRAVOLIOChartLegendReadinessManifest.CreateDefault()
        End Function

#End Region

    End Class

End Namespace
