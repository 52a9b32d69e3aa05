' Paints a tab strip onto a SkiaSharp canvas and answers hit tests against the same geometry.
' Render, HitIndex and HitNavButton each rebuild the tab layout from the theme context, the pixel
' bounds and the owner's items and scroll offset, so painting and hit testing agree on where each
' tab is. Render resolves a complete tab theme into a render environment, computes the layout and
' writes scroll metrics back to the owner. It then paints in a fixed order: strip, viewport plate,
' nav bay seams and nav buttons (only on overflow), the items clipped to the viewport, the moving
' selection item, and finally the edge fades. Shared paints and paths are kept as fields, reset
' before each use and released once in Dispose.
Imports System
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.General
Imports Privarex.UI.TextRendering

Namespace Components

    ''' <summary>
    ''' Internal owner render pipeline for DRAVOLIOTabControl.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTabRenderer
        Implements IDisposable

        ''' <summary>
        ''' Handed to the item state renderer in the constructor and used directly by
        ''' DrawViewportPlate.
        ''' </summary>
        Private ReadOnly _p As DRAVOLIOVisualPrimitivesPainter
        ''' <summary>
        ''' Owned by this renderer and shared with _state; it is released in Dispose.
        ''' </summary>
        Private ReadOnly _shadow As New DRAVOLIOShadowPainter()

        ''' <summary>
        ''' Draws the strip background, each item's state visuals and resolves item text colours; it
        ''' is built from _p and _shadow in the constructor.
        ''' </summary>
        Private ReadOnly _state As DRAVOLIOTabItemStateRenderer

        Private ReadOnly _measurePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .LcdRenderText = True,
            .SubpixelText = True
        }

        ''' <summary>
        ''' Reusable path fields: each user calls Reset before adding geometry, so no shape carries
        ''' over from one frame or button to the next.
        ''' </summary>
        Private ReadOnly _navPocketPath As New SKPath()
        Private ReadOnly _navPocketGlossPath As New SKPath()
        Private ReadOnly _navPocketInnerPath As New SKPath()
        Private ReadOnly _navGlyphPath As New SKPath()

        ''' <summary>
        ''' Paints are long lived and shared between draws, so each has a matching Reset method that
        ''' puts it back into a known state before it is configured.
        ''' </summary>
        Private ReadOnly _navFillPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True
        }

        Private ReadOnly _navFxPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True
        }

        Private ReadOnly _navStrokePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke
        }

        Private ReadOnly _edgeFadePaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Fill
        }

        Private ReadOnly _seamPaint As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke
        }

        ''' <summary>
        ''' Cached tab theme built when the context supplies no complete one; it is valid only while
        ''' the theme Id matches _fallbackThemeId.
        ''' </summary>
        Private _fallbackTheme As IMASTabTheme
        ''' <summary>
        ''' Theme Id the cached fallback was built for, compared without regard to case.
        ''' </summary>
        Private _fallbackThemeId As String = String.Empty

        ''' <summary>
        ''' Set once by Dispose; Render and both hit tests check it and return early afterwards.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' A primitives painter is required because both the item state renderer and the viewport
        ''' plate draw through it.
        ''' </summary>
        Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            Me._p = primitives
            Me._state = New DRAVOLIOTabItemStateRenderer(Me._p, Me._shadow)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeated calls return here, so every resource is released at most once.
            If Me._disposed Then Return
            Me._disposed = True

            ' Each resource is released in its own Try block, so one failing Dispose does not stop
            ' the others; the exception is passed to the silencer rather than thrown.
            Try
                Me._measurePaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 81)
            End Try

            Try
                Me._shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 86)
            End Try

            Try
                Me._navPocketPath.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 91)
            End Try

            Try
                Me._navPocketGlossPath.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 96)
            End Try

            Try
                Me._navPocketInnerPath.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 101)
            End Try

            Try
                Me._navGlyphPath.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 106)
            End Try

            Try
                Me._navFillPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 111)
            End Try

            Try
                Me._navFxPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 116)
            End Try

            Try
                Me._navStrokePaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 121)
            End Try

            Try
                Me._edgeFadePaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 126)
            End Try

            Try
                Me._seamPaint.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.vb", 131)
            End Try
        End Sub

        ''' <summary>
        ''' Entry point for one frame: returns without painting if any argument is missing, the
        ''' bounds are too small, there are no items, or no complete tab theme can be resolved.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas,
                          ctx As DRAVOLIOThemeContext,
                          owner As DRAVOLIOTabControl,
                          contract As DRAVOLIOResolvedComponentContract,
                          pixelBounds As SKRect)

            If Me._disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing OrElse contract Is Nothing Then Return

            ' The render scope is built for the six listed layers before the size checks, so it
            ' runs even when the bounds are too small to paint.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOTabControl)(
                "DRAVOLIOTabRenderer",
                contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus
            ).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Border,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed,
                DRAVOLIORenderLayer.Focus
            )

            ' A width or height of one pixel or less leaves nothing useful to draw, so the frame
            ' ends here.
            If pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then Return
            If owner.Items.Count <= 0 Then Return

            Dim env As New DRAVOLIOTabRenderEnv()
            ' TryBuildEnv fills env only when a complete tab theme exists; without one nothing is
            ' drawn instead of guessed visuals.
            If Not TryBuildEnv(ctx, env) Then Return

            ' When the plan is Nothing the environment's dpi is used, which matches the fallback
            ' in HitIndex and HitNavButton so hits line up with what is painted.
            Dim tabLayoutPlan = DRAVOLIOTabControlLayoutPlan.Create(ctx, pixelBounds, owner.SizeIntent)
            Dim tabDpi As Single = If(tabLayoutPlan Is Nothing, env.Dpi, tabLayoutPlan.MetricDpi)

            ' The closure captures tabDpi, so text widths used for layout are measured at the same
            ' scale as the layout itself.
            Dim measureTextWidth As Func(Of String, Single) = Function(text As String) MeasureTabTextWidth(text, tabDpi)

            ' Tabs use compact internal metrics that differ from their public SizeIntent token.
            Dim lay = DRAVOLIOTabLayout.Compute(pixelBounds, tabDpi, owner.Items, measureTextWidth, owner.ScrollOffsetPx)
            ' Feeds the maximum scroll offset and viewport width back to the owner so its
            ' scrolling can stay inside the range this layout allows.
            owner.UpdateScrollMetrics(lay.MaxScrollOffset, lay.ViewportW)

            ' The request is consumed here, so it is honoured once per request; a negative
            ' SelectedIndex means no selection and skips the reveal.
            If owner.ConsumeEnsureSelectedVisibleRequest() AndAlso owner.SelectedIndex >= 0 Then
                ' The reveal offset is computed from the first layout, which already knows each
                ' item's logical slot.
                Dim revealOffset = DRAVOLIOTabLayout.GetScrollOffsetToRevealItem(lay, owner.SelectedIndex)
                owner.RequestEnsureSelectedVisible(revealOffset)

                ' Layout is computed again with the owner's current ScrollOffsetPx so the painted
                ' frame and the scroll metrics reflect any offset change made by the request.
                lay = DRAVOLIOTabLayout.Compute(pixelBounds, tabDpi, owner.Items, measureTextWidth, owner.ScrollOffsetPx)
                owner.UpdateScrollMetrics(lay.MaxScrollOffset, lay.ViewportW)
            End If

            ' The strip is drawn first so every later layer paints on top of it.
            _state.DrawStrip(canvas, lay, lay.StripR, env)

            ' With overflow the plate is followed by seams and both nav buttons; without it only
            ' the plate is drawn, so the painting order of the plate is the same in both cases.
            If lay.HasOverflow Then
                ' Render clipping is not layout authority: overflowed tabs still occupy full
                ' logical slots while the viewport decides what is painted per frame.
                DrawViewportPlate(canvas, lay, contract, env)
                DrawNavBaySeams(canvas, lay, env)
                ' Both buttons are always drawn on overflow; DrawNavButton shows one as disabled
                ' when its direction cannot scroll further.
                DrawNavButton(canvas, ctx, lay, lay.LeftNavR, DRAVOLIOTabNavButtonKind.LeftButton, owner, env)
                DrawNavButton(canvas, ctx, lay, lay.RightNavR, DRAVOLIOTabNavButtonKind.RightButton, owner, env)
            Else
                DrawViewportPlate(canvas, lay, contract, env)
            End If

            ' The save count is kept so the Finally block restores exactly to this level even if
            ' drawing an item throws.
            Dim sc As Integer = canvas.Save()
            Try
                ' Items are clipped to the viewport so partly scrolled tabs are cut at its edges
                ' rather than spilling over the nav buttons.
                canvas.ClipRect(lay.ViewportR, SKClipOperation.Intersect, False)

                For i As Integer = 0 To owner.Items.Count - 1
                    Dim it = owner.Items(i)
                    ' Null entries in the item list are skipped but still count as indices, so
                    ' later items keep their positions.
                    If it Is Nothing Then Continue For

                    ' The full item rect is used for drawing so shapes keep their size; only
                    ' clippedR decides whether anything is visible.
                    Dim r = DRAVOLIOTabLayout.ComputeItemRect(lay, i)
                    ' Example: an item from x=0 to x=50 against a viewport starting at x=40 leaves
                    ' a 10 px wide visible part, which is drawn; one entirely outside gives an
                    ' empty rect and is skipped.
                    Dim clippedR = IntersectRect(r, lay.ViewportR)

                    If clippedR.Width <= 1 OrElse clippedR.Height <= 1 Then Continue For

                    Dim st = ResolveItemState(owner, i, it.Enabled)
                    ' The focus ring goes only to the enabled selected item and only while no
                    ' selection motion runs; during motion the moving item carries the focus state
                    ' instead.
                    Dim isKeyboardFocused As Boolean = it.Enabled AndAlso owner.HasKeyboardFocus AndAlso i = owner.SelectedIndex AndAlso Not owner.IsSelectionIndicatorMotionActive()

                    ' The item surface is drawn before its text so the text sits on top.
                    _state.DrawItem(canvas, lay, r, st, it.Enabled, isKeyboardFocused, env)
                    DrawItemText(canvas, ctx, lay, r, it.Text, st, it.Enabled, env)
                Next

                ' Drawn after the loop and still inside the clip, so the moving selection item
                ' paints over the static items but not outside the viewport.
                DrawSelectionIndicatorMotionItem(canvas, ctx, lay, owner, env)
            Finally
                ' Restores the clip before the edge fades, which must cover the viewport edges
                ' too.
                canvas.RestoreToCount(sc)
            End Try

            ' Edge fades are painted last so they lie over the items that run under the viewport
            ' edges.
            If lay.HasOverflow Then
                DrawViewportEdgeFade(canvas, lay, env)
            End If
        End Sub

        ''' <summary>
        ''' Paints the item that the selection indicator is moving towards, in the Selected state,
        ''' at the rect the owner reports for the current point of the motion.
        ''' </summary>
        Private Sub DrawSelectionIndicatorMotionItem(canvas As SKCanvas,
                                                     ctx As DRAVOLIOThemeContext,
                                                     lay As DRAVOLIOTabLayout.Metrics,
                                                     owner As DRAVOLIOTabControl,
                                                     env As DRAVOLIOTabRenderEnv)

            If canvas Is Nothing OrElse ctx Is Nothing OrElse owner Is Nothing Then Return
            ' Nothing is drawn outside an active motion; in that case the normal loop already
            ' shows the selected item as Selected.
            If Not owner.IsSelectionIndicatorMotionActive() Then Return

            Dim toIndex As Integer = owner.SelectionIndicatorMotionToIndex
            ' An out of range target index, for example after items were removed, draws nothing.
            If toIndex < 0 OrElse toIndex >= owner.Items.Count Then Return

            Dim item = owner.Items(toIndex)
            ' A disabled target gets no moving selection visual.
            If item Is Nothing OrElse Not item.Enabled Then Return

            ' The motion rect comes from the owner, not from ComputeItemRect, so it can lie
            ' between two item slots while the motion runs.
            Dim itemR As SKRect = owner.ResolveSelectionIndicatorMotionRect(lay)
            Dim clippedR As SKRect = IntersectRect(itemR, lay.ViewportR)
            ' Motion that has moved fully outside the viewport draws nothing.
            If clippedR.Width <= 1 OrElse clippedR.Height <= 1 Then Return

            ' Always drawn as an enabled Selected item; keyboard focus follows the owner directly
            ' because the loop suppresses it during motion.
            _state.DrawItem(canvas, lay, itemR, DRAVOLIOVisualInteractionState.Selected, True, owner.HasKeyboardFocus, env)

            DrawItemText(canvas, ctx, lay, itemR, item.Text, DRAVOLIOVisualInteractionState.Selected, True, env)
        End Sub

        ''' <summary>
        ''' Returns the index of the tab under ptPx, or -1 when disposed, when an argument is
        ''' missing or when there are no items; the layout is rebuilt the same way Render builds its
        ''' first layout.
        ''' </summary>
        Friend Function HitIndex(ctx As DRAVOLIOThemeContext, pixelBounds As SKRect, ptPx As SKPoint, owner As DRAVOLIOTabControl) As Integer
            If Me._disposed OrElse ctx Is Nothing OrElse owner Is Nothing Then Return -1
            If owner.Items.Count <= 0 Then Return -1

            ' Same dpi fallback chain as Render, so hit areas match painted areas.
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim tabLayoutPlan = DRAVOLIOTabControlLayoutPlan.Create(ctx, pixelBounds, owner.SizeIntent)
            Dim tabDpi As Single = If(tabLayoutPlan Is Nothing, dpi, tabLayoutPlan.MetricDpi)

            Dim measureTextWidth As Func(Of String, Single) = Function(text As String) MeasureTabTextWidth(text, tabDpi)

            Dim lay = DRAVOLIOTabLayout.Compute(pixelBounds, tabDpi, owner.Items, measureTextWidth, owner.ScrollOffsetPx)
            ' The result depends on the owner's ScrollOffsetPx at call time, so a hit test after a
            ' scroll uses the new positions.
            Return DRAVOLIOTabLayout.HitIndex(lay, ptPx)
        End Function

        ''' <summary>
        ''' Returns which nav button lies under ptPx, or None in the same early cases as HitIndex;
        ''' layout is built the same way as for painting.
        ''' </summary>
        Friend Function HitNavButton(ctx As DRAVOLIOThemeContext, pixelBounds As SKRect, ptPx As SKPoint, owner As DRAVOLIOTabControl) As DRAVOLIOTabNavButtonKind
            If Me._disposed OrElse ctx Is Nothing OrElse owner Is Nothing Then Return DRAVOLIOTabNavButtonKind.None
            If owner.Items.Count <= 0 Then Return DRAVOLIOTabNavButtonKind.None

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim tabLayoutPlan = DRAVOLIOTabControlLayoutPlan.Create(ctx, pixelBounds, owner.SizeIntent)
            Dim tabDpi As Single = If(tabLayoutPlan Is Nothing, dpi, tabLayoutPlan.MetricDpi)

            Dim measureTextWidth As Func(Of String, Single) = Function(text As String) MeasureTabTextWidth(text, tabDpi)

            Dim lay = DRAVOLIOTabLayout.Compute(pixelBounds, tabDpi, owner.Items, measureTextWidth, owner.ScrollOffsetPx)
            ' Button hit areas come from the layout even when a button is drawn disabled.
            Return DRAVOLIOTabLayout.HitNavButton(lay, ptPx)
        End Function

        ''' <summary>
        ''' Returns False and leaves env untouched unless the context has a theme, a foundation
        ''' surface and a complete tab theme, so Render can stop before any drawing.
        ''' </summary>
        Private Function TryBuildEnv(ctx As DRAVOLIOThemeContext, ByRef env As DRAVOLIOTabRenderEnv) As Boolean
            ' Tab components own their concrete contract directly. Missing contracts
            ' render no guessed indicator, border, text or state visual.
            If ctx Is Nothing OrElse ctx.Theme Is Nothing Then Return False
            ' A missing foundation surface stops rendering, because the plate, fades and nav
            ' pockets all mix surface colours.
            If DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface Is Nothing Then Return False

            ' May return the context's own tab theme, a cached fallback, or an incomplete theme;
            ' the next check rejects the incomplete case.
            Dim tabs As IMASTabTheme = ResolveTabTheme(ctx)

            ' Completeness is checked here rather than in ResolveTabTheme, so a fallback that
            ' comes back without one of its four parts is also rejected.
            If Not IsCompleteTabTheme(tabs) Then Return False

            env.ThemeContext = ctx
            ' The environment dpi is snapped through SafeDpi; all later drawing uses this value,
            ' while layout uses tabDpi.
            env.Dpi = PixelSnap.SafeDpi(ctx.Dpi)
            env.RingMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(env.Dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            env.AppTheme = ctx.Theme
            env.Foundation = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme)
            env.Surface = DRAVOLIOAppThemeContracts.Foundation(ctx.Theme).Surface
            env.Tabs = tabs
            Return True
        End Function

        ''' <summary>
        ''' Prefers the context's tab theme; otherwise builds a fallback from the foundation and
        ''' caches it per theme Id so it is not rebuilt every frame.
        ''' </summary>
        Private Function ResolveTabTheme(ctx As DRAVOLIOThemeContext) As IMASTabTheme
            If ctx Is Nothing OrElse ctx.Theme Is Nothing Then Return Nothing

            Dim current As IMASTabTheme = Nothing
            ' Reading TabTheme may throw; the exception is swallowed and current stays Nothing,
            ' which leads to the fallback.
            Try
                current = ctx.TabTheme
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "DRAVOLIOTabRenderer.ResolveTabTheme.Current", "ResolveTabTheme", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.Rendering.vb", 270)
            End Try

            ' A complete theme from the context always wins and leaves any cached fallback as it
            ' is.
            If IsCompleteTabTheme(current) Then Return current

            ' Keep a compatibility guard for manually composed theme contexts only.
            ' Disabling HostIntent.AutoDerive must not remove tab visuals; concrete apps
            ' should supply their full contract instead of relying on this fallback.
            Dim themeId As String = If(ctx.Theme.Id, String.Empty)
            ' A cached fallback is reused only when it exists and the theme Id matches; a Nothing
            ' Id is treated as an empty string for this comparison.
            If _fallbackTheme IsNot Nothing AndAlso String.Equals(_fallbackThemeId, themeId, StringComparison.OrdinalIgnoreCase) Then Return _fallbackTheme

            Try
                ' On success both the theme and its Id are stored together, so the cache never
                ' holds a theme under another theme's Id.
                _fallbackTheme = New TabTheme(DRAVOLIOSignatureTabThemeRecipeFactory.Create(DRAVOLIOAppThemeContracts.Foundation(ctx.Theme)))
                _fallbackThemeId = themeId
                Return _fallbackTheme
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, "DRAVOLIOTabRenderer.ResolveTabThemeFallback", "ResolveTabTheme", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Selectors\Tabs\DRAVOLIOTabRenderer.Rendering.vb", 288)
                ' On failure the cache is cleared so the next frame tries again instead of reusing
                ' a stale theme.
                _fallbackTheme = Nothing
                _fallbackThemeId = String.Empty
                ' Returns the context's theme, which is incomplete or Nothing here, so TryBuildEnv
                ' then declines to render.
                Return current
            End Try
        End Function

        ''' <summary>
        ''' A tab theme counts as complete only when Strip, Item, Nav and Text are all present,
        ''' since every draw path reads from these groups.
        ''' </summary>
        Private Shared Function IsCompleteTabTheme(tabTheme As IMASTabTheme) As Boolean
            If tabTheme Is Nothing Then Return False
            If tabTheme.Strip Is Nothing Then Return False
            If tabTheme.Item Is Nothing Then Return False
            If tabTheme.Nav Is Nothing Then Return False
            If tabTheme.Text Is Nothing Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Priority is Disabled, then Pressed, then the motion target, then Selected, then Hover,
        ''' then Normal.
        ''' </summary>
        Private Shared Function ResolveItemState(owner As DRAVOLIOTabControl, index As Integer, isEnabled As Boolean) As DRAVOLIOVisualInteractionState
            If Not isEnabled Then Return DRAVOLIOVisualInteractionState.Disabled
            ' A press outranks selection and hover, so a pressed selected tab shows Pressed.
            If index = owner.PressedIndex Then Return DRAVOLIOVisualInteractionState.Pressed
            ' While motion runs, the target item is never drawn as Selected here because
            ' DrawSelectionIndicatorMotionItem draws the moving Selected visual; for example, a
            ' selected, unhovered target resolves to Normal.
            If owner.IsSelectionIndicatorMotionActive() AndAlso index = owner.SelectionIndicatorMotionToIndex Then
                If index = owner.HoverIndex Then Return DRAVOLIOVisualInteractionState.Hover
                Return DRAVOLIOVisualInteractionState.Normal
            End If
            ' Reached only for items that are not the motion target, or when no motion is active.
            If index = owner.SelectedIndex Then Return DRAVOLIOVisualInteractionState.Selected
            If index = owner.HoverIndex Then Return DRAVOLIOVisualInteractionState.Hover
            Return DRAVOLIOVisualInteractionState.Normal
        End Function

        ''' <summary>
        ''' Draws one tab label centred inside the item rect less the horizontal text padding, with
        ''' ellipsis fitting and a clip so text never crosses the padded area.
        ''' </summary>
        Private Sub DrawItemText(canvas As SKCanvas,
                                ctx As DRAVOLIOThemeContext,
                                lay As DRAVOLIOTabLayout.Metrics,
                                itemR As SKRect,
                                text As String,
                                st As DRAVOLIOVisualInteractionState,
                                isEnabled As Boolean,
                                env As DRAVOLIOTabRenderEnv)

            ' Empty or whitespace labels draw nothing, so such tabs show only their surface.
            If String.IsNullOrWhiteSpace(text) Then Return

            Dim textR As SKRect = itemR
            ' Padding shrinks only the width; the full item height stays available for vertical
            ' centring.
            textR.Inflate(-lay.TextPadX, 0)
            textR = PixelSnap.SnapRectHalf(textR)
            ' Example: an item 40 px wide with TextPadX 19 leaves about 2 px, which is skipped
            ' rather than drawn as a sliver.
            If textR.Width <= 2 OrElse textR.Height <= 2 Then Return

            Dim col As SKColor = _state.ResolveTextColor(st, isEnabled, env)
            ' Fitting is done at env.Dpi, the scale used for drawing.
            Dim fitted As String = FitTextToWidth(text, textR.Width, env.Dpi)

            ' An empty result means not even an ellipsis fits, so no text is drawn.
            If String.IsNullOrEmpty(fitted) Then Return

            Dim sc As Integer = canvas.Save()
            Try
                ' The clip guards against glyph overhang past the padded rect even after fitting.
                canvas.ClipRect(textR, SKClipOperation.Intersect, False)

                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, fitted, textR, env.Dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, col, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            Finally
                canvas.RestoreToCount(sc)
            End Try
        End Sub

        ''' <summary>
        ''' Width of a label on one line, used by the layout to size tabs; a Nothing or empty text
        ''' measures 0.
        ''' </summary>
        Private Function MeasureTabTextWidth(text As String, dpi As Single) As Single
            Dim t As String = If(text, String.Empty)
            If t.Length = 0 Then Return 0.0F

            ' The font grows with scale but never drops below 11 px: a scale of 1 gives 13 px,
            ' 0.75 gives 9.75 and is raised to 11, and 1.5 gives 19.5.
            Dim fontPx As Single = Math.Max(11.0F, 13.0F * PixelSnap.SafeDpi(dpi))

            Using paint As New SKPaint() With {
                .Typeface = SKTypeface.Default,
                .TextSize = fontPx,
                .IsAntialias = True
            }
                ' Rounded up to a whole pixel so the layout never reserves less width than the
                ' shaped text needs.
                Return CSng(Math.Ceiling(DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth(t, paint)))
            End Using
        End Function

        ''' <summary>
        ''' Returns the text, or an ellipsis-shortened form, that fits maxWidth at the same font
        ''' size rule as MeasureTabTextWidth, or an empty string when nothing fits.
        ''' </summary>
        Private Function FitTextToWidth(text As String, maxWidth As Single, dpi As Single) As String
            Dim t As String = If(text, String.Empty)
            If t.Length = 0 Then Return String.Empty
            ' Four pixels or less leaves no room for even an ellipsis, so fitting is not
            ' attempted.
            If maxWidth <= 4.0F Then Return String.Empty

            Dim fontPx As Single = Math.Max(11.0F, 13.0F * PixelSnap.SafeDpi(dpi))

            Using paint As New SKPaint() With {
                .Typeface = SKTypeface.Default,
                .TextSize = fontPx,
                .IsAntialias = True
            }
                ' A fresh paint per call keeps the measurement independent of the shared paint
                ' fields.
                Dim fitted As String = DRAVOLIOTextLayoutMeasurementGateway.FitEllipsisShaped(t, maxWidth, paint)
                If String.IsNullOrEmpty(fitted) Then Return String.Empty
                ' Measuring again allows half a pixel of tolerance: for a maxWidth of 80, a result
                ' 80.4 wide is kept and one 80.6 wide is dropped.
                If DRAVOLIOTextLayoutMeasurementGateway.MeasureShapedWidth(fitted, paint) > maxWidth + 0.5F Then Return String.Empty
                Return fitted
            End Using
        End Function

        ''' <summary>
        ''' Draws one scroll button: works out its state from the owner's hover and press and from
        ''' whether the layout allows scrolling that way, then paints the pocket and its chevron.
        ''' </summary>
        Private Sub DrawNavButton(canvas As SKCanvas,
                          ctx As DRAVOLIOThemeContext,
                          lay As DRAVOLIOTabLayout.Metrics,
                          buttonR As SKRect,
                          kind As DRAVOLIOTabNavButtonKind,
                          owner As DRAVOLIOTabControl,
                          env As DRAVOLIOTabRenderEnv)

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If buttonR.Width <= 1 OrElse buttonR.Height <= 1 Then Return

            ' Hover and press are compared by kind, so only the button the owner marks is
            ' affected.
            Dim hov As Boolean = (owner.HoverNavButton = kind)
            Dim press As Boolean = (owner.PressedNavButton = kind)

            Dim isEnabled As Boolean
            ' A button is enabled only when the layout shows nav in its direction; any other kind
            ' is treated as disabled.
            Select Case kind
                Case DRAVOLIOTabNavButtonKind.LeftButton
                    isEnabled = lay.ShowLeftNav
                Case DRAVOLIOTabNavButtonKind.RightButton
                    isEnabled = lay.ShowRightNav
                Case Else
                    isEnabled = False
            End Select

            ' Disabled beats Pressed, which beats Hover, so a pressed button at the scroll limit
            ' still shows Disabled.
            Dim st As DRAVOLIOVisualInteractionState = DRAVOLIOVisualInteractionState.Normal
            If Not isEnabled Then
                st = DRAVOLIOVisualInteractionState.Disabled
            ElseIf press Then
                st = DRAVOLIOVisualInteractionState.Pressed
            ElseIf hov Then
                st = DRAVOLIOVisualInteractionState.Hover
            End If

            ' The pocket is derived from the button rect by the visual policy and may be smaller;
            ' a collapsed pocket skips drawing.
            Dim pocketR As SKRect = DRAVOLIOTabPremiumVisualPolicy.ResolveNavPocketRect(buttonR, kind, env.Dpi)
            If pocketR.Width <= 1 OrElse pocketR.Height <= 1 Then Return

            ' The surface comes first so the chevron and its glow sit on top.
            DrawNavPocketSurface(canvas, lay, pocketR, kind, st, env)
            DrawNavPocketGlyph(canvas, pocketR, kind, st, isEnabled, env)
        End Sub

        ''' <summary>
        ''' Paints a nav pocket in up to five passes on one rounded path: body fill, vertical aura
        ''' gradient, top gloss, rim stroke, and an inner highlight when pressed; each pass is
        ''' skipped when its alpha is 0.
        ''' </summary>
        Private Sub DrawNavPocketSurface(canvas As SKCanvas,
                                 lay As DRAVOLIOTabLayout.Metrics,
                                 pocketR As SKRect,
                                 kind As DRAVOLIOTabNavButtonKind,
                                 st As DRAVOLIOVisualInteractionState,
                                 env As DRAVOLIOTabRenderEnv)

            If canvas Is Nothing Then Return
            If pocketR.Width <= 1 OrElse pocketR.Height <= 1 Then Return

            ' Snapping to half pixels keeps one-pixel rims crisp.
            Dim rr As SKRect = PixelSnap.SnapRectHalf(pocketR)
            ' The radius from the policy is clamped again in FillNavPocketPath to half the shorter
            ' side.
            Dim rr_rad As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveNavPocketRadiusPx(rr, env.Dpi)
            Dim bodyTopColor As SKColor = SKColors.Transparent
            Dim bodyBottomColor As SKColor = SKColors.Transparent
            Dim glossColor As SKColor = SKColors.Transparent
            Dim rimColor As SKColor = SKColors.Transparent
            Dim bodyAlpha As Byte = 0
            Dim auraAlpha As Byte = 0
            Dim glossAlpha As Byte = 0
            Dim rimAlpha As Byte = 0

            ' Each state sets its own colour mixes and alphas; any state not listed leaves all
            ' alphas at 0, so nothing is painted for it.
            Select Case st
                Case DRAVOLIOVisualInteractionState.Normal
                    bodyTopColor = Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.FillTop, env.Surface.SurfaceTop, 0.16F)
                    bodyBottomColor = Privarex.UI.Values.ColorMath.Mix(env.Foundation.Brand.BrandSilverSoft, env.Tabs.Strip.WashColor, 0.18F)
                    glossColor = SKColors.White
                    rimColor = Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Tabs.Item.BaseRim, 0.18F)
                    bodyAlpha = 16
                    auraAlpha = 8
                    glossAlpha = 8
                    rimAlpha = 12
                Case DRAVOLIOVisualInteractionState.Hover
                    bodyTopColor = Privarex.UI.Values.ColorMath.Mix(env.Foundation.Brand.BrandHighlight, env.Tabs.Strip.WashColor, 0.34F)
                    bodyBottomColor = Privarex.UI.Values.ColorMath.Mix(env.Foundation.Brand.BrandSilverSoft, env.Foundation.Brand.BrandHighlight, 0.28F)
                    glossColor = SKColors.White
                    rimColor = Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Foundation.Brand.BrandHighlight, 0.18F)
                    bodyAlpha = 34
                    auraAlpha = 26
                    glossAlpha = 18
                    rimAlpha = 24
                Case DRAVOLIOVisualInteractionState.Pressed
                    bodyTopColor = Privarex.UI.Values.ColorMath.Mix(env.Foundation.Brand.BrandPrimaryStrong, env.Surface.SurfaceBot, 0.24F)
                    bodyBottomColor = Privarex.UI.Values.ColorMath.Mix(env.Foundation.Brand.BrandHighlight, env.Foundation.Brand.BrandPrimaryStrong, 0.36F)
                    glossColor = SKColors.White
                    rimColor = Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Foundation.Brand.BrandPrimaryStrong, 0.24F)
                    bodyAlpha = 48
                    auraAlpha = 34
                    glossAlpha = 12
                    rimAlpha = 30
                ' Disabled leaves the aura and gloss colours transparent and their alphas at 0, so
                ' only a faint body and rim are drawn.
                Case DRAVOLIOVisualInteractionState.Disabled
                    bodyTopColor = env.Foundation.Semantics.Disabled
                    rimColor = env.Foundation.Semantics.Disabled
                    bodyAlpha = 12
                    auraAlpha = 0
                    glossAlpha = 0
                    rimAlpha = 12
            End Select

            ' The same path serves the body, the aura and the rim, so it is built once here before
            ' those passes.
            FillNavPocketPath(Me._navPocketPath, rr, rr_rad, kind)
            ' Only the colour channels of bodyTopColor are used; the state's bodyAlpha replaces
            ' its alpha.
            If bodyAlpha > 0 Then
                ResetNavFillPaint()
                _navFillPaint.Color = New SKColor(bodyTopColor.Red, bodyTopColor.Green, bodyTopColor.Blue, bodyAlpha)
                canvas.DrawPath(Me._navPocketPath, _navFillPaint)
            End If

            If auraAlpha > 0 Then
                ' Three stops run top to bottom: Hover (aura 26) gives 34, 26 and 12; Normal (aura
                ' 8) gives 16, 8 and 0, since 8 - 14 is clamped to 0.
                Using auraShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(rr.Left, rr.Top),
                    New SKPoint(rr.Left, rr.Bottom),
                    New SKColor() {
                        New SKColor(bodyBottomColor.Red, bodyBottomColor.Green, bodyBottomColor.Blue, CByte(Math.Min(255, auraAlpha + 8))),
                        New SKColor(bodyBottomColor.Red, bodyBottomColor.Green, bodyBottomColor.Blue, auraAlpha),
                        New SKColor(bodyBottomColor.Red, bodyBottomColor.Green, bodyBottomColor.Blue, CByte(Math.Max(0, auraAlpha - 14)))
                    },
                    New Single() {0.0F, 0.5F, 1.0F},
                    SKShaderTileMode.Clamp)
                    ResetNavFxPaint()
                    _navFxPaint.Shader = auraShader
                    canvas.DrawPath(Me._navPocketPath, _navFxPaint)
                    ' The shader is detached before the Using block disposes it, so the shared
                    ' paint never holds a released shader.
                    _navFxPaint.Shader = Nothing
                End Using
            End If

            If glossAlpha > 0 Then
                Dim glossR As SKRect = rr
                ' The gloss covers the top 58 percent of the pocket: for a 24 px tall pocket it
                ' ends 13.92 px below the top.
                glossR.Bottom = rr.Top + rr.Height * 0.58F
                ' The gloss radius is 0.9 of the pocket radius, never below 1, and uses its own
                ' path so the main pocket path stays intact for the rim.
                FillNavPocketPath(Me._navPocketGlossPath, glossR, Math.Max(1.0F, rr_rad * 0.9F), kind)
                Using glossShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(glossR.Left, glossR.Top),
                    New SKPoint(glossR.Left, glossR.Bottom),
                    New SKColor() {New SKColor(glossColor.Red, glossColor.Green, glossColor.Blue, glossAlpha), New SKColor(glossColor.Red, glossColor.Green, glossColor.Blue, 0)},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    ResetNavFxPaint()
                    _navFxPaint.Shader = glossShader
                    canvas.DrawPath(Me._navPocketGlossPath, _navFxPaint)
                    _navFxPaint.Shader = Nothing
                End Using
            End If

            ' The rim is stroked on the shared pocket path after the fills, so it lies on top of
            ' them.
            If rimAlpha > 0 Then
                ResetNavStrokePaint()
                ' Stroke width follows the layout hairline but never goes below 1 px.
                _navStrokePaint.StrokeWidth = Math.Max(1.0F, lay.HairW)
                _navStrokePaint.Color = New SKColor(rimColor.Red, rimColor.Green, rimColor.Blue, rimAlpha)
                canvas.DrawPath(Me._navPocketPath, _navStrokePaint)
            End If

            ' Only Pressed gets an inner highlight, which adds a second edge inside the pocket.
            If st = DRAVOLIOVisualInteractionState.Pressed Then
                ' Inset is 1.05 times the scale, at least 1 px: 1.05 at scale 1, 2.1 at scale 2.
                Dim pressInset As Single = Math.Max(1.0F, 1.05F * env.Dpi)
                ' If the inset would collapse the rect, InsetRect returns the pocket unchanged;
                ' the radius shrinks by the inset, at least 1.
                FillNavPocketPath(Me._navPocketInnerPath, InsetRect(rr, pressInset), Math.Max(1.0F, rr_rad - pressInset), kind)
                ResetNavStrokePaint()
                _navStrokePaint.StrokeWidth = Math.Max(1.0F, lay.HairW * 0.9F)
                _navStrokePaint.Color = New SKColor(255, 255, 255, 12)
                canvas.DrawPath(Me._navPocketInnerPath, _navStrokePaint)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds path as one clockwise rounded rect; the radius is capped at half the shorter
        ''' side, so a 30 by 20 rect with radius 14 uses 10 and becomes a pill.
        ''' </summary>
        Private Shared Sub FillNavPocketPath(path As SKPath, r As SKRect, radiusPx As Single, kind As DRAVOLIOTabNavButtonKind)
            If path Is Nothing Then Return
            Dim pr As Single = Math.Min(radiusPx, Math.Min(r.Width, r.Height) * 0.5F)
            ' Reset clears the previous shape because these paths are reused for every button and
            ' frame.
            path.Reset()
            path.AddRoundRect(r, pr, pr, SKPathDirection.Clockwise)
        End Sub

        ''' <summary>
        ''' Chooses the chevron colour and glow strength from the button state, then insets the
        ''' pocket by the policy's glyph insets and draws the chevron there.
        ''' </summary>
        Private Sub DrawNavPocketGlyph(canvas As SKCanvas,
                                       pocketR As SKRect,
                                       kind As DRAVOLIOTabNavButtonKind,
                                       st As DRAVOLIOVisualInteractionState,
                                       isEnabled As Boolean,
                                       env As DRAVOLIOTabRenderEnv)

            Dim iconCol As SKColor = env.Tabs.Nav.IconColor
            ' Glow alpha is 18 for Normal; disabled uses 8, hover 24 and pressed 30.
            Dim glowAlpha As Byte = 18%

            ' Disabled is checked first, so a disabled button keeps its muted colour whatever its
            ' hover or press state.
            If Not isEnabled Then
                iconCol = Privarex.UI.Values.ColorMath.Mix(iconCol, env.Foundation.Semantics.Disabled, 0.46F)
                glowAlpha = 8%
            ElseIf st = DRAVOLIOVisualInteractionState.Hover Then
                iconCol = Privarex.UI.Values.ColorMath.Mix(iconCol, env.Foundation.Brand.BrandHighlight, 0.14F)
                glowAlpha = 24%
            ElseIf st = DRAVOLIOVisualInteractionState.Pressed Then
                iconCol = Privarex.UI.Values.ColorMath.Mix(iconCol, env.Foundation.Brand.BrandPrimaryStrong, 0.2F)
                glowAlpha = 30%
            End If

            Dim glyphR As SKRect = pocketR
            ' Horizontal and vertical insets differ, so the glyph box need not be square; the
            ' chevron is sized from the shorter side.
            glyphR.Inflate(-DRAVOLIOTabPremiumVisualPolicy.ResolveNavGlyphInsetX(env.Dpi), -DRAVOLIOTabPremiumVisualPolicy.ResolveNavGlyphInsetY(env.Dpi))
            glyphR = PixelSnap.SnapRectHalf(glyphR)

            DrawChevronGlyph(canvas, glyphR, kind, iconCol, st, isEnabled, glowAlpha, env)
        End Sub

        ''' <summary>
        ''' Strokes a chevron pointing left for LeftButton and right otherwise, as two cubic curves
        ''' meeting at the tip, drawn twice: a wider white glow stroke first, then the icon colour
        ''' on top.
        ''' </summary>
        Private Sub DrawChevronGlyph(canvas As SKCanvas,
                             r As SKRect,
                             kind As DRAVOLIOTabNavButtonKind,
                             iconCol As SKColor,
                             st As DRAVOLIOVisualInteractionState,
                             isEnabled As Boolean,
                             glowAlpha As Byte,
                             env As DRAVOLIOTabRenderEnv)

            If r.Width <= 1 OrElse r.Height <= 1 Then Return

            ' Stroke width is 1.75 times the scale with a floor of 1.55, then snapped to half a
            ' pixel.
            Dim strokeW As Single = PixelSnap.SnapHalf(Math.Max(1.55F, 1.75F * env.Dpi))
            Dim cx As Single = (r.Left + r.Right) * 0.5F
            Dim cy As Single = (r.Top + r.Bottom) * 0.5F

            ' Sizes derive from the shorter side: with minDim 20, halfX is 3, halfY 4 and
            ' cornerCut 3.6.
            Dim minDim As Single = Math.Min(r.Width, r.Height)
            Dim halfX As Single = minDim * 0.15F
            Dim halfY As Single = minDim * 0.2F
            Dim cornerCut As Single = minDim * 0.18F

            ' Pressing nudges the chevron towards the direction it points by 0.5 times the scale,
            ' at least 0.35 px.
            If st = DRAVOLIOVisualInteractionState.Pressed Then
                Dim pressNudge As Single = Math.Max(0.35F, 0.5F * env.Dpi)
                If kind = DRAVOLIOTabNavButtonKind.LeftButton Then
                    cx -= pressNudge
                ElseIf kind = DRAVOLIOTabNavButtonKind.RightButton Then
                    cx += pressNudge
                End If
            End If

            Dim p0 As SKPoint
            Dim pm As SKPoint
            Dim p2 As SKPoint
            Dim c0 As SKPoint
            Dim c1 As SKPoint
            Dim c2 As SKPoint
            Dim c3 As SKPoint

            ' For a left chevron with minDim 20, the ends sit at (cx+3, cy-4) and (cx+3, cy+4) and
            ' the tip at (cx-3, cy); c1 and c2 sit 3.6 px inside the tip, which rounds it.
            If kind = DRAVOLIOTabNavButtonKind.LeftButton Then
                p0 = New SKPoint(cx + halfX, cy - halfY)
                pm = New SKPoint(cx - halfX, cy)
                p2 = New SKPoint(cx + halfX, cy + halfY)

                c0 = New SKPoint(cx + halfX * 0.35F, cy - halfY * 0.72F)
                c1 = New SKPoint(cx - halfX + cornerCut, cy - cornerCut)
                c2 = New SKPoint(cx - halfX + cornerCut, cy + cornerCut)
                c3 = New SKPoint(cx + halfX * 0.35F, cy + halfY * 0.72F)
            Else
                p0 = New SKPoint(cx - halfX, cy - halfY)
                pm = New SKPoint(cx + halfX, cy)
                p2 = New SKPoint(cx - halfX, cy + halfY)

                c0 = New SKPoint(cx - halfX * 0.35F, cy - halfY * 0.72F)
                c1 = New SKPoint(cx + halfX - cornerCut, cy - cornerCut)
                c2 = New SKPoint(cx + halfX - cornerCut, cy + cornerCut)
                c3 = New SKPoint(cx - halfX * 0.35F, cy + halfY * 0.72F)
            End If

            ' The shared glyph path is reset so only this chevron is stroked.
            Me._navGlyphPath.Reset()
            Me._navGlyphPath.MoveTo(p0)
            Me._navGlyphPath.CubicTo(c0, c1, pm)
            ' Both segments share the tip point pm, giving one continuous open path that round
            ' joins and caps keep smooth.
            Me._navGlyphPath.CubicTo(c2, c3, p2)

            ResetNavStrokePaint()
            _navStrokePaint.StrokeCap = SKStrokeCap.Round
            _navStrokePaint.StrokeJoin = SKStrokeJoin.Round
            ' The glow is wider than the icon stroke by 0.7 times the scale, at least 0.55 px, so
            ' it shows as a halo around the final stroke.
            _navStrokePaint.StrokeWidth = strokeW + Math.Max(0.55F, 0.7F * env.Dpi)
            _navStrokePaint.Color = New SKColor(255, 255, 255, glowAlpha)
            canvas.DrawPath(Me._navGlyphPath, _navStrokePaint)

            ' The paint is reset again so nothing from the glow pass except the values set below
            ' carries into the icon pass.
            ResetNavStrokePaint()
            _navStrokePaint.StrokeCap = SKStrokeCap.Round
            _navStrokePaint.StrokeJoin = SKStrokeJoin.Round
            _navStrokePaint.StrokeWidth = strokeW
            _navStrokePaint.Color = iconCol
            canvas.DrawPath(Me._navGlyphPath, _navStrokePaint)
        End Sub

        ''' <summary>
        ''' Fades the viewport's left or right edge into the strip colour, only on a side where the
        ''' layout shows nav, to signal more tabs in that direction.
        ''' </summary>
        Private Sub DrawViewportEdgeFade(canvas As SKCanvas,
                                         lay As DRAVOLIOTabLayout.Metrics,
                                         env As DRAVOLIOTabRenderEnv)

            If lay.ViewportR.Width <= 1 OrElse lay.ViewportR.Height <= 1 Then Return

            ' The fade width comes from the policy and scales with viewport width; 2 px or less is
            ' not worth drawing.
            Dim fadeW As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveViewportFadeWidth(lay.ViewportR.Width, env.Dpi)
            If fadeW <= 2 Then Return

            ' Uses the same mix as a Normal nav pocket body, so the fade blends into the pocket
            ' next to it.
            Dim fadeBase As SKColor = Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.FillTop, env.Surface.SurfaceTop, 0.16F)
            ' Only alpha differs between the two stops: 90 at the edge and 0 inward.
            Dim fadeEdge As SKColor = WithAlpha(fadeBase, 90)
            Dim fadeTransparent As SKColor = WithAlpha(fadeBase, 0)

            If lay.ShowLeftNav Then
                ' The fade rect starts 1 px inside the viewport on the top, bottom and outer side,
                ' so it does not cover the plate rim.
                Dim leftFadeR As New SKRect(lay.ViewportR.Left + 1.0F,
                                            lay.ViewportR.Top + 1.0F,
                                            lay.ViewportR.Left + fadeW,
                                            lay.ViewportR.Bottom - 1.0F)

                ' The gradient runs left to right from opaque to clear, so the fade is strongest
                ' at the viewport's left edge.
                Using leftShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(leftFadeR.Left, leftFadeR.MidY),
                    New SKPoint(leftFadeR.Right, leftFadeR.MidY),
                    New SKColor() {fadeEdge, fadeTransparent},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    ResetEdgeFadePaint()
                    _edgeFadePaint.Shader = leftShader
                    canvas.DrawRect(leftFadeR, _edgeFadePaint)
                    ' Detached before disposal, as with the nav shaders.
                    _edgeFadePaint.Shader = Nothing
                End Using
            End If

            If lay.ShowRightNav Then
                ' Mirror of the left fade: it ends 1 px inside the right edge and runs clear to
                ' opaque.
                Dim rightFadeR As New SKRect(lay.ViewportR.Right - fadeW,
                                             lay.ViewportR.Top + 1.0F,
                                             lay.ViewportR.Right - 1.0F,
                                             lay.ViewportR.Bottom - 1.0F)

                Using rightShader As SKShader = SKShader.CreateLinearGradient(
                    New SKPoint(rightFadeR.Left, rightFadeR.MidY),
                    New SKPoint(rightFadeR.Right, rightFadeR.MidY),
                    New SKColor() {fadeTransparent, fadeEdge},
                    New Single() {0.0F, 1.0F},
                    SKShaderTileMode.Clamp)
                    ResetEdgeFadePaint()
                    _edgeFadePaint.Shader = rightShader
                    canvas.DrawRect(rightFadeR, _edgeFadePaint)
                    _edgeFadePaint.Shader = Nothing
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Paints the recessed plate behind the tabs: an inset rounded chip with a gradient body,
        ''' wash and inner gloss, then an idle rim.
        ''' </summary>
        Private Sub DrawViewportPlate(canvas As SKCanvas,
                                      lay As DRAVOLIOTabLayout.Metrics,
                                      contract As DRAVOLIOResolvedComponentContract,
                                      env As DRAVOLIOTabRenderEnv)

            If lay.ViewportR.Width <= 1 OrElse lay.ViewportR.Height <= 1 Then Return

            Dim plateR As SKRect = lay.ViewportR
            ' The plate is inset on all sides from the viewport by the policy inset and then
            ' snapped.
            Dim plateInset As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveViewportPlateInset(env.Dpi)
            plateR.Inflate(-plateInset, -plateInset)
            plateR = PixelSnap.SnapRectHalf(plateR)

            ' The radius comes from the component contract for this rect, scaled by the policy
            ' multiplier and passed through SafeRadius.
            Dim plateRadius As Single = PixelSnap.SafeRadius(DRAVOLIORadiusResolver.ResolveSurfacePx(contract, plateR, env.Dpi) * DRAVOLIOTabPremiumVisualPolicy.ResolveViewportRadiusMultiplier())

            ' Top, middle and bottom alphas are all 255, so the plate body is opaque and hides the
            ' strip under the viewport.
            Dim plateTop As SKColor = Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.FillTop, env.Surface.SurfaceTop, 0.12F)
            Dim plateBottom As SKColor = Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.FillBottom, env.Surface.SurfaceMid, 0.1F),
                         plateSpec As New DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec With {
                             .Top = plateTop,
                             .Bot = plateBottom,
                             .MidT = 0.555F,
                             .TopAlpha = 255,
                             .MidAlpha = 255,
                             .BotAlpha = 255
                         },
                         plateFxSpec As New DRAVOLIOVisualPrimitivesPainter.ChipFxSpec With {
                             .WashColor = Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.WashColor, env.Foundation.Brand.BrandHighlight, 0.04F),
                             .WashAlpha = 20,
                             .InnerGlossColor = SKColors.White,
                             .InnerGlossAlpha = 16,
                             .InnerGlossFadeT = 0.26F,
                             .InnerInsetMul = 0.03F,
                             .InnerRadMul = 0.98F
                         }

            ' The base is drawn before its effects so the wash and gloss overlay it.
            _p.DrawChipBaseNoShadow(canvas, env.ThemeContext, plateR, plateRadius, env.Dpi, plateSpec)
            _p.DrawChipFxSSOT(canvas, plateR, plateRadius, env.Dpi, plateSpec, plateFxSpec)
            ' The rim colour uses the same mix as the Normal nav pocket rim and the seams, so
            ' their edges match.
            DRAVOLIOSurfaceInteractionRing.DrawIdleRim(canvas,
                                                  plateR,
                                                  plateRadius,
                                                  Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Tabs.Item.BaseRim, 0.18F),
                                                  34%,
                                                  Math.Max(1.0F, lay.HairW),
                                                  env.Dpi,
                                                  0.0F,
                                                  DRAVOLIOVisualInteractionOverlayShape.Closed)
        End Sub

        ''' <summary>
        ''' Draws faint vertical lines just outside the viewport edges on each side that has a nav
        ''' rect, separating the tabs from the nav bays.
        ''' </summary>
        Private Sub DrawNavBaySeams(canvas As SKCanvas,
                                    lay As DRAVOLIOTabLayout.Metrics,
                                    env As DRAVOLIOTabRenderEnv)

            If Not lay.HasOverflow Then Return

            ' Seam alpha is 6, so the lines are only just visible.
            Dim seamA As Byte = 6%
            Dim seamCol As SKColor = Privarex.UI.Values.ColorMath.Mix(env.Tabs.Strip.RimColor, env.Tabs.Item.BaseRim, 0.18F)

            ResetSeamPaint()
            _seamPaint.Color = New SKColor(seamCol.Red, seamCol.Green, seamCol.Blue, seamA)
            _seamPaint.StrokeWidth = Math.Max(1.0F, lay.HairW)

            ' Seams are shortened at each end by 7 times the scale, never less than 7 px: at scale
            ' 2 they stop 14 px from the viewport top and bottom.
            Dim seamTop As Single = lay.ViewportR.Top + Math.Max(7.0F, 7.0F * env.Dpi)
            Dim seamBottom As Single = lay.ViewportR.Bottom - Math.Max(7.0F, 7.0F * env.Dpi)

            If Not lay.LeftNavR.IsEmpty Then
                ' The seam sits outside the viewport by half the scale, at least 1 px, so the
                ' plate rim and the seam do not overlap.
                Dim leftX As Single = lay.ViewportR.Left - Math.Max(1.0F, 0.5F * env.Dpi)
                canvas.DrawLine(leftX, seamTop, leftX, seamBottom, _seamPaint)
            End If

            If Not lay.RightNavR.IsEmpty Then
                ' Mirrors the left seam on the right side.
                Dim rightX As Single = lay.ViewportR.Right + Math.Max(1.0F, 0.5F * env.Dpi)
                canvas.DrawLine(rightX, seamTop, rightX, seamBottom, _seamPaint)
            End If
        End Sub

        ''' <summary>
        ''' Resets every fill paint setting used here to a known default, so state left by a
        ''' previous draw cannot leak into the next one.
        ''' </summary>
        Private Sub ResetNavFillPaint()
            _navFillPaint.Shader = Nothing
            _navFillPaint.ImageFilter = Nothing
            _navFillPaint.BlendMode = SKBlendMode.SrcOver
            _navFillPaint.Style = SKPaintStyle.Fill
            _navFillPaint.StrokeWidth = 0.0F
            _navFillPaint.StrokeCap = SKStrokeCap.Butt
            _navFillPaint.StrokeJoin = SKStrokeJoin.Miter
            _navFillPaint.Color = SKColors.Transparent
        End Sub

        ''' <summary>
        ''' Same reset for the effects paint; its colour defaults to white because the gradient
        ''' shaders set the visible colours.
        ''' </summary>
        Private Sub ResetNavFxPaint()
            _navFxPaint.Shader = Nothing
            _navFxPaint.ImageFilter = Nothing
            _navFxPaint.BlendMode = SKBlendMode.SrcOver
            _navFxPaint.Style = SKPaintStyle.Fill
            _navFxPaint.StrokeWidth = 0.0F
            _navFxPaint.StrokeCap = SKStrokeCap.Butt
            _navFxPaint.StrokeJoin = SKStrokeJoin.Miter
            _navFxPaint.Color = SKColors.White
        End Sub

        ''' <summary>
        ''' Stroke paint reset; the chevron and rim passes set cap, join, width and colour again
        ''' after calling it.
        ''' </summary>
        Private Sub ResetNavStrokePaint()
            _navStrokePaint.Shader = Nothing
            _navStrokePaint.ImageFilter = Nothing
            _navStrokePaint.BlendMode = SKBlendMode.SrcOver
            _navStrokePaint.Style = SKPaintStyle.Stroke
            _navStrokePaint.StrokeWidth = 1.0F
            _navStrokePaint.StrokeCap = SKStrokeCap.Butt
            _navStrokePaint.StrokeJoin = SKStrokeJoin.Miter
            _navStrokePaint.Color = SKColors.Transparent
        End Sub

        ''' <summary>
        ''' Edge fade paint reset; colour is white because the shader supplies the fade colours.
        ''' </summary>
        Private Sub ResetEdgeFadePaint()
            _edgeFadePaint.Shader = Nothing
            _edgeFadePaint.ImageFilter = Nothing
            _edgeFadePaint.BlendMode = SKBlendMode.SrcOver
            _edgeFadePaint.Style = SKPaintStyle.Fill
            _edgeFadePaint.StrokeWidth = 0.0F
            _edgeFadePaint.Color = SKColors.White
        End Sub

        ''' <summary>
        ''' Seam paint reset; the stroke width is set by DrawNavBaySeams after this call.
        ''' </summary>
        Private Sub ResetSeamPaint()
            _seamPaint.Shader = Nothing
            _seamPaint.ImageFilter = Nothing
            _seamPaint.BlendMode = SKBlendMode.SrcOver
            _seamPaint.Style = SKPaintStyle.Stroke
            _seamPaint.StrokeCap = SKStrokeCap.Butt
            _seamPaint.StrokeJoin = SKStrokeJoin.Miter
            _seamPaint.Color = SKColors.Transparent
        End Sub

        ''' <summary>
        ''' Overlap of two rects, or SKRect.Empty when they only touch or do not meet, so callers
        ''' can test size to skip invisible items.
        ''' </summary>
        Private Shared Function IntersectRect(a As SKRect, b As SKRect) As SKRect
            Dim l As Single = Math.Max(a.Left, b.Left)
            Dim t As Single = Math.Max(a.Top, b.Top)
            Dim r As Single = Math.Min(a.Right, b.Right)
            Dim bt As Single = Math.Min(a.Bottom, b.Bottom)
            If r <= l OrElse bt <= t Then Return SKRect.Empty
            Return New SKRect(l, t, r, bt)
        End Function

        ''' <summary>
        ''' Keeps the colour channels and replaces only the alpha.
        ''' </summary>
        Private Shared Function WithAlpha(c As SKColor, a As Byte) As SKColor
            Return New SKColor(c.Red, c.Green, c.Blue, a)
        End Function

        ''' <summary>
        ''' Shrinks r on all sides and snaps it; if the inset would leave no area it returns r
        ''' itself, unsnapped.
        ''' </summary>
        Private Shared Function InsetRect(r As SKRect, inset As Single) As SKRect
            Dim result As SKRect = r
            result.Inflate(-inset, -inset)
            If result.Width <= 0 OrElse result.Height <= 0 Then Return r
            Return PixelSnap.SnapRectHalf(result)
        End Function

    End Class

End Namespace
