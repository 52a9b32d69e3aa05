' Draws a segmented control with SkiaSharp in one call: first the shadow, then the track's base,
' FX and rim, and then, clipped to the track's rounded rect, the selected indicator, the hover
' overlay and the labels. Segment and pill geometry come from SegmentedControlLayout.Metrics, and
' the indicator rect comes from the caller; this class only snaps and reshapes them. Every rect is
' snapped with the same interaction-ring metrics so that edges line up. The instance owns three
' reusable SKPaint objects, which Dispose releases, and after disposal Draw returns without
' drawing.
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Rendering

Namespace Components

    ''' <summary>
    ''' Premium SegmentedControlPainter: a cohesive, fully theme-correct glass-metal pill with tactile selected segments.
    '''
    ''' === Public surface (locked) ===
    ''' - Construction: new SegmentedControlPainter(DRAVOLIOVisualPrimitivesPainter primitives, DRAVOLIOShadowPainter shadow)
    ''' - Outcome: draws the complete control (shadow, pill base + FX + rims, selected indicator material + overlay,
    '''   hovered-segment overlay, then the segment labels).
    ''' - Supports: pill geometry from SegmentedControlLayout.Metrics.PillR, single-line labels, hover overlays and THEME SSOT styling.
    '''
    ''' === Geometry law (HARD RULES) ===
    ''' - Pill = SegmentedControlLayout.Metrics.PillR (never store truth in painter).
    ''' - Indicator remains INSIDE a single segment rect (one always-active selected segment).
    '''
    ''' === Selected-segment premium result ===
    ''' - One clean tactile highlight only: subtle surface lift + restrained specular glow + slightly stronger top radial highlight.
    ''' - Selected label uses the theme's selected text color; a hovered label blends toward the brand primary.
    ''' - No cartoon glitter, no loud gradients, no beveled surplus, no inner-shadow mush.
    '''
    ''' === Formal hover contracts ===
    ''' - Hover is applied as a canonical overlay on the hovered segment only.
    ''' - Hover-vs-selected priority is strict: selected segment is never highlighted by hover overlay.
    ''' - Overlays and labels are clipped to the full pill.
    '''
    ''' === Dimension etiquette (codebase standard) ===
    ''' - Paint/inset/padding/grid step: ALWAYS px
    ''' - Font/typography vertical nudge: DIP
    ''' - Therefore: px = DIP * dpi.
    ''' </summary>
    Partial Friend NotInheritable Class SegmentedControlPainter
        Implements IDisposable

        ''' <summary>
        ''' Holds the primitives painter passed to the constructor, which draws the track's chip
        ''' base and FX.
        ''' </summary>
        Private ReadOnly _p As DRAVOLIOVisualPrimitivesPainter
        Private ReadOnly _shadow As DRAVOLIOShadowPainter
        ''' <summary>
        ''' Set by Dispose. Draw checks it so the released paints are never used again.
        ''' </summary>
        Private _disposed As Boolean
        ''' <summary>
        ''' Three paints are reused across draws to avoid allocating new ones each frame, and each
        ''' pass resets them through its Prepare method.
        ''' </summary>
        Private ReadOnly _indicatorFillPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        Private ReadOnly _indicatorFxPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill}
        Private ReadOnly _indicatorStrokePaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round}
        ''' <summary>
        ''' Gradient positions of the middle color stop: 0.5 for the track and 0.52 for the
        ''' indicator.
        ''' </summary>
        Private Const PillMidT As Single = 0.5F
        Private Const IndicatorMidT As Single = 0.52F

        ''' <summary>
        ''' Per-call label options. The text styles differ for the selected and idle segments, and
        ''' the baseline nudge is in DIP and converted to px in Draw.
        ''' </summary>
        Friend NotInheritable Class Style
            Friend TextStyleIdle As DRAVOLIOTypography.DRAVOLIOTextStyle = DRAVOLIOTypography.DRAVOLIOTextStyle.Body
            Friend TextStyleSelected As DRAVOLIOTypography.DRAVOLIOTextStyle = DRAVOLIOTypography.DRAVOLIOTextStyle.Body
            Friend LabelScale As Single = 1.0F
            Friend LabelBaselineNudgeDip As Single = 0.0F
        End Class

        ''' <summary>
        ''' Both dependencies are required, so a null argument throws at construction instead of
        ''' failing later in Draw.
        ''' </summary>
        Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter,
                       shadow As DRAVOLIOShadowPainter)
            If primitives Is Nothing Then Throw New ArgumentNullException(NameOf(primitives))
            If shadow Is Nothing Then Throw New ArgumentNullException(NameOf(shadow))
            _p = primitives
            _shadow = shadow
        End Sub

        ''' <summary>
        ''' Can be called more than once. The flag is set before the paints are released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            SafeDispose(_indicatorFillPaint)
            SafeDispose(_indicatorFxPaint)
            SafeDispose(_indicatorStrokePaint)
        End Sub

#Region "Helpers"

        ''' <summary>
        ''' Builds a round rect with circular corners in SkiaSharp's radii order: top-left,
        ''' top-right, bottom-right, bottom-left. Each radius passes through PixelSnap.SafeRadius.
        ''' The caller owns the result and must dispose it.
        ''' </summary>
        Private Shared Function BuildPerCornerRoundRect(r As SKRect,
                                                        tl As Single,
                                                        tr As Single,
                                                        br As Single,
                                                        bl As Single) As SKRoundRect
            Dim indicatorRr As New SKRoundRect()
            indicatorRr.SetRectRadii(r,
                             New SKPoint() {
                             New SKPoint(PixelSnap.SafeRadius(tl), PixelSnap.SafeRadius(tl)),
                             New SKPoint(PixelSnap.SafeRadius(tr), PixelSnap.SafeRadius(tr)),
                             New SKPoint(PixelSnap.SafeRadius(br), PixelSnap.SafeRadius(br)),
                             New SKPoint(PixelSnap.SafeRadius(bl), PixelSnap.SafeRadius(bl))
                             })
            Return indicatorRr
        End Function

        ''' <summary>
        ''' Segments at the ends of the strip take the outer radius on their outward corners so they
        ''' match the pill. All other corners get 22 % of the outer radius, with a floor of 1.25 px.
        ''' For example, a radius of 12 with segment 0 of 3 gives tl and bl 12 and tr and br 2.64
        ''' before snapping, and a middle segment gets 2.64 at all four corners.
        ''' </summary>
        Private Shared Sub ResolveIndicatorCornerRadii(segmentIndex As Integer,
                                                       segmentCount As Integer,
                                                       radiusPx As Single,
                                                       ByRef tl As Single,
                                                       ByRef tr As Single,
                                                       ByRef br As Single,
                                                       ByRef bl As Single)
            Dim outerR As Single = PixelSnap.SafeRadius(radiusPx)
            Dim innerR As Single = PixelSnap.SafeRadius(System.Math.Max(outerR * 0.22F, 1.25F))
            tl = innerR
            tr = innerR
            br = innerR
            bl = innerR
            ' A lone segment has no inner edges, so all four corners take the outer radius.
            If segmentCount <= 1 Then
                tl = outerR
                tr = outerR
                br = outerR
                bl = outerR
                Return
            End If

            If segmentIndex <= 0 Then
                tl = outerR
                bl = outerR
            End If
            If segmentIndex >= segmentCount - 1 Then
                tr = outerR
                br = outerR
            End If
        End Sub

        ''' <summary>
        ''' Selected takes priority over hover, and hover over idle. A hovered label blends the idle
        ''' text color with the brand primary at weight 0.16.
        ''' </summary>
        Private Shared Function ResolveLabelColor(isSelected As Boolean,
                                                  isHover As Boolean,
                                                  sw As IMASSegmentedControlTheme,
                                                  app As IMASAppTheme) As SKColor
            If isSelected Then Return sw.Text.Selected
            If isHover Then Return ColorMath.Mix(sw.Text.Idle, DRAVOLIOAppThemeContracts.Foundation(app).Brand.BrandPrimary, 0.16F)
            Return sw.Text.Idle
        End Function

        ''' <summary>
        ''' Keeps RGB and sets alpha to 255, because the chip specs carry alpha in separate
        ''' arguments.
        ''' </summary>
        Private Shared Function ForceOpaque(c As SKColor) As SKColor
            Return New SKColor(c.Red, c.Green, c.Blue, CByte(255))
        End Function

        ''' <summary>
        ''' A zero alpha is treated as unset and mapped to 255, so a color with alpha 0 never makes
        ''' a surface disappear.
        ''' </summary>
        Private Shared Function ResolveBaseAlpha(c As SKColor) As Byte
            Return If(c.Alpha = 0, CByte(255), c.Alpha)
        End Function

        ''' <summary>
        ''' Integer mean of the two resolved alphas. For example, 255 and 200 give 227.
        ''' </summary>
        Private Shared Function ResolveMidAlpha(top As SKColor, bot As SKColor) As Byte
            Dim a As Integer = (CInt(ResolveBaseAlpha(top)) + CInt(ResolveBaseAlpha(bot))) \ 2
            a = System.Math.Max(0, System.Math.Min(255, a))
            Return CByte(a)
        End Function

        ''' <summary>
        ''' Draws the whole control. indicatorR is the selected rect supplied by the caller, and
        ''' shapeIndex decides which segment's corner shape and insets the indicator uses,
        ''' separately from selectedIndex. A negative or out-of-range selectedIndex or hoverIndex
        ''' skips that layer but still draws the labels.
        ''' </summary>
        Friend Sub Draw(canvas As SKCanvas,
                        ctx As DRAVOLIOThemeContext,
                        contract As DRAVOLIOResolvedComponentContract,
                        m As SegmentedControlLayout.Metrics,
                        indicatorR As SKRect,
                        labels As IReadOnlyList(Of String),
                        selectedIndex As Integer,
                        shapeIndex As Integer,
                        hoverIndex As Integer,
                        dpi As Single,
                        st As Style)
            ' Returns without drawing if the painter is disposed or a required input is missing.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing OrElse m Is Nothing OrElse st Is Nothing Then Return

            ' Opens the architecture render scope for SegmentedControl and lists the layers this
            ' painter draws: surface, shadow, text, hover and pressed.
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of SegmentedControl)(
                NameOf(SegmentedControlPainter),
                contract,
                DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed).RequireAnyLayer(
                DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text, DRAVOLIORenderLayer.Hover, DRAVOLIORenderLayer.Pressed)

            ' Needs a non-empty pill and at least two segments; anything less draws nothing.
            If m.PillR.IsEmpty OrElse m.Segments Is Nothing OrElse m.Segments.Length < 2 Then Return
            ' dpi is sanitized before any DIP-to-px conversion below.
            dpi = PixelSnap.SafeDpi(dpi)
            Dim app As IMASAppTheme = ctx.Theme
            If app Is Nothing Then Return
            Dim sw As IMASSegmentedControlTheme = DRAVOLIOAppThemeContracts.Families(app).SegmentedControl
            If sw Is Nothing Then Return
            Dim fn As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(app).Surface
            If fn Is Nothing Then Return

            ' The same ring metrics snap the pill, segment, hover and indicator rects, which keeps
            ' their edges on one grid.
            Dim rm As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

            Dim pillR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(m.PillR, rm)
            If pillR.Width <= 1.0F OrElse pillR.Height <= 1.0F Then
                Return
            End If

            ' The pill radius comes from the component contract. It is reused for the clip and for
            ' the hover overlay.
            Dim radBase As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, pillR, dpi)
            radBase = PixelSnap.SafeRadius(radBase)

            ' The shadow is drawn first so that it lies beneath the pill.
            _shadow.DrawLayeredShadow(canvas, pillR, contract, dpi, fn)

            Dim pillBase As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec = BuildSegmentedControlPillSpec(sw)
            Dim pillFxSpec As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec = BuildSegmentedControlPillFxSpec(sw.Track)

            ' Base, FX and rim are drawn in that order. The NoShadow variant is used because the
            ' layered shadow is already drawn.
            _p.DrawChipBaseNoShadow(canvas, ctx, pillR, radBase, dpi, pillBase)
            _p.DrawChipFxSSOT(canvas, pillR, radBase, dpi, pillBase, pillFxSpec)
            DrawSegmentedControlPillRim(canvas, pillR, radBase, dpi, m.HairW, sw)

            ' Clips to the pill's rounded rect so the indicator, overlays and labels cannot spill
            ' past its corners.
            DRAVOLIOVisualPrimitivesPainter.WithClipRoundRect(canvas,
                                                          pillR,
                                                          radBase,
                                                          Sub()
                                                              ' Draws the indicator only for a valid selected
                                                              ' index, and only when both the snapped rect and the
                                                              ' reshaped rect are larger than 1 px.
                                                              If selectedIndex >= 0 AndAlso selectedIndex < m.Segments.Length Then
                                                                  Dim selectedBaseR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(indicatorR, rm)
                                                                  If selectedBaseR.Width > 1.0F AndAlso selectedBaseR.Height > 1.0F Then
                                                                      ' shapeIndex is clamped into the segment range
                                                                      ' before it is used for corner radii and insets.
                                                                      Dim shapedIndex As Integer = System.Math.Max(0, System.Math.Min(shapeIndex, m.Segments.Length - 1))
                                                                      Dim indicatorVisualR As SKRect = BuildIndicatorVisualRect(selectedBaseR,
                                                                                                                               shapedIndex,
                                                                                                                               m.Segments.Length,
                                                                                                                               dpi,
                                                                                                                               m.HairW,
                                                                                                                               rm)
                                                                      If indicatorVisualR.Width > 1.0F AndAlso indicatorVisualR.Height > 1.0F Then
                                                                          ' The indicator's radius is resolved from the
                                                                          ' contract for its own, smaller rect rather than
                                                                          ' reusing the pill radius.
                                                                          Dim indicatorR2 As Single = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, indicatorVisualR, dpi)
                                                                          indicatorR2 = PixelSnap.SafeRadius(indicatorR2)
                                                                          Dim indicatorFx As DRAVOLIOVisualPrimitivesPainter.ChipFxSpec = BuildSegmentedControlIndicatorFxSpec(app)
                                                                          DrawIndicatorMaterialPerCorner(canvas,
                                                                                                         indicatorVisualR,
                                                                                                         dpi,
                                                                                                         indicatorR2,
                                                                                                         shapedIndex,
                                                                                                         m.Segments.Length,
                                                                                                         sw.Indicator.FillTop,
                                                                                                         sw.Indicator.FillBottom,
                                                                                                         indicatorFx,
                                                                                                         m.HairW,
                                                                                                         app)

                                                                          ' The inner halo is drawn after the material and
                                                                          ' before the selected overlay, so the overlay lies
                                                                          ' on top of both.
                                                                          _shadow.DrawInnerHalo(canvas, indicatorVisualR, contract, dpi, fn, CByte(20), 2.0F, 0.86F, 0.8F)

                                                                          ' The overlay spec for the Selected state comes from
                                                                          ' the theme, and it is drawn only if it enables a
                                                                          ' fill or a ring.
                                                                          Dim selectOvl As DRAVOLIOVisualInteractionOverlaySpec =
                                                                          DRAVOLIOInteractionResolver.Build(contract,
                                                                                                       DRAVOLIOInteractionState.Selected,
                                                                                                       app,
                                                                                                       DRAVOLIOVisualInteractionIntent.Normal)
                                                                          If selectOvl.FillEnabled OrElse selectOvl.RingEnabled Then
                                                                              DRAVOLIOSurfaceInteractionRing.DrawSegmentOverlay(canvas, indicatorVisualR, indicatorR2,
                                                                                                                           rm, selectOvl, shapedIndex, m.Segments.Length)
                                                                          End If
                                                                      End If
                                                                  End If
                                                              End If

                                                              ' Hover is skipped on the selected segment. It uses
                                                              ' the raw segment slot and the pill radius rather
                                                              ' than the reshaped indicator rect.
                                                              If hoverIndex >= 0 AndAlso hoverIndex < m.Segments.Length AndAlso hoverIndex <> selectedIndex Then
                                                                  Dim hoverBaseR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(m.Segments(hoverIndex), rm)
                                                                  Dim hoverOvl As DRAVOLIOVisualInteractionOverlaySpec =
                                                                  DRAVOLIOInteractionResolver.Build(contract,
                                                                                               DRAVOLIOInteractionState.Hovered,
                                                                                               app,
                                                                                               DRAVOLIOVisualInteractionIntent.Normal)
                                                                  If hoverOvl.FillEnabled OrElse hoverOvl.RingEnabled Then
                                                                      DRAVOLIOSurfaceInteractionRing.DrawSegmentOverlay(canvas, hoverBaseR, radBase,
                                                                                                                   rm, hoverOvl, hoverIndex, m.Segments.Length)
                                                                  End If
                                                              End If

                                                              ' Converts the DIP nudge to px. For example, 0.5 DIP
                                                              ' at a dpi of 2 moves every label 1 px down, since y
                                                              ' grows downward.
                                                              Dim labelBaselineNudgeY As Single = st.LabelBaselineNudgeDip * dpi
                                                              For i As Integer = 0 To m.Segments.Length - 1
                                                                  ' A null label list, a missing entry or an empty
                                                                  ' string leaves that segment blank, and labels
                                                                  ' beyond the segment count are ignored.
                                                                  Dim label As String = If(labels IsNot Nothing AndAlso i < labels.Count, labels(i), String.Empty)
                                                                  If String.IsNullOrEmpty(label) Then Continue For

                                                                  Dim segR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(m.Segments(i), rm)
                                                                  Dim isSelected As Boolean = (i = selectedIndex)
                                                                  ' Hover styling never applies to the selected
                                                                  ' segment, which matches the overlay rule above.
                                                                  Dim isHover As Boolean = (i = hoverIndex AndAlso Not isSelected)
                                                                  Dim labelColor As SKColor = ResolveLabelColor(isSelected, isHover, sw, app)
                                                                  Dim textStyle As DRAVOLIOTypography.DRAVOLIOTextStyle = If(isSelected, st.TextStyleSelected, st.TextStyleIdle)
                                                                  Dim labelCenterR As SKRect = segR
                                                                  ' Only the vertical position shifts. The horizontal
                                                                  ' center stays on the segment.
                                                                  labelCenterR.Offset(0.0F, labelBaselineNudgeY)

                                                                  ' Centered single-line text in the segment's snapped
                                                                  ' rect. The selected segment uses its own style and
                                                                  ' color.
                                                                  TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                                                                              ctx,
                                                                                                              label,
                                                                                                              labelCenterR,
                                                                                                              dpi,
                                                                                                              textStyle,
                                                                                                              labelColor,
                                                                                                              TypographyTextPrimitives.TextAlign.Center,
                                                                                                              False,
                                                                                                              New SKColor(),
                                                                                                              0.6F,
                                                                                                              CByte(18),
                                                                                                              CByte(0),
                                                                                                              0.75F,
                                                                                                              New SKColor(),
                                                                                                              New SKColor())
                                                              Next
                                                          End Sub)
        End Sub

        ''' <summary>
        ''' Shrinks the selected slot so the indicator sits inside the pill's rim. The vertical
        ''' inset is at least 0.75 DIP and one hairline. Horizontally, an edge at the end of the
        ''' strip gets the smaller inset and an edge that faces a neighbor gets the larger one. For
        ''' example, at dpi 1 with hairW 1, the insets are Y 1, small 0.6 and large 1.25, so segment
        ''' 0 moves left +0.6 and right −1.25.
        ''' </summary>
        Private Shared Function BuildIndicatorVisualRect(r As SKRect,
                                                         segmentIndex As Integer,
                                                         segmentCount As Integer,
                                                         dpi As Single,
                                                         hairW As Single,
                                                         rm As DRAVOLIOSurfaceInteractionRing.Metrics) As SKRect
            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Return SKRect.Empty
            Dim visualR As SKRect = r
            Dim indicatorInsetY As Single = System.Math.Max(
            0.75F * dpi,
            System.Math.Max(0.6F, hairW))
            Dim indicatorInsetXInner As Single = System.Math.Max(
                0.55F * dpi,
                0.6F)
            Dim indicatorInsetXOuter As Single = System.Math.Max(
                0.85F * dpi,
                System.Math.Max(0.8F, hairW + 0.25F))

            ' Layout owns the segment slots; the painter only reshapes
            ' the selected segment rect for the indicator material.
            visualR.Top += indicatorInsetY
            visualR.Bottom -= indicatorInsetY

            ' A lone segment has no neighbors, so both sides get the smaller inset.
            If segmentCount <= 1 Then
                visualR.Left += indicatorInsetXInner
                visualR.Right -= indicatorInsetXInner
            ElseIf segmentIndex <= 0 Then
                visualR.Left += indicatorInsetXInner
                visualR.Right -= indicatorInsetXOuter
            ElseIf segmentIndex >= segmentCount - 1 Then
                visualR.Left += indicatorInsetXOuter
                visualR.Right -= indicatorInsetXInner
            Else
                visualR.Left += indicatorInsetXOuter
                visualR.Right -= indicatorInsetXOuter
            End If

            ' Re-snaps after the fractional insets so the indicator lands on the same grid as the
            ' pill. It returns Empty if the rect has collapsed.
            visualR = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(visualR, rm)
            If visualR.Width <= 1.0F OrElse visualR.Height <= 1.0F Then Return SKRect.Empty
            Return visualR
        End Function

#End Region

    End Class

End Namespace
