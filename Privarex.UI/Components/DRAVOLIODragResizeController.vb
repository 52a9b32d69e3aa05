' Renders themed push buttons with SkiaSharp and supplies the pointer math and drag state used by
' resizable splitters. ButtonVisualPolicy combines a surface policy and a content policy into one
' set of colors, overlay and offsets, and falls back to a transparent look when context is
' missing. UnifiedButtonRenderer.Draw snaps the button rect, resolves a render spec, then paints
' shadow, chrome, interaction overlay and finally the icon and ellipsized text, reusing paints and
' text widths through a RenderResources cache the caller owns. DRAVOLIOResizeInteractionPolicy
' normalizes dip values and grip hit areas and keeps one Shared flag for the horizontal resize
' cursor. DRAVOLIODragResizeController holds the start values of a single drag and runs each
' pointer move through that policy, in the order Begin, any number of Update calls, then EndDrag
' or Cancel.
Option Strict On
Option Explicit On
Imports System.Collections.Generic
Imports System.Linq
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Rendering
Imports Privarex.UI.Controls
Imports Privarex.UI.Values.DRAVOLIOTypography

Namespace Components

    ''' <summary>
    ''' Static-only helper; the private constructor blocks instances and Resolve is the single entry
    ''' point.
    ''' </summary>
    Friend NotInheritable Class ButtonVisualPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Aggregated output of the surface and content policies; every field has a defined value
        ''' even on the fallback path.
        ''' </summary>
        Friend Structure ButtonVisualResult
            Friend Surface As DRAVOLIOButtonSurfaceTheme
            Friend TextColor As SKColor
            Friend IconColor As SKColor
            Friend Overlay As DRAVOLIOVisualInteractionOverlaySpec
            Friend ShadowRect As SKRect
            Friend ContentOffsetY As Single
        End Structure

        ''' <summary>
        ''' Returns the fallback result unchanged when ctx, contract or ctx.Theme is Nothing.
        ''' AssertConsumable runs before the theme check, so it is called whenever both ctx and
        ''' contract are present. The surface policy must run first because its resolved interaction
        ''' state is an input to the content policy.
        ''' </summary>
        Friend Shared Function Resolve(
            ctx As DRAVOLIOThemeContext,
            personality As DRAVOLIOButtonPersonality,
            intent As DRAVOLIOButtonIntent,
            isDefault As Boolean,
            state As DRAVOLIOButtonState,
            contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract,
            isSelected As Boolean,
            baseRect As SKRect,
            dpi As Single
        ) As ButtonVisualResult

            ' The fallback is built first and then overwritten field by field, so every early
            ' return gets transparent surface and colors, an empty overlay, a shadow rect equal to
            ' baseRect and a zero content offset.
            Dim fallback = CreateFallback(baseRect)
            If ctx Is Nothing OrElse contract Is Nothing Then Return fallback

            contract.AssertConsumable()
            If ctx.Theme Is Nothing Then Return fallback

            Dim surfaceResult = ButtonSurfacePolicy.Resolve(ctx, personality, intent, isDefault, state, contract, isSelected, baseRect, dpi)
            Dim contentResult = ButtonContentPolicy.Resolve(ctx, personality, intent, surfaceResult.DRAVOLIOVisualInteractionState, dpi)

            fallback.Surface = surfaceResult.Surface
            fallback.TextColor = contentResult.TextColor
            fallback.IconColor = contentResult.IconColor
            fallback.Overlay = surfaceResult.Overlay
            fallback.ShadowRect = surfaceResult.ShadowRect
            fallback.ContentOffsetY = contentResult.ContentOffsetY
            Return fallback
        End Function

        ''' <summary>
        ''' Shadow rect equals baseRect, so a caller drawing the fallback shadow lands exactly under
        ''' the button.
        ''' </summary>
        Private Shared Function CreateFallback(baseRect As SKRect) As ButtonVisualResult
            Return New ButtonVisualResult With {
                .Surface = ButtonPolicyDefaults.TransparentSurface(),
                .TextColor = SKColors.Transparent,
                .IconColor = SKColors.Transparent,
                .Overlay = ButtonPolicyDefaults.EmptyOverlaySpec(),
                .ShadowRect = baseRect,
                .ContentOffsetY = 0
            }
        End Function

    End Class

End Namespace


Namespace Components

    ''' <summary>
    ''' Static-only renderer; all per-window mutable state lives in the RenderResources instance
    ''' passed into Draw.
    ''' </summary>
    Friend NotInheritable Class UnifiedButtonRenderer

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Holds the two lookup caches used while drawing buttons; the caller keeps one instance
        ''' alive across paints so entries can be reused.
        ''' </summary>
        Friend NotInheritable Class RenderResources
            Implements IDisposable

            ''' <summary>
            ''' Upper bound for MeasureCache; MeasureTextCached clears the whole dictionary once it
            ''' reaches this count, so it never holds more than 256 widths.
            ''' </summary>
            Friend Const MeasureCacheLimit As Integer = 256

            Public ReadOnly MetricsCache As New Dictionary(Of PaintKey, PaintCacheEntry)()
            Public ReadOnly MeasureCache As New Dictionary(Of String, Single)()

            Private _disposed As Boolean

            ''' <summary>
            ''' Idempotent: only the first call clears the dictionaries, and later calls return at
            ''' once.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                If _disposed Then Return
                _disposed = True
                MetricsCache.Clear()
                MeasureCache.Clear()
            End Sub

        End Class

#Region "Cache structs"
        ''' <summary>
        ''' Cache key for paint entries: text style, exact ARGB color and DPI scaled by 100, so the
        ''' same style in two colors gets two entries.
        ''' </summary>
        Friend Structure PaintKey
            Public ReadOnly StyleId As Integer
            Public ReadOnly ColorArgb As UInteger
            ''' <summary>
            ''' DPI rounded to hundredths by CInt; for example 1.25 gives 125 and 1.254 also gives
            ''' 125, so those two scales share an entry.
            ''' </summary>
            Public ReadOnly Dpi100 As Integer

            Friend Sub New(styleId As Integer, color As SKColor, dpi As Single)
                Me.StyleId = styleId
                ColorArgb = PackColorArgb(color)
                Dpi100 = CInt(dpi * 100.0F)
            End Sub

            ''' <summary>
            ''' Packs the four 8-bit channels into one 32-bit value, alpha in the top byte: alpha
            ''' 255, red 16, green 32, blue 48 gives &amp;HFF102030.
            ''' </summary>
            Private Shared Function PackColorArgb(c As SKColor) As UInteger
                Return (CUInt(c.Alpha) << 24) Or (CUInt(c.Red) << 16) Or (CUInt(c.Green) << 8) Or CUInt(c.Blue)
            End Function

        End Structure

        ''' <summary>
        ''' Mutable cache slot; Paint is replaced on every lookup while Metrics survive as long as
        ''' the typeface key stays the same.
        ''' </summary>
        Friend NotInheritable Class PaintCacheEntry
            Friend Property Paint As SKPaint
            Friend Property Metrics As SKFontMetrics
            ''' <summary>
            ''' Marks Metrics as filled in, because SKFontMetrics is a structure and has no Nothing
            ''' state to test.
            ''' </summary>
            Friend Property HasMetrics As Boolean
            ''' <summary>
            ''' Typeface identity from SafeTypefaceKey, compared on lookup to decide whether cached
            ''' metrics are still valid.
            ''' </summary>
            Friend Property TypefaceKey As String
        End Class

#End Region

        ''' <summary>
        ''' Always asks Typography for a fresh paint, then looks up the slot for style, color and
        ''' DPI. If the slot exists and its typeface key matches, it swaps in the new paint and
        ''' keeps the cached metrics. Otherwise it stores a new entry without metrics, which
        ''' overwrites any stale one. Returns Nothing when ctx, Typography, res or the created paint
        ''' is missing.
        ''' </summary>
        Private Shared Function GetPaintEntry(ctx As DRAVOLIOThemeContext, style As DRAVOLIOTextStyle, color As SKColor, dpi As Single,
                                              res As RenderResources) As PaintCacheEntry
            If ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse res Is Nothing Then Return Nothing

            Dim create = ctx.Typography.CreatePaint(style, color)
            If create Is Nothing Then Return Nothing

            Dim key As New PaintKey(CInt(style), color, dpi)
            Dim existing As PaintCacheEntry = Nothing
            If res.MetricsCache.TryGetValue(key, existing) AndAlso
               existing IsNot Nothing AndAlso
               String.Equals(existing.TypefaceKey, SafeTypefaceKey(create), StringComparison.Ordinal) Then
                existing.Paint = create
                Return existing
            End If

            Dim entry As New PaintCacheEntry() With {
                .Paint = create,
                .HasMetrics = False,
                .TypefaceKey = SafeTypefaceKey(create)
            }
            res.MetricsCache(key) = entry
            Return entry
        End Function

        ''' <summary>
        ''' Lazily fills the metrics on first use; DrawContent calls it only when HasMetrics is
        ''' False.
        ''' </summary>
        Private Shared Function CacheMetrics(entry As PaintCacheEntry) As SKFontMetrics
            entry.Metrics = entry.Paint.FontMetrics
            entry.HasMetrics = True
            Return entry.Metrics
        End Function

        ''' <summary>
        ''' Builds a culture-invariant text identity from family, weight, width and slant. Distinct
        ''' markers for a missing paint or typeface keep those cases from colliding with real fonts.
        ''' </summary>
        Private Shared Function SafeTypefaceKey(p As SKPaint) As String
            If p Is Nothing Then Return "paint:null"

            Dim tf = p.Typeface
            If tf Is Nothing Then Return "typeface:null"

            Return "typeface:" & tf.FamilyName & "|" &
                tf.FontWeight.ToString(Globalization.CultureInfo.InvariantCulture) & "|" &
                tf.FontWidth.ToString(Globalization.CultureInfo.InvariantCulture) & "|" &
                tf.FontSlant.ToString()
        End Function

        ''' <summary>
        ''' res must not be Nothing; callers check it first. The key joins typeface, text size
        ''' rounded to three decimals and the string, so 13.3333 and 13.3334 share a width. Empty
        ''' text and a missing paint measure as 0 and are never cached.
        ''' </summary>
        Private Shared Function MeasureTextCached(p As SKPaint, typefaceKey As String, s As String, res As RenderResources) As Single
            If String.IsNullOrEmpty(s) OrElse p Is Nothing Then Return 0

            Dim key = typefaceKey & "|" & p.TextSize.ToString("0.###", Globalization.CultureInfo.InvariantCulture) & "|" & s
            Dim width As Single
            If res.MeasureCache.TryGetValue(key, width) Then Return width

            width = TextRendering.DRAVOLIOShapedText.MeasureWidth(s, p)
            ' Eviction is all-or-nothing: reaching the limit empties the cache before the new
            ' width is added.
            If res.MeasureCache.Count >= RenderResources.MeasureCacheLimit Then res.MeasureCache.Clear()
            res.MeasureCache(key) = width
            Return width
        End Function

        ''' <summary>
        ''' Returns the text unchanged when it fits, an empty string when even the ellipsis alone
        ''' does not fit or maxWidth is not positive, otherwise the longest prefix that still fits
        ''' with the ellipsis appended.
        ''' </summary>
        Private Shared Function FitTextToWidth(text As String, maxWidth As Single, p As SKPaint, typefaceKey As String,
                                               res As RenderResources) As String
            Dim value = If(text, String.Empty)
            If value.Length = 0 Then Return String.Empty
            If p Is Nothing OrElse res Is Nothing Then Return value
            If maxWidth <= 0 Then Return String.Empty
            If MeasureTextCached(p, typefaceKey, value, res) <= maxWidth Then Return value

            Dim ellipsisWidth = MeasureTextCached(p, typefaceKey, "…", res)
            If ellipsisWidth > maxWidth Then Return String.Empty

            ' Binary search over prefix length; lo is always a length known to fit (0 at the
            ' start) and hi the largest length still possible.
            Dim lo = 0, hi = value.Length
            While lo < hi
                ' Uses the upper midpoint so that lo = mid always moves forward; for lo 3 and hi
                ' 4, mid is 4, not 3, and the loop cannot stall.
                Dim mid = lo + (hi - lo + 1) \ 2
                ' Trailing spaces are trimmed before the ellipsis, so "Save all" cut at 5 becomes
                ' "Save…" rather than "Save …".
                Dim candidate = value.Substring(0, mid).TrimEnd() & "…"
                If MeasureTextCached(p, typefaceKey, candidate, res) <= maxWidth Then
                    lo = mid
                Else
                    hi = mid - 1
                End If
            End While

            ' No prefix fits beside the ellipsis, but the earlier check showed the ellipsis alone
            ' fits, so it is drawn on its own.
            If lo <= 0 Then Return "…"
            Return value.Substring(0, lo).TrimEnd() & "…"
        End Function

        ''' <summary>
        ''' Returns lo when lo exceeds hi, because the lower bound is tested first; DrawContent
        ''' relies on this when the content is wider than the space.
        ''' </summary>
        Private Shared Function Clamp(v As Single, lo As Single, hi As Single) As Single
            If v < lo Then Return lo
            If v > hi Then Return hi
            Return v
        End Function

        ''' <summary>
        ''' Plain ASCII is drawn directly through the canvas; anything else goes through shaped
        ''' drawing so scripts and right-to-left text are laid out correctly.
        ''' </summary>
        Private Shared Sub DrawResolvedButtonText(canvas As SKCanvas, text As String, x As Single, baselineY As Single, paint As SKPaint)
            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then Return
            If IsSimpleLeftToRightText(text) Then
                canvas.DrawText(text, x, baselineY, paint)
            Else
                TextRendering.DRAVOLIOShapedText.Draw(canvas, text, x, baselineY, paint)
            End If
        End Sub

        ''' <summary>
        ''' True only for non-RTL text whose characters are all at or below &amp;H7E; any accented
        ''' letter, symbol or emoji sends the text down the shaped path.
        ''' </summary>
        Private Shared Function IsSimpleLeftToRightText(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return True
            If TextRendering.DRAVOLIOShapedText.IsRtl(text) Then Return False
            For Each ch In text
                Dim code = AscW(ch)
                If code < 0 OrElse code > &H7E Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Lays out and draws the optional icon and the fitted label inside the padded button box.
        ''' Icon size and gap are fixed dip values scaled by dpi. The text is fitted first, then
        ''' measured, so every later position uses the width of the ellipsized string.
        ''' </summary>
        Private Shared Sub DrawContent(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, baseRect As SKRect, contentOffsetY As Single,
                                       interactionState As Privarex.UI.Architecture.DRAVOLIOInteractionState, text As String, textColor As SKColor, iconColor As SKColor,
                                       drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
                                       drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor),
                                       iconPlacement As DRAVOLIOButtonIconPlacement,
                                       dpi As Single, res As RenderResources)

            Dim horizontalPadding = 14.0F * dpi
            ' At dpi 1 this gives 4.9 px padding above and below; with 14 px on each side, a 100
            ' by 32 rect leaves a 72 by 22.2 content box.
            Dim verticalPadding = Math.Max(2.0F * dpi, 4.9F * dpi)
            Dim iconSize = 17.0F * dpi
            Dim iconTextGap = 9.0F * dpi
            Dim value = If(text, String.Empty)

            Dim entry = GetPaintEntry(ctx, DRAVOLIOTextStyle.Button, textColor, dpi, res)
            Dim p = If(entry Is Nothing, Nothing, entry.Paint)
            If p Is Nothing Then Return

            Dim m = If(entry.HasMetrics, entry.Metrics, CacheMetrics(entry))
            Dim hasIcon = drawIcon IsNot Nothing OrElse drawIconEmphasis IsNot Nothing
            Dim horizontalIconLayout = iconPlacement = DRAVOLIOButtonIconPlacement.Left OrElse iconPlacement = DRAVOLIOButtonIconPlacement.Right
            Dim left = baseRect.Left + horizontalPadding
            Dim right = baseRect.Right - horizontalPadding
            Dim top = baseRect.Top + verticalPadding
            Dim bottom = baseRect.Bottom - verticalPadding
            ' Rects too small to hold the padding draw nothing at all.
            If right <= left OrElse bottom <= top Then Return

            Dim innerWidth = Math.Max(0.0F, right - left)
            Dim maxTextWidth = innerWidth
            ' A left or right icon takes icon width plus a gap from the text budget; in the 72 px
            ' example the text gets 72 - 17 - 9 = 46 px, and the gap is dropped when there is no
            ' label.
            If hasIcon AndAlso horizontalIconLayout Then
                maxTextWidth = Math.Max(0.0F, innerWidth - iconSize - If(String.IsNullOrEmpty(value), 0.0F, iconTextGap))
            End If

            value = FitTextToWidth(value, maxTextWidth, p, entry.TypefaceKey, res)

            Dim textWidth = MeasureTextCached(p, entry.TypefaceKey, value, res)
            ' Ascent is negative in font metrics, so both values are taken as magnitudes; ascent
            ' -12 and descent 3 give a text height of 15.
            Dim textHeight = Math.Abs(m.Ascent) + Math.Abs(m.Descent)
            Dim contentWidth As Single
            Dim contentHeight As Single
            ' Horizontal layouts add widths and take the taller of icon and text; top and bottom
            ' layouts take the wider and stack the heights, leaving out the gap when one part is
            ' empty.
            If hasIcon Then
                If horizontalIconLayout Then
                    contentWidth = iconSize + If(textWidth > 0.0F, iconTextGap + textWidth, 0.0F)
                    contentHeight = Math.Max(iconSize, textHeight)
                Else
                    contentWidth = Math.Max(iconSize, textWidth)
                    contentHeight = iconSize + If(textHeight > 0.0F, iconTextGap + textHeight, 0.0F)
                End If
            Else
                contentWidth = textWidth
                contentHeight = textHeight
            End If
            contentWidth = Math.Min(contentWidth, innerWidth)
            ' Centers the content block on the rect, then clamps it into the padded box so a block
            ' wider than its space starts at the left padding edge.
            Dim contentLeft = Privarex.UI.General.PixelSnap.SnapHalf(Clamp(baseRect.MidX - contentWidth / 2.0F, left, right - contentWidth))
            Dim contentTop = Privarex.UI.General.PixelSnap.SnapHalf(Clamp(baseRect.MidY - contentHeight / 2.0F + contentOffsetY, top, bottom - contentHeight))

            Dim resolvedIcon = drawIcon
            ' Hover, press and similar interactive states prefer the emphasis icon and fall back
            ' to the normal one when no emphasis delegate was given.
            If Privarex.UI.Components.ButtonPolicyDefaults.IsInteractive(interactionState) Then resolvedIcon = If(drawIconEmphasis, drawIcon)

            Dim textX = contentLeft
            Dim textCenterY = contentTop + contentHeight / 2.0F
            Dim iconRectForDraw = SKRect.Empty

            ' Clips to the padded box so an icon or glyph overhang never paints over the chrome
            ' edge; Save and Restore sit in Try/Finally so the clip is undone even if a delegate
            ' throws.
            Dim contentClip As New SKRect(left, top, right, bottom)
            canvas.Save()
            Try
                canvas.ClipRect(contentClip, SKClipOperation.Intersect, True)
                If hasIcon Then
                    If horizontalIconLayout Then
                        ' Side icons center on the rect middle plus the content offset, nudged up
                        ' a tenth of a dip, rather than on contentTop.
                        Dim centerY = baseRect.MidY + -0.1F * dpi + contentOffsetY

                        If iconPlacement = DRAVOLIOButtonIconPlacement.Left Then
                            iconRectForDraw = New SKRect(contentLeft, centerY - iconSize / 2.0F, contentLeft + iconSize, centerY + iconSize / 2.0F)
                            textX = iconRectForDraw.Right + If(textWidth > 0.0F, iconTextGap, 0.0F)
                        Else
                            textX = contentLeft
                            iconRectForDraw = New SKRect(contentLeft + textWidth + If(textWidth > 0.0F, iconTextGap, 0.0F), centerY - iconSize / 2.0F, contentLeft + textWidth + If(textWidth > 0.0F, iconTextGap, 0.0F) + iconSize, centerY + iconSize / 2.0F)
                        End If
                    Else
                        ' Stacked layouts center both icon and text on the rect middle, not on the
                        ' clamped contentLeft.
                        Dim iconCenterX = baseRect.MidX
                        Dim iconLeft = iconCenterX - iconSize / 2.0F
                        If iconPlacement = DRAVOLIOButtonIconPlacement.Top Then
                            iconRectForDraw = New SKRect(iconLeft, contentTop, iconLeft + iconSize, contentTop + iconSize)
                            textCenterY = iconRectForDraw.Bottom + If(textHeight > 0.0F, iconTextGap, 0.0F) + textHeight / 2.0F
                        Else
                            textCenterY = contentTop + textHeight / 2.0F
                            iconRectForDraw = New SKRect(iconLeft, contentTop + textHeight + If(textHeight > 0.0F, iconTextGap, 0.0F), iconLeft + iconSize, contentTop + textHeight + If(textHeight > 0.0F, iconTextGap, 0.0F) + iconSize)
                        End If
                        textX = baseRect.MidX - textWidth / 2.0F
                    End If

                    If resolvedIcon IsNot Nothing Then
                        resolvedIcon(canvas, PixelSnap.SnapRectHalf(iconRectForDraw), dpi, iconColor)
                    End If
                End If

                If textWidth > 0.0F Then
                    ' Centers the glyph box on textCenterY: with ascent -12, descent 3 and a
                    ' center of 16, the baseline is 16 + 4.5 = 20.5, less a 0.15 dip nudge, then
                    ' snapped.
                    Dim baselineY = Privarex.UI.General.PixelSnap.SnapHalf(textCenterY - (m.Ascent + m.Descent) / 2.0F + -0.15F * dpi)
                    DrawResolvedButtonText(canvas, value, Privarex.UI.General.PixelSnap.SnapHalf(textX), baselineY, p)
                End If
            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' Paints one button in back-to-front order: shadow, chrome, interaction overlay, then
        ''' content, so text and icon stay above the overlay. Missing canvas, context, painters,
        ''' resources or theme, or a rect 1 px or smaller, skip drawing silently; a missing contract
        ''' throws instead.
        ''' </summary>
        Friend Shared Sub Draw(canvas As SKCanvas, ctx As DRAVOLIOThemeContext,
                               primitives As DRAVOLIOVisualPrimitivesPainter,
                               shadow As DRAVOLIOShadowPainter,
                               rPx As SKRect, personality As DRAVOLIOButtonPersonality, text As String,
                               state As DRAVOLIOButtonState, contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract, isSelected As Boolean,
                               isDefault As Boolean, intent As DRAVOLIOButtonIntent,
                               drawIcon As Action(Of SKCanvas, SKRect, Single, SKColor),
                               drawIconEmphasis As Action(Of SKCanvas, SKRect, Single, SKColor),
                               iconPlacement As DRAVOLIOButtonIconPlacement,
                               dpi As Single, res As RenderResources)


            If canvas Is Nothing OrElse ctx Is Nothing OrElse primitives Is Nothing OrElse shadow Is Nothing OrElse res Is Nothing Then Return
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            If rPx.Width <= 1.0F OrElse rPx.Height <= 1.0F Then Return

            ' The scope must allow at least one of the six button layers before anything is
            ' painted.
            CreateDrawScope(contract).RequireAnyLayer(New Architecture.DRAVOLIORenderLayer() {
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Hover,
                Architecture.DRAVOLIORenderLayer.Pressed,
                Architecture.DRAVOLIORenderLayer.Focus
            })

            ' Sanitized before any metric is built so snapping and padding never work with a zero
            ' or invalid scale.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim theme = ctx.Theme
            If theme Is Nothing Then Return

            Dim interactionMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            ' The base rect is snapped with the interaction ring metrics so chrome, overlay and
            ' content all share one pixel-aligned rect.
            Dim snappedBaseRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(rPx, interactionMetrics)
            If Not PixelSnap.HasArea(snappedBaseRect, 1.0F) Then Return

            Dim rs = DRAVOLIOButtonStateResolver.ResolveRenderSpec(ctx, personality, intent, isDefault, state, contract, isSelected, snappedBaseRect, dpi)

            shadow.DrawLayeredShadow(canvas, rs.ShadowRect, contract, dpi, DRAVOLIOAppThemeContracts.Foundation(theme).Surface)

            Dim chromeSpec = DRAVOLIOVisualPrimitivesPainter.BuildButtonChromeSpec(rs.Surface)
            primitives.DrawButtonChrome(canvas, ctx, snappedBaseRect, dpi, contract, chromeSpec)

            ' The overlay is drawn only in a non-idle interaction state and only when the spec
            ' turns on its fill or its ring.
            If rs.DRAVOLIOVisualInteractionState <> Architecture.DRAVOLIOInteractionState.None Then
                If rs.Overlay.FillEnabled OrElse rs.Overlay.RingEnabled Then DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, snappedBaseRect, contract, rs.Overlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
            End If

            DrawContent(canvas, ctx, snappedBaseRect, rs.ContentOffsetY, rs.DRAVOLIOVisualInteractionState, text, rs.TextColor, rs.IconColor,
                        drawIcon, drawIconEmphasis, iconPlacement, dpi, res)
        End Sub

        ''' <summary>
        ''' Creates the contract render scope for DRAVOLIOButton under this renderer's name with the
        ''' six layers it may draw; Draw uses it only to check those layers.
        ''' </summary>
        Private Shared Function CreateDrawScope(contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract) As Privarex.UI.Architecture.DRAVOLIOContractRenderScope
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            Return Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(
                Of DRAVOLIOButton)(
                NameOf(UnifiedButtonRenderer),
                contract,
                New Architecture.DRAVOLIORenderLayer() {
                Architecture.DRAVOLIORenderLayer.Surface,
                Architecture.DRAVOLIORenderLayer.Shadow,
                Architecture.DRAVOLIORenderLayer.Text,
                Architecture.DRAVOLIORenderLayer.Hover,
                Architecture.DRAVOLIORenderLayer.Pressed,
                Architecture.DRAVOLIORenderLayer.Focus})
        End Function

    End Class

End Namespace

Namespace Components

    ''' <summary>
    ''' Reusable pointer math for resize splitter controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResizeInteractionPolicy

        ''' <summary>
        ''' Smallest size in dip that any normalized minimum, width or clamp may return.
        ''' </summary>
        Friend Const DefaultMinimumDip As Single = 24.0F
        ''' <summary>
        ''' Ceiling for maximums and widths; also the maximum a drag controller starts with.
        ''' </summary>
        Friend Const DefaultMaximumDip As Single = 32768.0F
        Friend Const DefaultGripHalfWidthDip As Single = 4.0F
        ''' <summary>
        ''' Moves smaller than this dip distance are not reported by HasMeaningfulWidthChange, which
        ''' keeps sub-pixel jitter from triggering relayout.
        ''' </summary>
        Friend Const WidthChangeEpsilonDip As Single = 0.05F
        Friend Const RatioChangeEpsilon As Single = 0.0005F

        ''' <summary>
        ''' Values beyond plus or minus this magnitude, infinities included, are treated as invalid
        ''' input, the same as NaN.
        ''' </summary>
        Private Const InvalidMagnitudeLimit As Single = 100000000.0F
        ''' <summary>
        ''' Shared by every caller in the application, so one splitter turning the cursor on is seen
        ''' by all hosts that sync against it.
        ''' </summary>
        Private Shared _horizontalResizeCursorActive As Boolean

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Zero, negative, NaN or out-of-range scales become 1, so pixel and dip conversions never
        ''' divide by zero.
        ''' </summary>
        Friend Shared Function SafeDpi(dpi As Single) As Single
            If IsInvalidSingle(dpi) OrElse dpi <= 0.0F Then Return 1.0F
            Return dpi
        End Function

        ''' <summary>
        ''' Invalid or non-positive values yield the fallback, and anything under 24 is raised to
        ''' 24. An invalid or non-positive fallback becomes 24, while a positive fallback below 24
        ''' is returned as it is.
        ''' </summary>
        Friend Shared Function NormalizeMinimumDip(value As Single, Optional fallbackDip As Single = DefaultMinimumDip) As Single
            Dim fallback = fallbackDip
            If IsInvalidSingle(fallback) OrElse fallback <= 0.0F Then fallback = DefaultMinimumDip

            If IsInvalidSingle(value) OrElse value <= 0.0F Then Return fallback
            If value < DefaultMinimumDip Then Return DefaultMinimumDip
            Return value
        End Function

        ''' <summary>
        ''' Invalid or non-positive means no limit (32768); 10 becomes 24 and 50000 becomes 32768.
        ''' </summary>
        Friend Shared Function NormalizeMaximumDip(value As Single) As Single
            If IsInvalidSingle(value) OrElse value <= 0.0F Then Return DefaultMaximumDip
            If value < DefaultMinimumDip Then Return DefaultMinimumDip
            If value > DefaultMaximumDip Then Return DefaultMaximumDip
            Return value
        End Function

        ''' <summary>
        ''' An invalid width first takes fallbackDip (120 by default), then the normalized minimum
        ''' if that is also invalid, and the result is held between the minimum and 32768.
        ''' </summary>
        Friend Shared Function NormalizeWidthDip(value As Single, minDip As Single, Optional fallbackDip As Single = 120.0F) As Single
            Dim minimum = NormalizeMinimumDip(minDip, DefaultMinimumDip)
            Dim width = value
            If IsInvalidSingle(width) OrElse width <= 0.0F Then width = fallbackDip
            If IsInvalidSingle(width) OrElse width <= 0.0F Then width = minimum
            If width < minimum Then Return minimum
            If width > DefaultMaximumDip Then Return DefaultMaximumDip
            Return width
        End Function

        ''' <summary>
        ''' A maximum below the minimum is raised to it, so the result is always within range; NaN
        ''' input returns the minimum.
        ''' </summary>
        Friend Shared Function ClampDip(value As Single, minDip As Single, maxDip As Single) As Single
            Dim minimum = NormalizeMinimumDip(minDip, DefaultMinimumDip)
            Dim maximum = NormalizeMaximumDip(maxDip)
            If maximum < minimum Then maximum = minimum

            Dim safeValue = value
            If IsInvalidSingle(safeValue) Then safeValue = minimum
            If safeValue < minimum Then safeValue = minimum
            If safeValue > maximum Then safeValue = maximum
            Return safeValue
        End Function

        ''' <summary>
        ''' Converts pointer travel in pixels to dip and adds it to the start value. From 200 dip, a
        ''' pointer moving from 100 to 160 px at dpi 1.5 gives 240 dip, or 160 dip with a negative
        ''' direction sign, before clamping.
        ''' </summary>
        Friend Shared Function ComputeHorizontalDip(startValueDip As Single,
                                                     startPointerXPx As Single,
                                                     currentPointerXPx As Single,
                                                     dpi As Single,
                                                     minValueDip As Single,
                                                     maxValueDip As Single,
                                                     Optional directionSign As Single = 1.0F) As Single
            Dim safeDpi = DRAVOLIOResizeInteractionPolicy.SafeDpi(dpi)
            ' Any negative sign counts as -1 and everything else, zero included, as +1, so the
            ' sign can only reverse travel, never scale it.
            Dim safeDirection = If(directionSign < 0.0F, -1.0F, 1.0F)
            Dim deltaDip = (currentPointerXPx - startPointerXPx) / safeDpi * safeDirection
            Return ClampDip(startValueDip + deltaDip, minValueDip, maxValueDip)
        End Function

        Friend Shared Function HasMeaningfulWidthChange(currentDip As Single, nextDip As Single) As Boolean
            Return AbsoluteDifference(currentDip, nextDip) >= WidthChangeEpsilonDip
        End Function

        Friend Shared Function HasMeaningfulRatioChange(currentRatio As Single, nextRatio As Single) As Boolean
            Return AbsoluteDifference(currentRatio, nextRatio) >= RatioChangeEpsilon
        End Function

        Friend Shared Function AbsoluteDifference(first As Single, second As Single) As Single
            Dim delta = first - second
            If delta < 0.0F Then Return -delta
            Return delta
        End Function

        ''' <summary>
        ''' Builds a vertical strip centered on the edge; 4 dip at dpi 1.5 gives 6 px each side, and
        ''' at dpi 0.25 the 1 px result is raised to 2 px so the grip stays hittable.
        ''' </summary>
        Friend Shared Function ResolveVerticalGripRect(edgeXPx As Single,
                                                       topPx As Single,
                                                       bottomPx As Single,
                                                       dpi As Single,
                                                       Optional gripHalfWidthDip As Single = DefaultGripHalfWidthDip) As SKRect
            Dim safeDpi = DRAVOLIOResizeInteractionPolicy.SafeDpi(dpi)
            Dim halfWidth = gripHalfWidthDip
            If IsInvalidSingle(halfWidth) OrElse halfWidth < 0.0F Then halfWidth = 0.0F

            Dim gripPx = halfWidth * safeDpi
            If gripPx < 2.0F Then gripPx = 2.0F
            Return New SKRect(edgeXPx - gripPx, topPx, edgeXPx + gripPx, bottomPx)
        End Function

        Friend Shared Function HitTestVerticalGrip(edgeXPx As Single,
                                                   topPx As Single,
                                                   bottomPx As Single,
                                                   dpi As Single,
                                                   ptPx As SKPoint,
                                                   Optional gripHalfWidthDip As Single = DefaultGripHalfWidthDip) As Boolean
            ' An empty or inverted vertical span never hits, whatever the grip width.
            If bottomPx <= topPx Then Return False
            Return ResolveVerticalGripRect(edgeXPx, topPx, bottomPx, dpi, gripHalfWidthDip).Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Shared ReadOnly Property IsHorizontalResizeCursorActive As Boolean
            Get
                Return _horizontalResizeCursorActive
            End Get
        End Property

        ''' <summary>
        ''' Sets the current cursor only when turning on or when it was on before, so repeated
        ''' inactive calls do not keep resetting a cursor that another control set.
        ''' </summary>
        Friend Shared Sub ApplyHorizontalResizeCursor(active As Boolean)
            Dim wasActive = _horizontalResizeCursorActive
            _horizontalResizeCursorActive = active

            If active OrElse wasActive Then System.Windows.Forms.Cursor.Current = If(active, System.Windows.Forms.Cursors.SizeWE, System.Windows.Forms.Cursors.Default)
        End Sub

        ''' <summary>
        ''' When active, assigns SizeWE to the host only if it is not already that instance and
        ''' refreshes the current cursor. When inactive, resets the host only if it still shows
        ''' SizeWE, leaving any other custom cursor alone.
        ''' </summary>
        Friend Shared Sub SyncHorizontalResizeCursor(hostControl As System.Windows.Forms.Control)
            If hostControl Is Nothing OrElse hostControl.IsDisposed Then Return

            Dim targetCursor = If(_horizontalResizeCursorActive, System.Windows.Forms.Cursors.SizeWE, System.Windows.Forms.Cursors.Default)
            If _horizontalResizeCursorActive Then
                If Not Object.ReferenceEquals(hostControl.Cursor, targetCursor) Then hostControl.Cursor = targetCursor
                System.Windows.Forms.Cursor.Current = targetCursor
                Return
            End If

            If Object.ReferenceEquals(hostControl.Cursor, System.Windows.Forms.Cursors.SizeWE) Then
                hostControl.Cursor = System.Windows.Forms.Cursors.Default
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
            End If
        End Sub

        ''' <summary>
        ''' Infinities fall under the magnitude checks, so every caller treats them like NaN.
        ''' </summary>
        Private Shared Function IsInvalidSingle(value As Single) As Boolean
            If Single.IsNaN(value) Then Return True
            If value > InvalidMagnitudeLimit Then Return True
            If value < -InvalidMagnitudeLimit Then Return True
            Return False
        End Function

    End Class

    ''' <summary>
    ''' Owns only the active-drag state.
    ''' Layout, repaint, event raising, and cursor changes stay inside the host class.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODragResizeController

        ''' <summary>
        ''' Only Begin sets this to True, and only EndDrag and Cancel clear it.
        ''' </summary>
        Private _isDragging As Boolean
        ''' <summary>
        ''' -1 means no drag target; Begin rejects negative indexes, so a running drag always has an
        ''' index of zero or more.
        ''' </summary>
        Private _targetIndex As Integer = -1
        Private _startPointerXPx As Single
        Private _startValueDip As Single
        Private _minValueDip As Single
        Private _maxValueDip As Single = DRAVOLIOResizeInteractionPolicy.DefaultMaximumDip
        ''' <summary>
        ''' Last value reported to the host; it starts at the clamped start value and moves only
        ''' when Update reports a change.
        ''' </summary>
        Private _lastValueDip As Single
        Private _directionSign As Single = 1.0F

        Friend ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        Friend ReadOnly Property TargetIndex As Integer
            Get
                Return _targetIndex
            End Get
        End Property

        Friend ReadOnly Property LastValueDip As Single
            Get
                Return _lastValueDip
            End Get
        End Property

        ''' <summary>
        ''' Rejects a negative index and returns False without touching any earlier drag state.
        ''' Otherwise it normalizes the bounds, clamps the start value into them and marks the drag
        ''' active; calling it again during a drag simply restarts from the new values.
        ''' </summary>
        Friend Function Begin(targetIndex As Integer,
                              startPointerXPx As Single,
                              startValueDip As Single,
                              minValueDip As Single,
                              Optional maxValueDip As Single = DRAVOLIOResizeInteractionPolicy.DefaultMaximumDip,
                              Optional directionSign As Single = 1.0F) As Boolean
            If targetIndex < 0 Then Return False

            _targetIndex = targetIndex
            _startPointerXPx = startPointerXPx
            _minValueDip = DRAVOLIOResizeInteractionPolicy.NormalizeMinimumDip(minValueDip, DRAVOLIOResizeInteractionPolicy.DefaultMinimumDip)
            _maxValueDip = DRAVOLIOResizeInteractionPolicy.NormalizeMaximumDip(maxValueDip)
            _startValueDip = DRAVOLIOResizeInteractionPolicy.ClampDip(startValueDip, _minValueDip, _maxValueDip)
            _lastValueDip = _startValueDip
            _directionSign = If(directionSign < 0.0F, -1.0F, 1.0F)
            _isDragging = True
            Return True
        End Function

        ''' <summary>
        ''' Always computes from the start pointer and start value, not the last value, so many tiny
        ''' moves add up and cross the 0.05 dip threshold eventually. On False, nextValueDip is left
        ''' untouched and the host should skip relayout.
        ''' </summary>
        Friend Function Update(currentPointerXPx As Single,
                               dpi As Single,
                               ByRef nextValueDip As Single) As Boolean
            If Not _isDragging Then Return False

            Dim computedDip = DRAVOLIOResizeInteractionPolicy.ComputeHorizontalDip(_startValueDip,
                                                                             _startPointerXPx,
                                                                             currentPointerXPx,
                                                                             dpi,
                                                                             _minValueDip,
                                                                             _maxValueDip,
                                                                             _directionSign)
            If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulWidthChange(_lastValueDip, computedDip) Then Return False

            _lastValueDip = computedDip
            nextValueDip = computedDip
            Return True
        End Function

        ''' <summary>
        ''' Stops the drag but keeps the start values and LastValueDip, so the host can still read
        ''' the final value afterwards.
        ''' </summary>
        Friend Function EndDrag() As Boolean
            If Not _isDragging Then Return False

            _isDragging = False
            _targetIndex = -1
            Return True
        End Function

        ''' <summary>
        ''' Unlike EndDrag, returns every field to its initial value, LastValueDip included, and it
        ''' has no effect on the cursor flag held by the policy class.
        ''' </summary>
        Friend Sub Cancel()
            _isDragging = False
            _targetIndex = -1
            _startPointerXPx = 0.0F
            _startValueDip = 0.0F
            _minValueDip = DRAVOLIOResizeInteractionPolicy.DefaultMinimumDip
            _maxValueDip = DRAVOLIOResizeInteractionPolicy.DefaultMaximumDip
            _lastValueDip = 0.0F
            _directionSign = 1.0F
        End Sub

    End Class

End Namespace
