' A self-drawn SkiaSharp carousel that holds up to 64 keyed text items and one selected index. It
' paints a header, a stage with the selected card between neighbor cards and navigation buttons,
' and a footer of indicators. Painting rebuilds a hit list from the rectangles it draws, and the
' pointer handlers search that list from the end, so input works against the last painted layout.
' Every selection change goes through SetSelectedIndex, which clamps the index, starts a sliding
' cross-fade between the old and new cards, repaints and raises SelectedItemChanged. MoveBy
' records the step's sign around that call so the animation slides the matching way.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Privarex.UI.Values.TypographyTextPrimitives
Imports SkiaSharp

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOContentCarousel
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Hover and press are tracked by this kind plus an index; navigation button highlighting
        ''' compares the kind alone, while item and indicator hits also carry the item position.
        ''' </summary>
        Private Enum CarouselHitKind
            None
            PreviousButton
            NextButton
            Item
            Indicator
        End Enum

        ''' <summary>
        ''' Key is fixed at creation and is the identity that FindItemIndex matches
        ''' case-insensitively; the text properties hold values already normalized by AddItem.
        ''' </summary>
        Private NotInheritable Class CarouselItemState
            Friend Sub New(key As String, title As String, subtitle As String, detail As String)
                Me.Key = key
                Me.Title = title
                Me.Subtitle = subtitle
                Me.Detail = detail
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Title As String
            Friend Property Subtitle As String
            Friend Property Detail As String
        End Class

        ''' <summary>
        ''' One clickable rectangle recorded while painting, in the same pixel coordinates the
        ''' pointer handlers receive; Index is -1 for navigation buttons.
        ''' </summary>
        Private NotInheritable Class CarouselHit
            Friend Sub New(kind As CarouselHitKind, index As Integer, rect As SKRect)
                Me.Kind = kind
                Me.Index = index
                Me.Rect = rect
            End Sub

            Friend ReadOnly Property Kind As CarouselHitKind
            Friend ReadOnly Property Index As Integer
            Friend ReadOnly Property Rect As SKRect
        End Class

        ''' <summary>
        ''' Resolved once for the type; if resolution throws, the type initializer fails and no
        ''' carousel can be created. Painting the card surface and both focus policies read it.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOContentCarousel))

        ''' <summary>
        ''' Owned by this instance and disposed in Dispose.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Ordered item list; AddItem keeps it at 64 entries or fewer and keeps keys unique
        ''' ignoring case.
        ''' </summary>
        Private ReadOnly _items As New List(Of CarouselItemState)()
        ''' <summary>
        ''' Rebuilt during painting in draw order; later entries lie on top and HitTest checks them
        ''' first.
        ''' </summary>
        Private ReadOnly _hits As New List(Of CarouselHit)()

        Private _title As String = "Content carousel"
        ''' <summary>
        ''' -1 means nothing selected; the first AddItem sets 0 and ClearItems returns it to -1.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Written by OnMouseMove and read by DrawNavButton to lighten the hovered button.
        ''' </summary>
        Private _hoverKind As CarouselHitKind = CarouselHitKind.None
        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' Recorded on left mouse down and compared, then cleared, on mouse up.
        ''' </summary>
        Private _pressedKind As CarouselHitKind = CarouselHitKind.None
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' When set, moves wrap past either end, both neighbor cards show at the edges, and the
        ''' wheel is never blocked at an end.
        ''' </summary>
        Private _isLooping As Boolean = True
        ''' <summary>
        ''' Non-null while a selection animation runs; StartSelectionMotion creates it,
        ''' CancelSelectionMotion disposes it and the completion callback drops it.
        ''' </summary>
        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Outgoing and incoming item indices of the running animation, or -1 when idle.
        ''' </summary>
        Private _motionFromIndex As Integer = -1
        Private _motionToIndex As Integer = -1
        ''' <summary>
        ''' Runs from 0 to 1; 1 means at rest, and IsSelectionMotionActive treats 0.999 and above as
        ''' finished.
        ''' </summary>
        Private _motionProgress As Single = 1.0F
        ''' <summary>
        ''' +1 or -1; the sign of the horizontal slide used by DrawTransitioningCenterCards.
        ''' </summary>
        Private _motionDirection As Integer = 1
        ''' <summary>
        ''' Nonzero only while MoveBy is running, so ResolveMotionDirection can follow the sign of
        ''' the step instead of the index order.
        ''' </summary>
        Private _requestedMotionDirection As Integer = 0
        ''' <summary>
        ''' Set by the last paint; _stageRect also decides whether empty clicks are consumed and
        ''' whether the wheel is claimed.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty
        Private _stageRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' DPI used by the last Render pass, after SafeDpi.
        ''' </summary>
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' Normalizes the title the same way the setter does, but assigns the field directly, so a
        ''' new instance requests no layout refresh.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOContentCarousel
            Return New DRAVOLIOContentCarousel() With {
                ._title = DRAVOLIOContentCarouselPolicy.NormalizeTitle(title)
            }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Compares the normalized value, so setting any value that normalizes to the
                ' current title triggers no refresh or repaint.
                Dim normalized = DRAVOLIOContentCarouselPolicy.NormalizeTitle(value)

                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                _title = normalized
                ' A title change can alter the measured size, so layout is asked to refresh as
                ' well as repaint, unlike IsLooping.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOContentCarousel) & "." & NameOf(Title))
                InvalidateVisual()
            End Set
        End Property

        Public Property IsLooping As Boolean
            Get
                Return _isLooping
            End Get
            Set(value As Boolean)
                If _isLooping = value Then
                    Return
                End If

                _isLooping = value
                ' Looping changes only which neighbors are drawn and how moves wrap, not the size,
                ' so a repaint is enough.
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

        ''' <summary>
        ''' Returns an empty string when nothing is selected instead of indexing out of range.
        ''' </summary>
        Public ReadOnly Property SelectedItemKey As String
            Get
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then
                    Return String.Empty
                End If

                Return _items(_selectedIndex).Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' The policy builds the text from the count and selection; DrawHeader shows it
                ' when the plan allows a header summary.
                Return DRAVOLIOContentCarouselPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        ''' <summary>
        ''' Keys are copied into a new list before wrapping, so later AddItem or ClearItems calls do
        ''' not change a collection already returned.
        ''' </summary>
        Public Function GetItemKeys() As IReadOnlyList(Of String)
            Dim keys As New List(Of String)()

            For Each item In _items
                keys.Add(item.Key)
            Next

            Return New ReadOnlyCollection(Of String)(keys)
        End Function

        Public Function AddItem(itemKey As String,
                                 title As String,
                                 Optional subtitle As String = Nothing,
                                 Optional detail As String = Nothing) As DRAVOLIOContentCarousel
            ' The 64-item cap is silent: the call returns the instance unchanged so fluent chains
            ' keep going.
            If _items.Count >= 64 Then
                Return Me
            End If

            ' The policy receives the raw key, the text "item" and the new item's 1-based
            ' position; the duplicate check below runs on its result.
            Dim normalizedKey = DRAVOLIOContentCarouselPolicy.NormalizeKey(itemKey, "item", _items.Count + 1)

            ' A key already present, ignoring case, is dropped silently and the first item with
            ' that key is kept.
            If FindItemIndex(normalizedKey) >= 0 Then
                Return Me
            End If

            _items.Add(New CarouselItemState(normalizedKey,
                                             DRAVOLIOContentCarouselPolicy.NormalizeItemTitle(title),
                                             DRAVOLIOContentCarouselPolicy.NormalizeSubtitle(subtitle),
                                             DRAVOLIOContentCarouselPolicy.NormalizeDetail(detail)))

            ' The first item becomes selected by writing the field directly, so no animation
            ' starts and only ContentCarouselChanged is raised for this change.
            If _selectedIndex < 0 Then
                _selectedIndex = 0
            End If

            ' Keeps the stored index inside the list range through the policy clamp.
            NormalizeSelection()
            ' Layout and repaint are requested before the event, so handlers see the finished
            ' state of the list.
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOContentCarousel) & "." & NameOf(AddItem))
            InvalidateVisual()
            RaiseContentCarouselChangedSafe()
            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIOContentCarousel
            ' Clearing an empty carousel is a no-op and raises no events.
            If _items.Count = 0 Then
                Return Me
            End If

            ' The animation is stopped before the list empties so its indices never refer to
            ' removed items. Pointer state is reset so hover or press left from the old hit list
            ' is dropped.
            CancelSelectionMotion()
            _items.Clear()
            _selectedIndex = -1
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOContentCarousel) & "." & NameOf(ClearItems))
            InvalidateVisual()
            ' Both events fire because the content changed and the selection moved to -1.
            RaiseContentCarouselChangedSafe()
            RaiseSelectedItemChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Returns True for any known key, even one already selected; SelectedItemChanged fires
        ''' only when the index actually changes.
        ''' </summary>
        Public Function SelectItem(itemKey As String) As Boolean
            Dim index = FindItemIndex(itemKey)

            If index < 0 Then
                Return False
            End If

            SetSelectedIndex(index, True)
            Return True
        End Function

        Public Function MovePrevious() As DRAVOLIOContentCarousel
            ' Goes through MoveBy so wrapping and the step's slide direction apply.
            MoveBy(-1)
            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIOContentCarousel
            MoveBy(1)
            Return Me
        End Function

        Public Function MoveFirst() As DRAVOLIOContentCarousel
            ' Jumps go straight to SetSelectedIndex, so the slide direction comes from
            ' ResolveMotionDirection's index rules. With 5 looping items, MoveLast from index 0 is
            ' a jump from 0 to 4 and slides as a backward step (-1).
            SetSelectedIndex(0, True)
            Return Me
        End Function

        Public Function MoveLast() As DRAVOLIOContentCarousel
            SetSelectedIndex(_items.Count - 1, True)
            Return Me
        End Function

        Public Function WithLooping(value As Boolean) As DRAVOLIOContentCarousel
            ' The fluent wrappers go through the property setters, so their no-change checks and
            ' refresh requests apply.
            IsLooping = value
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOContentCarousel
            Title = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOContentCarousel
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout queries measure with the current SizeIntent; the preferred size takes
            ' DesiredSize and the minimum takes MinSize.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing layout context falls back to whatever EnsureContext builds from Nothing.
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                             intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The natural, minimum and maximum sizes are fixed and do not depend on the item count
            ' or text; the resolver combines them with the size intent and context.
            Dim natural As New SKSize(820.0F, 390.0F)
            Dim minimum As New SKSize(260.0F, 180.0F)
            Dim maximum As New SKSize(1260.0F, 640.0F)

            Return DRAVOLIOSizeResolver.FromMeasured(natural, minimum, maximum, intent, resolvedContext, True, True)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Degenerate bounds of 1 px or less in either dimension leave all state from the
            ' previous paint untouched.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            ' Cleared here so the early returns below leave no clickable areas from an earlier
            ' paint.
            _hits.Clear()

            Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)

            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return
            End If

            ' The plan is rebuilt on every paint from the theme, snapped bounds, size intent and
            ' the plan's thresholds; it decides which parts show and their pixel sizes.
            Dim plan = DRAVOLIOContentCarouselLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, bounds, SizeIntent, DRAVOLIOContentCarouselLayoutPlan.Thresholds))

            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' Inset by the plan's padding and snapped again so the sections below start on whole
            ' device pixels.
            _contentRect = PixelSnap.SnapRect(Inset(bounds, plan.ContentInsetPx), dpi)

            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then
                Return
            End If

            _hits.Clear()

            ' Right-to-left comes from the policy rather than the theme context; it mirrors text
            ' alignment, the side-card order and the navigation buttons.
            Dim isRtl = DRAVOLIOContentCarouselPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIOContentCarouselPolicy.ResolveAccentColor(ctx)

            ' The stage is drawn before the footer, so indicator hits are appended after card and
            ' button hits and win in HitTest where they overlap.
            DrawHeader(canvas, ctx, _contentRect, dpi, plan, accent, isRtl)
            DrawStage(canvas, ctx, _contentRect, dpi, plan, accent, isRtl)
            DrawFooter(canvas, ctx, _contentRect, dpi, plan, accent, isRtl)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               dpi As Single,
                               plan As DRAVOLIOContentCarouselLayoutPlan,
                               accent As SKColor,
                               isRtl As Boolean)
            If plan Is Nothing OrElse Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 1.0F Then
                Return
            End If

            ' The title spans the full header band; the summary, when shown, is drawn over its
            ' trailing part.
            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + plan.HeaderHeightPx)
            Dim align = If(isRtl, TextAlign.Right, TextAlign.Left)

            DrawSingleLineText(canvas,
                               ctx,
                               _title,
                               headerRect,
                               dpi,
                               DRAVOLIOTextStyle.Title,
                               DRAVOLIOContentCarouselPolicy.ResolvePrimaryTextColor(ctx),
                               align,
                               False)

            If Not plan.ShowHeaderSummary Then
                Return
            End If

            ' Example: at dpi 1 and chrome scale 1 with a 400 px header, the width is min(250,
            ' 168) = 168 px, so the summary never takes more than 42% of the header.
            Dim summaryWidth = Math.Min(250.0F * dpi * plan.ResponsiveProfile.ChromeScale, headerRect.Width * 0.42F)

            If summaryWidth <= 1.0F Then
                Return
            End If

            ' The summary sits at the edge opposite the title's alignment and is aligned toward
            ' that outer edge.
            Dim summaryRect = If(isRtl,
                                 New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + summaryWidth, headerRect.Bottom),
                                 New SKRect(headerRect.Right - summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))

            DrawSingleLineText(canvas,
                               ctx,
                               SummaryText,
                               summaryRect,
                               dpi,
                               DRAVOLIOTextStyle.Micro,
                               DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx),
                               If(isRtl, TextAlign.Left, TextAlign.Right),
                               False)
        End Sub

        Private Sub DrawStage(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              content As SKRect,
                              dpi As Single,
                              plan As DRAVOLIOContentCarouselLayoutPlan,
                              accent As SKColor,
                              isRtl As Boolean)
            If plan Is Nothing Then
                Return
            End If

            ' The gap is added only beside a band that has height. With a 40 px header, a 12 px
            ' gap and no footer, the stage runs from content.Top + 52 to content.Bottom.
            Dim stageTop = content.Top + plan.HeaderHeightPx + If(plan.HeaderHeightPx > 0.0F, plan.StageGapPx, 0.0F)
            Dim stageBottom = content.Bottom - plan.FooterHeightPx - If(plan.FooterHeightPx > 0.0F, plan.StageGapPx, 0.0F)

            ' Stored for the input handlers, which use it to consume empty clicks and to claim the
            ' wheel.
            _stageRect = PixelSnap.SnapRect(New SKRect(content.Left, stageTop, content.Right, stageBottom), dpi)

            If _stageRect.Width <= 1.0F OrElse _stageRect.Height <= 1.0F Then
                Return
            End If

            ' The stage background and border are drawn even when there are no items.
            Using stageFill = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(24)
            }
                canvas.DrawRoundRect(_stageRect, plan.CardRadiusPx, plan.CardRadiusPx, stageFill)
            End Using

            Using stageStroke = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = accent.WithAlpha(64)
            }
                canvas.DrawRoundRect(_stageRect, plan.CardRadiusPx, plan.CardRadiusPx, stageStroke)
            End Using

            ' With no items only placeholder text is drawn and no card or button hits are added,
            ' so pointer input finds nothing to hit.
            If _items.Count = 0 Then
                DrawSingleLineText(canvas,
                                   ctx,
                                   "No carousel items yet",
                                   _stageRect,
                                   dpi,
                                   DRAVOLIOTextStyle.Body,
                                   DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx).WithAlpha(132),
                                   TextAlign.Center,
                                   False)

                Return
            End If

            ' Clamps the selection again before it is used to index _items.
            NormalizeSelection()

            ' Side cards come first so the center card paints over them, and their hits come
            ' earlier in the list, so the center card wins in HitTest.
            If plan.ShowSideCards Then
                DrawSideCards(canvas, ctx, _stageRect, dpi, plan, accent, isRtl)
            End If

            ' While an animation runs, the outgoing and incoming cards are both drawn; otherwise
            ' only the selected card is.
            If IsSelectionMotionActive Then
                DrawTransitioningCenterCards(canvas, ctx, _stageRect, dpi, plan, accent, isRtl)
            Else
                DrawCenterCard(canvas, ctx, _stageRect, dpi, plan, accent, isRtl)
            End If

            ' Buttons are drawn last in the stage, so they sit above the cards and take precedence
            ' in hit testing.
            If plan.ShowNavButtons Then
                DrawNavigationButtons(canvas, ctx, _stageRect, dpi, plan, accent, isRtl)
            End If
        End Sub

        Private Sub DrawSideCards(canvas As SKCanvas,
                                  ctx As DRAVOLIOThemeContext,
                                  stage As SKRect,
                                  dpi As Single,
                                  plan As DRAVOLIOContentCarouselLayoutPlan,
                                  accent As SKColor,
                                  isRtl As Boolean)
            ' A single item has no neighbors to show.
            If _items.Count <= 1 Then
                Return
            End If

            ' Neighbors are taken from the selected index even during an animation, so the side
            ' cards show the destination's neighbors at once.
            Dim previousIndex = DRAVOLIOContentCarouselPolicy.MoveIndex(_selectedIndex, -1, _items.Count, _isLooping)
            Dim nextIndex = DRAVOLIOContentCarouselPolicy.MoveIndex(_selectedIndex, 1, _items.Count, _isLooping)

            ' When not looping, a neighbor that equals the selection is treated as absent, so no
            ' copy of the selected item is drawn at an edge.
            If previousIndex = _selectedIndex AndAlso Not _isLooping Then
                previousIndex = -1
            End If

            If nextIndex = _selectedIndex AndAlso Not _isLooping Then
                nextIndex = -1
            End If

            ' Side cards get the plan's fraction of the stage height, are vertically centered and
            ' are inset from the stage's outer edges.
            Dim sideWidth = ResolveSideCardWidth(stage, dpi, plan)
            Dim sideHeight = stage.Height * plan.SideCardScale
            Dim sideTop = stage.MidY - sideHeight / 2.0F
            Dim outerInset = plan.SideCardEdgeInsetPx

            Dim leftSideRect As New SKRect(stage.Left + outerInset,
                                           sideTop,
                                           stage.Left + outerInset + sideWidth,
                                           sideTop + sideHeight)

            Dim rightSideRect As New SKRect(stage.Right - outerInset - sideWidth,
                                            sideTop,
                                            stage.Right - outerInset,
                                            sideTop + sideHeight)

            ' In right-to-left layouts the next item shows on the left and the previous item on
            ' the right.
            Dim visibleLeftIndex = If(isRtl, nextIndex, previousIndex)
            Dim visibleRightIndex = If(isRtl, previousIndex, nextIndex)

            If visibleLeftIndex >= 0 Then
                DrawAdjacentSlideCard(canvas, ctx, leftSideRect, dpi, plan, accent, visibleLeftIndex)
            End If

            If visibleRightIndex >= 0 Then
                DrawAdjacentSlideCard(canvas, ctx, rightSideRect, dpi, plan, accent, visibleRightIndex)
            End If
        End Sub

        Private Sub DrawAdjacentSlideCard(canvas As SKCanvas,
                                          ctx As DRAVOLIOThemeContext,
                                          rect As SKRect,
                                          dpi As Single,
                                          plan As DRAVOLIOContentCarouselLayoutPlan,
                                          accent As SKColor,
                                          index As Integer)
            If index < 0 OrElse index >= _items.Count Then
                Return
            End If

            Using fill = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(56)
            }
                canvas.DrawRoundRect(rect, plan.CardRadiusPx, plan.CardRadiusPx, fill)
            End Using

            Using stroke = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = accent.WithAlpha(40)
            }
                canvas.DrawRoundRect(rect, plan.CardRadiusPx, plan.CardRadiusPx, stroke)
            End Using

            ' Padding is capped at 12 px times dpi times chrome scale, so narrow side cards keep
            ' room for text.
            Dim inner = Inset(rect, Math.Min(plan.CardPaddingPx, 12.0F * dpi * plan.ResponsiveProfile.ChromeScale))
            Dim item = _items(index)
            ' The title band runs from 18 px above the vertical center to 2 px below it; the
            ' subtitle band starts 3 px under it and is 19 px tall, all scaled by dpi.
            Dim titleRect As New SKRect(inner.Left, inner.MidY - 18.0F * dpi, inner.Right, inner.MidY + 2.0F * dpi)
            Dim subtitleRect As New SKRect(inner.Left, titleRect.Bottom + 3.0F * dpi, inner.Right, titleRect.Bottom + 22.0F * dpi)

            DrawSingleLineText(canvas,
                               ctx,
                               item.Title,
                               titleRect,
                               dpi,
                               DRAVOLIOTextStyle.Caption,
                               DRAVOLIOContentCarouselPolicy.ResolvePrimaryTextColor(ctx).WithAlpha(176),
                               TextAlign.Center,
                               False)

            If item.Subtitle.Length > 0 Then
                Dim sideCaptionColor = DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx).WithAlpha(150)

                DrawSingleLineText(canvas,
                                   ctx,
                                   item.Subtitle,
                                   subtitleRect,
                                   dpi,
                                   DRAVOLIOTextStyle.Micro,
                                   sideCaptionColor,
                                   TextAlign.Center,
                                   False)
            End If

            ' The whole side card becomes an Item hit for its index, so clicking a neighbor
            ' selects it.
            _hits.Add(New CarouselHit(CarouselHitKind.Item, index, rect))
        End Sub

        Private Sub DrawCenterCard(canvas As SKCanvas,
                                   ctx As DRAVOLIOThemeContext,
                                   stage As SKRect,
                                   dpi As Single,
                                   plan As DRAVOLIOContentCarouselLayoutPlan,
                                   accent As SKColor,
                                   isRtl As Boolean)
            ' Resting state: the selected item with no offset, full opacity and a recorded hit.
            DrawCenterCardAtIndex(canvas,
                                  ctx,
                                  stage,
                                  dpi,
                                  plan,
                                  accent,
                                  isRtl,
                                  _selectedIndex,
                                  0.0F,
                                  1.0F,
                                  True)
        End Sub

        Private Sub DrawTransitioningCenterCards(canvas As SKCanvas,
                                                 ctx As DRAVOLIOThemeContext,
                                                 stage As SKRect,
                                                 dpi As Single,
                                                 plan As DRAVOLIOContentCarouselLayoutPlan,
                                                 accent As SKColor,
                                                 isRtl As Boolean)
            ' Example: with a 500 px stage the travel is 40 px. With direction +1 and progress
            ' 0.25, the outgoing card sits at -10 px with opacity 0.75 and the incoming card at
            ' +30 px with opacity 0.25.
            Dim progress = DRAVOLIOMotionSystem.ClampProgress(_motionProgress)
            Dim travelPx = stage.Width * 0.08F
            Dim outgoingOffset = -CSng(_motionDirection) * travelPx * progress
            Dim incomingOffset = CSng(_motionDirection) * travelPx * (1.0F - progress)

            ' The outgoing card records no hit, so during an animation only the incoming card
            ' accepts clicks.
            DrawCenterCardAtIndex(canvas,
                                  ctx,
                                  stage,
                                  dpi,
                                  plan,
                                  accent,
                                  isRtl,
                                  _motionFromIndex,
                                  outgoingOffset,
                                  1.0F - progress,
                                  False)

            DrawCenterCardAtIndex(canvas,
                                  ctx,
                                  stage,
                                  dpi,
                                  plan,
                                  accent,
                                  isRtl,
                                  _motionToIndex,
                                  incomingOffset,
                                  progress,
                                  True)
        End Sub

        Private Sub DrawCenterCardAtIndex(canvas As SKCanvas,
                                          ctx As DRAVOLIOThemeContext,
                                          stage As SKRect,
                                          dpi As Single,
                                          plan As DRAVOLIOContentCarouselLayoutPlan,
                                          accent As SKColor,
                                          isRtl As Boolean,
                                          itemIndex As Integer,
                                          offsetX As Single,
                                          opacity As Single,
                                          addHit As Boolean)
            If itemIndex < 0 OrElse itemIndex >= _items.Count Then
                Return
            End If

            Dim clampedOpacity = DRAVOLIOMotionSystem.ClampProgress(opacity)

            ' A card with near-zero opacity is skipped entirely, including its hit, so at progress
            ' 0 the incoming card cannot be clicked yet.
            If clampedOpacity <= 0.001F Then
                Return
            End If

            Dim centerWidth = ResolveCenterCardWidth(stage, dpi, plan)
            ' Height is the stage height less 30 px times dpi times gap scale, capped at the
            ' plan's maximum; the card is centered and then shifted by offsetX.
            Dim centerHeight = Math.Min(stage.Height - 30.0F * dpi * plan.ResponsiveProfile.GapScale, plan.CenterCardMaxHeightPx)
            Dim centerRect As New SKRect(stage.MidX - centerWidth / 2.0F + offsetX,
                                         stage.MidY - centerHeight / 2.0F,
                                         stage.MidX + centerWidth / 2.0F + offsetX,
                                         stage.MidY + centerHeight / 2.0F)

            centerRect = PixelSnap.SnapRect(centerRect, dpi)

            ' Each base alpha is scaled by the opacity through WithOpacity, so fill, border and
            ' text fade together.
            Using fill = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = WithOpacity(accent.WithAlpha(36), clampedOpacity)
            }
                canvas.DrawRoundRect(centerRect, plan.CardRadiusPx, plan.CardRadiusPx, fill)
            End Using

            Using stroke = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.4F * dpi),
                .Color = WithOpacity(accent.WithAlpha(150), clampedOpacity)
            }
                canvas.DrawRoundRect(centerRect, plan.CardRadiusPx, plan.CardRadiusPx, stroke)
            End Using

            Dim item = _items(itemIndex)
            Dim inner = Inset(centerRect, plan.CardPaddingPx)
            Dim align = If(isRtl, TextAlign.Right, TextAlign.Left)

            ' The title band is 34 px tall; the subtitle band starts 2 px below it and ends 26 px
            ' below the title; the detail band runs from 8 px under the subtitle to the inner
            ' bottom.
            Dim titleRect As New SKRect(inner.Left,
                                        inner.Top,
                                        inner.Right,
                                        inner.Top + 34.0F * dpi)

            Dim subtitleRect As New SKRect(inner.Left,
                                           titleRect.Bottom + 2.0F * dpi,
                                           inner.Right,
                                           titleRect.Bottom + 26.0F * dpi)

            Dim detailRect As New SKRect(inner.Left,
                                         subtitleRect.Bottom + 8.0F * dpi,
                                         inner.Right,
                                         inner.Bottom)

            DrawSingleLineText(canvas,
                               ctx,
                               item.Title,
                               titleRect,
                               dpi,
                               DRAVOLIOTextStyle.Title,
                               WithOpacity(DRAVOLIOContentCarouselPolicy.ResolvePrimaryTextColor(ctx), clampedOpacity),
                               align,
                               False)

            ' Subtitle and detail are also gated by the plan, so compact layouts can drop them
            ' even when the item has text.
            If plan.ShowSubtitle AndAlso item.Subtitle.Length > 0 Then
                DrawSingleLineText(canvas,
                                   ctx,
                                   item.Subtitle,
                                   subtitleRect,
                                   dpi,
                                   DRAVOLIOTextStyle.Caption,
                                   WithOpacity(DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx), clampedOpacity),
                                   align,
                                   False)
            End If

            If plan.ShowDetail AndAlso item.Detail.Length > 0 Then
                ' The detail color is first set to alpha 150 and then scaled by opacity; at
                ' opacity 0.5 it ends at alpha 75.
                Dim detailTitleColor = DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx).WithAlpha(150)
                DrawSingleLineText(canvas,
                                   ctx,
                                   item.Detail,
                                   detailRect,
                                   dpi,
                                   DRAVOLIOTextStyle.Body,
                                   WithOpacity(detailTitleColor, clampedOpacity),
                                   align,
                                   False)
            End If

            ' Only the resting card or the incoming card records a hit.
            If addHit Then
                _hits.Add(New CarouselHit(CarouselHitKind.Item, itemIndex, centerRect))
            End If
        End Sub

        Private Sub DrawNavigationButtons(canvas As SKCanvas,
                                          ctx As DRAVOLIOThemeContext,
                                          stage As SKRect,
                                          dpi As Single,
                                          plan As DRAVOLIOContentCarouselLayoutPlan,
                                          accent As SKColor,
                                          isRtl As Boolean)
            If plan Is Nothing OrElse plan.NavButtonSizePx <= 1.0F Then
                Return
            End If

            ' Buttons are square, vertically centered on the stage and inset from its left and
            ' right edges.
            Dim buttonSize = plan.NavButtonSizePx
            Dim top = stage.MidY - buttonSize / 2.0F

            Dim leftRect As New SKRect(stage.Left + plan.NavButtonInsetPx,
                                       top,
                                       stage.Left + plan.NavButtonInsetPx + buttonSize,
                                       top + buttonSize)

            Dim rightRect As New SKRect(stage.Right - plan.NavButtonInsetPx - buttonSize,
                                        top,
                                        stage.Right - plan.NavButtonInsetPx,
                                        top + buttonSize)

            ' Only the positions swap in right-to-left layouts: Next keeps the "›" glyph and
            ' Previous keeps "‹" on either side.
            Dim leftKind = If(isRtl, CarouselHitKind.NextButton, CarouselHitKind.PreviousButton)
            Dim rightKind = If(isRtl, CarouselHitKind.PreviousButton, CarouselHitKind.NextButton)

            DrawNavButton(canvas, ctx, leftRect, dpi, plan, accent, leftKind, If(isRtl, "›", "‹"))
            DrawNavButton(canvas, ctx, rightRect, dpi, plan, accent, rightKind, If(isRtl, "‹", "›"))
        End Sub

        Private Sub DrawNavButton(canvas As SKCanvas,
                                  ctx As DRAVOLIOThemeContext,
                                  rect As SKRect,
                                  dpi As Single,
                                  plan As DRAVOLIOContentCarouselLayoutPlan,
                                  accent As SKColor,
                                  kind As CarouselHitKind,
                                  text As String)
            ' Pressed (90) takes priority over hover (62) and idle (34); the match is on kind
            ' only, since every button hit has index -1.
            Dim alpha As Byte = 34

            If _pressedKind = kind Then
                alpha = 90
            ElseIf _hoverKind = kind Then
                alpha = 62
            End If

            Using fill = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(alpha)
            }
                canvas.DrawRoundRect(rect, plan.NavButtonRadiusPx, plan.NavButtonRadiusPx, fill)
            End Using

            Using stroke = New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = accent.WithAlpha(64)
            }
                canvas.DrawRoundRect(rect, plan.NavButtonRadiusPx, plan.NavButtonRadiusPx, stroke)
            End Using

            DrawSingleLineText(canvas,
                               ctx,
                               text,
                               rect,
                               dpi,
                               DRAVOLIOTextStyle.Title,
                               DRAVOLIOContentCarouselPolicy.ResolvePrimaryTextColor(ctx),
                               TextAlign.Center,
                               False)

            ' Index -1 is safe here because OnMouseUp does not compare indices for button kinds.
            _hits.Add(New CarouselHit(kind, -1, rect))
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               dpi As Single,
                               plan As DRAVOLIOContentCarouselLayoutPlan,
                               accent As SKColor,
                               isRtl As Boolean)
            If plan Is Nothing OrElse Not plan.ShowFooter OrElse plan.FooterHeightPx <= 1.0F Then
                Return
            End If

            ' The footer band is the bottom FooterHeightPx of the content area; indicators are
            ' centered in it.
            Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
            DrawIndicators(canvas, footerRect, dpi, plan, accent)

            If plan.ShowBoundaryText Then
                ' The boundary note takes the trailing 45% of the footer's width.
                Dim boundaryRect = If(isRtl,
                                      New SKRect(footerRect.Left, footerRect.Top, footerRect.Left + footerRect.Width * 0.45F, footerRect.Bottom),
                                      New SKRect(footerRect.Right - footerRect.Width * 0.45F, footerRect.Top, footerRect.Right, footerRect.Bottom))

                DrawSingleLineText(canvas,
                                   ctx,
                                   "Visual content carousel only • app owns content and data",
                                   boundaryRect,
                                   dpi,
                                   DRAVOLIOTextStyle.Micro,
                                   DRAVOLIOContentCarouselPolicy.ResolveMutedTextColor(ctx),
                                   If(isRtl, TextAlign.Left, TextAlign.Right),
                                   False)
            End If
        End Sub

        Private Sub DrawIndicators(canvas As SKCanvas,
                                   footer As SKRect,
                                   dpi As Single,
                                   plan As DRAVOLIOContentCarouselLayoutPlan,
                                   accent As SKColor)
            If _items.Count <= 0 OrElse plan Is Nothing Then
                Return
            End If

            ' The indicator count is capped by the plan; when the selection lies past the cap, no
            ' drawn indicator is widened or highlighted.
            Dim visibleCount = Math.Min(_items.Count, plan.MaxVisibleIndicators)

            ' First pass measures the row so it can be centered. With 3 indicators, the middle one
            ' selected, size 8, selected width 24 and gap 6, the total is 8 + 6 + 24 + 6 + 8 = 52,
            ' and drawing starts at MidX - 26.
            Dim totalWidth As Single = 0.0F

            For i As Integer = 0 To visibleCount - 1
                totalWidth += If(i = _selectedIndex, plan.IndicatorSelectedWidthPx, plan.IndicatorSizePx)

                If i < visibleCount - 1 Then
                    totalWidth += plan.IndicatorGapPx
                End If
            Next

            Dim x = footer.MidX - totalWidth / 2.0F
            Dim y = footer.MidY - plan.IndicatorSizePx / 2.0F

            ' Second pass draws with the same widths and steps used in the measuring pass.
            For i As Integer = 0 To visibleCount - 1
                Dim selected = i = _selectedIndex
                Dim width = If(selected, plan.IndicatorSelectedWidthPx, plan.IndicatorSizePx)
                Dim rect As New SKRect(x, y, x + width, y + plan.IndicatorSizePx)

                Using fill = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(If(selected, CByte(180), CByte(76)))
                }
                    canvas.DrawRoundRect(rect, plan.IndicatorSizePx / 2.0F, plan.IndicatorSizePx / 2.0F, fill)
                End Using

                ' The hit box grows by 5 px times dpi times gap scale on every side; at dpi 1 and
                ' scale 1, an 8 px dot gets an 18 px target.
                _hits.Add(New CarouselHit(CarouselHitKind.Indicator, i, Inflate(rect, 5.0F * dpi * plan.ResponsiveProfile.GapScale)))
                x += width + plan.IndicatorGapPx
            Next
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim hit = HitTest(ptPx)
            Dim kind = If(hit Is Nothing, CarouselHitKind.None, hit.Kind)
            Dim index = If(hit Is Nothing, -1, hit.Index)

            ' Repaints only when the hovered kind or index changes, not on every move.
            If kind <> _hoverKind OrElse index <> _hoverIndex Then
                _hoverKind = kind
                _hoverIndex = index
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button is handled; other buttons return False for other handlers.
            If button <> CInt(Windows.Forms.MouseButtons.Left) Then
                Return False
            End If

            Dim hit = HitTest(ptPx)

            If hit Is Nothing Then
                ' A click on empty stage area is still consumed but records no press; a click
                ' outside the stage returns False.
                Return _stageRect.Contains(ptPx.X, ptPx.Y)
            End If

            _pressedKind = hit.Kind
            _pressedIndex = hit.Index
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(Windows.Forms.MouseButtons.Left) Then
                Return False
            End If

            ' The press is captured and then cleared before hit testing, so every exit path leaves
            ' no press recorded.
            Dim pressedKind = _pressedKind
            Dim pressedIndex = _pressedIndex

            _pressedKind = CarouselHitKind.None
            _pressedIndex = -1

            Dim hit = HitTest(ptPx)

            ' Releasing over nothing or over a different kind cancels the click and repaints to
            ' drop the pressed look.
            If hit Is Nothing OrElse hit.Kind <> pressedKind Then
                InvalidateVisual()
                Return False
            End If

            ' Items and indicators must also be released over the same index; button hits always
            ' carry -1, so their index is not compared.
            If hit.Index <> pressedIndex AndAlso pressedKind <> CarouselHitKind.PreviousButton AndAlso pressedKind <> CarouselHitKind.NextButton Then
                InvalidateVisual()
                Return False
            End If

            ' The action fires on release; each branch reaches SetSelectedIndex, which repaints
            ' and clears the pressed highlight.
            Select Case pressedKind
                Case CarouselHitKind.PreviousButton
                    MovePrevious()

                Case CarouselHitKind.NextButton
                    MoveNext()

                Case CarouselHitKind.Item, CarouselHitKind.Indicator
                    If hit.Index >= 0 Then
                        SetSelectedIndex(hit.Index, True)
                    End If
            End Select

            Return True
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ' Losing host focus clears only the press; hover is kept.
            _pressedKind = CarouselHitKind.None
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            ' The wheel is claimed only when the control is visible, enabled, keyboard-focused,
            ' under the pointer on the stage, and holds more than one item.
            Return Visible _
                AndAlso Enabled _
                AndAlso HasKeyboardFocus _
                AndAlso _stageRect.Contains(ptPx.X, ptPx.Y) _
                AndAlso _items.Count > 1
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then
                Return False
            End If

            ' Also checks the direction, so a non-looping carousel at an end does not claim a
            ' wheel step it cannot use.
            Return CanMoveByWheel(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            If Not CanMoveByWheel(delta) Then
                Return
            End If

            ' A negative delta moves forward and a positive delta moves back, matching the checks
            ' in CanMoveByWheel.
            If delta < 0 Then
                MoveNext()
            ElseIf delta > 0 Then
                MovePrevious()
            End If
        End Sub

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Windows.Forms.Keys) As Boolean
            ' Returns False when disabled or empty so the key can reach other handlers.
            If Not Enabled OrElse _items.Count = 0 Then
                Return False
            End If

            Select Case keyCode
                Case Windows.Forms.Keys.Left
                    ' Arrow keys are mirrored in right-to-left layouts so the arrow's direction
                    ' matches the visual move.
                    If DRAVOLIOContentCarouselPolicy.ResolveRightToLeft() Then
                        MoveBy(1)
                    Else
                        MoveBy(-1)
                    End If

                    Return True

                Case Windows.Forms.Keys.Right
                    If DRAVOLIOContentCarouselPolicy.ResolveRightToLeft() Then
                        MoveBy(-1)
                    Else
                        MoveBy(1)
                    End If

                    Return True

                Case Windows.Forms.Keys.Home
                    ' Every handled key returns True, even when the selection does not change.
                    SetSelectedIndex(0, True)
                    Return True

                Case Windows.Forms.Keys.End
                    SetSelectedIndex(_items.Count - 1, True)
                    Return True

                Case Windows.Forms.Keys.PageUp
                    MoveBy(-1)
                    Return True

                Case Windows.Forms.Keys.Enter,
                     Windows.Forms.Keys.Space,
                     Windows.Forms.Keys.PageDown
                    MoveBy(1)
                    Return True

                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Focus eligibility comes from the shared composite-content policy, using this type's
            ' contract and the current visibility and enabled state.
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        Private Sub MoveBy(delta As Integer)
            If _items.Count <= 0 Then
                Return
            End If

            ' Records the step's sign for ResolveMotionDirection; Finally resets it so jumps by
            ' other paths use index order again, even if this call throws.
            _requestedMotionDirection = Math.Sign(delta)

            Try
                SetSelectedIndex(DRAVOLIOContentCarouselPolicy.MoveIndex(_selectedIndex, delta, _items.Count, _isLooping), True)
            Finally
                _requestedMotionDirection = 0
            End Try
        End Sub

        Private Function CanMoveByWheel(delta As Integer) As Boolean
            If _items.Count <= 1 OrElse delta = 0 Then
                Return False
            End If

            ' A looping carousel with at least two items can always take a wheel step.
            If _isLooping Then
                Return True
            End If

            ' Without looping, a negative delta needs a next item and a positive delta a previous
            ' one. With 3 items and the clamped index at 2, a delta of -120 gives 2 < 2, which is
            ' False.
            Dim currentIndex = DRAVOLIOContentCarouselPolicy.ClampIndex(_selectedIndex, _items.Count)

            If delta < 0 Then
                Return currentIndex < _items.Count - 1
            End If

            If delta > 0 Then
                Return currentIndex > 0
            End If

            Return False
        End Function

        Private Sub SetSelectedIndex(index As Integer, shouldRaiseEvent As Boolean)
            ' Change is measured against the stored index, so re-selecting the current index
            ' starts no animation and raises no event but still repaints.
            Dim normalized = DRAVOLIOContentCarouselPolicy.ClampIndex(index, _items.Count)
            Dim oldIndex = _selectedIndex
            Dim changed = _selectedIndex <> normalized

            _selectedIndex = normalized

            If changed Then
                ' Starts after the field update, so the animation's destination matches the new
                ' selection.
                StartSelectionMotion(oldIndex, normalized)
            End If

            InvalidateVisual()

            If changed AndAlso shouldRaiseEvent Then
                RaiseSelectedItemChangedSafe()
            End If
        End Sub

        Private Sub NormalizeSelection()
            ' If clamping moves the selection, a running animation is cancelled because its
            ' indices belong to the old selection.
            Dim normalized = DRAVOLIOContentCarouselPolicy.ClampIndex(_selectedIndex, _items.Count)

            If normalized <> _selectedIndex Then
                CancelSelectionMotion()
            End If

            _selectedIndex = normalized
        End Sub

        Private Function IsSelectionMotionActive() As Boolean
            ' Also range-checks both indices against the current count, so stale values never
            ' cause an out-of-range draw.
            Return _motionFromIndex >= 0 _
                   AndAlso _motionFromIndex < _items.Count _
                   AndAlso _motionToIndex >= 0 _
                   AndAlso _motionToIndex < _items.Count _
                   AndAlso _motionProgress < 0.999F
        End Function

        Private Sub StartSelectionMotion(oldIndex As Integer, newIndex As Integer)
            ' Any running animation is cancelled first, so a quick second step restarts from
            ' progress 0 using the newly replaced index.
            CancelSelectionMotion()

            ' An invalid or identical pair, such as an old index of -1, leaves the control at rest
            ' with progress 1.
            If oldIndex < 0 OrElse oldIndex >= _items.Count OrElse newIndex < 0 OrElse newIndex >= _items.Count OrElse oldIndex = newIndex Then
                _motionProgress = 1.0F
                Return
            End If

            _motionFromIndex = oldIndex
            _motionToIndex = newIndex
            _motionProgress = 0.0F
            _motionDirection = ResolveMotionDirection(oldIndex, newIndex)

            ' The timeline runs from 0 to 1 under the SelectionMove token. The runner's three
            ' callbacks request a repaint, apply each frame's progress, and reset the state at the
            ' end.
            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.SelectionMove, 0.0F, 1.0F)
            _selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me,
                                                                          "DRAVOLIOContentCarousel.SelectionMove",
                                                                          plan,
                                                                          AddressOf RequestSelectionMotionFrame,
                                                                          AddressOf ApplySelectionMotionFrame,
                                                                          AddressOf CompleteSelectionMotionFrame,
                                                                          Nothing)
            _selectionMotionRunner.Start()
        End Sub

        Private Sub CancelSelectionMotion()
            ' Disposes the runner and resets the motion fields, so IsSelectionMotionActive reports
            ' False and the next paint draws the resting card.
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If

            _motionFromIndex = -1
            _motionToIndex = -1
            _motionProgress = 1.0F
        End Sub

        ''' <summary>
        ''' A step made by MoveBy uses the sign of its delta. Otherwise, when looping with more than
        ''' two items, wrapping from the last item to the first counts as a forward step, and the
        ''' reverse as a backward step. With 5 items, 4 to 0 gives +1 instead of the -1 that plain
        ''' index order would give. Without looping, or for any other jump, the direction follows
        ''' index order.
        ''' </summary>
        Private Function ResolveMotionDirection(oldIndex As Integer, newIndex As Integer) As Integer
            If _requestedMotionDirection <> 0 Then
                Return _requestedMotionDirection
            End If

            If _items.Count > 2 AndAlso _isLooping Then
                If oldIndex = _items.Count - 1 AndAlso newIndex = 0 Then
                    Return 1
                End If

                If oldIndex = 0 AndAlso newIndex = _items.Count - 1 Then
                    Return -1
                End If
            End If

            Return If(newIndex >= oldIndex, 1, -1)
        End Function

        Private Sub RequestSelectionMotionFrame()
            ' Frame requests only repaint; progress itself changes in ApplySelectionMotionFrame.
            InvalidateVisual()
        End Sub

        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            ' Clamped so a frame value outside 0 to 1 cannot push the card offsets or opacities
            ' past their ends.
            _motionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            InvalidateVisual()
        End Sub

        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            ' Resets the indices and drops the runner reference; the next paint takes the
            ' DrawCenterCard path.
            _motionProgress = 1.0F
            _motionFromIndex = -1
            _motionToIndex = -1
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        Private Function FindItemIndex(itemKey As String) As Integer
            ' Null becomes empty and surrounding spaces are trimmed; an empty key never matches.
            ' Comparison is ordinal and ignores case, matching the duplicate check in AddItem.
            Dim key = (If(itemKey, String.Empty)).Trim()

            If key.Length = 0 Then
                Return -1
            End If

            For i As Integer = 0 To _items.Count - 1
                If String.Equals(_items(i).Key, key, StringComparison.OrdinalIgnoreCase) Then
                    Return i
                End If
            Next

            Return -1
        End Function

        Private Overloads Function HitTest(pt As SKPoint) As CarouselHit
            ' Searches from the end, so the most recently drawn rectangle wins where hits overlap.
            For i As Integer = _hits.Count - 1 To 0 Step -1
                Dim hit = _hits(i)

                If hit.Rect.Contains(pt.X, pt.Y) Then
                    Return hit
                End If
            Next

            Return Nothing
        End Function

        Private Sub ResetPointerState()
            ' Skips the repaint when hover and press are already clear.
            If _hoverKind = CarouselHitKind.None AndAlso _hoverIndex < 0 AndAlso _pressedKind = CarouselHitKind.None AndAlso _pressedIndex < 0 Then
                Return
            End If

            _hoverKind = CarouselHitKind.None
            _hoverIndex = -1
            _pressedKind = CarouselHitKind.None
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            ' No clamping: an inset larger than half the width or height produces an inverted
            ' rectangle, which Render's size check rejects for the content area.
            Return New SKRect(rect.Left + insetPx,
                              rect.Top + insetPx,
                              rect.Right - insetPx,
                              rect.Bottom - insetPx)
        End Function

        Private Shared Function ResolveSideCardWidth(stage As SKRect,
                                                    dpi As Single,
                                                    plan As DRAVOLIOContentCarouselLayoutPlan) As Single
            ' Returns 0 for a degenerate stage or a missing plan.
            If stage.Width <= 1.0F OrElse plan Is Nothing Then
                Return 0.0F
            End If

            ' The width is 19% of the stage, held between 76 and 164 px times dpi times content
            ' scale. At dpi 1 and scale 1, a 600 px stage gives 114 px and a 300 px stage gives
            ' 57, raised to 76.
            Return Math.Max(76.0F * dpi * plan.ResponsiveProfile.ContentScale,
                            Math.Min(164.0F * dpi * plan.ResponsiveProfile.ContentScale,
                                     stage.Width * 0.19F))
        End Function

        Private Shared Function ResolveCenterCardWidth(stage As SKRect,
                                                       dpi As Single,
                                                       plan As DRAVOLIOContentCarouselLayoutPlan) As Single
            If stage.Width <= 1.0F OrElse plan Is Nothing Then
                Return 0.0F
            End If

            ' Without side cards, the width is the stage less a 32 px times dpi times gap scale
            ' margin, but never below the smaller of the plan's minimum width and 88% of the
            ' stage.
            If Not plan.ShowSideCards Then
                Return Math.Max(Math.Min(plan.CenterCardMinWidthPx, stage.Width * 0.88F),
                                stage.Width - 32.0F * dpi * plan.ResponsiveProfile.GapScale)
            End If

            ' Each side reserves the side-card width plus 46 px times dpi times gap scale. With an
            ' 800 px stage at dpi 1 and scale 1, that is (152 + 46) × 2 = 396, leaving 404 px,
            ' which is above the 368 px readable floor.
            Dim sideTotalWidth = (ResolveSideCardWidth(stage, dpi, plan) + 46.0F * dpi * plan.ResponsiveProfile.GapScale) * 2.0F
            Dim availableWidth = stage.Width - sideTotalWidth
            Dim minimumReadableWidth = stage.Width * 0.46F
            Dim preferredWidth = Math.Min(plan.CenterCardMaxWidthPx, Math.Max(availableWidth, minimumReadableWidth))

            ' The floor is the smaller of the plan's minimum width and 72% of the stage. With a
            ' 320 px minimum and the 404 px preferred width from above, the result is 404.
            Return Math.Max(Math.Min(plan.CenterCardMinWidthPx, stage.Width * 0.72F),
                            Math.Min(preferredWidth, stage.Width - 32.0F * dpi * plan.ResponsiveProfile.GapScale))
        End Function

        Private Shared Function Inflate(rect As SKRect, amountPx As Single) As SKRect
            ' Grows the rectangle equally on every side; it is used to enlarge indicator hit
            ' targets.
            Return New SKRect(rect.Left - amountPx,
                              rect.Top - amountPx,
                              rect.Right + amountPx,
                              rect.Bottom + amountPx)
        End Function

        Private Shared Function WithOpacity(color As SKColor, opacity As Single) As SKColor
            Dim clampedOpacity = Math.Max(0.0F, Math.Min(1.0F, opacity))
            ' Scales the existing alpha by the opacity; alpha 150 at opacity 0.5 gives 75.
            Dim alpha = CInt(CDbl(color.Alpha) * CDbl(clampedOpacity))

            ' Keeps the value in byte range before CByte converts it.
            If alpha < 0 Then
                alpha = 0
            End If

            If alpha > 255 Then
                alpha = 255
            End If

            Return color.WithAlpha(CByte(alpha))
        End Function

    End Class

End Namespace
