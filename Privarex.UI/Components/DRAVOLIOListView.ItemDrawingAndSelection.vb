' Draws list items in large-icon form, resolves the colors for each row state, and keeps the
' list's selection state together with a column definition type. Large-icon drawing asks
' ResolveRowState for each tile's state. It then paints a rounded background, an icon and a
' centered label, taking sizes from the cached layout plan when one exists and from DPI-scaled
' defaults otherwise. The selection members send every change through the shared selection model,
' mark the cached snapshots dirty and start or stop selection motion. EnsureSelectedVisible
' scrolls the primary item into view through the virtualization planner when the viewport is
' known, and by summing row heights otherwise. Column setters normalize their input and tell the
' owning view whether layout or only visuals changed.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Virtualization
Imports SkiaSharp

Namespace Components

    Partial Public NotInheritable Class DRAVOLIOListView
        Inherits DRAVOLIOControlBase
        Implements IMASIntrinsicSizeContract
        Implements IMASScrollContentSizeContract
        Implements IMASLayoutParticipant
        Implements IMASControlRuntimeServicesConsumer

        ''' <summary>
        ''' Paints one large-icon tile: first the state background, then the icon centered
        ''' horizontally near the top, then an optional single-line label under the icon. Every size
        ''' comes from _lastLayoutPlan when one exists, and otherwise from DPI-scaled defaults (64
        ''' px icon and 5 px top pad at dpi 1).
        ''' </summary>
        Private Sub DrawLargeIconItem(
            canvas As SKCanvas,
            ctx As Theming.DRAVOLIOThemeContext,
            dpi As Single,
            tileRect As SKRect,
            item As DRAVOLIOListViewItem,
            index As Integer
        )
            ' Group headers are not drawn as tiles here, and tiles of one pixel or less are
            ' skipped so that no rectangles with negative or zero size get built.
            If item Is Nothing OrElse item.IsGroupHeader Then Return
            If tileRect.Width <= 1.0F OrElse tileRect.Height <= 1.0F Then Return

            ' The state is resolved once and shared by the background, border and text color, so
            ' all three agree for the same tile.
            Dim state As DRAVOLIOVisualInteractionState = ResolveRowState(index)
            DrawLargeIconItemBackground(canvas, ctx, dpi, tileRect, state)

            ' With no layout plan at dpi 1.5 the icon is 96 px square; the icon rectangle is
            ' centered on tileRect.MidX and starts 7.5 px below the tile top.
            Dim iconSize As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconIconSizePx, 64.0F * dpi)
            Dim iconRect As New SKRect(
                tileRect.MidX - iconSize * 0.5F,
                tileRect.Top + If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTopPadPx, 5.0F * dpi),
                tileRect.MidX + iconSize * 0.5F,
                tileRect.Top + If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTopPadPx, 5.0F * dpi) + iconSize
            )
            DrawItemIcon(canvas, item, iconRect, dpi)

            Dim appTheme As Theming.IMASAppTheme = ctx.Theme
            If appTheme Is Nothing Then Return
            ' A theme without a list family or row-text colors gets the background and icon but no
            ' label.
            If DRAVOLIOAppThemeContracts.Families(appTheme).List Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List.RowText Is Nothing Then Return
            Dim textColor As SKColor = ResolveTextColor(DRAVOLIOAppThemeContracts.Families(appTheme).List.RowText, appTheme, state)
            ' The label is left out only when a plan exists and hides it; with no plan the label
            ' is always drawn.
            If _lastLayoutPlan IsNot Nothing AndAlso Not _lastLayoutPlan.ShowLargeIconText Then Return

            Dim labelTop As Single = iconRect.Bottom + If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTextGapPx, 2.0F * dpi)
            Dim labelHeight As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTextHeightPx, 20.0F * dpi)
            Dim sidePad As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTextSidePadPx, 8.0F * dpi)
            Dim bottomPad As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconTextBottomPadPx, 4.0F * dpi)
            ' The label bottom is capped at the tile bottom minus the bottom pad. For example,
            ' tile bottom 200, bottomPad 4, labelTop 150 and labelHeight 20 give min(196, 170) =
            ' 170, and a short tile cuts the label instead of letting it overflow.
            Dim labelRect As New SKRect(
                tileRect.Left + sidePad,
                labelTop,
                tileRect.Right - sidePad,
                Math.Min(tileRect.Bottom - bottomPad, labelTop + labelHeight)
            )

            ' The text is drawn centered in the Small style with the state-adjusted color from
            ' ResolveTextColor.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                item.Text,
                labelRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                textColor,
                TypographyTextPrimitives.TextAlign.Center,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Paints the rounded fill and border for a tile that is not in the Normal state. Normal
        ''' tiles get no background at all, so the list surface shows through. The fill is drawn
        ''' before the border so the stroke sits on top.
        ''' </summary>
        Private Sub DrawLargeIconItemBackground(
            canvas As SKCanvas,
            ctx As Theming.DRAVOLIOThemeContext,
            dpi As Single,
            tileRect As SKRect,
            state As DRAVOLIOVisualInteractionState
        )
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            Dim appTheme As Theming.IMASAppTheme = ctx.Theme
            If appTheme Is Nothing Then Return
            If DRAVOLIOAppThemeContracts.Families(appTheme).List Is Nothing OrElse DRAVOLIOAppThemeContracts.Families(appTheme).List.RowSurface Is Nothing Then Return
            ' This early exit comes after the theme checks, so a Normal tile returns here without
            ' resolving any colors.
            If state = DRAVOLIOVisualInteractionState.Normal Then Return

            Dim fill As SKColor = ResolveRowFillColor(
                DRAVOLIOAppThemeContracts.Families(appTheme).List.RowSurface.Fill,
                appTheme,
                state
            )
            Dim border As SKColor = ResolveRowBorderColor(
                DRAVOLIOAppThemeContracts.Families(appTheme).List.RowSurface.Border,
                appTheme,
                state
            )
            ' The corner radius comes from the layout plan, or is 8 px per DPI unit when there is
            ' no plan.
            Dim radius As Single = If(_lastLayoutPlan IsNot Nothing, _lastLayoutPlan.LargeIconRadiusPx, 8.0F * dpi)

            ' A fully transparent resolved color skips its paint, and a state can end up with a
            ' border only or a fill only.
            If fill.Alpha > 0 Then
                Using fillPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = True,
                    .Style = SKPaintStyle.Fill,
                    .Color = fill
                }
                    canvas.DrawRoundRect(tileRect, radius, radius, fillPaint)
                End Using
            End If

            If border.Alpha > 0 Then
                ' The stroke width is 0.9 px per DPI unit with a floor of one pixel, so at dpi 1
                ' it is 1.0 and at dpi 2 it is 1.8.
                Using borderPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = False,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeWidth = Math.Max(1.0F, 0.9F * dpi),
                    .Color = border
                }
                    canvas.DrawRoundRect(tileRect, radius, radius, borderPaint)
                End Using
            End If
        End Sub
        ''' <summary>
        ''' Computes where an item icon sits inside a cell for the current view mode, using the same
        ''' DIP size as GetItemIconSizeDip, scaled by a sanitized DPI. A degenerate cell returns
        ''' SKRect.Empty.
        ''' </summary>
        Private Function ResolveItemIconRect(cellRect As SKRect, dpi As Single) As SKRect
            If cellRect.Width <= 1.0F OrElse cellRect.Height <= 1.0F Then Return SKRect.Empty

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Dim sizeDip As Single = GetItemIconSizeDip()
            Dim size As Single = sizeDip * safeDpi

            Select Case _viewMode
                ' Large-icon cells center the icon horizontally 2 DIP below the top. At dpi 1.5
                ' with a cell whose MidX is 100, the icon is 96 px wide and spans 52 to 148,
                ' starting 3 px below the cell top.
                Case DRAVOLIOListViewMode.LargeIcon
                    Return New SKRect(
                        cellRect.MidX - size * 0.5F,
                        cellRect.Top + 2.0F * safeDpi,
                        cellRect.MidX + size * 0.5F,
                        cellRect.Top + 2.0F * safeDpi + size
                    )

                ' Tiles place a 44-DIP icon 12 DIP from the left edge, centered vertically.
                Case DRAVOLIOListViewMode.Tiles
                    Return New SKRect(
                        cellRect.Left + 12.0F * safeDpi,
                        cellRect.MidY - size * 0.5F,
                        cellRect.Left + 12.0F * safeDpi + size,
                        cellRect.MidY + size * 0.5F
                    )

                ' All other modes put the icon flush against the cell's left edge, centered
                ' vertically, at the configured clamped size.
                Case Else
                    Return New SKRect(
                        cellRect.Left,
                        cellRect.MidY - size * 0.5F,
                        cellRect.Left + size,
                        cellRect.MidY + size * 0.5F
                    )
            End Select
        End Function

        ''' <summary>
        ''' Returns the icon edge length in DIP. LargeIcon and Tiles use fixed sizes, and every
        ''' other mode uses the configured _itemIconSizeDip clamped according to _iconSizeMode.
        ''' </summary>
        Private Function GetItemIconSizeDip() As Single
            Select Case _viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    Return 64.0F
                Case DRAVOLIOListViewMode.Tiles
                    Return 44.0F
                Case Else
                    Return CollectionTokens.ClampIconSizeDip(_itemIconSizeDip, _iconSizeMode)
            End Select
        End Function

        ''' <summary>
        ''' Resolves and paints an item's icon. The optional resolver is tried first, and a generic
        ''' folder or file glyph is used when the resolver is missing, throws, or returns no icon.
        ''' </summary>
        Private Sub DrawItemIcon(canvas As SKCanvas, item As DRAVOLIOListViewItem, rect As SKRect, dpi As Single)
            If canvas Is Nothing OrElse item Is Nothing Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            Dim iconResult As DRAVOLIOIconResult = Nothing
            If _iconResolver IsNot Nothing Then
                ' Exceptions from building the request or from the resolver are routed to the
                ' render-fallback silencer, so one bad icon does not stop the whole paint pass.
                Try
                    Dim request As DRAVOLIOIconRequest = DRAVOLIOIconRequestMapper.FromListItem(item, GetItemIconSizeDip(), dpi)
                    iconResult = _iconResolver.ResolveIcon(request)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, Nothing, "DrawItemIcon")
                    iconResult = Nothing
                End Try
            End If

            If iconResult Is Nothing OrElse Not iconResult.HasIcon Then
                ' The fallback depends only on item.IsFolder, so every item still shows some icon.
                iconResult = If(item.IsFolder, DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.Folder), DRAVOLIOIconResult.FromDravolioIcon(DRAVOLIOIconKind.File))
            End If

            DRAVOLIOIconResultPainter.Draw(canvas, iconResult, rect, dpi, ResolveIconOpacity(item))
        End Sub

        ''' <summary>
        ''' Returns full opacity for every item; the item argument is not consulted.
        ''' </summary>
        Private Shared Function ResolveIconOpacity(item As DRAVOLIOListViewItem) As Single
            Return 1.0F
        End Function

        ''' <summary>
        ''' Blends the theme's interaction overlay fill with a state-specific brand and surface
        ''' tint. It returns baseFill unchanged when there is no theme, when the overlay fill is off
        ''' or transparent, or when the state is not Hover, Selected or Pressed.
        ''' </summary>
        Private Shared Function ResolveRowFillColor(
            baseFill As SKColor,
            appTheme As Theming.IMASAppTheme,
            rowState As DRAVOLIOVisualInteractionState
        ) As SKColor
            If appTheme Is Nothing Then Return baseFill

            Dim overlaySpec As DRAVOLIOVisualInteractionOverlaySpec = BuildRowOverlaySpec(rowState, appTheme)
            If Not overlaySpec.FillEnabled OrElse overlaySpec.Fill.Alpha = 0 Then Return baseFill

            Dim semanticColor As SKColor = overlaySpec.Fill
            ' The overlay alpha, scaled to the range 0 to 1, is the strength that drives the
            ' output alpha below.
            Dim semanticStrength As Single = PixelSnap.Clamp01(semanticColor.Alpha / 255.0F)
            If semanticStrength <= 0.0F Then Return baseFill

            ' Each state first mixes a surface tone toward the soft brand color, then mixes that
            ' toward a highlight or primary brand color, with a different ratio per state.
            ' Selected uses the strongest mix.
            Dim expectedColor As SKColor
            Select Case rowState
                Case DRAVOLIOVisualInteractionState.Hover
                    expectedColor = ColorMath.Mix(
                        ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceTop, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft, 0.32F),
                        DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                        0.08F
                    )

                Case DRAVOLIOVisualInteractionState.Selected
                    expectedColor = ColorMath.Mix(
                        ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft, 0.42F),
                        DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandHighlight,
                        0.14F
                    )

                Case DRAVOLIOVisualInteractionState.Pressed
                    expectedColor = ColorMath.Mix(
                        ColorMath.Mix(DRAVOLIOAppThemeContracts.Foundation(appTheme).Surface.SurfaceMid, DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimarySoft, 0.26F),
                        DRAVOLIOAppThemeContracts.Foundation(appTheme).Brand.BrandPrimary,
                        0.12F
                    )

                Case Else
                    Return baseFill
            End Select

            ' The state tint and the overlay color are mixed half and half. For example, overlay
            ' alpha 128 gives strength 0.502 and a factor of 0.3 + 0.5 × 0.502 = 0.551, which
            ' gives alpha CInt(70.5), about 71. A full 255 overlay gives 204.
            Dim mixed As SKColor = ColorMath.Mix(expectedColor, semanticColor, 0.5F)
            Dim alpha As Integer = CInt(semanticColor.Alpha * (0.3F + 0.5F * semanticStrength))
            ' The clamp keeps the value inside the byte range before CByte, which would otherwise
            ' throw on overflow.
            alpha = Math.Max(0, Math.Min(255, alpha))
            Return mixed.WithAlpha(CByte(alpha))
        End Function

        ''' <summary>
        ''' Works like ResolveRowFillColor, but takes the overlay ring color and mixes it 55 percent
        ''' into the theme border, with no per-state tint. Overlay alpha 100 gives strength 0.392
        ''' and alpha CInt(100 × (0.24 + 0.56 × 0.392)) = 46; alpha 255 gives 204.
        ''' </summary>
        Private Shared Function ResolveRowBorderColor(
            baseBorder As SKColor,
            appTheme As Theming.IMASAppTheme,
            rowState As DRAVOLIOVisualInteractionState
        ) As SKColor
            If appTheme Is Nothing Then Return baseBorder

            Dim overlaySpec As DRAVOLIOVisualInteractionOverlaySpec = BuildRowOverlaySpec(rowState, appTheme)
            If Not overlaySpec.RingEnabled OrElse overlaySpec.Ring.Alpha = 0 Then Return baseBorder

            Dim semanticColor As SKColor = overlaySpec.Ring
            Dim semanticStrength As Single = PixelSnap.Clamp01(semanticColor.Alpha / 255.0F)
            If semanticStrength <= 0.0F Then Return baseBorder

            Dim mixed As SKColor = ColorMath.Mix(baseBorder, semanticColor, 0.55F)
            Dim alpha As Integer = CInt(semanticColor.Alpha * (0.24F + 0.56F * semanticStrength))
            alpha = Math.Max(0, Math.Min(255, alpha))
            Return mixed.WithAlpha(CByte(alpha))
        End Function

        ''' <summary>
        ''' Picks the label color for a row state. A missing rowText falls back to black and a
        ''' missing theme to the normal color. Disabled always uses the dedicated disabled color,
        ''' whatever the overlay is.
        ''' </summary>
        Private Shared Function ResolveTextColor(
            rowText As DRAVOLIOListRowTextTheme,
            appTheme As Theming.IMASAppTheme,
            rowState As DRAVOLIOVisualInteractionState
        ) As SKColor
            If rowText Is Nothing Then Return SKColors.Black
            If appTheme Is Nothing Then Return rowText.Normal
            If rowState = DRAVOLIOVisualInteractionState.Disabled Then Return rowText.Disabled

            Dim overlaySpec As DRAVOLIOVisualInteractionOverlaySpec = BuildRowOverlaySpec(rowState, appTheme)
            ' Text tinting follows the overlay ring color, not the fill, so a state with a ring
            ' turned off keeps the normal text color.
            If Not overlaySpec.RingEnabled OrElse overlaySpec.Ring.Alpha = 0 Then Return rowText.Normal

            Dim semanticColor As SKColor = overlaySpec.Ring
            Dim semanticStrength As Single = PixelSnap.Clamp01(semanticColor.Alpha / 255.0F)
            If semanticStrength <= 0.0F Then Return rowText.Normal

            Dim textAmount As Single
            ' The tint amount is scaled by the ring strength. At full strength Selected moves the
            ' text 28 percent toward the ring color, Hover 18 percent and Pressed 14 percent, and
            ' any other state is left untinted.
            Select Case rowState
                Case DRAVOLIOVisualInteractionState.Hover
                    textAmount = 0.18F * semanticStrength

                Case DRAVOLIOVisualInteractionState.Selected
                    textAmount = 0.28F * semanticStrength

                Case DRAVOLIOVisualInteractionState.Pressed
                    textAmount = 0.14F * semanticStrength

                Case Else
                    textAmount = 0.0F
            End Select

            textAmount = PixelSnap.Clamp01(textAmount)
            If textAmount <= 0.0F Then Return rowText.Normal
            Return ColorMath.Mix(rowText.Normal, semanticColor, textAmount)
        End Function

        ''' <summary>
        ''' The primary selected index, or whatever PrimaryIndex holds when nothing is selected. The
        ''' setter replaces the whole selection with this single item.
        ''' </summary>
        Public Property SelectedIndex As Integer
            Get
                Return _selection.PrimaryIndex
            End Get
            Set(value As Integer)
                Dim previousIndex As Integer = _selection.PrimaryIndex
                ' SetSingle receives the item count and IsItemEnabled. When it reports no change,
                ' the setter returns at once, so setting the current index again, or an index it
                ' rejects, raises no event and does not scroll.
                If Not _selection.SetSingle(value, _items.Count, AddressOf IsItemEnabled) Then Return

                ' The snapshots are marked dirty before the event is raised, so
                ' SelectedIndexChanged handlers that read SelectedIndices or SelectedItems get the
                ' new selection.
                MarkSelectionSnapshotDirty()
                ' The previous primary index is captured before SetSingle so the motion can
                ' animate from the old row to the new one.
                StartSelectionMotion(previousIndex, _selection.PrimaryIndex)
                EnsureSelectedVisible()
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Returns a cached read-only list of the selected indices, rebuilt only after a selection
        ''' change has marked it dirty. Callers get the same instance until the next change.
        ''' </summary>
        Public ReadOnly Property SelectedIndices As IReadOnlyList(Of Integer)
            Get
                EnsureSelectionSnapshots()
                Return _selectedIndicesSnapshot
            End Get
        End Property

        Public ReadOnly Property SelectedItems As IReadOnlyList(Of DRAVOLIOListViewItem)
            Get
                EnsureSelectionSnapshots()
                Return _selectedItemsSnapshot
            End Get
        End Property

        ''' <summary>
        ''' Reads through SelectedIndex and checks the range, because the primary index can be
        ''' negative, or can point past the end once the items list has shrunk.
        ''' </summary>
        Public ReadOnly Property SelectedItem As DRAVOLIOListViewItem
            Get
                Dim index As Integer = SelectedIndex
                If index < 0 OrElse index >= _items.Count Then Return Nothing
                Return _items(index)
            End Get
        End Property

        ''' <summary>
        ''' The selection predicate handed to the selection model: out-of-range indices, null
        ''' entries and items with IsSelectable set to false cannot be selected.
        ''' </summary>
        Private Function IsItemEnabled(index As Integer) As Boolean
            If index < 0 OrElse index >= _items.Count Then Return False
            If _items(index) Is Nothing Then Return False
            Return _items(index).IsSelectable
        End Function

        ''' <summary>
        ''' Makes index the only selection, as the SelectedIndex setter does, but does not scroll,
        ''' raise SelectedIndexChanged or invalidate. It only reports whether anything changed.
        ''' </summary>
        Private Function SelectSingle(index As Integer) As Boolean
            Dim previousPrimary As Integer = _selection.PrimaryIndex
            Dim changed As Boolean = _selection.SetSingle(index, _items.Count, AddressOf IsItemEnabled)
            If changed Then
                MarkSelectionSnapshotDirty()
                StartSelectionMotion(previousPrimary, _selection.PrimaryIndex)
            End If

            Return changed
        End Function

        ''' <summary>
        ''' Adds or removes one index while keeping the rest of the selection. Any running selection
        ''' motion is stopped, because a multi-item change has no single source and target row to
        ''' animate between.
        ''' </summary>
        Private Function ToggleSelection(index As Integer) As Boolean
            Dim changed As Boolean = _selection.Toggle(index, _items.Count, AddressOf IsItemEnabled)
            If changed Then
                MarkSelectionSnapshotDirty()
                StopSelectionMotion()
            End If

            Return changed
        End Function

        ''' <summary>
        ''' Extends the selection to toIndex, with the anchor kept by the selection model. As with
        ''' toggling, a change stops selection motion instead of starting it.
        ''' </summary>
        Private Function SelectRange(toIndex As Integer) As Boolean
            Dim changed As Boolean = _selection.SelectRange(toIndex, _items.Count, AddressOf IsItemEnabled)
            If changed Then
                MarkSelectionSnapshotDirty()
                StopSelectionMotion()
            End If

            Return changed
        End Function
        ''' <summary>
        ''' Only sets the dirty flag; the actual rebuild is deferred to EnsureSelectionSnapshots, so
        ''' several changes in a row cost a single rebuild.
        ''' </summary>
        Private Sub MarkSelectionSnapshotDirty()
            _selectionSnapshotDirty = True
        End Sub

        ''' <summary>
        ''' Rebuilds both snapshots from the selection model. Indices that no longer fall inside
        ''' _items are dropped and the rest are sorted ascending, so the item list follows display
        ''' order. For example, {7, 2, 15} with 10 items gives indices [2, 7] and the items at those
        ''' positions.
        ''' </summary>
        Private Sub EnsureSelectionSnapshots()
            If Not _selectionSnapshotDirty Then Return

            Dim indices As New List(Of Integer)(_selection.SelectedIndices.Count)
            For Each index As Integer In _selection.SelectedIndices
                If index < 0 OrElse index >= _items.Count Then Continue For
                indices.Add(index)
            Next

            indices.Sort()

            Dim selectedItems As New List(Of DRAVOLIOListViewItem)(indices.Count)
            For Each index As Integer In indices
                selectedItems.Add(_items(index))
            Next

            _selectedIndicesSnapshot = indices.AsReadOnly()
            _selectedItemsSnapshot = selectedItems.AsReadOnly()
            _selectionSnapshotDirty = False
        End Sub

        ''' <summary>
        ''' Scrolls so the primary selected item is in view. Nothing happens without a scroll host
        ''' or a valid selection.
        ''' </summary>
        Private Sub EnsureSelectedVisible()
            If _scroll Is Nothing Then Return

            Dim index As Integer = SelectedIndex
            If index < 0 OrElse index >= _items.Count Then Return

            ' The DPI falls back to 1 when there is no host or context. A failure while reading it
            ' is treated as an input-boundary error and also falls back to 1.
            Dim dpi As Single = 1.0F
            Dim currentHost As Theming.ThemeHost = Me.Host
            If currentHost IsNot Nothing Then
                Try
                    If currentHost.Context IsNot Nothing Then
                        dpi = PixelSnap.SafeDpi(currentHost.Context.Dpi)
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, "EnsureSelectedVisible")
                    dpi = 1.0F
                End Try
            End If

            Dim top As Single = 0.0F
            Dim bottom As Single = 0.0F
            Select Case _viewMode
                Case DRAVOLIOListViewMode.LargeIcon
                    ' When the viewport size and theme context are known, the large-icon plan is
                    ' refreshed first, so the scroll request uses current tile geometry. The
                    ' planner then computes the nearest offset that shows the tile.
                    If _lastRowsViewportPx.Width > 1.0F AndAlso _lastRowsViewportPx.Height > 1.0F AndAlso currentHost IsNot Nothing AndAlso currentHost.Context IsNot Nothing Then
                        RefreshLargeIconVirtualizationPlan(currentHost.Context, dpi)
                        Dim request As DRAVOLIOVirtualizationScrollRequest = _virtualization.CreateLargeIconScrollRequest(
                            index,
                            _scroll.Offset,
                            _lastRowsViewportPx.Height,
                            DRAVOLIOVirtualizationAlignment.Nearest)
                        _scroll.ScrollToOffset(request.TargetOffsetPx)
                        Return
                    End If

                    ' Without a usable viewport, the band for the tile comes from
                    ' TryResolveLargeIconItemScrollBand, and the method gives up if that fails.
                    If Not TryResolveLargeIconItemScrollBand(index, dpi, top, bottom) Then Return
                Case Else
                    ' Modes that the shared linear controller supports use the same
                    ' plan-then-request path, with linear row geometry.
                    If DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(_viewMode) AndAlso
                       _lastRowsViewportPx.Width > 1.0F AndAlso
                       _lastRowsViewportPx.Height > 1.0F AndAlso
                       currentHost IsNot Nothing AndAlso
                       currentHost.Context IsNot Nothing Then
                        RefreshListViewVirtualizationPlan(currentHost.Context, dpi)
                        Dim request As DRAVOLIOVirtualizationScrollRequest = _virtualization.CreateLinearScrollRequest(
                            index,
                            _scroll.Offset,
                            _lastRowsViewportPx.Height,
                            DRAVOLIOVirtualizationAlignment.Nearest)
                        _scroll.ScrollToOffset(request.TargetOffsetPx)
                        Return
                    End If

                    ' Fallback: the top is the sum of the heights of all earlier rows. For
                    ' example, rows of 20, 20 and 30 px give top 40 and bottom 70 for index 2. The
                    ' cost grows linearly with the index.
                    For i As Integer = 0 To index - 1
                        top += ResolveItemRowHeightPx(i, dpi)
                    Next

                    bottom = top + ResolveItemRowHeightPx(index, dpi)
            End Select
            _scroll.EnsureVisible(top, bottom)
        End Sub

        ''' <summary>
        ''' Resolves the visual state of a row in priority order: disabled control, pressed row, the
        ''' target row of a running selection motion, selected, hovered, normal.
        ''' </summary>
        Private Function ResolveRowState(index As Integer) As DRAVOLIOVisualInteractionState
            If Not Enabled Then Return DRAVOLIOVisualInteractionState.Disabled
            If index = _pressedIndex Then Return DRAVOLIOVisualInteractionState.Pressed
            ' While the motion runs, its target row is drawn as Hover or Normal instead of
            ' Selected, which keeps the static selected background from showing under the moving
            ' indicator.
            If IsSelectionMotionActive() AndAlso index = _selectionMotionToIndex Then
                If index = _hoverIndex Then Return DRAVOLIOVisualInteractionState.Hover
                Return DRAVOLIOVisualInteractionState.Normal
            End If
            If _selection.IsSelected(index) Then Return DRAVOLIOVisualInteractionState.Selected
            If index = _hoverIndex Then Return DRAVOLIOVisualInteractionState.Hover
            Return DRAVOLIOVisualInteractionState.Normal
        End Function
    End Class

    ''' <summary>
    ''' Column definition for DRAVOLIOListView. Setters normalize their input and notify the owner only
    ''' when the stored value actually changes.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOListViewColumn
        Private _text As String = String.Empty
        ''' <summary>
        ''' The default width and the 60 DIP minimum start out consistent, and the setters keep
        ''' width at or above the minimum from then on.
        ''' </summary>
        Private _widthDip As Single = 120.0F
        Private _minWidthDip As Single = 60.0F
        Private _visible As Boolean = True
        Private _fillWeight As Single = 0.0F
        Private _sortable As Boolean = True
        Private _textAlign As DRAVOLIOListViewColumnTextAlign = DRAVOLIOListViewColumnTextAlign.Left
        ''' <summary>
        ''' The view that receives change notifications. It is set through AttachOwner, and while it
        ''' is Nothing every setter only stores its value.
        ''' </summary>
        Private _ownerView As DRAVOLIOListView = Nothing

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The width goes through the WidthDip setter so that it is normalized. A requested 30
        ''' becomes 60, the default minimum, and NaN or a non-positive value becomes 120.
        ''' </summary>
        Public Sub New(text As String, widthDip As Single)
            _text = If(text, String.Empty)
            Me.WidthDip = widthDip
        End Sub

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                ' A null value is stored as an empty string, so setting Nothing on a column whose
                ' text is already empty sends no notification.
                If _text = normalized Then Return

                _text = normalized
                NotifyOwnerVisualChanged()
            End Set
        End Property

        Public Property WidthDip As Single
            Get
                Return _widthDip
            End Get
            Set(value As Single)
                Dim normalized As Single = value
                ' An invalid or non-positive width is replaced by the 120 DIP default and then
                ' raised to the minimum if needed. With a minimum of 150, setting -5 stores 150.
                If Single.IsNaN(normalized) OrElse Single.IsInfinity(normalized) OrElse normalized <= 0.0F Then
                    normalized = 120.0F
                End If
                If normalized < _minWidthDip Then
                    normalized = _minWidthDip
                End If
                ' A change smaller than 0.0001 DIP counts as no change, so float noise does not
                ' start a layout pass.
                If Math.Abs(_widthDip - normalized) < 0.0001F Then Return

                _widthDip = normalized
                NotifyOwnerLayoutChanged()
            End Set
        End Property

        Public Property MinWidthDip As Single
            Get
                Return _minWidthDip
            End Get
            Set(value As Single)
                Dim normalized As Single = value
                ' The minimum has a floor of 24 DIP; NaN, infinite and smaller values all become
                ' 24.
                If Single.IsNaN(normalized) OrElse Single.IsInfinity(normalized) OrElse normalized < 24.0F Then
                    normalized = 24.0F
                End If
                ' It returns early only when the minimum is unchanged and the width already
                ' respects it, so the width can still be pulled up even when the minimum value
                ' itself stays the same.
                If Math.Abs(_minWidthDip - normalized) < 0.0001F AndAlso _widthDip >= normalized Then Return

                _minWidthDip = normalized
                ' Raising the minimum above the current width also raises the width, which keeps
                ' the invariant that width is at least the minimum.
                If _widthDip < _minWidthDip Then
                    _widthDip = _minWidthDip
                End If
                NotifyOwnerLayoutChanged()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If _visible = value Then Return

                _visible = value
                NotifyOwnerLayoutChanged()
            End Set
        End Property

        Public Property FillWeight As Single
            Get
                Return _fillWeight
            End Get
            Set(value As Single)
                Dim normalized As Single = value
                ' Negative, NaN and infinite weights become 0.
                If Single.IsNaN(normalized) OrElse Single.IsInfinity(normalized) OrElse normalized < 0.0F Then
                    normalized = 0.0F
                End If
                If Math.Abs(_fillWeight - normalized) < 0.0001F Then Return

                _fillWeight = normalized
                NotifyOwnerLayoutChanged()
            End Set
        End Property

        Public Property Sortable As Boolean
            Get
                Return _sortable
            End Get
            Set(value As Boolean)
                If _sortable = value Then Return

                _sortable = value
                NotifyOwnerVisualChanged()
            End Set
        End Property

        Public Property TextAlign As DRAVOLIOListViewColumnTextAlign
            Get
                Return _textAlign
            End Get
            Set(value As DRAVOLIOListViewColumnTextAlign)
                If _textAlign = value Then Return

                _textAlign = value
                NotifyOwnerVisualChanged()
            End Set
        End Property

        ''' <summary>
        ''' Replaces any earlier owner. Passing Nothing stops notifications.
        ''' </summary>
        Friend Sub AttachOwner(owner As DRAVOLIOListView)
            _ownerView = owner
        End Sub

        ''' <summary>
        ''' The path used during interactive resize. The width is normalized by the resize policy,
        ''' with the column minimum and 120 as the fallback, and the method returns whether the
        ''' change was large enough to count. Unlike the WidthDip setter, it does not notify the
        ''' owner, so the caller decides what to refresh.
        ''' </summary>
        Friend Function SetWidthDipFromResize(value As Single) As Boolean
            Dim normalized As Single = DRAVOLIOResizeInteractionPolicy.NormalizeWidthDip(value, _minWidthDip, 120.0F)
            If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulWidthChange(_widthDip, normalized) Then Return False

            _widthDip = normalized
            Return True
        End Function

        ''' <summary>
        ''' Clamps the weight as the FillWeight setter does, but the resize policy decides whether
        ''' the change is meaningful, and it returns that result without notifying the owner.
        ''' </summary>
        Friend Function SetFillWeightFromResize(value As Single) As Boolean
            Dim normalized As Single = value
            If Single.IsNaN(normalized) OrElse Single.IsInfinity(normalized) OrElse normalized < 0.0F Then
                normalized = 0.0F
            End If
            If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(_fillWeight, normalized) Then Return False

            _fillWeight = normalized
            Return True
        End Function

        ''' <summary>
        ''' Used for changes that affect only painting (text, sortable flag, alignment).
        ''' </summary>
        Private Sub NotifyOwnerVisualChanged()
            If _ownerView IsNot Nothing Then
                _ownerView.NotifyColumnVisualChanged(Me)
            End If
        End Sub

        ''' <summary>
        ''' Used for changes that affect column geometry (width, minimum width, visibility, fill
        ''' weight).
        ''' </summary>
        Private Sub NotifyOwnerLayoutChanged()
            If _ownerView IsNot Nothing Then
                _ownerView.NotifyColumnLayoutChanged(Me)
            End If
        End Sub
    End Class

End Namespace
