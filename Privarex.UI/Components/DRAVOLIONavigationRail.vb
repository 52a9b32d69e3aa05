' Draws and drives a vertical navigation rail. Callers add keyed items, and the control paints a
' header, a scrollable column of item rows and a footer with SkiaSharp, turning pointer, wheel and
' keyboard input into a selected index. Each render builds a layout plan from the theme context
' and bounds, then records every drawn row's rectangle in a hit list. All pointer handling reads
' that list, so input only matches rows shown by the last render. Selection changes pass through
' SetSelectedIndex, which scrolls the selected row into view, starts a timeline that slides an
' indicator from the old row rectangle to the new one, and raises SelectedItemChanged. The hover,
' pressed, selected, top-row and visible-count fields are state shared between the input handlers
' and the painting code.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Windows.Forms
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

    ''' <summary>
    ''' Visual-only DRAVOLIO Navigation Rail.
    '''
    ''' This control owns only compact navigation item presentation, keyboard/pointer selection input,
    ''' focus/hover/pressed/selected visuals, and adaptive rail layout. It does not create Forms,
    ''' change ActiveForm, own navigation stacks, construct child forms, talk to data sources, or
    ''' execute business operations.
    ''' </summary>
    Public NotInheritable Class DRAVOLIONavigationRail
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, Privarex.UI.Layout.IMASIntrinsicSizeContract

        ' ============================================================ Internals
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIONavigationRail))

        ''' <summary>
        ''' One painter per rail, used at the start of Render to draw the card surface behind the
        ''' header, rows and footer.
        ''' </summary>
        Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter = New DRAVOLIOVisualPrimitivesPainter()

        ''' <summary>
        ''' Per-item state kept in _items in insertion order. The constructor receives values
        ''' AddItem has already normalized, and inside this class only the constructor assigns
        ''' Label, Glyph and Badge, while Key stays fixed for lookups and SelectedItemKey.
        ''' </summary>
        Private NotInheritable Class NavigationRailItemState
            Friend Sub New(key As String, label As String, glyph As String, badge As String)
                _Key = key
                _Label = label
                _Glyph = glyph
                _Badge = badge
            End Sub

            Friend ReadOnly Property Key As String

            Friend Property Label As String

            Friend Property Glyph As String

            Friend Property Badge As String
        End Class

        ''' <summary>
        ''' A row rectangle recorded by DrawItem together with the item index it shows. HitTest and
        ''' the selection indicator look rows up through these entries, so the data is only as
        ''' current as the last render.
        ''' </summary>
        Private NotInheritable Class NavigationRailHit
            Friend Sub New(index As Integer, rect As SKRect)
                _Index = index
                _Rect = rect
            End Sub

            Friend ReadOnly Property Index As Integer

            Friend ReadOnly Property Rect As SKRect
        End Class

        ''' <summary>
        ''' Items in display order, capped at 48 by AddItem. The indices held in _selectedIndex,
        ''' _hoverIndex, _pressedIndex and _topIndex all point into this list.
        ''' </summary>
        Private ReadOnly _items As New List(Of NavigationRailItemState)()
        ''' <summary>
        ''' Cleared during each Render and refilled by DrawItem with one entry per visible row, in
        ''' top-to-bottom order, so pointer input that arrives before the first render finds no
        ''' rows.
        ''' </summary>
        Private ReadOnly _hits As New List(Of NavigationRailHit)()
        ''' <summary>
        ''' Default header text. Create and the Title setter replace it with whatever NormalizeTitle
        ''' returns.
        ''' </summary>
        Private _title As String = "Navigation"
        ''' <summary>
        ''' -1 means no selection. AddItem moves it to 0 when the first item arrives, and ClearItems
        ''' resets it to -1.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Hover also uses -1 for none. DrawItem compares each drawn row index with it to pick the
        ''' row fill.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' Set by OnMouseDown and consumed by OnMouseUp, which selects only if the release lands on
        ''' the same row. Mouse leave, cancel and host focus loss reset it to -1.
        ''' </summary>
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Index of the first item drawn in the viewport. Wheel input moves it one row at a time,
        ''' and EnsureVisibleIndex moves it when the selection changes.
        ''' </summary>
        Private _topIndex As Integer
        ''' <summary>
        ''' Chooses the measured widths in MeasureIntrinsicSize and is passed into the layout plan
        ''' in Render.
        ''' </summary>
        Private _isCompact As Boolean
        ''' <summary>
        ''' Padded card interior from the last render. OnMouseDown uses it to claim clicks that hit
        ''' no row.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Area left for rows between header and footer in the last render. WantsPointerWheel
        ''' accepts only wheel input whose point falls inside it.
        ''' </summary>
        Private _itemsRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Number of rows shown as of the last render; it starts at nine until a render computes
        ''' one. Keyboard paging, EnsureVisibleIndex and the scroll limits all read it.
        ''' </summary>
        Private _lastVisibleCount As Integer = 9
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' Timeline that drives the selection indicator. It is Nothing when no animation exists,
        ''' and StopSelectionMotion disposes it before any new one starts.
        ''' </summary>
        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Item indices the indicator slides between. They keep their last values after the motion
        ''' ends, but nothing reads them then because IsSelectionMotionActive is false.
        ''' </summary>
        Private _selectionMotionFromIndex As Integer = -1
        Private _selectionMotionToIndex As Integer = -1
        ''' <summary>
        ''' Runs from 0 to 1 while animating and rests at 1 otherwise. This is the interpolation
        ''' factor handed to LerpRect.
        ''' </summary>
        Private _selectionMotionProgress As Single = 1.0F
        ''' <summary>
        ''' Set when a motion starts and cleared on completion or stop. IsSelectionMotionActive also
        ''' requires a runner that is still running.
        ''' </summary>
        Private _hasSelectionMotion As Boolean
        ''' <summary>
        ''' Guards Dispose so StopSelectionMotion and the base disposal run once, even if Dispose is
        ''' called again.
        ''' </summary>
        Private _disposedLocal As Boolean

        ' ============================================================ Public events
        ''' <summary>
        ''' Raised after visual rail items are added or cleared.
        ''' The rail does not own routing, data sources, commands, or host layout.
        ''' </summary>
        Public Event NavigationRailChanged As EventHandler

        ''' <summary>
        ''' Raised after the selected visual item changes or the items are cleared. Repeated selection does not raise it.
        ''' </summary>
        Public Event SelectedItemChanged As EventHandler

        ' ============================================================ Construction
        Public Sub New()
        End Sub


        ''' <summary>
        ''' Factory that creates a rail with a normalized title before handing it to a host.
        ''' It does not create Forms or attach navigation ownership.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIONavigationRail
            ' Assigning the field directly skips the equality check, layout refresh and redraw
            ' that the Title setter performs.
            Dim rail As DRAVOLIONavigationRail = New DRAVOLIONavigationRail()
            rail._title = DRAVOLIONavigationRailPolicy.NormalizeTitle(title)
            Return rail
        End Function

        ' ============================================================ Navigation rail public state and commands
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Values are normalized first, so the equality test compares normalized text.
                ' Setting a value that normalizes to the current title does nothing.
                Dim safeTitle As String = DRAVOLIONavigationRailPolicy.NormalizeTitle(value)

                If String.Equals(_title, safeTitle, StringComparison.Ordinal) Then
                    Return
                End If

                _title = safeTitle

                ' Requests a layout refresh tagged with the property name, then a redraw. No event
                ' is raised for title changes.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIONavigationRail) & ".Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property IsCompact As Boolean
            Get
                Return _isCompact
            End Get
            Set(value As Boolean)
                ' Unchanged values return early, so assigning the same value again neither
                ' requests layout nor redraws.
                If _isCompact = value Then Return
                _isCompact = value

                ' MeasureIntrinsicSize returns different widths for compact and full mode, so the
                ' layout is asked to measure again.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIONavigationRail) & ".IsCompact")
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
                ' Returns String.Empty instead of Nothing when there is no selection, including
                ' after ClearItems. The upper bound check also covers an index past the end of the
                ' list.
                If _selectedIndex < 0 OrElse _selectedIndex >= _items.Count Then
                    Return String.Empty
                End If

                Return _items(_selectedIndex).Key
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' Built on every read from the item count and selected index, so the header badge
                ' always reflects current state without any caching.
                Return DRAVOLIONavigationRailPolicy.BuildSummary(ItemCount, _selectedIndex)
            End Get
        End Property

        Public Function GetItemKeys() As IReadOnlyList(Of String)
            ' Copies the keys into a new list and wraps it. The caller gets a snapshot in display
            ' order that later AddItem or ClearItems calls do not alter and that cannot be
            ' modified through the wrapper.
            Dim keys As List(Of String) = New List(Of String)()

            For Each item As NavigationRailItemState In _items
                keys.Add(item.Key)
            Next

            Return New ReadOnlyCollection(Of String)(keys)
        End Function

        Public Function AddItem(itemKey As String,
                                label As String,
                                Optional badgeText As String = Nothing,
                                Optional glyphText As String = Nothing) As DRAVOLIONavigationRail
            ' Once 48 items exist, further calls return with no change and no event. The return
            ' value is the same as on success, so callers cannot tell the item was dropped.
            If _items.Count >= 48 Then Return Me

            ' NormalizeKey also receives the prefix "nav" and the position the new item would
            ' take, counted from one. For example, with three items already present, that position
            ' is 4.
            Dim safeKey As String = DRAVOLIONavigationRailPolicy.NormalizeKey(itemKey,
                                                                         "nav",
                                                                         _items.Count + 1)

            ' Keys are matched ordinally after normalization. A duplicate key is ignored, leaving
            ' the existing item's label, glyph and badge unchanged and raising no event.
            If FindItemIndex(safeKey) >= 0 Then Return Me

            Dim safeLabel As String = DRAVOLIONavigationRailPolicy.NormalizeLabel(label)
            ' NormalizeGlyph gets the normalized label as its second argument, alongside the raw
            ' glyph text.
            _items.Add(New NavigationRailItemState(safeKey,
                                                   safeLabel,
                                                   DRAVOLIONavigationRailPolicy.NormalizeGlyph(glyphText,
                                                                                          safeLabel),
                                                   DRAVOLIONavigationRailPolicy.NormalizeBadge(badgeText)))

            ' The first added item becomes selected by direct assignment, so SelectedItemChanged
            ' is not raised for it and no motion starts. Later additions keep the current
            ' selection.
            If _selectedIndex < 0 Then _selectedIndex = 0
            ' Clamps the selection again and lets EnsureVisibleIndex adjust the top row for the
            ' new item count.
            NormalizeSelection()

            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIONavigationRail) & ".AddItem")
            InvalidateVisual()
            ' Only NavigationRailChanged is raised here, after layout and redraw have been
            ' requested.
            RaiseNavigationRailChangedSafe()

            Return Me
        End Function

        Public Function ClearItems() As DRAVOLIONavigationRail
            ' An already empty rail returns without raising either event.
            If _items.Count = 0 Then Return Me

            _items.Clear()
            ' All row indices are reset together, since any of them could otherwise point past the
            ' now empty list.
            _selectedIndex = -1
            _hoverIndex = -1
            _pressedIndex = -1
            _topIndex = 0
            ' Any running indicator timeline is disposed so no later frame updates progress for
            ' rows that no longer exist.
            StopSelectionMotion()

            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIONavigationRail) & ".ClearItems")
            InvalidateVisual()
            ' Both events fire, because the list changed and the selection dropped to -1.
            RaiseNavigationRailChangedSafe()
            RaiseSelectedItemChangedSafe()

            Return Me
        End Function

        Public Function SelectItem(itemKey As String) As Boolean
            ' Lookup is an ordinal match on the raw argument, without the normalization AddItem
            ' applies to keys, so only the stored form of a key matches.
            Dim index As Integer = FindItemIndex(itemKey)

            ' Unknown keys return False and leave selection, scroll position and events untouched.
            If index < 0 Then Return False

            ' Selecting the key that is already selected still returns True and redraws. It raises
            ' no event and starts no motion, because SetSelectedIndex sees no change.
            SetSelectedIndex(index,
                             True)

            Return True
        End Function

        Public Function MovePrevious() As DRAVOLIONavigationRail
            ' Steps one item up. The target passes through ClampIndex in MoveBy, and nothing
            ' happens on an empty rail.
            MoveBy(-1)

            Return Me
        End Function

        Public Function MoveNext() As DRAVOLIONavigationRail
            ' Steps one item down, with the same clamping and empty-rail handling as MovePrevious.
            MoveBy(1)

            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIONavigationRail
            ' Routes through the Title setter so normalization, the equality check and the refresh
            ' still apply. Like the other With methods, it returns the same instance for chaining.
            Title = value

            Return Me
        End Function

        Public Function WithCompact(value As Boolean) As DRAVOLIONavigationRail
            ' Routes through the IsCompact setter, so an unchanged value causes no layout request.
            IsCompact = value

            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIONavigationRail
            ' Fluent wrapper over SetSize that returns the rail for chaining.
            SetSize(sizeIntent)

            Return Me
        End Function

        ' ============================================================ Intrinsic layout
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Preferred and minimum sizes come from the same MeasureIntrinsicSize call with the
            ' current SizeIntent. They differ only in which part of the result is returned.
            Return MeasureIntrinsicSize(CreateSizeContext(context),
                                        SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context),
                                        SizeIntent).MinSize
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing measure context falls back to whatever EnsureContext builds from Nothing,
            ' so measuring can run before a host supplies a context.
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                             intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements Privarex.UI.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' The size depends only on compact mode, not on item count or title. Preferred is 84
            ' by 560 when compact and 276 by 560 otherwise; minimum is 64 or 72 wide by 160 tall;
            ' width is capped at 360 and height is unbounded.
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim preferredWidth As Single = If(_isCompact, 84.0F, 276.0F)
            Dim minimumWidth As Single = If(_isCompact, 64.0F, 72.0F)
            ' FromMeasured combines these sizes with the intent and context. The sixth argument
            ' flips with compact mode, and the inset of 14 applies on all four sides.
            Return DRAVOLIOSizeResolver.FromMeasured(New SKSize(preferredWidth, 560.0F),
                                                New SKSize(minimumWidth, 160.0F),
                                                New SKSize(360.0F, Single.PositiveInfinity),
                                                intent,
                                                safeContext,
                                                Not _isCompact,
                                                True,
                                                New DRAVOLIOLayoutInset(14.0F, 14.0F, 14.0F, 14.0F),
                                                DRAVOLIOLayoutInset.Empty,
                                                DRAVOLIOLayoutInset.Empty,
                                                False)
        End Function

        ' ============================================================ Rendering
        Protected Overrides Sub Render(canvas As SKCanvas,
                                       ctx As DRAVOLIOThemeContext,
                                       pixelBounds As SKRect)
            ' A missing canvas or theme context, or bounds of one pixel or less in either
            ' direction, ends the frame before anything is drawn. In that case _hits keeps what
            ' the previous render left.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' DPI is passed through SafeDpi and reused to snap every rectangle below, so edges
            ' land on whole device pixels.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds,
                                                      dpi)

            ' Snapping can shrink a barely visible area, so the size check is repeated on the
            ' snapped bounds.
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return
            ' The responsive profile comes from the theme, the snapped bounds, the size intent and
            ' the plan's thresholds. The plan then supplies every pixel metric the draw helpers
            ' use.
            Dim responsiveResult As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx,
                                                                                                      bounds,
                                                                                                      SizeIntent,
                                                                                                      DRAVOLIONavigationRailLayoutPlan.Thresholds)
            Dim plan As DRAVOLIONavigationRailLayoutPlan = DRAVOLIONavigationRailLayoutPlan.Create(responsiveResult, _isCompact)


            ' The card surface is painted first so the header, rows and footer draw over it.
            _primitives.DrawCardSurface(canvas,
                                        ctx,
                                        bounds,
                                        dpi,
                                        _contract,
                                        DRAVOLIOCardVisualStyle.Secondary)
            ' Content is the card inset by the plan's padding on every side. For example, a card
            ' 300 wide with 14 px padding leaves 272 px.
            _contentRect = PixelSnap.SnapRect(Inset(bounds,
                                                    plan.PaddingPx),
                                              dpi)

            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Hit rectangles are rebuilt from scratch each frame. DrawItem appends one per visible
            ' row, and the selection indicator reads them later in the same frame.
            _hits.Clear()

            ' Direction and accent are resolved once per frame and passed down so rows and
            ' indicator agree. DrawHeader and DrawFooter resolve the accent again on their own.
            Dim isRtl As Boolean = DRAVOLIONavigationRailPolicy.ResolveRightToLeft()
            Dim accent As SKColor = DRAVOLIONavigationRailPolicy.ResolveAccentColor(ctx)
            ' The header is drawn first, then the rows, then the footer. DrawItems places its rows
            ' between the heights the plan reserves for the other two.
            DrawHeader(canvas,
                       ctx,
                       _contentRect,
                       plan,
                       isRtl)
            DrawItems(canvas,
                      ctx,
                      _contentRect,
                      plan,
                      accent,
                      isRtl)
            DrawFooter(canvas,
                       ctx,
                       _contentRect,
                       plan,
                       isRtl)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               plan As DRAVOLIONavigationRailLayoutPlan,
                               isRtl As Boolean)
            ' Nothing is drawn when the plan hides the header or gives it no height.
            If Not plan.ShowHeader OrElse plan.HeaderHeightPx <= 0.0F Then Return

            Dim header As SKRect = PixelSnap.SnapRect(New SKRect(content.Left,
                                                                 content.Top,
                                                                 content.Right,
                                                                 content.Top + plan.HeaderHeightPx),
                                                      plan.Dpi)
            Dim accent As SKColor = DRAVOLIONavigationRailPolicy.ResolveAccentColor(ctx)
            ' The summary badge is capped at 34 percent of the header width. At DPI 1 and chrome
            ' scale 1 in a 200 px header, 0.34 × 200 = 68 is used instead of 74.
            Dim badgeWidth As Single = Math.Min(74.0F * plan.Dpi * plan.ResponsiveProfile.ChromeScale,
                                                header.Width * 0.34F)
            Dim badgeHeight As Single = 22.0F * plan.Dpi * plan.ResponsiveProfile.ChromeScale
            ' The badge sits at the trailing top corner, right in left-to-right layouts and left
            ' in right-to-left layouts, 4 DPI-scaled units below the header top.
            Dim badgeRect As SKRect = If(isRtl,
                                         New SKRect(header.Left,
                                                      header.Top + 4.0F * plan.Dpi,
                                                      header.Left + badgeWidth,
                                                      header.Top + 4.0F * plan.Dpi + badgeHeight),
                                         New SKRect(header.Right - badgeWidth,
                                                      header.Top + 4.0F * plan.Dpi,
                                                      header.Right,
                                                      header.Top + 4.0F * plan.Dpi + badgeHeight))

            Using fill As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(30)
                }
                ' A corner radius of 999 far exceeds half the badge height, so the rectangle draws
                ' as a pill with fully rounded ends.
                canvas.DrawRoundRect(badgeRect,
                                     999.0F,
                                     999.0F,
                                     fill)
            End Using

            ' The badge shows SummaryText, centered, in muted micro type.
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        SummaryText,
                                                        badgeRect,
                                                        plan.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                        DRAVOLIONavigationRailPolicy.ResolveMutedTextColor(ctx),
                                                        TypographyTextPrimitives.TextAlign.Center)

            ' The title takes the header width the badge leaves, keeping a 10-unit DPI-scaled
            ' space from it. Its height scales with the content scale rather than the chrome
            ' scale.
            Dim titleRect As SKRect = If(isRtl,
                                            New SKRect(badgeRect.Right + 10.0F * plan.Dpi,
                                                         header.Top,
                                                         header.Right,
                                                         header.Top + 32.0F * plan.Dpi * plan.ResponsiveProfile.ContentScale),
                                            New SKRect(header.Left,
                                                         header.Top,
                                                         badgeRect.Left - 10.0F * plan.Dpi,
                                                         header.Top + 32.0F * plan.Dpi * plan.ResponsiveProfile.ContentScale))

            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        _title,
                                                        titleRect,
                                                        plan.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                        DRAVOLIONavigationRailPolicy.ResolvePrimaryTextColor(ctx),
                                                        If(isRtl,
                                                           TypographyTextPrimitives.TextAlign.Right,
                                                           TypographyTextPrimitives.TextAlign.Left))

            ' When the plan omits boundary text, the header holds only the title and the summary
            ' badge.
            If Not plan.ShowBoundaryText Then
                Return
            End If

            ' Boundary text explains the component boundary: visual navigation only.
            Dim boundaryRect As SKRect = New SKRect(header.Left,
                                                    header.Top + 32.0F * plan.Dpi,
                                                    header.Right,
                                                    header.Bottom)
            ' The text fills the header below the title line in muted type with reduced alpha,
            ' aligned to the reading direction.
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        "Visual navigation rail only • app owns routing and content",
                                                        boundaryRect,
                                                        plan.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                        DRAVOLIONavigationRailPolicy.ResolveMutedTextColor(ctx).WithAlpha(160),
                                                        If(isRtl,
                                                           TypographyTextPrimitives.TextAlign.Right,
                                                           TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Private Sub DrawItems(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              content As SKRect,
                              plan As DRAVOLIONavigationRailLayoutPlan,
                              accent As SKColor,
                              isRtl As Boolean)
            ' Rows start below the header plus a gap of 10 units times DPI times gap scale. At DPI
            ' 1.5 and gap scale 1, that gap is 15 px. The bottom edge mirrors this for the footer.
            Dim top As Single = content.Top +
                                plan.HeaderHeightPx +
                                If(plan.ShowHeader,
                                   10.0F * plan.Dpi * plan.ResponsiveProfile.GapScale,
                                   0.0F)
            Dim bottom As Single = content.Bottom -
                                   plan.FooterHeightPx -
                                   If(plan.ShowFooter,
                                      10.0F * plan.Dpi * plan.ResponsiveProfile.GapScale,
                                      0.0F)
            _itemsRect = PixelSnap.SnapRect(New SKRect(content.Left,
                                                       top,
                                                       content.Right,
                                                       bottom),
                                            plan.Dpi)
            ' A viewport too small for rows stops drawing here, and no hit rectangles are added,
            ' so pointer input finds no rows.
            If _itemsRect.Width <= 1.0F OrElse _itemsRect.Height <= 1.0F Then Return

            ' With no items, a centered placeholder replaces the rows, and the viewport holds no
            ' hit targets.
            If _items.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx,
                                                            "No navigation items yet",
                                                            _itemsRect,
                                                            plan.Dpi,
                                                            DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                                                            DRAVOLIONavigationRailPolicy.ResolveMutedTextColor(ctx).WithAlpha(132),
                                                            TypographyTextPrimitives.TextAlign.Center)
                Return
            End If

            ' Painting also clamps the selection to the current count before rows are compared
            ' against it.
            _selectedIndex = DRAVOLIONavigationRailPolicy.ClampIndex(_selectedIndex,
                                                                _items.Count)

            Dim itemHeight As Single = plan.ItemHeightPx
            Dim gap As Single = plan.ItemGapPx
            ' The fit calculation counts one trailing gap as usable. A height of 400, row 48 and
            ' gap 8 give floor(408 / 56) = 7, and at least one row is always planned.
            Dim availableCount As Integer = Math.Max(1,
                                                     CInt(Math.Floor((_itemsRect.Height + gap) /
                                                                     (itemHeight + gap))))
            ' Keeps the previous count so the check below can tell whether the viewport size
            ' changed.
            Dim previousVisibleCount As Integer = _lastVisibleCount
            ' The visible count is the smallest of the plan maximum, the rows that fit and the
            ' item count. It feeds keyboard paging and the wheel limits until the next render.
            _lastVisibleCount = Math.Min(plan.MaxVisibleItems,
                                         Math.Min(availableCount,
                                                  _items.Count))
            ' The top index is re-derived only when the visible row count changes with the
            ' control's size; otherwise it is clamped, so a wheel scroll stays.
            If _lastVisibleCount <> previousVisibleCount Then
                NormalizeSelection()
            Else
                _topIndex = Math.Max(0,
                                     Math.Min(_topIndex,
                                              ResolveItemViewportMaxTop()))
            End If

            ' Viewport row i shows item _topIndex + i, stacked at a fixed pitch of row height plus
            ' gap. Indices outside the list are skipped rather than drawn.
            For visibleOrdinal As Integer = 0 To _lastVisibleCount - 1
                Dim itemIndex As Integer = _topIndex + visibleOrdinal

                If itemIndex < 0 OrElse itemIndex >= _items.Count Then Continue For

                Dim y As Single = _itemsRect.Top + visibleOrdinal * (itemHeight + gap)
                Dim itemRect As SKRect = PixelSnap.SnapRect(New SKRect(_itemsRect.Left,
                                                                       y,
                                                                       _itemsRect.Right,
                                                                       y + itemHeight),
                                                            plan.Dpi)
                DrawItem(canvas,
                         ctx,
                         itemRect,
                         itemIndex,
                         plan,
                         accent,
                         isRtl)
            Next

            ' The sliding indicator is drawn after every row so it sits on top. It uses the hit
            ' rectangles this loop just recorded.
            DrawSelectionMotionIndicator(canvas,
                                         plan,
                                         accent,
                                         isRtl)
        End Sub


        Private Sub DrawItem(canvas As SKCanvas,
                             ctx As DRAVOLIOThemeContext,
                             rect As SKRect,
                             index As Integer,
                             plan As DRAVOLIONavigationRailLayoutPlan,
                             accent As SKColor,
                             isRtl As Boolean)
            ' The row's look comes from comparing its index with the selected, hover and pressed
            ' indices.
            Dim item As NavigationRailItemState = _items(index)
            Dim selectionMotionActive As Boolean = IsSelectionMotionActive()
            ' While the indicator animates, no row draws as selected. The moving indicator stands
            ' in for the selected highlight until the motion completes.
            Dim selected As Boolean = index = _selectedIndex AndAlso Not selectionMotionActive
            Dim hovered As Boolean = index = _hoverIndex
            Dim pressed As Boolean = index = _pressedIndex
            Dim fillColor As SKColor = accent.WithAlpha(20)

            ' Later checks overwrite earlier ones, so pressed beats selected and selected beats
            ' hover. A hovered, selected row uses alpha 78, and pressing it drops the fill to 58.
            If hovered Then fillColor = accent.WithAlpha(34)
            If selected Then fillColor = accent.WithAlpha(78)
            If pressed Then fillColor = accent.WithAlpha(58)

            Using fill As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = fillColor
                }
                canvas.DrawRoundRect(rect,
                                     plan.ItemRadiusPx,
                                     plan.ItemRadiusPx,
                                     fill)
            End Using

            ' Selected rows add an outline and the leading-edge rail bar on top of the stronger
            ' fill.
            If selected Then
                Using stroke As SKPaint = New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                        .Color = accent.WithAlpha(46)
                    }
                    canvas.DrawRoundRect(rect,
                                         plan.ItemRadiusPx,
                                         plan.ItemRadiusPx,
                                         stroke)
                End Using

                DrawSelectedRail(canvas,
                                 rect,
                                 plan,
                                 accent,
                                 isRtl)
            End If

            Dim glyphSize As Single = plan.GlyphBoxSizePx
            ' The glyph box sits on the leading edge after the item padding (the right edge in
            ' right-to-left layouts) and is centered vertically in the row.
            Dim glyphLeft As Single = If(isRtl,
                                            rect.Right - plan.ItemPaddingPx - glyphSize,
                                            rect.Left + plan.ItemPaddingPx)
            Dim glyphRect As SKRect = New SKRect(glyphLeft,
                                                 rect.MidY - glyphSize / 2.0F,
                                                 glyphLeft + glyphSize,
                                                 rect.MidY + glyphSize / 2.0F)
            DrawGlyph(canvas,
                      ctx,
                      glyphRect,
                      item.Glyph,
                      plan,
                      accent,
                      selected)

            ' Labels depend on the plan. With labels hidden only the glyph is drawn, but the row
            ' is still recorded for hit testing.
            If plan.ShowLabels Then
                ' The label spans from 10 scaled units past the glyph to the trailing padding,
                ' mirrored for right-to-left.
                Dim labelLeft As Single = If(isRtl,
                                                rect.Left + plan.ItemPaddingPx,
                                                glyphRect.Right + 10.0F * plan.Dpi)
                Dim labelRight As Single = If(isRtl,
                                                 glyphRect.Left - 10.0F * plan.Dpi,
                                                 rect.Right - plan.ItemPaddingPx)
                Dim labelRect As SKRect = New SKRect(labelLeft,
                                                     rect.Top,
                                                     labelRight,
                                                     rect.Bottom)
                Dim labelAlign As TypographyTextPrimitives.TextAlign = If(isRtl,
                                                                            TypographyTextPrimitives.TextAlign.Right,
                                                                            TypographyTextPrimitives.TextAlign.Left)

                ' Badges need both non-empty text and a plan that allows them. The label is then
                ' shortened so it ends 8 scaled units before the badge on the trailing side.
                If item.Badge.Length > 0 AndAlso plan.ShowBadges Then
                    Dim badgeRect As SKRect = ResolveBadgeRect(rect,
                                                               plan,
                                                               isRtl)
                    DrawBadge(canvas,
                              ctx,
                              badgeRect,
                              item.Badge,
                              plan,
                              accent)

                    If isRtl Then
                        labelRect.Left = Math.Max(labelRect.Left,
                                                  badgeRect.Right + 8.0F * plan.Dpi)
                    Else
                        labelRect.Right = Math.Min(labelRect.Right,
                                                   badgeRect.Left - 8.0F * plan.Dpi)
                    End If
                End If

                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx,
                                                            item.Label,
                                                            labelRect,
                                                            plan.Dpi,
                                                            DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                            DRAVOLIONavigationRailPolicy.ResolvePrimaryTextColor(ctx),
                                                            labelAlign)
            End If

            ' Recorded after painting, in visible order. This entry is what HitTest and
            ' FindHitRect use until the next render.
            _hits.Add(New NavigationRailHit(index,
                                            rect))
        End Sub

        Private Sub DrawSelectionMotionIndicator(canvas As SKCanvas,
                                                 plan As DRAVOLIONavigationRailLayoutPlan,
                                                 accent As SKColor,
                                                 isRtl As Boolean)
            ' Draws only while a running motion exists; otherwise the selected row paints its own
            ' highlight in DrawItem.
            If canvas Is Nothing OrElse plan Is Nothing OrElse Not IsSelectionMotionActive() Then Return

            ' Both ends come from this frame's hit list, so an end that is scrolled out of view
            ' has no rectangle.
            Dim fromRect As SKRect = FindHitRect(_selectionMotionFromIndex)
            Dim toRect As SKRect = FindHitRect(_selectionMotionToIndex)

            If fromRect.IsEmpty AndAlso toRect.IsEmpty Then
                Return
            End If

            ' When one end is off screen, the indicator sits on the other end for the whole
            ' motion. When both are off screen, nothing is drawn.
            If fromRect.IsEmpty Then
                fromRect = toRect
            End If

            If toRect.IsEmpty Then
                toRect = fromRect
            End If

            ' Each edge is interpolated linearly. Sliding from a row at top 100 to one at top 160,
            ' progress 0.25 gives a top of 115.
            Dim indicatorRect As SKRect = PixelSnap.SnapRect(LerpRect(fromRect,
                                                                      toRect,
                                                                      DRAVOLIOMotionSystem.ClampProgress(_selectionMotionProgress)),
                                                             plan.Dpi)

            If indicatorRect.Width <= 1.0F OrElse indicatorRect.Height <= 1.0F Then Return

            ' The fill, outline and rail bar repeat the selected-row styling from DrawItem with
            ' the same alphas, so the look matches a selected row when the motion ends.
            Using fill As SKPaint = New SKPaint() With {
                                        .IsAntialias = True,
                                        .Style = SKPaintStyle.Fill,
                                        .Color = accent.WithAlpha(78)
                                    }
                canvas.DrawRoundRect(indicatorRect,
                                     plan.ItemRadiusPx,
                                     plan.ItemRadiusPx,
                                     fill)
            End Using

            Using stroke As SKPaint = New SKPaint() With {
                                          .IsAntialias = True,
                                          .Style = SKPaintStyle.Stroke,
                                          .StrokeWidth = Math.Max(1.0F, plan.Dpi),
                                          .Color = accent.WithAlpha(46)
                                      }
                canvas.DrawRoundRect(indicatorRect,
                                     plan.ItemRadiusPx,
                                     plan.ItemRadiusPx,
                                     stroke)
            End Using

            DrawSelectedRail(canvas,
                             indicatorRect,
                             plan,
                             accent,
                             isRtl)
        End Sub

        Private Sub DrawSelectedRail(canvas As SKCanvas,
                                     rect As SKRect,
                                     plan As DRAVOLIONavigationRailLayoutPlan,
                                     accent As SKColor,
                                     isRtl As Boolean)
            ' The bar is the plan's width on the leading edge, inset 10 scaled units at top and
            ' bottom. Its corner radius is half its width, so its ends are round.
            Dim width As Single = plan.SelectedRailWidthPx
            Dim railRect As SKRect = If(isRtl,
                                           New SKRect(rect.Right - width,
                                                        rect.Top + 10.0F * plan.Dpi,
                                                        rect.Right,
                                                        rect.Bottom - 10.0F * plan.Dpi),
                                           New SKRect(rect.Left,
                                                        rect.Top + 10.0F * plan.Dpi,
                                                        rect.Left + width,
                                                        rect.Bottom - 10.0F * plan.Dpi))

            Using fill As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(190)
                }
                canvas.DrawRoundRect(railRect,
                                     width / 2.0F,
                                     width / 2.0F,
                                     fill)
            End Using
        End Sub

        Private Sub DrawGlyph(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              rect As SKRect,
                              text As String,
                              plan As DRAVOLIONavigationRailLayoutPlan,
                              accent As SKColor,
                              selected As Boolean)
            ' Selected glyph boxes use a stronger accent tint, alpha 86 against 32.
            Using bg As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(If(selected,
                                                       CByte(86),
                                                       CByte(32)))
                }
                canvas.DrawRoundRect(rect,
                                     plan.GlyphRadiusPx,
                                     plan.GlyphRadiusPx,
                                     bg)
            End Using

            ' The glyph text is centered in the box in micro type with the primary text color.
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        text,
                                                        rect,
                                                        plan.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                        DRAVOLIONavigationRailPolicy.ResolvePrimaryTextColor(ctx),
                                                        TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Function ResolveBadgeRect(rect As SKRect,
                                          plan As DRAVOLIONavigationRailLayoutPlan,
                                          isRtl As Boolean) As SKRect
            ' Badge width comes from the plan's minimum width, not from measuring the text. The
            ' badge sits inside the trailing padding and is centered vertically in the row.
            Dim badgeWidth As Single = plan.BadgeMinWidthPx
            Dim badgeHeight As Single = plan.BadgeHeightPx

            If isRtl Then
                Return New SKRect(rect.Left + plan.ItemPaddingPx,
                                  rect.MidY - badgeHeight / 2.0F,
                                  rect.Left + plan.ItemPaddingPx + badgeWidth,
                                  rect.MidY + badgeHeight / 2.0F)
            End If

            Return New SKRect(rect.Right - plan.ItemPaddingPx - badgeWidth,
                              rect.MidY - badgeHeight / 2.0F,
                              rect.Right - plan.ItemPaddingPx,
                              rect.MidY + badgeHeight / 2.0F)
        End Function

        Private Sub DrawBadge(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              rect As SKRect,
                              text As String,
                              plan As DRAVOLIONavigationRailLayoutPlan,
                              accent As SKColor)
            ' A tinted background with BadgeRadiusPx corners, then centered micro text.
            Using bg As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(46)
                }
                canvas.DrawRoundRect(rect,
                                     plan.BadgeRadiusPx,
                                     plan.BadgeRadiusPx,
                                     bg)
            End Using

            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        text,
                                                        rect,
                                                        plan.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                        DRAVOLIONavigationRailPolicy.ResolvePrimaryTextColor(ctx),
                                                        TypographyTextPrimitives.TextAlign.Center)
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               plan As DRAVOLIONavigationRailLayoutPlan,
                               isRtl As Boolean)
            ' Nothing is drawn when the plan hides the footer or reserves no height for it.
            If Not plan.ShowFooter OrElse plan.FooterHeightPx <= 0.0F Then Return

            Dim footer As SKRect = PixelSnap.SnapRect(New SKRect(content.Left,
                                                                 content.Bottom - plan.FooterHeightPx,
                                                                 content.Right,
                                                                 content.Bottom),
                                                      plan.Dpi)
            Dim accent As SKColor = DRAVOLIONavigationRailPolicy.ResolveAccentColor(ctx)

            Using fill As SKPaint = New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = accent.WithAlpha(14)
                }
                canvas.DrawRoundRect(footer,
                                     12.0F * plan.Dpi,
                                     12.0F * plan.Dpi,
                                     fill)
            End Using

            ' With a selection, the footer shows the selected item's label; otherwise it repeats
            ' the boundary sentence.
            Dim footerText As String = If(_selectedIndex >= 0 AndAlso _selectedIndex < _items.Count,
                                             "Selected • " & _items(_selectedIndex).Label,
                                             "Visual navigation rail only • app owns routing and content")
            ' Footer text is inset 10 scaled units from each side of the footer band.
            Dim textRect As SKRect = New SKRect(footer.Left + 10.0F * plan.Dpi,
                                                footer.Top,
                                                footer.Right - 10.0F * plan.Dpi,
                                                footer.Bottom)

            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        footerText,
                                                        textRect,
                                                        plan.Dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                                                        DRAVOLIONavigationRailPolicy.ResolveMutedTextColor(ctx),
                                                        If(isRtl,
                                                           TypographyTextPrimitives.TextAlign.Right,
                                                           TypographyTextPrimitives.TextAlign.Left))
        End Sub

        ' ============================================================ Input
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext,
                                            ptPx As SKPoint)
            ' Hover follows the hit rectangles from the last render. It redraws only when the
            ' hovered index changes, so movement within one row causes no repaint.
            Dim hit As NavigationRailHit = HitTest(ptPx)
            Dim nextHover As Integer = If(hit Is Nothing, -1, hit.Index)

            If nextHover = _hoverIndex Then Return

            _hoverIndex = nextHover
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext,
                                                 ptPx As SKPoint,
                                                 button As Integer) As Boolean
            ' Only the left button presses rows. Other buttons return False and are left unhandled
            ' here.
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim hit As NavigationRailHit = HitTest(ptPx)

            ' Clicks inside the content area that miss every row return True without pressing
            ' anything. Clicks outside it return False.
            If hit Is Nothing Then Return _contentRect.Contains(ptPx.X, ptPx.Y)

            _pressedIndex = hit.Index
            InvalidateVisual()

            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext,
                                               ptPx As SKPoint,
                                               button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            ' The pressed index is cleared before hit testing, so every left release ends the
            ' press whether or not it selects.
            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1

            Dim hit As NavigationRailHit = HitTest(ptPx)

            ' Selection needs press and release on the same row. Dragging off and releasing
            ' elsewhere only redraws to remove the pressed fill.
            If hit IsNot Nothing AndAlso hit.Index = pressed Then
                SetSelectedIndex(hit.Index,
                                 True)

                Return True
            End If

            InvalidateVisual()

            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ' Leaving the control clears hover and any press, so a later release cannot select.
            _hoverIndex = -1
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ' Cancel clears the press but keeps the hover.
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ' Losing host focus clears the press but keeps the hover, as cancel does.
            _pressedIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext,
                                                    ptPx As SKPoint) As Boolean
            ' Wheel input is wanted only over the rows viewport, and only when there are more
            ' items than visible rows.
            Return Visible AndAlso
                   Enabled AndAlso
                   _itemsRect.Contains(ptPx.X,
                                       ptPx.Y) AndAlso
                   HasScrollableItemViewport()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext,
                                                        delta As Integer,
                                                        ptPx As SKPoint) As Boolean
            ' A zero delta, or a point the rail does not want, is refused. Otherwise the answer
            ' depends on whether the viewport can still move that way, so at the top a positive
            ' delta is refused.
            If delta = 0 OrElse Not WantsPointerWheel(ctx,
                                                      ptPx) Then Return False

            Return CanScrollItemViewport(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext,
                                             delta As Integer,
                                             ptPx As SKPoint)
            ' Each event scrolls exactly one row regardless of delta size. Negative moves down the
            ' list and positive moves up, bounded by 0 and the max top.
            If Not CanScrollItemViewport(delta) Then Return

            If delta < 0 Then
                _topIndex = Math.Min(ResolveItemViewportMaxTop(),
                                     _topIndex + 1)
            ElseIf delta > 0 Then
                _topIndex = Math.Max(0,
                                     _topIndex - 1)
            End If

            ' Scrolling moves only the viewport. The selection can leave view until
            ' SetSelectedIndex brings it back.
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext,
                                                   keyCode As Keys) As Boolean
            ' Disabled or empty rails return False, so the key stays unhandled.
            If Not Enabled OrElse _items.Count = 0 Then Return False

            Select Case keyCode
                ' Up and Down step by one, and Home and End jump to the ends. The Page keys step
                ' by the last visible count, at least one: with seven visible rows, PageDown from
                ' index 2 passes 9 to ClampIndex.
                Case Keys.Up
                    MoveBy(-1)

                    Return True
                Case Keys.Down
                    MoveBy(1)

                    Return True
                Case Keys.Home
                    SetSelectedIndex(0,
                                     True)

                    Return True
                Case Keys.End
                    SetSelectedIndex(_items.Count - 1,
                                     True)

                    Return True
                Case Keys.PageUp
                    MoveBy(-Math.Max(1,
                                     _lastVisibleCount))

                    Return True
                Case Keys.PageDown
                    MoveBy(Math.Max(1,
                                    _lastVisibleCount))

                    Return True
                ' Any other key returns False so it can be handled elsewhere.
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Keyboard focus is wanted only while the rail is visible and enabled.
            Return Visible AndAlso Enabled
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            ' Pointer focus is always declined, while keyboard focus follows WantsKeyboardFocus.
            Return False
        End Function

        Private Sub MoveBy(delta As Integer)
            ' Empty rails do nothing. Otherwise the offset target passes through ClampIndex before
            ' SetSelectedIndex.
            If _items.Count = 0 Then Return

            SetSelectedIndex(DRAVOLIONavigationRailPolicy.ClampIndex(_selectedIndex + delta,
                                                                _items.Count),
                             True)
        End Sub

        Private Function HasScrollableItemViewport() As Boolean
            ' Scrolling is possible only when items outnumber the rows last shown. With 12 items
            ' and 7 rows this is true.
            Return _items.Count > Math.Max(0,
                                           _lastVisibleCount)
        End Function

        Private Function ResolveItemViewportMaxTop() As Integer
            ' The highest top row that still fills the viewport: 12 items with 7 visible rows
            ' gives 5. The visible count is treated as at least 1, and the result is never below
            ' 0.
            Return Math.Max(0,
                            _items.Count - Math.Max(1,
                                                    _lastVisibleCount))
        End Function

        Private Function CanScrollItemViewport(delta As Integer) As Boolean
            ' Negative delta needs room below (top under the max), positive delta needs room above
            ' (top over 0), and a zero delta never scrolls.
            If Not HasScrollableItemViewport() Then Return False

            Dim maxTop As Integer = ResolveItemViewportMaxTop()

            If delta < 0 Then Return _topIndex < maxTop
            If delta > 0 Then Return _topIndex > 0

            Return False
        End Function

        Private Sub NormalizeSelection()
            ' Clamps the selection to the current count, then lets EnsureVisibleIndex pick a top
            ' row for it using the current visible count. AddItem and DrawItems both rely on this.
            _selectedIndex = DRAVOLIONavigationRailPolicy.ClampIndex(_selectedIndex,
                                                                _items.Count)
            _topIndex = DRAVOLIONavigationRailPolicy.EnsureVisibleIndex(_selectedIndex,
                                                                   _topIndex,
                                                                   _items.Count,
                                                                   _lastVisibleCount)
        End Sub

        Private Sub SetSelectedIndex(index As Integer,
                                     shouldRaiseSelectionEvent As Boolean)
            ' The requested index is clamped first. A negative result clears the selection and
            ' stops motion, with no event and no redraw.
            Dim safeIndex As Integer = DRAVOLIONavigationRailPolicy.ClampIndex(index,
                                                                          _items.Count)

            If safeIndex < 0 Then
                _selectedIndex = -1
                StopSelectionMotion()
                Return
            End If

            ' Change is judged against the clamped index, so a request that clamps to the current
            ' selection counts as no change.
            Dim changed As Boolean = Not safeIndex = _selectedIndex
            Dim previousSelectedIndex As Integer = _selectedIndex
            _selectedIndex = safeIndex
            ' The viewport is adjusted whether or not the selection changed, which also brings an
            ' already selected row back into view after wheel scrolling.
            _topIndex = DRAVOLIONavigationRailPolicy.EnsureVisibleIndex(_selectedIndex,
                                                                   _topIndex,
                                                                   _items.Count,
                                                                   _lastVisibleCount)
            If changed Then
                ' The motion slides from the previous selection to the new one.
                ' StartSelectionMotion skips the animation when there was no previous selection.
                StartSelectionMotion(previousSelectedIndex,
                                     safeIndex)
            End If

            ' Always redraws, even when only the viewport moved.
            InvalidateVisual()

            ' The event fires after state update and redraw, so handlers that read SelectedIndex
            ' or SelectedItemKey see the new value.
            If changed AndAlso shouldRaiseSelectionEvent Then
                RaiseSelectedItemChangedSafe()
            End If
        End Sub

        Private Sub StartSelectionMotion(previousIndex As Integer,
                                         nextIndex As Integer)
            ' Any running timeline is disposed first, so rapid changes restart from the new pair
            ' of indices instead of stacking animations.
            StopSelectionMotion()

            ' With no previous selection, or identical indices, there is nothing to slide between.
            ' Progress is set to 1 and the selected row draws normally.
            If previousIndex < 0 OrElse
                nextIndex < 0 OrElse
                previousIndex = nextIndex Then
                _hasSelectionMotion = False
                _selectionMotionProgress = 1.0F

                Return
            End If

            ' Endpoints and progress are set before the timeline exists, so its frame callbacks
            ' find them ready.
            _selectionMotionFromIndex = previousIndex
            _selectionMotionToIndex = nextIndex
            _selectionMotionProgress = 0.0F
            _hasSelectionMotion = True

            ' The plan animates a value from 0 to 1 using the IndicatorMove token.
            Dim plan As DRAVOLIOMotionTransitionPlan =
                DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.IndicatorMove,
                                                     0.0F,
                                                     1.0F)

            ' When the plan says not to animate, completion runs at once, leaving progress at 1
            ' and no runner.
            If Not plan.ShouldAnimate Then
                CompleteSelectionMotionFrame(Nothing)

                Return
            End If

            ' The runner gets callbacks to redraw, to apply each frame's value as progress, and to
            ' finish. The rail keeps the runner so StopSelectionMotion can dispose it.
            _selectionMotionRunner =
                DRAVOLIOMotionSystem.CreateTimelineRunner(Me,
                                                     NameOf(DRAVOLIONavigationRail) & "." & "SelectionIndicator",
                                                     plan,
                                                     AddressOf InvalidateVisual,
                                                     AddressOf ApplySelectionMotionFrame,
                                                     AddressOf CompleteSelectionMotionFrame,
                                                     Nothing)
            _selectionMotionRunner.Start()
        End Sub

        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            ' Frames with no frame object are ignored. Others set progress through ClampProgress
            ' and redraw.
            If frame Is Nothing Then Return

            _selectionMotionProgress =
                DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            InvalidateVisual()
        End Sub

        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            ' Completion drops the runner reference without disposing it. Afterwards DrawItem
            ' draws the selected row's own highlight again.
            _selectionMotionProgress = 1.0F
            _hasSelectionMotion = False
            _selectionMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        Private Sub StopSelectionMotion()
            ' Disposes and forgets any runner, then resets the flags so the selected row draws its
            ' own highlight. ClearItems, every new motion and Dispose call this.
            If _selectionMotionRunner IsNot Nothing Then
                _selectionMotionRunner.Dispose()
                _selectionMotionRunner = Nothing
            End If

            _hasSelectionMotion = False
            _selectionMotionProgress = 1.0F
        End Sub

        Private Function IsSelectionMotionActive() As Boolean
            ' All three must hold: the motion flag is set, a runner exists, and that runner is
            ' still running.
            Return _hasSelectionMotion AndAlso
                   _selectionMotionRunner IsNot Nothing AndAlso
                   _selectionMotionRunner.IsRunning
        End Function

        Private Function FindHitRect(index As Integer) As SKRect
            ' Negative indices, and rows not drawn in the last frame, yield SKRect.Empty, which
            ' the indicator treats as a missing end.
            If index < 0 Then Return SKRect.Empty

            For Each hit As NavigationRailHit In _hits
                If hit IsNot Nothing AndAlso hit.Index = index Then
                    Return hit.Rect
                End If
            Next

            Return SKRect.Empty
        End Function

        Private Shared Function LerpRect(fromRect As SKRect,
                                         toRect As SKRect,
                                         progress As Single) As SKRect
            ' Progress passes through ClampProgress before any edge is interpolated.
            progress = DRAVOLIOMotionSystem.ClampProgress(progress)

            Return New SKRect(LerpSingle(fromRect.Left,
                                         toRect.Left,
                                         progress),
                              LerpSingle(fromRect.Top,
                                         toRect.Top,
                                         progress),
                              LerpSingle(fromRect.Right,
                                         toRect.Right,
                                         progress),
                              LerpSingle(fromRect.Bottom,
                                         toRect.Bottom,
                                         progress))
        End Function

        Private Shared Function LerpSingle(fromValue As Single,
                                           toValue As Single,
                                           progress As Single) As Single
            ' Linear blend that returns fromValue at progress 0 and toValue at progress 1.
            Return fromValue + (toValue - fromValue) * progress
        End Function
        ' ============================================================ Lookup helpers
        Private Function FindItemIndex(itemKey As String) As Integer
            ' Linear search with ordinal comparison. The 48-item cap in AddItem keeps it short.
            For index As Integer = 0 To _items.Count - 1
                If String.Equals(_items(index).Key,
                                 itemKey,
                                 StringComparison.Ordinal) Then
                    Return index
                End If
            Next

            Return -1
        End Function

        Private Function HitTest(point As SKPoint) As NavigationRailHit
            ' Returns the first recorded row containing the point. It returns Nothing when the
            ' point is in no row, such as in a gap between rows or before any render.
            For Each hit As NavigationRailHit In _hits
                If hit.Rect.Contains(point.X,
                                     point.Y) Then
                    Return hit
                End If
            Next

            Return Nothing
        End Function

        Private Shared Function Inset(rect As SKRect,
                                      amount As Single) As SKRect
            ' Shrinks every side by the same amount. An amount over half the size gives an
            ' inverted rectangle, which fails the width and height check in Render.
            Return New SKRect(rect.Left + amount,
                              rect.Top + amount,
                              rect.Right - amount,
                              rect.Bottom - amount)
        End Function

        Private Sub RaiseNavigationRailChangedSafe()
            ' Handler exceptions are caught and passed to SwallowInputBoundary, so a failing
            ' subscriber does not propagate out of AddItem or ClearItems.
            Try
                RaiseEvent NavigationRailChanged(Me,
                                                EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                          NameOf(DRAVOLIONavigationRail) & "." & NameOf(NavigationRailChanged),
                                                          NameOf(RaiseNavigationRailChangedSafe))
            End Try
        End Sub

        Private Sub RaiseSelectedItemChangedSafe()
            ' Same guard for selection handlers, so their exceptions do not escape SelectItem,
            ' ClearItems, or keyboard and mouse handling.
            Try
                RaiseEvent SelectedItemChanged(Me,
                                              EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex,
                                                          NameOf(DRAVOLIONavigationRail) & "." & NameOf(SelectedItemChanged),
                                                          NameOf(RaiseSelectedItemChangedSafe))
            End Try
        End Sub

        Friend Function CreateNavigationRailReadinessManifest() As DRAVOLIONavigationRailReadinessManifest
            ' Returns the default manifest; nothing from this rail's state is passed in.
            Return DRAVOLIONavigationRailReadinessManifest.CreateDefault()
        End Function

        ' ============================================================ Host lifecycle
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Repeated calls return immediately, so the runner is stopped and the base disposal
            ' runs only once.
            If _disposedLocal Then Return

            _disposedLocal = True
            ' The motion runner is disposed before the base class disposes.
            StopSelectionMotion()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
