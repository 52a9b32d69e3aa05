' Draws a horizontal application menu bar of named top-level menus and opens each menu's drop-down
' through a presenter callback that the host binds. The items are laid out on each render in one
' of three ways. The natural widths are used if they fit. Compact padding and gaps are used next.
' Otherwise trailing menus are hidden behind a "More" slot, and that slot opens a popup of
' submenus. Render stores each item's pixel bounds, and pointer hit testing, hover switching and
' opening a menu all read those bounds, so input acts on the last drawn layout. A session counter
' links each open popup to its close callback. Selection, hover, press and open-popup indices are
' shared state that paint and input both read, and they are cleared together when menu interaction
' ends.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Components.DropDownMenu
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.General
Imports Privarex.UI.Localization
Imports Privarex.UI.Values
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports SkiaSharp
Imports System
Imports System.Collections.Generic

Namespace Components

    Public NotInheritable Class DRAVOLIOMenuBar
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Marker index for the "More" overflow slot. It is kept separate from -1, which hover,
        ''' press, selection and the open popup all use to mean "none".
        ''' </summary>
        Private Const OverflowHitIndex As Integer = -2
        Private Const OverflowText As String = "More"
        ''' <summary>
        ''' Extra pixels added to every measured item width so that centred text does not touch the
        ''' edges of its slot after rounding.
        ''' </summary>
        Private Const TextFitGuardPx As Single = 2.0F

        ''' <summary>
        ''' Resolved once for the type and passed to every interaction overlay that the items draw.
        ''' </summary>
        Private Shared ReadOnly _contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract =
            Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOMenuBar))

        Public Shared Function Create() As DRAVOLIOMenuBar
            Return New DRAVOLIOMenuBar()
        End Function

        Private ReadOnly _menus As New List(Of MenuEntry)()
        ''' <summary>
        ''' Menu indices hidden behind "More" in the most recent render, in menu order. Render
        ''' rebuilds this list, and ShowOverflowMenu needs it to be non-empty.
        ''' </summary>
        Private ReadOnly _overflowMenuIndices As New List(Of Integer)()

        ''' <summary>
        ''' Selection, hover and press indices use -1 for none. Hover and press can also hold
        ''' OverflowHitIndex when the pointer is on the "More" slot.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        ''' <summary>
        ''' Direction of the last render. The arrow keys read it so that Left and Right follow the
        ''' items as they were drawn, not the current locale.
        ''' </summary>
        Private _lastRenderedRtl As Boolean
        ''' <summary>
        ''' Bounds of the "More" slot from the last render. The value is empty when no overflow slot
        ''' was drawn, and then HitIndex skips it.
        ''' </summary>
        Private _overflowBoundsPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Maps each command id, case-insensitively, to the hidden menu that defines it. It is
        ''' rebuilt each time the overflow popup opens. It is not cleared on render, so commands
        ''' from a popup that is still open are still routed to the right menu.
        ''' </summary>
        Private _overflowCommandOwnerById As New Dictionary(Of String, MenuEntry)(StringComparer.OrdinalIgnoreCase)
        Private _globalCommandHandler As Action(Of String)
        ''' <summary>
        ''' Host-supplied presenter. Its arguments are the anchor rectangle in pixels, the builder
        ''' callback that fills the popup, the command callback and the close callback.
        ''' </summary>
        Private _dropDownPresenter As Action(Of SKRect, Action(Of DRAVOLIODropDownMenuBuilder), Action(Of String), Action)
        ''' <summary>
        ''' Rises by one for each popup opened. A close callback counts only when it carries the
        ''' current value.
        ''' </summary>
        Private _openDropDownSessionId As Long
        Private _hasOpenDropDown As Boolean
        Private _dropDownSwitchArmed As Boolean
        ''' <summary>
        ''' Index whose popup is open. It is -1 when no popup is open and OverflowHitIndex when the
        ''' "More" popup is open.
        ''' </summary>
        Private _popupOpenIndex As Integer = -1
        Private _disposedLocal As Boolean

        Public Event SelectedIndexChanged As EventHandler

        Public ReadOnly Property MenuCount As Integer
            Get
                Return _menus.Count
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(ByVal value As Integer)
                SetSelectedIndexInternal(value, True)
            End Set
        End Property

        ''' <summary>
        ''' Appends a new top-level menu. The text is trimmed and cut to 42 characters. Text that is
        ''' empty after trimming is silently ignored, and a null configure callback throws. Adding
        ''' the same text twice creates two entries. Name lookups in AddAction find only the first
        ''' of them.
        ''' </summary>
        Public Function AddMenu(ByVal text As String, ByVal configure As Action(Of DRAVOLIODropDownMenuBuilder), _
                                Optional ByVal commandHandler As Action(Of String) = Nothing) As DRAVOLIOMenuBar
            If configure Is Nothing Then
                Throw New ArgumentNullException(NameOf(configure))
            End If

            Dim menuText As String = NormalizeMenuText(text)
            If menuText.Length = 0 Then
                Return Me
            End If

            ' The new entry is appended at the end, so existing selection and popup indices stay
            ' valid. The normalise call that follows matters only when the collection state was
            ' already inconsistent.
            _menus.Add(New MenuEntry(menuText, configure, commandHandler))
            NormalizeSelectionAfterCollectionChange()
            ' Hover and press are dropped because item bounds will move once the layout changes.
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange($"{NameOf(DRAVOLIOMenuBar)}.{NameOf(AddMenu)}")
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithMenu(ByVal text As String, ByVal configure As Action(Of DRAVOLIODropDownMenuBuilder), _
                                 Optional ByVal commandHandler As Action(Of String) = Nothing) As DRAVOLIOMenuBar
            Return AddMenu(text, configure, commandHandler)
        End Function

        ''' <summary>
        ''' Adds one action item to the menu with the given text. The menu is matched
        ''' case-insensitively and created if it does not exist yet. The created menu starts with an
        ''' empty configure callback and no menu-level command handler, so its commands reach only
        ''' the global handler.
        ''' </summary>
        Public Function AddAction(ByVal menuText As String, ByVal itemText As String, ByVal commandId As String, _
                                  Optional ByVal handler As Action = Nothing, _
                                  Optional ByVal shortcutText As String = "", _
                                  Optional ByVal enabled As Boolean = True, _
                                  Optional ByVal intent As DRAVOLIODropDownMenuItemIntent = DRAVOLIODropDownMenuItemIntent.Default) As DRAVOLIOMenuBar
            Dim normalizedMenuText As String = NormalizeMenuText(menuText)
            If normalizedMenuText.Length = 0 Then
                Return Me
            End If

            Dim entry As MenuEntry = FindMenuEntry(normalizedMenuText)
            If entry Is Nothing Then
                entry = New MenuEntry(
                    normalizedMenuText,
                    Sub(menu As DRAVOLIODropDownMenuBuilder)
                    End Sub,
                    Nothing)
                _menus.Add(entry)
            End If

            ' The earlier configure delegate is captured and wrapped, not replaced. Each call
            ' therefore appends its item after the items added before it. For example, adding
            ' "Open" and then "Save" to "File" builds a popup with Open first and Save second.
            Dim previousConfigure As Action(Of DRAVOLIODropDownMenuBuilder) = entry.Configure
            entry.Configure = Sub(menu As DRAVOLIODropDownMenuBuilder)
                                  If previousConfigure IsNot Nothing Then
                                      previousConfigure(menu)
                                  End If

                                  menu.AddAction(itemText, commandId, handler, enabled, shortcutText, intent)
                              End Sub

            NormalizeSelectionAfterCollectionChange()
            RequestSizeLayoutRefreshForSizeAffectingChange($"{NameOf(DRAVOLIOMenuBar)}.{NameOf(AddAction)}")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Does nothing when there are no menus. Otherwise it clears every menu along with the
        ''' selection and open-popup indices, then raises SelectedIndexChanged, even if nothing was
        ''' selected before.
        ''' </summary>
        Public Function ClearMenus() As DRAVOLIOMenuBar
            If _menus.Count = 0 Then
                Return Me
            End If

            _menus.Clear()
            _selectedIndex = -1
            _popupOpenIndex = -1
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange($"{NameOf(DRAVOLIOMenuBar)}.{NameOf(ClearMenus)}")
            InvalidateVisual()
            RaiseSelectedIndexChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Returns an empty string for any index out of range, so callers can loop from 0 to
        ''' MenuCount - 1 without guarding.
        ''' </summary>
        Public Function GetMenuText(ByVal index As Integer) As String
            If index < 0 OrElse index >= _menus.Count Then
                Return String.Empty
            End If

            Return _menus(index).Text
        End Function

        ''' <summary>
        ''' Replaces any earlier global handler, and passing Nothing removes it. The global handler
        ''' runs for commands from every menu, after the command handler of that menu.
        ''' </summary>
        Public Function OnCommand(ByVal handler As Action(Of String)) As DRAVOLIOMenuBar
            _globalCommandHandler = handler
            Return Me
        End Function

        ''' <summary>
        ''' Does nothing when no menu is selected, because ShowMenuAtIndex rejects -1.
        ''' </summary>
        Public Sub ShowSelectedMenu()
            ShowMenuAtIndex(_selectedIndex)
        End Sub

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOMenuBar
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Until a presenter is bound, every attempt to open a menu just clears the transient menu
        ''' state.
        ''' </summary>
        Friend Sub BindDropDownPresenterInternal(ByVal presenter As Action(Of SKRect, Action(Of DRAVOLIODropDownMenuBuilder), Action(Of String), Action))
            _dropDownPresenter = presenter
        End Sub

        ''' <summary>
        ''' The preferred and minimum layout sizes both come from the same intrinsic measurement,
        ''' using the control's current size intent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Measures the desired width in device-independent units and clamps it to between 220 and
        ''' 760. The height comes from the size profile. The minimum size is 220 wide and at most 32
        ''' high. The maximum allows any width but fixes the height, so the bar stretches sideways
        ''' only.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim menuBarHeight As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveMenuBarProfileNeutralHeight(sizeContext.SizeProfile)
            Dim menusWidth As Single = Math.Max(220.0F, Math.Min(760.0F, MeasureMenusWidthDip(sizeContext)))

            Dim desired As New SKSize(menusWidth, menuBarHeight)
            Dim minSize As New SKSize(220.0F, Math.Min(32.0F, menuBarHeight))
            Dim inset As New DRAVOLIOLayoutInset(7.0F, 5.0F, 7.0F, 5.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(desired, minSize, New SKSize(Single.PositiveInfinity, menuBarHeight), intent, sizeContext, True, False, inset, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        ''' <summary>
        ''' Estimates the width of the row in DIPs, before clamping. It starts with 14 for the outer
        ''' margins. Each menu adds the larger of 44 and its text width plus 26, then a gap of 3,
        ''' and the last gap is removed. For example, text widths of 30 and 60 give 14 + 56 + 3 + 86
        ''' = 159, which is later raised to 220. With no menus the result is 14 + 92 = 106.
        ''' </summary>
        Private Function MeasureMenusWidthDip(ByVal context As DRAVOLIOSizeContext) As Single
            Dim width As Single = 14.0F
            If _menus.Count = 0 Then
                Return width + 92.0F
            End If

            For Each entry As MenuEntry In _menus
                Dim textSize As SKSize = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context?.IntegrationContext,
                    entry.Text,
                    DRAVOLIOTextStyle.Small,
                    Single.PositiveInfinity,
                    False).Size
                width += Math.Max(44.0F, textSize.Width + 26.0F)
                width += 3.0F
            Next

            ' Always true at this point, because the empty case returned earlier. It removes the
            ' trailing gap added after the last item.
            If _menus.Count > 0 Then
                width -= 3.0F
            End If

            Return width
        End Function

        ''' <summary>
        ''' A missing layout context falls back to the default size context, so measuring works
        ''' before the control is attached.
        ''' </summary>
        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Paints the surface, then lays out and paints the items. It exits early for a null canvas
        ''' or theme, and for bounds that are 1 pixel or less either before or after pixel snapping.
        ''' Item bounds for hit testing are refreshed only when the items are drawn.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Exit Sub

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Exit Sub

            Dim layoutPlan As DRAVOLIOMenuBarLayoutPlan = DRAVOLIOMenuBarLayoutPlan.Create(ctx, bounds, SizeIntent)
            Dim surfaceDpi As Single = layoutPlan.MetricDpi
            Dim cr As Single = ResolveMenuBarSurfaceCornerRadiusPx(surfaceDpi)
            Dim palette As DRAVOLIOMenuBarPaletteTheme = ResolveMenuBarPalette(ctx)

            ' The themed material surface is tried first. The straight gradient below is drawn
            ' only when the gateway reports that it drew nothing.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawAuthoredMaterialSurface(
                canvas,
                ctx,
                bounds,
                "surface.material.menu-bar-flat",
                surfaceDpi,
                cr,
                3,
                DRAVOLIOSurfaceRole.ApplicationChrome) Then
                DrawMenuBarStraightSurface(canvas, bounds, surfaceDpi, palette)
            End If

            Dim content As SKRect = layoutPlan.ContentRectPx
            ' Stored for the keyboard handler, so arrow-key direction matches the layout that was
            ' just drawn.
            _lastRenderedRtl = ResolveRightToLeft()

            DrawMenuItems(canvas, ctx, content, surfaceDpi, _lastRenderedRtl, palette)
        End Sub

        ''' <summary>
        ''' Always returns zero, so the bar surface has square corners at every DPI.
        ''' </summary>
        Private Shared Function ResolveMenuBarSurfaceCornerRadiusPx(ByVal dpi As Single) As Single
            Return 0.0F
        End Function

        ''' <summary>
        ''' Fallback bar background: a vertical three-stop gradient from the palette's top, mid and
        ''' bottom colours, with the mid stop at 46% of the height. A one-pixel separator is drawn
        ''' along the bottom edge, inset by half a pixel so the stroke stays inside the bounds. The
        ''' separator is skipped when its colour is fully transparent.
        ''' </summary>
        Private Shared Sub DrawMenuBarStraightSurface(ByVal canvas As SKCanvas,
                                                      ByVal bounds As SKRect,
                                                      ByVal dpi As Single,
                                                      ByVal palette As DRAVOLIOMenuBarPaletteTheme)
            If canvas Is Nothing OrElse bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Exit Sub

            Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(bounds.Left, bounds.Top),
                New SKPoint(bounds.Left, bounds.Bottom),
                New SKColor() {
                    palette.BarTop,
                    palette.BarMid,
                    palette.BarBottom
                },
                New Single() {0.0F, 0.46F, 1.0F},
                SKShaderTileMode.Clamp)

                Using fillPaint As New SKPaint() With {
                    .IsAntialias = False,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader
                    }
                    canvas.DrawRect(bounds, fillPaint)
                End Using
            End Using

            If palette.BarSeparator.Alpha <= 0 Then Exit Sub

            Using edgePaint As New SKPaint() With {
                .IsAntialias = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = palette.BarSeparator
                }
                canvas.DrawLine(bounds.Left, bounds.Bottom - 0.5F, bounds.Right, bounds.Bottom - 0.5F, edgePaint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws either the "Menu" placeholder or one slot per visible item plus an optional "More"
        ''' slot. While drawing, it records the bounds of each slot on its entry, or in
        ''' _overflowBoundsPx for the "More" slot. Any slot of 1 pixel or less is neither drawn nor
        ''' recorded, so it cannot be hit.
        ''' </summary>
        Private Sub DrawMenuItems(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, _
                                  ByVal content As SKRect, ByVal dpi As Single, _
                                  ByVal isRtl As Boolean,
                                  ByVal palette As DRAVOLIOMenuBarPaletteTheme)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Exit Sub

            ' Bounds are cleared before layout, so a menu that moves into the overflow this render
            ' stops being clickable at its old position.
            ResetRenderedMenuBounds()

            If _menus.Count = 0 Then
                DrawEmptyText(canvas, ctx, content, dpi, palette)
                Return
            End If

            Dim metrics = MeasureMenuItemMetrics(ctx, dpi)
            Dim renderSlots = BuildMenuRenderSlots(ctx, content, dpi, isRtl, metrics)

            For Each renderSlot As MenuRenderSlot In renderSlots
                If renderSlot Is Nothing Then Continue For
                If renderSlot.BoundsPx.Width <= 1.0F OrElse renderSlot.BoundsPx.Height <= 1.0F Then Continue For

                If renderSlot.Index = OverflowHitIndex Then
                    _overflowBoundsPx = renderSlot.BoundsPx
                    DrawOverflowMenuItem(canvas, ctx, renderSlot.BoundsPx, dpi, renderSlot.PaddingPx, palette)
                    Continue For
                End If

                If renderSlot.Index < 0 OrElse renderSlot.Index >= _menus.Count Then
                    Continue For
                End If

                _menus(renderSlot.Index).BoundsPx = renderSlot.BoundsPx
                DrawMenuItem(canvas, ctx, renderSlot.BoundsPx, renderSlot.Index, dpi, renderSlot.PaddingPx, palette)
            Next
        End Sub

        ''' <summary>
        ''' Computes natural and compact widths for every menu, in pixels scaled by dpi. At dpi 1
        ''' the natural padding is 13 per side and the compact padding is max(6, 8.06) = 8.06. For a
        ''' text width of 40, natural = max(44, 40 + 26 + 2) = 68 and compact = max(44, 40 + 16.12 +
        ''' 2) = 58.12.
        ''' </summary>
        Private Function MeasureMenuItemMetrics(ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single) As List(Of MenuItemMetric)
            Dim metrics As New List(Of MenuItemMetric)(_menus.Count)
            Dim naturalHorizontalPft As Single = 13.0F * dpi
            Dim compactHorizontalPft As Single = ResolveCompactItemPaddingPx(dpi)
            Dim naturalMinWidthPft As Single = 44.0F * dpi

            For index As Integer = 0 To _menus.Count - 1
                Dim textWidth As Single = MeasureTextWidthPx(ctx, _menus(index).Text)
                Dim naturalWidth As Single = Math.Max(naturalMinWidthPft, textWidth + naturalHorizontalPft * 2.0F + TextFitGuardPx)
                Dim compactWidth As Single = Math.Max(naturalMinWidthPft, textWidth + compactHorizontalPft * 2.0F + TextFitGuardPx)
                metrics.Add(New MenuItemMetric(index, textWidth, naturalWidth, compactWidth))
            Next

            Return metrics
        End Function

        ''' <summary>
        ''' Tries three layouts in turn, taking the first that fits. Natural widths with a gap of 3
        ''' × dpi come first, then compact widths with the compact gap. If neither fits, trailing
        ''' menus are hidden behind the "More" slot.
        ''' </summary>
        Private Function BuildMenuRenderSlots(ByVal ctx As DRAVOLIOThemeContext, ByVal content As SKRect,
                                              ByVal dpi As Single, ByVal isRtl As Boolean,
                                              ByVal metrics As List(Of MenuItemMetric)) As List(Of MenuRenderSlot)
            Dim visualOrder = BuildVisualOrder()
            Dim naturalPaddingPx As Single = 13.0F * dpi
            Dim naturalGapPx As Single = 3.0F * dpi

            Dim natural = TryCreateDirectSlots(content, visualOrder, metrics, False, naturalPaddingPx, naturalGapPx, isRtl)
            If natural IsNot Nothing Then Return natural

            Dim compactPaddingPx As Single = ResolveCompactItemPaddingPx(dpi)
            Dim compactGapPx As Single = ResolveCompactGapPx(dpi)
            Dim compact = TryCreateDirectSlots(content, visualOrder, metrics, True, compactPaddingPx, compactGapPx, isRtl)
            If compact IsNot Nothing Then Return compact

            Return CreateOverflowSlots(ctx, content, dpi, visualOrder, metrics, isRtl, compactPaddingPx, compactGapPx)
        End Function

        ''' <summary>
        ''' Returns Nothing when the row would be wider than the content. The 0.25 pixel allowance
        ''' stops rounding in floating-point sums from rejecting a row that fits exactly.
        ''' </summary>
        Private Function TryCreateDirectSlots(ByVal content As SKRect, ByVal visualOrder As List(Of Integer), _
                                              ByVal metrics As List(Of MenuItemMetric), ByVal useCompact As Boolean, _
                                              ByVal paddingPx As Single, ByVal gapPx As Single, ByVal isRtl As Boolean) As List(Of MenuRenderSlot)
            Dim totalWidth = ResolveTotalWidth(visualOrder, metrics, useCompact, gapPx)
            If totalWidth > content.Width + 0.25F Then
                Return Nothing
            End If

            Return PlaceSlots(content, visualOrder, metrics, useCompact, paddingPx, gapPx, isRtl, False, 0.0F, 0.0F)
        End Function

        ''' <summary>
        ''' Starts from the full compact row plus one gap and the "More" slot, then removes menus
        ''' from the end until the row fits. The selected menu is protected for as long as another
        ''' menu can be removed. It can still be hidden when it is the only one left. For example,
        ''' with three menus, menu 2 selected and room for only one menu plus "More", menu 1 and
        ''' then menu 0 are hidden.
        ''' </summary>
        Private Function CreateOverflowSlots(ByVal ctx As DRAVOLIOThemeContext, ByVal content As SKRect, _
                                             ByVal dpi As Single, ByVal visualOrder As List(Of Integer), _
                                             ByVal metrics As List(Of MenuItemMetric), ByVal isRtl As Boolean, _
                                             ByVal paddingPx As Single, ByVal gapPx As Single) As List(Of MenuRenderSlot)
            ' The list of hidden menus is rebuilt from scratch on each overflow layout. It is
            ' filled below in ascending menu order, not in the order menus were hidden.
            _overflowMenuIndices.Clear()
            Dim overflowMetric = MeasureOverflowMetric(ctx, dpi)
            Dim compactOrder As New List(Of Integer)(visualOrder)
            Dim hiddenSet As New HashSet(Of Integer)()
            Dim protectedIndex = NormalizeIndex(_selectedIndex)
            Dim totalWidth = ResolveTotalWidth(compactOrder, metrics, True, gapPx) + gapPx + overflowMetric.CompactWidthPx

            While compactOrder.Count > 0 AndAlso totalWidth > content.Width + 0.25F
                Dim hideCandidatePosition As Integer = FindOverflowHideCandidatePosition(compactOrder, protectedIndex)
                If hideCandidatePosition < 0 Then
                    Exit While
                End If
                hiddenSet.Add(compactOrder(hideCandidatePosition))
                compactOrder.RemoveAt(hideCandidatePosition)
                ' Once every menu is hidden, no gap is needed before the "More" slot, so that gap
                ' is dropped from the total.
                totalWidth = ResolveTotalWidth(compactOrder, metrics, True, gapPx) + If(compactOrder.Count > 0, gapPx, 0.0F) + overflowMetric.CompactWidthPx
            End While

            ' When nothing had to be hidden, the compact row is placed without a "More" slot.
            If hiddenSet.Count = 0 Then
                Return PlaceSlots(content, compactOrder, metrics, True, paddingPx, gapPx, isRtl, False, 0.0F, 0.0F)
            End If

            For index As Integer = 0 To _menus.Count - 1
                If hiddenSet.Contains(index) Then
                    _overflowMenuIndices.Add(index)
                End If
            Next

            ' When no menu remains visible, the "More" slot is the only item on the bar. Its width
            ' is capped at the content width.
            If compactOrder.Count = 0 Then
                Dim overflowOnlySlots As New List(Of MenuRenderSlot)()
                Dim overflowOnlyRect As SKRect = ResolveOverflowOnlyRect(content, overflowMetric.CompactWidthPx, isRtl)
                overflowOnlySlots.Add(New MenuRenderSlot(OverflowHitIndex, overflowOnlyRect, ResolveOverflowPaddingPx(dpi)))
                Return overflowOnlySlots
            End If

            Return PlaceSlots(content, compactOrder, metrics, True, paddingPx, gapPx, isRtl, True, overflowMetric.CompactWidthPx, ResolveOverflowPaddingPx(dpi))
        End Function

        ''' <summary>
        ''' Places slots edge to edge along the content top at full content height. Left-to-right
        ''' layouts advance x from the left edge. Right-to-left layouts start at the right edge and
        ''' subtract each width before placing. Menus without a metric are skipped. The optional
        ''' "More" slot goes after the last item in reading order.
        ''' </summary>
        Private Function PlaceSlots(ByVal content As SKRect, ByVal visualOrder As List(Of Integer), _
                                    ByVal metrics As List(Of MenuItemMetric), ByVal useCompact As Boolean, _
                                    ByVal paddingPx As Single, ByVal gapPx As Single, ByVal isRtl As Boolean, _
                                    ByVal includeOverflow As Boolean, ByVal overflowWidthPx As Single, _
                                    ByVal overflowPaddingPx As Single) As List(Of MenuRenderSlot)
            Dim slots As New List(Of MenuRenderSlot)()
            Dim x As Single = If(isRtl, content.Right, content.Left)
            Dim y As Single = content.Top
            Dim height As Single = Math.Max(1.0F, content.Height)

            For Each menuIndex As Integer In visualOrder
                Dim metric = ResolveMetric(metrics, menuIndex)
                If metric Is Nothing Then
                    Continue For
                End If
                Dim width As Single = metric.ResolveWidth(useCompact)
                If isRtl Then
                    x -= width
                End If
                Dim rect As New SKRect(x, y, x + width, y + height)
                slots.Add(New MenuRenderSlot(menuIndex, rect, paddingPx))
                If isRtl Then
                    x -= gapPx
                Else
                    x += width + gapPx
                End If
            Next

            ' In left-to-right layouts, x already sits one gap past the last item, so the "More"
            ' slot starts there. In right-to-left layouts, x ends one gap left of the last item.
            ' Adding that gap back and then subtracting the "More" width and the gap places the
            ' slot's right edge one gap left of the last item. For example, with the last item's
            ' left edge at 200, a gap of 2 and an overflow width of 60, x goes 198 → 200 → 138.
            If includeOverflow Then
                If visualOrder.Count > 0 Then
                    If isRtl Then
                        x += gapPx
                        x -= overflowWidthPx + gapPx
                    Else
                        x -= gapPx
                        x += gapPx
                    End If
                End If
                Dim overflowRect As New SKRect(x, y, x + overflowWidthPx, y + height)
                slots.Add(New MenuRenderSlot(OverflowHitIndex, overflowRect, overflowPaddingPx))
            End If

            Return slots
        End Function

        ''' <summary>
        ''' For the overflow-only case, the "More" slot is placed at the left edge in right-to-left
        ''' layouts and at the right edge otherwise.
        ''' </summary>
        Private Function ResolveOverflowOnlyRect(ByVal content As SKRect, ByVal overflowWidthPx As Single, ByVal isRtl As Boolean) As SKRect
            Dim width As Single = Math.Min(content.Width, Math.Max(1.0F, overflowWidthPx))
            If isRtl Then
                Return New SKRect(content.Left, content.Top, content.Left + width, content.Bottom)
            End If

            Return New SKRect(content.Right - width, content.Top, content.Right, content.Bottom)
        End Function

        ''' <summary>
        ''' The visual order is always the menu index order 0..n-1. Mirroring for right-to-left
        ''' layouts is done by PlaceSlots, not here.
        ''' </summary>
        Private Function BuildVisualOrder() As List(Of Integer)
            Dim order As New List(Of Integer)(_menus.Count)
            For index As Integer = 0 To _menus.Count - 1
                order.Add(index)
            Next
            Return order
        End Function

        ''' <summary>
        ''' Adds up the chosen widths plus one gap between each pair of neighbours. Three items of
        ''' 50 with a gap of 3 give 156. Menus without a metric add no width but still count toward
        ''' the gaps.
        ''' </summary>
        Private Shared Function ResolveTotalWidth(ByVal order As List(Of Integer), _
                                                  ByVal metrics As List(Of MenuItemMetric), _
                                                  ByVal useCompact As Boolean, ByVal gapPx As Single) As Single
            If order Is Nothing OrElse order.Count = 0 Then
                Return 0.0F
            End If

            Dim width As Single = 0.0F
            For Each menuIndex As Integer In order
                Dim metric = ResolveMetric(metrics, menuIndex)
                If metric Is Nothing Then
                    Continue For
                End If
                width += metric.ResolveWidth(useCompact)
            Next
            width += Math.Max(0, order.Count - 1) * gapPx
            Return width
        End Function

        ''' <summary>
        ''' Linear search by menu index, because metric lists are small and built in index order.
        ''' </summary>
        Private Shared Function ResolveMetric(ByVal metrics As List(Of MenuItemMetric), ByVal index As Integer) As MenuItemMetric
            If metrics Is Nothing Then
                Return Nothing
            End If

            For Each metric As MenuItemMetric In metrics
                If metric IsNot Nothing AndAlso metric.Index = index Then
                    Return metric
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the last position not holding the protected index. If only the protected menu is
        ''' left, its position is returned, so the shrink loop can still make progress.
        ''' </summary>
        Private Shared Function FindOverflowHideCandidatePosition(ByVal order As List(Of Integer), ByVal protectedIndex As Integer) As Integer
            If order Is Nothing OrElse order.Count = 0 Then
                Return -1
            End If

            For position As Integer = order.Count - 1 To 0 Step -1
                If order(position) <> protectedIndex Then
                    Return position
                End If
            Next
            Return order.Count - 1
        End Function

        ''' <summary>
        ''' The "More" slot is at least 58 × dpi wide. The larger of 44 × dpi and 58 × dpi is always
        ''' the latter. Its natural and compact widths are the same, so it never shrinks in compact
        ''' layouts.
        ''' </summary>
        Private Function MeasureOverflowMetric(ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single) As MenuItemMetric
            Dim textWidth As Single = MeasureTextWidthPx(ctx, OverflowText)
            Dim padding As Single = ResolveOverflowPaddingPx(dpi)
            Dim width As Single = Math.Max(Math.Max(44.0F * dpi, 58.0F * dpi), textWidth + padding * 2.0F + TextFitGuardPx)
            Return New MenuItemMetric(OverflowHitIndex, textWidth, width, width)
        End Function

        ''' <summary>
        ''' The compact padding is 62% of the natural 13 × dpi, but never less than 6 × dpi. At dpi
        ''' 1 it is 8.06.
        ''' </summary>
        Private Shared Function ResolveCompactItemPaddingPx(ByVal dpi As Single) As Single
            Return Math.Max(6.0F * dpi, 13.0F * dpi * 0.62F)
        End Function

        ''' <summary>
        ''' The compact gap is 45% of the natural 3 × dpi, but never less than one pixel. At dpi 1
        ''' it is 1.35.
        ''' </summary>
        Private Shared Function ResolveCompactGapPx(ByVal dpi As Single) As Single
            Return Math.Max(1.0F, 3.0F * dpi * 0.45F)
        End Function

        ''' <summary>
        ''' The "More" slot's padding is 72% of 13 × dpi with a floor of 8 × dpi, which is 9.36 at
        ''' dpi 1. This keeps "More" roomier than compact items.
        ''' </summary>
        Private Shared Function ResolveOverflowPaddingPx(ByVal dpi As Single) As Single
            Return Math.Max(8.0F * dpi, 13.0F * dpi * 0.72F)
        End Function

        ''' <summary>
        ''' Runs on every render before slots are placed, so hit testing always uses the latest
        ''' layout and anything not drawn this time cannot be hit. The overflow command map is
        ''' kept, so commands from an open More popup still reach their menu's handler.
        ''' </summary>
        Private Sub ResetRenderedMenuBounds()
            For Each entry As MenuEntry In _menus
                entry.BoundsPx = SKRect.Empty
            Next
            _overflowBoundsPx = SKRect.Empty
            _overflowMenuIndices.Clear()
        End Sub

        ''' <summary>
        ''' Derives the visual state from the shared indices. The keyboard focus ring shows only on
        ''' the selected item, only while the control has keyboard focus, and not while that item's
        ''' popup is open. Selected or open items use the active text colour, and the whole bar uses
        ''' the disabled colour when the control is disabled.
        ''' </summary>
        Private Sub DrawMenuItem(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, _
                                 ByVal rect As SKRect, ByVal menuIndex As Integer, _
                                 ByVal dpi As Single, ByVal paddingPx As Single,
                                 ByVal palette As DRAVOLIOMenuBarPaletteTheme)
            Dim selected As Boolean = menuIndex = _selectedIndex
            Dim open As Boolean = menuIndex = _popupOpenIndex
            Dim hovered As Boolean = menuIndex = _hoverIndex
            Dim pressed As Boolean = menuIndex = _pressedIndex
            Dim focused As Boolean = HasKeyboardFocus AndAlso selected AndAlso Not open

            DrawMenuItemInteraction(canvas,
                                    rect,
                                    dpi,
                                    palette,
                                    selected,
                                    open,
                                    hovered,
                                    pressed,
                                    focused)

            DrawMenuItemText(canvas,
                             ctx,
                             rect,
                             _menus(menuIndex).Text,
                             dpi,
                             paddingPx,
                             ResolveTextColor(ctx, palette, selected OrElse open, Enabled))
        End Sub

        ''' <summary>
        ''' The "More" slot is never shown as selected or focused. It highlights only for hover,
        ''' press, or while its own popup is open.
        ''' </summary>
        Private Sub DrawOverflowMenuItem(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, _
                                         ByVal rect As SKRect, ByVal dpi As Single, ByVal paddingPx As Single,
                                         ByVal palette As DRAVOLIOMenuBarPaletteTheme)
            Dim open As Boolean = _popupOpenIndex = OverflowHitIndex
            Dim hovered As Boolean = _hoverIndex = OverflowHitIndex
            Dim pressed As Boolean = _pressedIndex = OverflowHitIndex
            DrawMenuItemInteraction(canvas,
                                    rect,
                                    dpi,
                                    palette,
                                    False,
                                    open,
                                    hovered,
                                    pressed,
                                    False)
            DrawMenuItemText(canvas,
                             ctx,
                             rect,
                             OverflowText,
                             dpi,
                             paddingPx,
                             ResolveTextColor(ctx, palette, open, Enabled))
        End Sub

        ''' <summary>
        ''' Draws nothing for an item with no state. Otherwise it draws one base overlay for the
        ''' strongest state and then, if the item is focused, a second focus overlay on top. The
        ''' item palette depends on whether a popup is open.
        ''' </summary>
        Private Shared Sub DrawMenuItemInteraction(ByVal canvas As SKCanvas,
                                                   ByVal rect As SKRect,
                                                   ByVal dpi As Single,
                                                   ByVal palette As DRAVOLIOMenuBarPaletteTheme,
                                                   ByVal selected As Boolean,
                                                   ByVal popupOpen As Boolean,
                                                   ByVal hovered As Boolean,
                                                   ByVal pressed As Boolean,
                                                   ByVal focused As Boolean)
            If canvas Is Nothing OrElse rect.IsEmpty OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Exit Sub
            If Not selected AndAlso Not popupOpen AndAlso Not hovered AndAlso Not pressed AndAlso Not focused Then Exit Sub

            Dim itemPalette As IMASInteractionTheme =
                DRAVOLIOMenuBarInteractionPaletteFactory.CreateBarItemPalette(palette, popupOpen)

            Dim baseState As DRAVOLIOInteractionState = ResolveMenuItemInteractionState(selected, popupOpen, hovered, pressed)
            If baseState <> DRAVOLIOInteractionState.None Then
                Dim baseOverlay As DRAVOLIOVisualInteractionOverlaySpec =
                    DRAVOLIOInteractionResolver.BuildWithPalette(_contract, baseState, itemPalette, DRAVOLIOVisualInteractionIntent.Normal)
                DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, rect, _contract, baseOverlay, dpi, 4.0F, 1.0F, -1.0F, -1.0F)
            End If

            If Not focused Then Exit Sub

            Dim focusedOverlay As DRAVOLIOVisualInteractionOverlaySpec =
                DRAVOLIOInteractionResolver.BuildWithPalette(_contract, DRAVOLIOInteractionState.Focused, itemPalette, DRAVOLIOVisualInteractionIntent.Normal)
            DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, rect, _contract, focusedOverlay, dpi, 4.0F, 1.0F, 1.4F, -1.0F)
        End Sub

        ''' <summary>
        ''' Only one state is drawn, chosen in priority order: pressed, then open or selected (both
        ''' shown as Selected), then hovered.
        ''' </summary>
        Private Shared Function ResolveMenuItemInteractionState(ByVal selected As Boolean,
                                                                ByVal popupOpen As Boolean,
                                                                ByVal hovered As Boolean,
                                                                ByVal pressed As Boolean) As DRAVOLIOInteractionState
            If pressed Then Return DRAVOLIOInteractionState.Pressed
            If popupOpen Then Return DRAVOLIOInteractionState.Selected
            If selected Then Return DRAVOLIOInteractionState.Selected
            If hovered Then Return DRAVOLIOInteractionState.Hovered
            Return DRAVOLIOInteractionState.None
        End Function

        ''' <summary>
        ''' The slot rectangle is shrunk by the padding on each side, and the text is centred in
        ''' what remains as a single line.
        ''' </summary>
        Private Shared Sub DrawMenuItemText(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, _
                                            ByVal rect As SKRect, ByVal text As String, _
                                            ByVal dpi As Single, ByVal paddingPx As Single, _
                                            ByVal color As SKColor)
            Dim textRect As SKRect = rect
            textRect.Inflate(-Math.Max(0.0F, paddingPx), 0.0F)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, dpi, DRAVOLIOTextStyle.Small, color, TypographyTextPrimitives.TextAlign.Center)
        End Sub

        ''' <summary>
        ''' Placeholder shown when there are no menus. The muted colour's alpha is capped at 150 so
        ''' the placeholder reads as inactive.
        ''' </summary>
        Private Sub DrawEmptyText(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext,
                                  ByVal content As SKRect, ByVal dpi As Single,
                                  ByVal palette As DRAVOLIOMenuBarPaletteTheme)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Menu", content, dpi, DRAVOLIOTextStyle.Small, palette.ItemMutedText.WithAlpha(CType(Math.Min(CInt(palette.ItemMutedText.Alpha), 150), Byte)), TypographyTextPrimitives.TextAlign.Center)
        End Sub

        ''' <summary>
        ''' Updates hover and, while a popup session is active, opens the hovered menu. This is how
        ''' moving across the bar switches popups. The switch attempt also runs when the hover index
        ''' has not changed, so a hover that was blocked earlier, for example by a press, can still
        ''' take effect.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint)
            Dim hit As Integer = HitIndex(ptPx)
            If hit = _hoverIndex Then
                If TrySwitchOpenDropDownOnHover(hit) Then
                    InvalidateVisual()
                End If
                Return
            End If

            _hoverIndex = hit
            If TrySwitchOpenDropDownOnHover(hit) Then
                InvalidateVisual()
                Return
            End If

            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Handles only the left button and only on a drawn slot. Consuming the press requests
        ''' focus and marks the slot as both pressed and hovered. The menu opens on release, not
        ''' here.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim hit As Integer = HitIndex(ptPx)
            If hit = -1 Then Return False

            RequestFocus()
            _pressedIndex = hit
            _hoverIndex = hit
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' A press and release on the same slot opens that menu or the "More" popup. If the release
        ''' lands elsewhere after a press on the bar, the event is still consumed. The bar repaints
        ''' if a popup is open, and otherwise clears hover, press, selection and popup state while
        ''' keeping keyboard focus.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim pressed As Integer = _pressedIndex
            _pressedIndex = -1
            Dim hit As Integer = HitIndex(ptPx)

            If pressed = hit Then
                If hit = OverflowHitIndex Then
                    ShowOverflowMenu()
                    InvalidateVisual()
                    Return True
                End If

                If hit >= 0 Then
                    ShowMenuAtIndex(hit)
                    InvalidateVisual()
                    Return True
                End If
            End If

            If pressed <> -1 Then
                If _hasOpenDropDown Then
                    InvalidateVisual()
                Else
                    ClearTransientMenuStateInternal(False)
                End If
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' While a popup is open, leaving the bar drops only hover and press, so the open item
        ''' stays highlighted. With no popup open, the whole transient state is cleared except
        ''' keyboard focus.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ByVal ctx As DRAVOLIOThemeContext)
            If _hasOpenDropDown Then
                If _hoverIndex <> -1 OrElse _pressedIndex <> -1 Then
                    ResetPointerState()
                    InvalidateVisual()
                End If
                Return
            End If

            ClearTransientMenuStateInternal(False)
        End Sub

        ''' <summary>
        ''' Cancellation clears everything, including keyboard focus.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ByVal ctx As DRAVOLIOThemeContext)
            ClearTransientMenuStateInternal()
        End Sub

        ''' <summary>
        ''' While a popup is open, losing host focus drops the press and keyboard focus but keeps
        ''' the selection and open-popup index, because the popup owns interaction until its close
        ''' callback runs. Otherwise all transient state is cleared.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ByVal ctx As DRAVOLIOThemeContext)
            If _hasOpenDropDown Then
                Dim changed As Boolean = False
                If _pressedIndex <> -1 Then
                    _pressedIndex = -1
                    changed = True
                End If

                If HasKeyboardFocus Then
                    SetKeyboardFocusInternal(False)
                    changed = True
                End If

                If changed Then
                    InvalidateVisual()
                End If
                Return
            End If

            ClearTransientMenuStateInternal()
        End Sub

        ''' <summary>
        ''' Arrow keys move the selection by one and clamp at the ends. They are swapped when the
        ''' last render was right-to-left. Enter and Space with no selection return False so the key
        ''' is reported as unhandled.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ByVal ctx As DRAVOLIOThemeContext, ByVal keyCode As Keys) As Boolean
            If _menus.Count <= 0 Then Return False

            Select Case keyCode
                Case Keys.Left
                    MoveSelection(If(_lastRenderedRtl, 1, -1))
                    Return True
                Case Keys.Right
                    MoveSelection(If(_lastRenderedRtl, -1, 1))
                    Return True
                Case Keys.Home
                    SetSelectedIndexInternal(0, True)
                    Return True
                Case Keys.End
                    SetSelectedIndexInternal(_menus.Count - 1, True)
                    Return True
                Case Keys.Enter, Keys.Space
                    If _selectedIndex < 0 Then
                        Return False
                    End If
                    ShowMenuAtIndex(_selectedIndex)
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' The bar takes keyboard and pointer focus only when it is visible, enabled and has at
        ''' least one menu.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Visible AndAlso Enabled AndAlso _menus.Count > 0
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Hit testing uses the bounds from the last render. The "More" slot is checked first.
        ''' Slots of 1 pixel or less are ignored, and a miss returns -1. Menus hidden in the
        ''' overflow have empty bounds and can never be hit.
        ''' </summary>
        Private Function HitIndex(ByVal ptPx As SKPoint) As Integer
            If _overflowBoundsPx.Width > 1.0F AndAlso _overflowBoundsPx.Height > 1.0F Then
                If _overflowBoundsPx.Contains(ptPx.X, ptPx.Y) Then
                    Return OverflowHitIndex
                End If
            End If

            For index As Integer = 0 To _menus.Count - 1
                Dim rect As SKRect = _menus(index).BoundsPx
                If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Continue For
                If rect.Contains(ptPx.X, ptPx.Y) Then
                    Return index
                End If
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Opens the hovered slot when a popup session is active. Nothing happens during a press,
        ''' off the bar, or when the hovered slot's popup is already open. Returns True only when a
        ''' new popup was requested.
        ''' </summary>
        Private Function TrySwitchOpenDropDownOnHover(ByVal hit As Integer) As Boolean
            If Not IsDropDownSwitchSessionActive() Then
                Return False
            End If

            If _pressedIndex <> -1 Then
                Return False
            End If

            If hit = -1 Then
                Return False
            End If

            If hit = _popupOpenIndex Then
                Return False
            End If

            If hit = OverflowHitIndex Then
                ShowOverflowMenu()
                Return True
            End If

            If hit >= 0 AndAlso hit < _menus.Count Then
                ShowMenuAtIndex(hit)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' BeginDropDownSession sets both flags, and CompleteDropDownSession and Dispose clear
        ''' both.
        ''' </summary>
        Private Function IsDropDownSwitchSessionActive() As Boolean
            Return _hasOpenDropDown OrElse _dropDownSwitchArmed
        End Function

        ''' <summary>
        ''' Opens the popup for a menu anchored at that menu's last rendered bounds. The transient
        ''' state is cleared instead when the index is out of range, no presenter is bound, the
        ''' configure callback is missing, or the menu was not drawn. The last case covers a menu
        ''' hidden in the overflow.
        ''' </summary>
        Private Sub ShowMenuAtIndex(ByVal index As Integer)
            If index < 0 OrElse index >= _menus.Count Then
                Exit Sub
            End If

            If _dropDownPresenter Is Nothing Then
                ClearTransientMenuStateInternal()
                Return
            End If

            Dim entry As MenuEntry = _menus(index)
            If entry Is Nothing OrElse entry.Configure Is Nothing Then
                ClearTransientMenuStateInternal()
                Return
            End If

            If entry.BoundsPx.IsEmpty OrElse entry.BoundsPx.Width <= 1.0F OrElse entry.BoundsPx.Height <= 1.0F Then
                ClearTransientMenuStateInternal()
                Return
            End If

            ' The session starts before the presenter is called. A close callback that runs
            ' synchronously inside the presenter therefore matches the new id and ends the session
            ' correctly.
            Dim sessionId As Long = BeginDropDownSession(index)

            Try
                _dropDownPresenter(
                    entry.BoundsPx,
                    entry.Configure,
                    Sub(commandId As String)
                        InvokeCommandHandlers(entry, commandId)
                    End Sub,
                    Sub() CompleteDropDownSession(sessionId))
            Catch ex As Exception
                CompleteDropDownSession(sessionId)
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOMenuBar) & "." & NameOf(ShowMenuAtIndex), DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Opens the "More" popup at the overflow slot's bounds, listing each hidden menu as a
        ''' submenu. It requires a presenter, drawn overflow bounds and at least one hidden menu.
        ''' Otherwise it clears the transient state.
        ''' </summary>
        Private Sub ShowOverflowMenu()
            If _dropDownPresenter Is Nothing Then
                ClearTransientMenuStateInternal()
                Return
            End If

            If _overflowBoundsPx.IsEmpty OrElse _overflowBoundsPx.Width <= 1.0F OrElse _overflowBoundsPx.Height <= 1.0F Then
                ClearTransientMenuStateInternal()
                Return
            End If

            If _overflowMenuIndices.Count = 0 Then
                ClearTransientMenuStateInternal()
                Return
            End If

            ' The list is copied because the next render clears _overflowMenuIndices while the
            ' popup may still be building or routing commands.
            Dim hiddenIndices As New List(Of Integer)(_overflowMenuIndices)

            ' Command ownership is mapped before the popup opens, so commands picked from the
            ' submenus can be routed to the hidden menu that defined them.
            BuildOverflowCommandOwnershipSnapshot(hiddenIndices)
            Dim sessionId As Long = BeginDropDownSession(OverflowHitIndex)

            Try
                _dropDownPresenter(
                    _overflowBoundsPx,
                    Sub(menu As DRAVOLIODropDownMenuBuilder)
                        BuildOverflowMenu(menu, hiddenIndices)
                    End Sub,
                    Sub(commandId As String)
                        InvokeOverflowCommandHandlers(commandId)
                    End Sub,
                    Sub() CompleteDropDownSession(sessionId))
            Catch ex As Exception
                CompleteDropDownSession(sessionId)
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, NameOf(DRAVOLIOMenuBar) & "." & NameOf(ShowOverflowMenu), DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Private Sub BuildOverflowMenu(ByVal menu As DRAVOLIODropDownMenuBuilder, ByVal hiddenIndices As List(Of Integer))
            If menu Is Nothing OrElse hiddenIndices Is Nothing Then
                Exit Sub
            End If

            For Each menuIndex As Integer In hiddenIndices
                If menuIndex < 0 OrElse menuIndex >= _menus.Count Then
                    Continue For
                End If

                Dim entry As MenuEntry = _menus(menuIndex)
                If entry Is Nothing OrElse entry.Configure Is Nothing Then
                    Continue For
                End If

                ' Each hidden menu becomes a submenu whose contents come from that menu's own
                ' configure callback.
                menu.AddSubMenu(entry.Text, Sub(child As DRAVOLIODropDownMenuBuilder) entry.Configure.Invoke(child), True)
            Next
        End Sub

        ''' <summary>
        ''' Runs every hidden menu's configure callback against a throwaway builder and walks the
        ''' resulting model to record which menu owns each command id. A menu whose callback throws
        ''' is skipped, and the other menus are still mapped.
        ''' </summary>
        Private Sub BuildOverflowCommandOwnershipSnapshot(ByVal hiddenIndices As List(Of Integer))
            _overflowCommandOwnerById.Clear()
            If hiddenIndices Is Nothing Then
                Exit Sub
            End If

            For Each menuIndex As Integer In hiddenIndices
                If menuIndex < 0 OrElse menuIndex >= _menus.Count Then
                    Continue For
                End If

                Dim entry As MenuEntry = _menus(menuIndex)
                If entry Is Nothing OrElse entry.Configure Is Nothing Then
                    Continue For
                End If

                Try
                    Dim previewBuilder As DRAVOLIODropDownMenuBuilder = DRAVOLIODropDownMenuBuilder.Create()
                    entry.Configure.Invoke(previewBuilder)
                    Dim previewModel As DRAVOLIODropDownMenuModel = previewBuilder.Build()
                    AddOverflowCommandOwners(previewModel.Root, entry)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, "DRAVOLIOMenuBar.OverflowCommandOwnership", NameOf(BuildOverflowCommandOwnershipSnapshot))
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Visits the node tree depth first and records action items with a non-empty trimmed
        ''' command id. When two menus use the same id, the first one visited keeps it, because
        ''' existing keys are never replaced.
        ''' </summary>
        Private Sub AddOverflowCommandOwners(ByVal node As DRAVOLIODropDownMenuNode, ByVal owner As MenuEntry)
            If node Is Nothing OrElse owner Is Nothing Then
                Exit Sub
            End If

            If node.Kind = DRAVOLIODropDownMenuNodeKind.ActionItem Then
                Dim commandId As String = (If(node.CommandId, String.Empty)).Trim()
                If commandId.Length > 0 AndAlso Not _overflowCommandOwnerById.ContainsKey(commandId) Then
                    _overflowCommandOwnerById(commandId) = owner
                End If
            End If

            If node.Children IsNot Nothing Then
                For Each child As DRAVOLIODropDownMenuNode In node.Children
                    AddOverflowCommandOwners(child, owner)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Routes a command picked from the "More" popup. An owned id goes through that menu's
        ''' handler and then the global handler. An unknown id goes to the global handler only.
        ''' Blank ids are dropped.
        ''' </summary>
        Private Sub InvokeOverflowCommandHandlers(ByVal commandId As String)
            Dim normalizedCommandId As String = (If(commandId, String.Empty)).Trim()
            If normalizedCommandId.Length = 0 Then
                Exit Sub
            End If

            Dim owner As MenuEntry = Nothing
            If _overflowCommandOwnerById.TryGetValue(normalizedCommandId, owner) AndAlso owner IsNot Nothing Then
                InvokeCommandHandlers(owner, normalizedCommandId)
                Exit Sub
            End If

            Try
                If _globalCommandHandler IsNot Nothing Then
                    _globalCommandHandler(normalizedCommandId)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMenuBar.OverflowCommandHandler", NameOf(InvokeOverflowCommandHandlers))
            End Try
        End Sub

        ''' <summary>
        ''' Trims the id and ignores blank ones. The menu handler runs first, then the global
        ''' handler. Both share one try block, so an exception in the menu handler skips the global
        ''' handler.
        ''' </summary>
        Private Sub InvokeCommandHandlers(ByVal entry As MenuEntry, ByVal commandId As String)
            Dim normalizedCommandId As String = (If(commandId, String.Empty)).Trim()
            If normalizedCommandId.Length = 0 Then
                Return
            End If

            Try
                If entry IsNot Nothing AndAlso entry.CommandHandler IsNot Nothing Then
                    entry.CommandHandler.Invoke(normalizedCommandId)
                End If
                If _globalCommandHandler IsNot Nothing Then
                    _globalCommandHandler(normalizedCommandId)
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOMenuBar.CommandHandler", NameOf(InvokeCommandHandlers))
            End Try
        End Sub

        ''' <summary>
        ''' With no selection, moving forward starts from -1 and moving back starts from Count, so
        ''' the first press selects the first or the last menu. Results are clamped, not wrapped.
        ''' Right on the last menu keeps it selected.
        ''' </summary>
        Private Sub MoveSelection(ByVal delta As Integer)
            If _menus.Count <= 0 Then Exit Sub

            Dim current As Integer
            If _selectedIndex < 0 Then
                current = If(delta >= 0, -1, _menus.Count)
            Else
                current = NormalizeIndex(_selectedIndex)
            End If

            Dim value As Integer = current + delta
            If value < 0 Then value = 0
            If value >= _menus.Count Then value = _menus.Count - 1
            SetSelectedIndexInternal(value, True)
        End Sub

        ''' <summary>
        ''' Normalises the index, then exits when the value is unchanged, so repeated keys at an end
        ''' raise no events and trigger no repaints.
        ''' </summary>
        Private Sub SetSelectedIndexInternal(ByVal value As Integer, ByVal raiseChanged As Boolean)
            Dim normalized As Integer = NormalizeIndex(value)
            If _selectedIndex = normalized Then Exit Sub

            _selectedIndex = normalized
            If raiseChanged Then
                RaiseSelectedIndexChangedSafe()
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clamps to -1 (none) or 0..Count - 1. Negative values mean none, and values past the end
        ''' select the last menu. An empty bar always gives -1.
        ''' </summary>
        Private Function NormalizeIndex(ByVal value As Integer) As Integer
            If _menus.Count <= 0 Then Return -1
            If value < 0 Then Return -1
            If value >= _menus.Count Then Return _menus.Count - 1
            Return value
        End Function

        ''' <summary>
        ''' Keeps the indices valid after the menu list changes. The selection is clamped to the
        ''' last menu, and an open-popup index past the end is reset to none. The overflow marker is
        ''' negative and is left as it is.
        ''' </summary>
        Private Sub NormalizeSelectionAfterCollectionChange()
            If _menus.Count <= 0 Then
                _selectedIndex = -1
                _popupOpenIndex = -1
                Return
            End If

            If _selectedIndex >= _menus.Count Then
                _selectedIndex = _menus.Count - 1
            End If

            If _popupOpenIndex >= _menus.Count Then
                _popupOpenIndex = -1
            End If
        End Sub

        ''' <summary>
        ''' Starts a popup session. The id is bumped so earlier close callbacks become stale, and
        ''' the active index is recorded so that item draws as open.
        ''' </summary>
        Private Function BeginDropDownSession(ByVal activeIndex As Integer) As Long
            _openDropDownSessionId += 1L
            _hasOpenDropDown = True
            _dropDownSwitchArmed = True
            _popupOpenIndex = activeIndex
            Return _openDropDownSessionId
        End Function

        ''' <summary>
        ''' Ignores close callbacks from superseded popups. When hover switches popups, the new
        ''' session starts before the old popup reports its close, and that old close carries an
        ''' older id.
        ''' </summary>
        Private Sub CompleteDropDownSession(ByVal sessionId As Long)
            If Not _hasOpenDropDown Then Exit Sub
            If sessionId <> _openDropDownSessionId Then Exit Sub

            _hasOpenDropDown = False
            _dropDownSwitchArmed = False
            ClearTransientMenuStateInternal()
        End Sub

        ''' <summary>
        ''' Resets hover, press, selection and the open-popup index. Selection is treated as part of
        ''' the transient menu interaction, so it is cleared too, and SelectedIndexChanged is raised
        ''' when the selection had a value. Keyboard focus is dropped only when requested. The bar
        ''' repaints only if something changed.
        ''' </summary>
        Friend Sub ClearTransientMenuStateInternal(Optional ByVal clearKeyboardFocus As Boolean = True)
            Dim changed As Boolean = False

            If _hoverIndex <> -1 Then
                _hoverIndex = -1
                changed = True
            End If
            If _pressedIndex <> -1 Then
                _pressedIndex = -1
                changed = True
            End If
            If _selectedIndex <> -1 Then
                _selectedIndex = -1
                changed = True
                RaiseSelectedIndexChangedSafe()
            End If
            If _popupOpenIndex <> -1 Then
                _popupOpenIndex = -1
                changed = True
            End If

            If clearKeyboardFocus AndAlso HasKeyboardFocus Then
                SetKeyboardFocusInternal(False)
                changed = True
            End If

            If changed Then
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Matches normalised text case-insensitively and returns the first matching entry.
        ''' </summary>
        Private Function FindMenuEntry(ByVal text As String) As MenuEntry
            Dim menuText As String = NormalizeMenuText(text)
            If menuText.Length = 0 Then Return Nothing

            For Each entry As MenuEntry In _menus
                If entry Is Nothing Then Continue For
                If String.Equals(entry.Text, menuText, StringComparison.OrdinalIgnoreCase) Then
                    Return entry
                End If
            Next

            Return Nothing
        End Function

        Private Sub ResetPointerState()
            _hoverIndex = -1
            _pressedIndex = -1
        End Sub

        Private Sub RaiseSelectedIndexChangedSafe()
            Try
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOMenuBar) & "." & NameOf(SelectedIndexChanged), NameOf(RaiseSelectedIndexChangedSafe))
            End Try
        End Sub

        ''' <summary>
        ''' Measures in pixels with the theme's small text paint. Without a typography theme or
        ''' paint, it estimates 7 pixels per character, so "File" is 28. The result is never below
        ''' 1.
        ''' </summary>
        Private Function MeasureTextWidthPx(ByVal ctx As DRAVOLIOThemeContext, ByVal text As String) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)
            End If

            Dim paint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTextStyle.Small, ResolvePrimaryTextColor(ctx))
            If paint Is Nothing Then
                Return Math.Max(1.0F, (If(text, String.Empty)).Length * 7.0F)
            End If

            Return Math.Max(1.0F, DRAVOLIOShapedText.MeasureWidth(If(text, String.Empty), paint))
        End Function

        ''' <summary>
        ''' Null becomes empty, and the text is trimmed and cut to at most 42 characters. The
        ''' operation can be repeated without changing the result, so MenuEntry applies it again
        ''' without effect.
        ''' </summary>
        Private Shared Function NormalizeMenuText(ByVal value As String) As String
            Dim result As String = (If(value, String.Empty)).Trim()
            If result.Length > 42 Then
                result = result.Substring(0, 42)
            End If
            Return result
        End Function

        Private Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Private Shared Function ResolveSurfaceColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
                Return ctx.SurfaceTheme.SurfaceTop
            End If

            Return SKColors.White
        End Function

        Private Shared Function ResolvePrimaryTextColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText
            End If

            Return Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.MutedText
            End If

            Return SKColors.Gray
        End Function

        ''' <summary>
        ''' Falls back from the brand primary colour to the semantic info colour to a fixed blue,
        ''' depending on which themes the context provides.
        ''' </summary>
        Private Shared Function ResolveAccentColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return SKColors.DodgerBlue
        End Function

        ''' <summary>
        ''' Uses the theme's menu-bar palette when there is one. Otherwise it builds a full palette
        ''' from four base colours: surface, primary text, muted text and accent. Each slot gets a
        ''' fixed alpha.
        ''' </summary>
        Private Shared Function ResolveMenuBarPalette(ByVal ctx As DRAVOLIOThemeContext) As DRAVOLIOMenuBarPaletteTheme
            If ctx IsNot Nothing AndAlso ctx.MenuTheme IsNot Nothing Then
                Return ctx.MenuTheme.MenuBar
            End If

            Dim surface = ResolveSurfaceColor(ctx)
            Dim text = ResolvePrimaryTextColor(ctx)
            Dim muted = ResolveMutedTextColor(ctx)
            Dim accent = ResolveAccentColor(ctx)

            Return New DRAVOLIOMenuBarPaletteTheme(surface.WithAlpha(CByte(255)),
                                              surface.WithAlpha(CByte(255)),
                                              surface.WithAlpha(CByte(255)),
                                              accent.WithAlpha(CByte(64)),
                                              accent.WithAlpha(CByte(64)),
                                              text.WithAlpha(CByte(224)),
                                              muted.WithAlpha(CByte(150)),
                                              accent.WithAlpha(CByte(224)),
                                              muted.WithAlpha(CByte(112)),
                                              accent.WithAlpha(CByte(28)),
                                              accent.WithAlpha(CByte(44)),
                                              accent.WithAlpha(CByte(36)),
                                              accent.WithAlpha(CByte(224)),
                                              accent.WithAlpha(CByte(36)),
                                              accent.WithAlpha(CByte(170)),
                                              surface.WithAlpha(CByte(255)),
                                              surface.WithAlpha(CByte(255)),
                                              surface.WithAlpha(CByte(255)),
                                              accent.WithAlpha(CByte(64)),
                                              accent.WithAlpha(CByte(64)),
                                              text.WithAlpha(CByte(224)),
                                              muted.WithAlpha(CByte(150)),
                                              accent.WithAlpha(CByte(28)),
                                              accent.WithAlpha(CByte(36)))
        End Function

        ''' <summary>
        ''' The disabled state takes precedence over the active state.
        ''' </summary>
        Private Shared Function ResolveTextColor(ByVal ctx As DRAVOLIOThemeContext, ByVal palette As DRAVOLIOMenuBarPaletteTheme,
                                                 ByVal active As Boolean, ByVal enabled As Boolean) As SKColor
            If Not enabled Then
                Return palette.ItemDisabledText
            End If

            If active Then
                Return palette.ItemActiveText
            End If

            Return palette.ItemText
        End Function

        ''' <summary>
        ''' Runs only once. The session flags are cleared before the state reset, so a close
        ''' callback that arrives later fails the open-session check and does nothing.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If _disposedLocal Then Exit Sub

            _disposedLocal = True
            _hasOpenDropDown = False
            _dropDownSwitchArmed = False
            ClearTransientMenuStateInternal()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' One top-level menu. BoundsPx is rewritten on every render and stays empty while the menu
        ''' is hidden or not drawn. Configure may be replaced by AddAction with a wrapper that
        ''' chains the earlier callback.
        ''' </summary>
        Private NotInheritable Class MenuEntry
            Friend Sub New(ByVal text As String, ByVal configure As Action(Of DRAVOLIODropDownMenuBuilder), ByVal commandHandler As Action(Of String))
                Me.Text = NormalizeMenuText(text)
                Me.Configure = configure
                Me.CommandHandler = commandHandler
                Me.BoundsPx = SKRect.Empty
            End Sub

            Friend Property Text As String
            Friend Property Configure As Action(Of DRAVOLIODropDownMenuBuilder)
            Friend Property CommandHandler As Action(Of String)
            Friend Property BoundsPx As SKRect
        End Class

        ''' <summary>
        ''' Precomputed pixel widths for one item. The natural and compact widths are floored at 1,
        ''' so layout sums never include zero or negative widths.
        ''' </summary>
        Private NotInheritable Class MenuItemMetric
            Friend Sub New(ByVal index As Integer, ByVal textWidthPx As Single, ByVal naturalWidthPx As Single, ByVal compactWidthPx As Single)
                Me.Index = index
                Me.TextWidthPx = Math.Max(1.0F, textWidthPx)
                Me.NaturalWidthPx = Math.Max(1.0F, naturalWidthPx)
                Me.CompactWidthPx = Math.Max(1.0F, compactWidthPx)
            End Sub

            Friend ReadOnly Property Index As Integer
            Friend ReadOnly Property TextWidthPx As Single
            Friend ReadOnly Property NaturalWidthPx As Single
            Friend ReadOnly Property CompactWidthPx As Single

            Friend Function ResolveWidth(ByVal useCompact As Boolean) As Single
                Return If(useCompact, CompactWidthPx, NaturalWidthPx)
            End Function
        End Class

        ''' <summary>
        ''' One placed slot. Index is a menu index or OverflowHitIndex for "More". PaddingPx is the
        ''' horizontal text inset used when the slot is drawn, floored at 0.
        ''' </summary>
        Private NotInheritable Class MenuRenderSlot
            Friend Sub New(ByVal index As Integer, ByVal boundsPx As SKRect, ByVal paddingPx As Single)
                Me.Index = index
                Me.BoundsPx = boundsPx
                Me.PaddingPx = Math.Max(0.0F, paddingPx)
            End Sub

            Friend ReadOnly Property Index As Integer
            Friend ReadOnly Property BoundsPx As SKRect
            Friend ReadOnly Property PaddingPx As Single
        End Class

    End Class

End Namespace
