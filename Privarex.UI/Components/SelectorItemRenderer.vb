' Draws the visible rows of a scrolling selector list onto a SkiaSharp canvas and maps points back
' to row indices. RenderList checks its inputs, builds a per-frame environment from the theme,
' asks SelectorItemLayout for the visible index range, paints row shadows without a clip, then
' clips to the list rectangle and paints each row. Each row gets its surface through
' SelectorItemStateRenderer, then, inside a rounded clip, the count badge, the icon and the
' centered label. An animated selection overlay is painted last by interpolating between two row
' rectangles. The instance owns its shadow painter and a reusable stroke paint, and after Dispose
' both rendering and hit testing do nothing.
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Components.Internal.SelectorItem
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography

Namespace Components

    '''<summary>
    '''Composes and orchestrates the full visual rendering pipeline for the <see cref="DRAVOLIOSelectorItemControl"/>.
    '''Handles list item shadows, surface states (normal, selected, hover, pressed), icons, typography,
    '''smart text bounds, and badges. Delegates atomic state colors to <see cref="SelectorItemStateRenderer"/>.
    '''</summary>
    Friend NotInheritable Class SelectorItemRenderer
        Implements IDisposable

        ''' <summary>
        ''' Shared, so the contract lookup runs once for the type and every renderer instance reuses
        ''' the result for shadows and corner radii.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSelectorItemControl))
        ''' <summary>
        ''' Render scope built once from the shared contract and listing the five layers this
        ''' renderer paints; RenderList checks it against those same layers before drawing anything.
        ''' </summary>
        Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOSelectorItemControl)(
        "SelectorItemRenderer",
        _contract,
        DRAVOLIORenderLayer.Surface,
        DRAVOLIORenderLayer.Shadow,
        DRAVOLIORenderLayer.Text,
        DRAVOLIORenderLayer.Hover,
        DRAVOLIORenderLayer.Pressed
    )

        ''' <summary>
        ''' Primitive painter supplied by the caller; it is handed to the state renderer, so both
        ''' draw through the same instance.
        ''' </summary>
        Private ReadOnly _p As DRAVOLIOVisualPrimitivesPainter
        ''' <summary>
        ''' Owned by this renderer and released in Dispose; also passed to the state renderer, so
        ''' row shadows and state surfaces share one shadow painter.
        ''' </summary>
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Resolves per-state text, icon and badge colors and draws the row surface, so this class
        ''' only decides what to draw and where.
        ''' </summary>
        Private ReadOnly _chipState As SelectorItemStateRenderer
        ''' <summary>
        ''' Set once by Dispose; RenderList and HitIndex check it first and return early.
        ''' </summary>
        Private _disposed As Boolean

        Private ReadOnly _glyphFill As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        ''' <summary>
        ''' Reused for the final icon pass; DrawIcon overwrites its color, width, cap, join and
        ''' shader on every call, so no value carries over from the previous row.
        ''' </summary>
        Private ReadOnly _glyphStroke As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke
        }

        ' Keeps category badge visibly anchored.
        Private Const BadgeMinWidthPx As Single = 48.0F
        ''' <summary>
        ''' Multiplies the padded text width, so wider counts grow the badge by ten percent beyond
        ''' their padding once they pass the minimum width.
        ''' </summary>
        Private Const BadgeWidthFactor As Single = 1.1F
        ''' <summary>
        ''' Fraction of the row height kept clear above and below the badge divider; DrawBadgeBack
        ''' also uses it as the blend amount for the selected badge color.
        ''' </summary>
        Private Const BadgeDividerInsetFactor As Single = 0.18F
        Private Const IconFillAlpha As Byte = 235
        Private Const IconStrokeAlpha As Byte = 90
        ''' <summary>
        ''' Share of the icon width used as the final glyph stroke width; for a 20px icon this gives
        ''' 1.9px.
        ''' </summary>
        Private Const IconStrokeWidthFactor As Single = 0.095F
        ''' <summary>
        ''' Lower bound for the final glyph stroke, scaled by DPI and by 1.08, so a 1.0 DPI icon
        ''' never gets a stroke thinner than 1.08px.
        ''' </summary>
        Private Const IconStrokeMinPx As Single = 1.0F

#Region "Constructor"

        ''' <summary>
        ''' Needs a non-null primitives painter because the state renderer built here keeps using it
        ''' for every frame.
        ''' </summary>
        Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            Me._p = primitives
            Me._chipState = New SelectorItemStateRenderer(Me._p, Me._shadow)
        End Sub

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Idempotent: the flag is set before any release, so a second call returns at once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Me._disposed Then Return
            Me._disposed = True

            ' Each resource is released in its own Try, so a failure on one still lets the later
            ' ones be disposed, and the exception is passed to the silencer instead of leaving
            ' Dispose.
            Try : Me._shadow.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
            Try : Me._glyphFill.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
            Try : Me._glyphStroke.Dispose() : Catch ex As Exception : DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex) : End Try
        End Sub

#End Region

#Region "Render"

        ''' <summary>
        ''' Draws the list for one frame. It returns without painting when the renderer is disposed,
        ''' any required argument is null, the list rectangle is empty, the list has no items, the
        ''' theme lacks the needed families, or no row is visible. The scroll offset, horizontal
        ''' shift and needScroll flag must match those given to HitIndex so clicks land on the drawn
        ''' rows.
        ''' </summary>
        Friend Sub RenderList(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, lay As SelectorItemLayout.Metrics, owner As SelectorItem, scrollOffset As Single, contentShiftX As Single, needScroll As Boolean)
            If Me._disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing OrElse lay.ListR.IsEmpty Then Return
            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)

            ' An empty item list paints nothing, not even shadows.
            Dim n As Integer = owner.Items.Count
            If n <= 0 Then Return

            Dim env As SelectorItemRenderEnv = Nothing
            ' The environment is built once per frame and shared by every row, so theme lookups
            ' are not repeated for each item.
            If Not Me.TryBuildEnv(ctx, env) Then Return

            Dim firstIndex As Integer = -1
            Dim lastIndex As Integer = -1
            ' Only the rows in the returned inclusive range are drawn; rows scrolled out of view
            ' cost nothing.
            If Not SelectorItemLayout.TryComputeVisibleIndexRange(lay, scrollOffset, n, needScroll, firstIndex, lastIndex) Then Return

            ' Shadows are painted before the clip is set, so they may spread past the list
            ' rectangle while the row contents below stay inside it.
            Me.DrawItemShadows(canvas, lay, firstIndex, lastIndex, scrollOffset, contentShiftX, needScroll, env)

            ' Save and RestoreToCount in Finally bracket the clip, so the canvas gets its previous
            ' clip back even if drawing a row throws.
            Dim save As Integer = canvas.Save()
            Try
                ' Antialiased intersect clip, so the list edge stays smooth and any clip the
                ' caller already set is kept.
                canvas.ClipRect(lay.ListR, SKClipOperation.Intersect, True)
                Me.DrawItems(canvas, ctx, lay, owner, firstIndex, lastIndex, scrollOffset, contentShiftX, needScroll, env)
            Finally
                canvas.RestoreToCount(save)
            End Try
        End Sub

        ''' <summary>
        ''' Returns -1 once disposed; otherwise the layout helper decides the index from the same
        ''' scroll, count and shift inputs the renderer draws with.
        ''' </summary>
        Friend Function HitIndex(lay As SelectorItemLayout.Metrics, ptPx As SKPoint, scrollOffset As Single, count As Integer, needScroll As Boolean, contentShiftX As Single) As Integer
            If Me._disposed Then Return -1

            Return SelectorItemLayout.HitCategoryIndex(lay, ptPx, scrollOffset, count, needScroll, contentShiftX)
        End Function

#End Region

#Region "Pipeline — Environment"

        ''' <summary>
        ''' Fills env from the theme context and returns False when the theme, its selector-item
        ''' family or its foundation surface is missing, which makes RenderList skip the whole
        ''' frame. DPI passes through PixelSnap.SafeDpi before it feeds the ring metrics, so every
        ''' later size in the frame uses that same value.
        ''' </summary>
        Private Function TryBuildEnv(ctx As DRAVOLIOThemeContext, ByRef env As SelectorItemRenderEnv) As Boolean
            Dim theme As IMASAppTheme = ctx.Theme
            If theme Is Nothing Then Return False
            If DRAVOLIOAppThemeContracts.Families(theme).SelectorItem Is Nothing Then Return False
            If DRAVOLIOAppThemeContracts.Foundation(theme).Surface Is Nothing Then Return False

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim chipTheme As IMASSelectorItemTheme = DRAVOLIOAppThemeContracts.Families(theme).SelectorItem
            env.ThemeContext = ctx
            env.Dpi = dpi
            env.RingMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            env.Core = chipTheme.Core
            env.Chip = chipTheme.Chip
            env.Badge = chipTheme.Badge
            env.Surface = DRAVOLIOAppThemeContracts.Foundation(theme).Surface
            env.Foundation = DRAVOLIOAppThemeContracts.Foundation(theme)
            env.AppTheme = theme
            Return True
        End Function

#End Region

#Region "Pipeline — Shadows"

        ''' <summary>
        ''' For each visible index it builds the raw row rectangle, snaps it with the ring metrics
        ''' and draws a layered shadow. DrawSingleItem uses the same raw-rect and snap steps, so
        ''' each shadow lines up with the surface drawn later.
        ''' </summary>
        Private Sub DrawItemShadows(canvas As SKCanvas, lay As SelectorItemLayout.Metrics, firstIndex As Integer, lastIndex As Integer, scrollOffset As Single, contentShiftX As Single, needScroll As Boolean, env As SelectorItemRenderEnv)
            For index As Integer = firstIndex To lastIndex
                Dim itemRawR As SKRect = Me.GetItemRawRect(lay, index, scrollOffset, contentShiftX, needScroll)
                ' An empty raw rectangle means the layout gave no place for this index, so no
                ' shadow is drawn for it.
                If itemRawR.IsEmpty Then Continue For

                Dim itemBaseR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(itemRawR, env.RingMetrics)
                ' Rows that snap down to one pixel or less in either direction are skipped, so no
                ' shadow is drawn under a row that will not be painted.
                If itemBaseR.Width <= 1.0F OrElse itemBaseR.Height <= 1.0F Then Continue For

                Me._shadow.DrawLayeredShadow(canvas, itemBaseR, _contract, env.Dpi, env.Surface)
            Next
        End Sub

#End Region

#Region "Pipeline — Items"

        ''' <summary>
        ''' Paints each visible row in index order and then the selection overlay, all inside the
        ''' list clip set by RenderList.
        ''' </summary>
        Private Sub DrawItems(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, lay As SelectorItemLayout.Metrics, owner As SelectorItem, firstIndex As Integer, lastIndex As Integer, scrollOffset As Single, contentShiftX As Single, needScroll As Boolean, env As SelectorItemRenderEnv)
            For index As Integer = firstIndex To lastIndex
                Dim it As DRAVOLIOSelectorItemEntry = owner.Items(index)
                ' Null entries in the item list are skipped rather than drawn as blank rows.
                If it Is Nothing Then Continue For
                Me.DrawSingleItem(canvas, ctx, lay, owner, it, index, scrollOffset, contentShiftX, needScroll, env)
            Next
            ' The moving selection row is drawn after every static row, so it always sits on top
            ' of the row it is passing over.
            Me.DrawSelectionMotionItem(canvas, ctx, lay, owner, scrollOffset, contentShiftX, needScroll, env)
        End Sub

        ''' <summary>
        ''' Positions one row with the same raw-rect and snap steps as the shadow pass, then picks
        ''' its interaction state before drawing.
        ''' </summary>
        Private Sub DrawSingleItem(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, lay As SelectorItemLayout.Metrics, owner As SelectorItem, it As DRAVOLIOSelectorItemEntry, index As Integer, scrollOffset As Single, contentShiftX As Single, needScroll As Boolean, env As SelectorItemRenderEnv)
            Dim itemRawR As SKRect = Me.GetItemRawRect(lay, index, scrollOffset, contentShiftX, needScroll)
            If itemRawR.IsEmpty Then Return

            Dim itemBaseR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(itemRawR, env.RingMetrics)
            If itemBaseR.Width <= 1.0F OrElse itemBaseR.Height <= 1.0F Then Return

            Me.DrawSingleItemAtRect(canvas, ctx, lay, owner, it, index, itemBaseR, ResolveItemState(owner, index), env)
        End Sub

#End Region

#Region "Pipeline — Single Item Rendering"

        ''' <summary>
        ''' Draws one row at an already snapped rectangle in a given state; the selection overlay
        ''' calls it too, with its own interpolated rectangle and a forced Selected state.
        ''' </summary>
        Private Sub DrawSingleItemAtRect(canvas As SKCanvas,
                                         ctx As DRAVOLIOThemeContext,
                                         lay As SelectorItemLayout.Metrics,
                                         owner As SelectorItem,
                                         it As DRAVOLIOSelectorItemEntry,
                                         index As Integer,
                                         baseR As SKRect,
                                         st As DRAVOLIOInteractionState,
                                         env As SelectorItemRenderEnv)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing OrElse it Is Nothing Then Return
            ' Same one-pixel floor as the callers, repeated because the overlay path reaches this
            ' method with an interpolated rectangle.
            If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Return

            ' Radius comes from the component contract for this rectangle and DPI, then
            ' PixelSnap.SafeRadius; the same value shapes both the surface and the content clip.
            Dim radiusPx As Single = ResolveChipRadius(baseR, env.Dpi)

            ' Paint the base item surface (decorative background inside the shared
            ' interaction ring — icon/badge/label live on the actual backing color).
            Me.DrawChipSurface(canvas, lay, baseR, radiusPx, st, env)

            ' Badge, icon and label are drawn inside a rounded clip of the row, so the badge's
            ' right edge and any long label cannot paint past the rounded corners.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(
            canvas,
            baseR,
            radiusPx,
            Sub()
                '  Icon + badge + label over the actual surface backing.
                Dim labelTextColor As SKColor = Me._chipState.ResolveItemTextColor(st, env)
                ' Both colors are resolved once per row from the state and shared by the icon and
                ' label passes.
                Dim iconColor As SKColor = Me._chipState.ResolveItemIconColor(st, env)

                ' Draw badge first so the label can safely fill the smart gap.
                Dim badgeR As SKRect = Me.DrawBadge(canvas, ctx, lay, baseR, it, st, env)
                ' The badge must come before the label because the label rectangle is computed
                ' from the badge rectangle; an empty badge ends the lambda, so that row shows only
                ' its surface.
                If badgeR.IsEmpty Then Return

                '  Icon (aligned to left padding).
                Dim iconR As SKRect = Me.DrawIcon(canvas, lay, baseR, it, iconColor, st, env)
                ' An empty icon rectangle ends the lambda as well, leaving the badge but no label,
                ' since the label rectangle also needs the icon's right edge.
                If iconR.IsEmpty Then Return
                '  Smart Floating Label (auto-centers between icon and badge).
                Me.DrawLabel(canvas, ctx, lay, baseR, iconR, badgeR, it.Label, labelTextColor, st, env)
            End Sub
        )
        End Sub


#End Region

#Region "Pipeline — Motion"

        ''' <summary>
        ''' Draws the row moving between the old and new selection while the owner reports an active
        ''' motion. It checks the target index against the item count and skips null entries. The
        ''' target entry is drawn in the Selected state at a rectangle interpolated by the clamped
        ''' progress.
        ''' </summary>
        Private Sub DrawSelectionMotionItem(canvas As SKCanvas,
                                            ctx As DRAVOLIOThemeContext,
                                            lay As SelectorItemLayout.Metrics,
                                            owner As SelectorItem,
                                            scrollOffset As Single,
                                            contentShiftX As Single,
                                            needScroll As Boolean,
                                            env As SelectorItemRenderEnv)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing OrElse
           Not owner.IsSelectionMotionActive() Then Return

            Dim toIndex As Integer = owner.SelectionMotionToIndex
            ' A target outside 0 to Count-1 ends the overlay, so a list shrinking during the
            ' motion does not index past its end.
            If toIndex < 0 OrElse toIndex >= owner.Items.Count Then Return

            Dim it As DRAVOLIOSelectorItemEntry = owner.Items(toIndex)
            If it Is Nothing Then Return

            Dim fromRawR As SKRect = Me.GetItemRawRect(lay, owner.SelectionMotionFromIndex, scrollOffset, contentShiftX, needScroll)
            Dim toRawR As SKRect = Me.GetItemRawRect(lay, toIndex, scrollOffset, contentShiftX, needScroll)
            ' When neither end has a rectangle there is nothing to interpolate between, so the
            ' overlay is skipped.
            If fromRawR.IsEmpty AndAlso toRawR.IsEmpty Then Return

            ' If only one end has a rectangle, both ends use it, so the overlay stays put instead
            ' of sliding toward an empty rectangle.
            If fromRawR.IsEmpty Then fromRawR = toRawR
            If toRawR.IsEmpty Then toRawR = fromRawR

            ' Progress is clamped before use. With from.Left 0, to.Left 100 and t 0.25, the
            ' interpolated left edge is 0 + (100 - 0) * 0.25 = 25, and the other three edges are
            ' computed the same way.
            Dim t As Single = DRAVOLIOMotionSystem.ClampProgress(owner.SelectionMotionProgress)
            Dim itemBaseR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(
                                      New SKRect(fromRawR.Left + ((toRawR.Left - fromRawR.Left) * t),
                                                 fromRawR.Top + ((toRawR.Top - fromRawR.Top) * t),
                                                 fromRawR.Right + ((toRawR.Right - fromRawR.Right) * t),
                                                 fromRawR.Bottom + ((toRawR.Bottom - fromRawR.Bottom) * t)),
                                                 env.RingMetrics)
            If itemBaseR.Width <= 1.0F OrElse itemBaseR.Height <= 1.0F Then Return

            ' Always Selected, so the moving overlay carries the selected look while
            ' ResolveItemState keeps that look off the static target row.
            Me.DrawSingleItemAtRect(canvas, ctx, lay, owner, it, toIndex, itemBaseR, DRAVOLIOInteractionState.Selected, env)
        End Sub


        ''' <summary>
        ''' Thin wrapper so shadows, rows and the overlay all place rows through one layout call
        ''' with the same scroll and shift inputs.
        ''' </summary>
        Private Function GetItemRawRect(lay As SelectorItemLayout.Metrics, index As Integer, scrollOffset As Single, contentShiftX As Single, needScroll As Boolean) As SKRect
            Return SelectorItemLayout.ComputeCategoryRawRect(lay, index, scrollOffset, contentShiftX, needScroll)
        End Function

#End Region

#Region "Pipeline — Resolvers"

        ''' <summary>
        ''' Shared resolver so every row, including the overlay, gets the radius that the contract
        ''' gives for its rectangle and DPI.
        ''' </summary>
        Private Shared Function ResolveChipRadius(baseR As SKRect, dpi As Single) As Single
            Return PixelSnap.SafeRadius(DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, baseR, dpi))
        End Function

        ''' <summary>
        ''' Picks one state per row with the priority Selected, then Pressed, then Hovered, then
        ''' None. For example, an index that is both selected and hovered returns Selected.
        ''' </summary>
        Private Shared Function ResolveItemState(owner As SelectorItem, index As Integer) As DRAVOLIOInteractionState
            Dim isSelected As Boolean = (index = owner.SelectedIndex)
            Dim isHover As Boolean = (index = owner.HoverIndex)
            Dim isPressed As Boolean = (index = owner.PressedIndex)

            ' While the selection motion runs, the static copy of the target row never shows
            ' Selected, since the overlay drawn later carries that look; press and hover still
            ' show through, press first.
            If owner.IsSelectionMotionActive() AndAlso index = owner.SelectionMotionToIndex Then
                If isPressed Then Return DRAVOLIOInteractionState.Pressed
                If isHover Then Return DRAVOLIOInteractionState.Hovered
                Return DRAVOLIOInteractionState.None
            End If
            If isSelected Then Return DRAVOLIOInteractionState.Selected
            If isPressed Then Return DRAVOLIOInteractionState.Pressed
            If isHover Then Return DRAVOLIOInteractionState.Hovered
            Return DRAVOLIOInteractionState.None
        End Function

#End Region

#Region "Layer Draw — Chip Surface"

        ''' <summary>
        ''' Kept as its own step so the surface layer can be changed without touching the badge,
        ''' icon and label passes.
        ''' </summary>
        Private Sub DrawChipSurface(canvas As SKCanvas, lay As SelectorItemLayout.Metrics, baseR As SKRect, radiusPx As Single, st As DRAVOLIOInteractionState, env As SelectorItemRenderEnv)
            Me._chipState.DrawSurface(canvas, lay, baseR, radiusPx, st, env)
        End Sub

#End Region

#Region "Layer Draw — Badge"

        ''' <summary>
        ''' Lays out the count badge against the right edge of the row at full row height, paints
        ''' its back, divider and count, and returns its rectangle for the label layout. It returns
        ''' an empty rectangle when no typography paint is available or the snapped badge is one
        ''' pixel or less, and DrawSingleItemAtRect then stops there.
        ''' </summary>
        Private Function DrawBadge(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, lay As SelectorItemLayout.Metrics, baseR As SKRect, it As DRAVOLIOSelectorItemEntry, st As DRAVOLIOInteractionState, env As SelectorItemRenderEnv) As SKRect
            ' Negative counts are shown as 0, so the badge never displays a minus sign.
            Dim txt As String = Math.Max(0, it.Count).ToString()
            ' The paint serves only to measure the count width; a missing typography source yields
            ' Nothing and the badge is skipped.
            Dim measure As SKPaint = ctx.Typography?.GetPaint(DRAVOLIOTextStyle.Body, env.Badge.TextColor)
            If measure Is Nothing Then Return SKRect.Empty

            Dim textW As Single = DRAVOLIOShapedText.MeasureWidth(txt, measure)
            Dim xPadPx As Single = 12.0F * env.Dpi
            ' Worked width at DPI 1.0: a count 8px wide gives (8 + 12) * 1.1 = 22, below the 48px
            ' floor, so the badge is 48px; a 60px count at DPI 1.5 gives (60 + 18) * 1.1 = 85.8,
            ' above the 72px floor. The result is then passed to PixelSnap.SnapHalf.
            Dim width As Single = Math.Max(BadgeMinWidthPx * env.Dpi, (textW + xPadPx) * BadgeWidthFactor)
            width = PixelSnap.SnapHalf(width)

            ' Anchored to the row's right edge and spanning its full height, so the divider's left
            ' edge is also the badge's left edge.
            Dim badgeRRaw As SKRect = New SKRect(baseR.Right - width,
                                           baseR.Top,
                                           baseR.Right,
                                           baseR.Bottom)
            Dim badgeR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(badgeRRaw, env.RingMetrics)
            If badgeR.Width <= 1.0F OrElse badgeR.Height <= 1.0F Then Return SKRect.Empty

            ' Draw big badge rect.
            DrawBadgeBack(canvas, badgeR, baseR, st, env)

            ' Draw badge divider.
            DrawBadgeDivider(canvas, lay, baseR, badgeR, st, env)

            ' Draw badge counter: select the appropriate text.
            Dim textColor As SKColor = Me._chipState.ResolveBadgeTextColor(st, env)
            ' Only the Selected state gets an extra highlight pass of the count, drawn first so
            ' the normal count text lands over it.
            If st = DRAVOLIOInteractionState.Selected Then
                ' A fixed parsed color at reduced alpha, the same for every theme.
                Dim textHighLight As SKColor = ColorMath.WithAlpha(SKColor.Parse("#F4F8FD"), 72.0F)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, txt, badgeR,
                                                                env.Dpi, DRAVOLIOTextStyle.Body,
                                                                textHighLight, TypographyTextPrimitives.TextAlign.Center, True,
                                                                 textHighLight, 0.0F, textHighLight.Alpha,
                                                                 0, 0.75F)
            End If
            ' Every state draws this final count pass in the color from the state renderer,
            ' centered in the badge rectangle.
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, txt, badgeR,
                            env.Dpi, DRAVOLIOTextStyle.Body,
                            textColor, TypographyTextPrimitives.TextAlign.Center, False,
                            Nothing, 0.6F, 18, 0, 0.75F)
            Return badgeR
        End Function

        ''' <summary>
        ''' Blends the theme's badge back color toward a brand or surface color that depends on the
        ''' state, then fills an inset rounded rectangle at a small per-state alpha. Any state not
        ''' listed leaves the alpha at 0, so nothing is filled.
        ''' </summary>
        Private Sub DrawBadgeBack(canvas As SKCanvas, badgeR As SKRect, baseR As SKRect, st As DRAVOLIOInteractionState, env As SelectorItemRenderEnv)
            Dim badgeColor As SKColor = env.Badge.BackColor
            Select Case st
                Case DRAVOLIOInteractionState.Hovered
                    badgeColor = ColorMath.Mix(badgeColor, env.Foundation.Brand.BrandHighlight, 0.1F)
                Case DRAVOLIOInteractionState.Selected
                    ' Selected uses the divider inset factor, 0.18, as its blend amount, a
                    ' stronger tint than the 0.1 used for hover and press.
                    badgeColor = ColorMath.Mix(badgeColor, env.Foundation.Brand.BrandPrimarySoft, BadgeDividerInsetFactor)
                Case DRAVOLIOInteractionState.Pressed
                    badgeColor = ColorMath.Mix(badgeColor, env.Surface.SurfaceBot, 0.1F)
            End Select

            Dim badgeAlpha As Byte = 0
            Select Case st
                Case DRAVOLIOInteractionState.None : badgeAlpha = 14
                Case DRAVOLIOInteractionState.Hovered : badgeAlpha = 24
                Case DRAVOLIOInteractionState.Pressed : badgeAlpha = 18
                Case DRAVOLIOInteractionState.Selected : badgeAlpha = 34
            End Select
            If badgeAlpha <> 0 Then
                ' Inset is 2px per DPI unit but never below 2px, so at DPI 0.5 the inset is still
                ' 2px on each side.
                Dim inX As Single = Math.Max(2.0F * env.Dpi, 2.0F)
                Dim inY As Single = Math.Max(2.0F * env.Dpi, 2.0F)
                Dim inR As SKRect = badgeR
                inR.Inflate(-inX, -inY)

                ' An inset rectangle 2px or smaller in either direction is not filled.
                If Not (inR.Width <= 2.0F OrElse inR.Height <= 2.0F) Then
                    ' Radius is half the inset height but capped at 32 percent of the row height;
                    ' for a 40px row with a 36px inset the cap gives 12.8 instead of 18.
                    Dim innerRadius As Single = Math.Max(0.0F, Math.Min(inR.Height / 2.0F, baseR.Height * 0.32F))
                    Using bp As New SKPaint() With {
                        .IsAntialias = True,
                        .IsDither = True,
                        .Style = SKPaintStyle.Fill,
                        .Color = ColorMath.WithAlpha(badgeColor, badgeAlpha)
                    }
                        canvas.DrawRoundRect(inR, innerRadius, innerRadius, bp)
                    End Using
                End If
            End If
        End Sub

        ''' <summary>
        ''' Draws a vertical hairline at the badge's left edge, tinted from the core hairline toward
        ''' the brand highlight, with the alpha chosen by state.
        ''' </summary>
        Private Sub DrawBadgeDivider(
                                     canvas As SKCanvas,
                                     lay As SelectorItemLayout.Metrics,
                                     baseR As SKRect,
                                     badgeR As SKRect,
                                     st As DRAVOLIOInteractionState,
                                     env As SelectorItemRenderEnv)
            ' Width follows the layout hairline but never drops below 1px.
            Dim strokeW As Single = Math.Max(1.0F, lay.HairW)
            Dim stroke As SKColor = ColorMath.Mix(env.Core.Hairline, env.Foundation.Brand.BrandHighlight, 0.22F)
            Dim dividerAlpha As Byte
            Select Case st
                Case DRAVOLIOInteractionState.Hovered : dividerAlpha = CType(42, Byte)
                Case DRAVOLIOInteractionState.Selected : dividerAlpha = CType(58, Byte)
                Case DRAVOLIOInteractionState.Pressed : dividerAlpha = CType(36, Byte)
                Case Else : dividerAlpha = CType(30, Byte)
            End Select

            ' Antialiasing is off and both ends sit on half-pixel positions, so the one-pixel line
            ' stays crisp instead of spreading over two columns.
            Using sp As New SKPaint() With {
                .IsAntialias = False,
                .IsDither = False,
                .Style = SKPaintStyle.Stroke,
                .StrokeCap = SKStrokeCap.Butt,
                .StrokeJoin = SKStrokeJoin.Miter,
                .StrokeWidth = strokeW,
                .Shader = Nothing,
                .Color = stroke.WithAlpha(dividerAlpha)
            }
                Dim dx As Single = PixelSnap.SnapHalf(badgeR.Left)
                ' Inset is 18 percent of the row height, raised to at least 6px per DPI unit and
                ' then capped at 24 percent. A 40px row gives 7.2; a 20px row at DPI 1.0 gives
                ' 3.6, raised to 6, then capped to 4.8, so the cap wins for short rows.
                Dim inset As Single = baseR.Height * BadgeDividerInsetFactor
                inset = Math.Max(inset, 6.0F * env.Dpi)
                inset = Math.Min(inset, baseR.Height * 0.24F)
                canvas.DrawLine(dx, PixelSnap.SnapHalf(baseR.Top + inset), dx, PixelSnap.SnapHalf(baseR.Bottom - inset), sp)
            End Using
        End Sub

#End Region

#Region "Layer Draw — Icon"

        ''' <summary>
        ''' Places a square icon box at the row's left padding, vertically centered, shrinks it by
        ''' the icon inset and snaps it. It then draws the mapped glyph three times: a wide faint
        ''' glow stroke, a lighter outline stroke, and the main stroke in the fill color. The
        ''' snapped icon rectangle is returned, or empty when it is one pixel or less.
        ''' </summary>
        Private Function DrawIcon(canvas As SKCanvas, lay As SelectorItemLayout.Metrics,
                                   baseR As SKRect, it As DRAVOLIOSelectorItemEntry, iconCol As SKColor, st As DRAVOLIOInteractionState, env As SelectorItemRenderEnv) As SKRect
            Dim box As Single = lay.IconBox

            Dim iconR As SKRect = New SKRect(baseR.Left + lay.XPad, baseR.MidY - (box / 2.0F),
                                                 baseR.Left + lay.XPad + box, baseR.MidY + (box / 2.0F))
            ' The inset is applied on all four sides before snapping, so the glyph stays centered
            ' in the layout's icon box.
            iconR.Inflate(-lay.IconInset, -lay.IconInset)
            iconR = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(iconR, env.RingMetrics)
            If iconR.Width <= 1.0F OrElse iconR.Height <= 1.0F Then Return SKRect.Empty

            Using sp As New SKPaint() With {
                    .IsAntialias = True,
                    .IsDither = False,
                    .Style = SKPaintStyle.Fill,
                    .Color = SKColors.Transparent
                }
                Dim iconFillCol As SKColor = iconCol
                ' The outline is the icon color mixed 42 percent toward white at 55 percent of its
                ' alpha: a 255 alpha gives 140, and the None state below scales that again to 77.
                Dim iconStrokeCol As SKColor = ColorMath.Mix(iconCol, SKColors.White, 0.42F).WithAlpha(CByte(iconCol.Alpha * 0.55F))
                Dim iconGlow As SKColor = ColorMath.Mix(iconCol, env.Foundation.Brand.BrandHighlight, 0.35F).WithAlpha(CType(40, Byte))

                ' Each state sets a glow alpha, scales the outline alpha, and for hover, press and
                ' selection changes the fill, so interaction changes the icon's weight and not
                ' only its color.
                Select Case st
                    Case DRAVOLIOInteractionState.None : iconGlow = iconGlow.WithAlpha(22) : iconStrokeCol = iconStrokeCol.WithAlpha(CByte(iconStrokeCol.Alpha * 0.55F))
                    Case DRAVOLIOInteractionState.Hovered : iconGlow = iconGlow.WithAlpha(38) : iconStrokeCol = iconStrokeCol.WithAlpha(CByte(iconStrokeCol.Alpha * 0.85F)) : iconFillCol = iconFillCol.WithAlpha(255)
                    Case DRAVOLIOInteractionState.Selected : iconGlow = iconGlow.WithAlpha(52) : iconStrokeCol = iconStrokeCol.WithAlpha(CByte(iconStrokeCol.Alpha * 1.0F)) : iconFillCol = ColorMath.Mix(iconFillCol, env.Foundation.Brand.BrandPrimaryStrong, 0.22F)
                    Case DRAVOLIOInteractionState.Pressed : iconGlow = iconGlow.WithAlpha(26) : iconStrokeCol = iconStrokeCol.WithAlpha(CByte(iconStrokeCol.Alpha * 0.65F)) : iconFillCol = iconFillCol.WithAlpha(220)
                End Select

                ' The glow stroke is 14 percent of the icon width, at least 1px; a 20px icon gets
                ' 2.8px, wider than the later passes so it shows around them.
                Using glowPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, iconR.Width * 0.14F),
                        .Color = iconGlow,
                        .StrokeCap = SKStrokeCap.Round,
                        .StrokeJoin = SKStrokeJoin.Round,
                        .BlendMode = SKBlendMode.SrcOver
                        }
                    DRAVOLIOSvgProjectIconProvider.DrawIcon(
                    canvas,
                    MapGlyphKind(it.Glyph),
                    iconR,
                    glowPaint.Color,
                    env.Dpi,
                    glowPaint,
                    sp)
                End Using

                ' The outline pass is 8.5 percent of the icon width, at least 1px, so it sits
                ' between the glow and the main stroke.
                Using strokePaint As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Stroke,
                        .StrokeWidth = Math.Max(1.0F, iconR.Width * 0.085F),
                        .Color = iconStrokeCol,
                        .StrokeCap = SKStrokeCap.Round,
                        .StrokeJoin = SKStrokeJoin.Round,
                        .BlendMode = SKBlendMode.SrcOver
                        }

                    DRAVOLIOSvgProjectIconProvider.DrawIcon(
                    canvas,
                    MapGlyphKind(it.Glyph),
                    iconR,
                    strokePaint.Color,
                    env.Dpi,
                    strokePaint,
                    sp)
                End Using

                _glyphStroke.Color = iconFillCol
                ' Main stroke width is the larger of the DPI-scaled minimum times 1.08 and 9.5
                ' percent of the icon width; at DPI 1.0 a 20px icon gets max(1.08, 1.9) = 1.9px.
                _glyphStroke.StrokeWidth = Math.Max(IconStrokeMinPx * env.Dpi * 1.08F, iconR.Width * IconStrokeWidthFactor)
                _glyphStroke.StrokeCap = SKStrokeCap.Round
                _glyphStroke.StrokeJoin = SKStrokeJoin.Round
                ' The shader is cleared each time so the shared paint always draws in a plain
                ' color.
                _glyphStroke.Shader = Nothing

                DRAVOLIOSvgProjectIconProvider.DrawIcon(
                    canvas,
                    MapGlyphKind(it.Glyph),
                    iconR,
                    iconFillCol,
                    env.Dpi,
                    _glyphStroke,
                    sp)
            End Using
            Return iconR
        End Function

#End Region

#Region "Layer Draw — Label"

        ''' <summary>
        ''' Maps entry glyph kinds to icon provider kinds one to one; any value without its own case
        ''' draws the Unsorted icon.
        ''' </summary>
        Private Shared Function MapGlyphKind(k As DRAVOLIOSelectorItemGlyphKind) As DRAVOLIOSvgProjectIconKind
            Select Case k
                Case DRAVOLIOSelectorItemGlyphKind.All : Return DRAVOLIOSvgProjectIconKind.All
                Case DRAVOLIOSelectorItemGlyphKind.UI : Return DRAVOLIOSvgProjectIconKind.UI
                Case DRAVOLIOSelectorItemGlyphKind.Files : Return DRAVOLIOSvgProjectIconKind.Files
                Case DRAVOLIOSelectorItemGlyphKind.Media : Return DRAVOLIOSvgProjectIconKind.Media
                Case DRAVOLIOSelectorItemGlyphKind.Communication : Return DRAVOLIOSvgProjectIconKind.Communication
                Case DRAVOLIOSelectorItemGlyphKind.Security : Return DRAVOLIOSvgProjectIconKind.Security
                Case DRAVOLIOSelectorItemGlyphKind.Network : Return DRAVOLIOSvgProjectIconKind.Network
                Case DRAVOLIOSelectorItemGlyphKind.Devices : Return DRAVOLIOSvgProjectIconKind.Devices
                Case DRAVOLIOSelectorItemGlyphKind.System : Return DRAVOLIOSvgProjectIconKind.System
                Case Else : Return DRAVOLIOSvgProjectIconKind.Unsorted
            End Select
        End Function

        ''' <summary>
        ''' Draws the label centered in the space left by the icon and badge, in up to three passes:
        ''' an optional soft shadow, an optional glow, then the main text. Each pass uses the same
        ''' rectangle, style and centered alignment, so the layers overlap exactly.
        ''' </summary>
        Private Sub DrawLabel(
                          canvas As SKCanvas,
                          ctx As DRAVOLIOThemeContext,
                          lay As SelectorItemLayout.Metrics,
                          baseR As SKRect,
                          iconR As SKRect,
                          badgeR As SKRect,
                          label As String,
                          textCol As SKColor,
                          st As DRAVOLIOInteractionState,
                          env As SelectorItemRenderEnv)
            Dim tr As SKRect = BuildSmartCenteredTextRect(baseR, iconR, badgeR, lay.TextGap, env.RingMetrics)
            ' When the icon and badge leave one pixel or less, the label is skipped entirely.
            If tr.Width <= 1.0F OrElse tr.Height <= 1.0F Then Return
            Dim textCol2Custom As SKColor = textCol
            ' Glow starts as the text color mixed 40 percent toward white at 55 percent alpha; for
            ' opaque text that is 140, and the None state scales it to 63.
            Dim labelGlow As SKColor = ColorMath.Mix(textCol, SKColors.White, 0.4F).WithAlpha(CByte(textCol.Alpha * 0.55F))
            Dim labelShadow As SKColor = ColorMath.Mix(textCol, env.Foundation.Brand.BrandHighlight, 0.35F).WithAlpha(CType(32, Byte))

            ' In the None state the shadow alpha becomes 0 and the text drops to alpha 220;
            ' Selected keeps the text alpha and mixes 20 percent toward the strong brand color.
            Select Case st
                Case DRAVOLIOInteractionState.None
                    labelShadow = labelShadow.WithAlpha(0)
                    labelGlow = labelGlow.WithAlpha(CByte(labelGlow.Alpha * 0.45F))
                    textCol2Custom = textCol2Custom.WithAlpha(CType(220, Byte))
                Case DRAVOLIOInteractionState.Hovered
                    labelShadow = labelShadow.WithAlpha(36)
                    labelGlow = labelGlow.WithAlpha(CByte(labelGlow.Alpha * 0.85F))
                    textCol2Custom = textCol2Custom.WithAlpha(CType(255, Byte))
                Case DRAVOLIOInteractionState.Selected
                    labelShadow = labelShadow.WithAlpha(48)
                    labelGlow = labelGlow.WithAlpha(CByte(labelGlow.Alpha * 1.0F))
                    textCol2Custom = ColorMath.Mix(textCol2Custom, env.Foundation.Brand.BrandPrimaryStrong, 0.2F)
                Case DRAVOLIOInteractionState.Pressed
                    labelShadow = labelShadow.WithAlpha(22)
                    labelGlow = labelGlow.WithAlpha(CByte(labelGlow.Alpha * 0.65F))
                    textCol2Custom = textCol2Custom.WithAlpha(200)
            End Select
            ' A zero-alpha shadow pass is skipped, which in practice drops it only for the None
            ' state.
            If labelShadow.Alpha > 0 Then
                TypographyTextPrimitives.DrawSingleLineText(
                                                canvas,
                                                ctx,
                                                label,
                                                tr,
                                                env.Dpi,
                                                DRAVOLIOTextStyle.Body,
                                                labelShadow,
                                                TypographyTextPrimitives.TextAlign.Center, True, labelShadow, 0.0F, labelShadow.Alpha, 0, 0.75F)
            End If

            ' Glow is skipped only when its scaled alpha reaches 0, for example when the resolved
            ' text color is fully transparent.
            If labelGlow.Alpha > 0 Then
                TypographyTextPrimitives.DrawSingleLineText(
                                                canvas,
                                                ctx,
                                                label,
                                                tr,
                                                env.Dpi,
                                                DRAVOLIOTextStyle.Body,
                                                labelGlow,
                                                TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, labelGlow.Alpha, 0.55F, labelGlow, SKColors.Transparent)
            End If

            ' The main text pass is always drawn, in the adjusted color from the state switch
            ' above.
            TypographyTextPrimitives.DrawSingleLineText(
                                            canvas,
                                            ctx,
                                            label,
                                            tr,
                                            env.Dpi,
                                            DRAVOLIOTextStyle.Body,
                                           textCol2Custom, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F)
        End Sub

        ''' <summary>
        ''' Trims the row by the larger of the icon-side and badge-side gaps on both sides, so the
        ''' label is centered on the whole row, not just on the free space. Example: row 0 to 200,
        ''' icon right 40, badge left 152, gap 8 gives 48 and 56, so the text rect is 56 to 144. If
        ''' that leaves 8px or less, it falls back to the uncentered span between icon and badge.
        ''' </summary>
        Private Shared Function BuildSmartCenteredTextRect(baseR As SKRect, iconR As SKRect, badgeR As SKRect, textGap As Single, rm As DRAVOLIOSurfaceInteractionRing.Metrics) As SKRect
            Dim leftGap As Single = Math.Max(0.0F, iconR.Right + textGap - baseR.Left)
            Dim rightGap As Single = Math.Max(0.0F, baseR.Right - (badgeR.Left - textGap))

            Dim trimmedInset As Single = Math.Max(leftGap, rightGap)
            Dim tr As SKRect = New SKRect(baseR.Left + trimmedInset,
                                         baseR.Top,
                                         baseR.Right - trimmedInset,
                                         baseR.Bottom)
            tr = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(tr, rm)
            ' The fallback gives up exact centering to keep some room for text when the icon and
            ' badge sides differ a lot in width.
            If tr.Width <= 8.0F Then
                tr = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(New SKRect(iconR.Right + textGap,
                                                             baseR.Top,
                                                             badgeR.Left - textGap,
                                                             baseR.Bottom), rm)
            End If
            Return tr
        End Function

#End Region

    End Class

End Namespace
