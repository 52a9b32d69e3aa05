' Draws an expander with SkiaSharp: a header row holds a title and an animated disclosure chevron,
' and child controls are hosted in the body below it only while the expander is expanded. Every
' change to the expanded flag passes through SetExpandedInternal. It starts the disclosure
' animation, re-places or hides each child, requests a size-affecting layout refresh, and then
' raises ExpandedChanged. Pointer input, keyboard input and hit testing all find the header
' through IsHeaderHit and ResolveHeaderBoundsPx, so the clickable header is built the same way as
' the drawn one. Render reads the progress fields that the motion callbacks update on each frame,
' and paints shadow, surface, header overlay, separator, chevron and title in that order.
Imports SkiaSharp
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Color = Privarex.UI.Values.Color

Namespace Controls

    ''' <summary>
    ''' Physical disclosure surface with a value-typed native header and native body slot.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOExpander
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance. Render checks it with
        ''' AssertConsumable before drawing, and it feeds the shadow, radius, surface and
        ''' interaction resolvers.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOExpander))

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Optional per-child placement, already normalized, stored relative to the top-left of the
        ''' content area. A child with no entry fills the whole content area.
        ''' </summary>
        Private ReadOnly _relativeChildBounds As New Dictionary(Of DRAVOLIOControlBase, SKRect)()

        Private _title As String = String.Empty
        ''' <summary>
        ''' Defaults to expanded, which matches the initial _disclosureProgress of 1, so a new
        ''' control draws the open chevron without animating.
        ''' </summary>
        Private _isExpanded As Boolean = True
        Private _hoverHeader As Boolean
        Private _pressedHeader As Boolean
        Private _disposedLocal As Boolean
        Private _lastLayoutPlan As DRAVOLIOExpanderLayoutPlan

        ''' <summary>
        ''' Raised only after the state, the child placement and the layout request have all been
        ''' updated, so handlers see a consistent control.
        ''' </summary>
        Public Event ExpandedChanged As EventHandler

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal title As String)
            Me.New()
            _title = DRAVOLIOExpanderDisclosurePolicy.NormalizeTitle(title)
        End Sub

        Public Shared Function Create(Optional ByVal title As String = Nothing,
                                      Optional ByVal expanded As Boolean = True) As DRAVOLIOExpander
            ' The object initializer writes the field directly and bypasses SetExpandedInternal.
            ' Creating a collapsed instance therefore starts no motion and raises no
            ' ExpandedChanged. Children added later still get their visibility from this flag.
            Return New DRAVOLIOExpander(title) With {._isExpanded = expanded}
        End Function

        Friend Shared Function [Default]() As DRAVOLIOExpander
            Return Create(Nothing, True)
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                ' The value is normalized before it is compared, so setting a value that
                ' normalizes to the current title does nothing. Otherwise it raises TextChanged,
                ' requests a layout refresh and repaints.
                Dim normalized As String = DRAVOLIOExpanderDisclosurePolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                RaiseTextChanged()
                ' The measured header width depends on the title's text width (see
                ' MeasureIntrinsicSize), so a new title can change the preferred size.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOExpander.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property IsExpanded As Boolean
            Get
                Return _isExpanded
            End Get
            Set(ByVal value As Boolean)
                ' Setting the current value again returns early inside SetExpandedInternal, with
                ' no animation and no event.
                SetExpandedInternal(value, True)
            End Set
        End Property

        Public Sub Expand()
            SetExpandedInternal(True, True)
        End Sub

        Public Sub Collapse()
            SetExpandedInternal(False, True)
        End Sub

        Public Sub Toggle()
            ' Flips the flag. This is the path a completed header click takes from OnMouseUp.
            SetExpandedInternal(Not _isExpanded, True)
        End Sub

        Public Function WithTitle(ByVal value As String) As DRAVOLIOExpander
            Me.Title = value
            Return Me
        End Function

        Public Function WithExpanded(ByVal value As Boolean) As DRAVOLIOExpander
            Me.IsExpanded = value
            Return Me
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOExpander
            SetSize(sizeIntent)
            Return Me
        End Function

        Public Function Add(ByVal control As DRAVOLIOControlBase) As DRAVOLIOExpander
            AddChild(control)
            Return Me
        End Function

        ''' <summary>
        ''' Stores the relative rectangle before the child is attached, so the first placement
        ''' already uses it.
        ''' </summary>
        Public Function Add(ByVal control As DRAVOLIOControlBase, ByVal relativeContentBounds As SKRect) As DRAVOLIOExpander
            AddChild(control, relativeContentBounds)
            Return Me
        End Function

        Public Function Remove(ByVal control As DRAVOLIOControlBase) As DRAVOLIOExpander
            RemoveChild(control)
            Return Me
        End Function

        Public Function [Clear]() As DRAVOLIOExpander
            ClearChildren()
            Return Me
        End Function

        Friend ReadOnly Property Controls As ControlsLayer
            Get
                Return ChildLayerInternal
            End Get
        End Property

        ''' <summary>
        ''' Adds the child without a relative rectangle, so it fills the content area. An entry kept
        ''' from an earlier SetChildBoundsInContent call for the same child still applies, because
        ''' only RemoveChild and ClearChildren drop entries.
        ''' </summary>
        Friend Sub AddChild(ByVal child As DRAVOLIOControlBase)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            ChildLayerInternal.Add(child)
            ' Placement runs right after attaching, so a child added while collapsed is hidden
            ' straight away and gets empty bounds.
            ApplyChildVisibilityAndBounds(child)
            InvalidateVisual()
        End Sub

        Friend Sub AddChild(ByVal child As DRAVOLIOControlBase, ByVal relativeContentBounds As SKRect)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            _relativeChildBounds(child) = DRAVOLIOExpanderDisclosurePolicy.NormalizeRelativeBounds(relativeContentBounds)
            ChildLayerInternal.Add(child)
            ApplyChildVisibilityAndBounds(child)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Null is ignored here rather than rejected as in AddChild. The child's placement entry is
        ''' dropped even when no child layer exists yet.
        ''' </summary>
        Friend Sub RemoveChild(ByVal child As DRAVOLIOControlBase)
            If child Is Nothing Then Return
            If HasChildLayerInternal() Then ChildLayerInternal.Remove(child)
            _relativeChildBounds.Remove(child)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Empties the child layer and all stored relative rectangles together, so no stale
        ''' placement can reach a child added later.
        ''' </summary>
        Friend Sub ClearChildren()
            If HasChildLayerInternal() Then ChildLayerInternal.Clear()
            _relativeChildBounds.Clear()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Returns the body rectangle in logical units, or SKRect.Empty when collapsed or when the
        ''' body would be 1 unit or less in either direction.
        ''' </summary>
        Friend Function GetContentBoundsLogical() As SKRect
            If Not _isExpanded Then Return SKRect.Empty

            ' Bounds from the layout engine are preferred when they are usable. The code below
            ' derives the rectangle itself only when they are not.
            Dim layoutBounds As SKRect = GetLayoutContentBoundsLogicalInternal()
            If layoutBounds.Width > 1.0F AndAlso layoutBounds.Height > 1.0F Then Return layoutBounds

            Dim bounds As SKRect = Me.BoundsLogical
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return SKRect.Empty

            ' Falls back to a plan built from the control's own logical size. The content sits
            ' below the header and inside the plan's padding. For example, with bounds
            ' (0,0,300,200), a header height of 42 and padding 16 on every side, the result is
            ' (16,74,284,184).
            Dim layoutPlan As DRAVOLIOExpanderLayoutPlan = DRAVOLIOExpanderLayoutPlan.CreateForLogical(New SKSize(bounds.Width, bounds.Height), SizeIntent)
            Dim contentBounds As New SKRect(
                bounds.Left + layoutPlan.PaddingLeftDip,
                bounds.Top + layoutPlan.HeaderHeightDip + layoutPlan.PaddingTopDip,
                bounds.Right - layoutPlan.PaddingRightDip,
                bounds.Bottom - layoutPlan.PaddingBottomDip)

            If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then Return SKRect.Empty

            Return contentBounds
        End Function

        ''' <summary>
        ''' Replaces the child's relative rectangle and re-places it immediately. Unlike AddChild,
        ''' it does not repaint here.
        ''' </summary>
        Friend Sub SetChildBoundsInContent(ByVal child As DRAVOLIOControlBase, ByVal relativeContentBounds As SKRect)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            _relativeChildBounds(child) = DRAVOLIOExpanderDisclosurePolicy.NormalizeRelativeBounds(relativeContentBounds)
            ApplyChildVisibilityAndBounds(child)
        End Sub

        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            ' The content rectangle depends on the control's bounds, so every child is re-placed
            ' after a resize.
            ApplyAllChildPlacements()
        End Sub

        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Preferred and minimum sizes come from the same intrinsic measurement. Only the
            ' returned field differs.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The height depends only on the expanded flag: 180 when open and 42 when collapsed. The
        ''' width grows with the title.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(ByVal context As Privarex.UI.Layout.DRAVOLIOSizeContext,
                                             ByVal intent As Privarex.UI.Layout.DRAVOLIOSize) As Privarex.UI.Layout.DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As Privarex.UI.Layout.DRAVOLIOSizeContext = Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Measures the title on one line with unlimited width, in the same Button style that
            ' DrawTitle uses.
            Dim titleMeasure As Privarex.UI.Layout.DRAVOLIOTextMeasureResult = Privarex.UI.Layout.DRAVOLIOLayoutTextMeasureGateway.Measure(resolvedContext.IntegrationContext, ResolveTitleForMeasure(), DRAVOLIOTextStyle.Button, Single.PositiveInfinity, False)

            ' The title width plus 42 and 14 around it, never less than 220. A 100-wide title
            ' gives 156, which is raised to 220. A 200-wide title gives 256.
            Dim headerPreferredWidth As Single = System.Math.Max(220.0F, 42.0F + titleMeasure.Size.Width + 14.0F)
            Dim collapsedHeight As Single = 42.0F
            Dim measuredSize As New SKSize(headerPreferredWidth, If(_isExpanded, 180.0F, collapsedHeight))
            Dim minSize As New SKSize(220.0F, 42.0F)
            ' Handed to the size resolver as the visual padding inset, together with the expanded
            ' flag and the normalized size intent.
            Dim visualPaddingInset As New DRAVOLIOLayoutInset(16.0F, 54.0F, 16.0F, 16.0F)
            Return Privarex.UI.Layout.DRAVOLIOSizeResolver.FromMeasured(
                measuredSize,
                minSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                Privarex.UI.Layout.DRAVOLIOSize.Normalize(intent),
                resolvedContext,
                True,
                _isExpanded,
                visualPaddingInset,
                Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                Privarex.UI.Layout.DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As Privarex.UI.Layout.DRAVOLIOSizeContext
            ' A missing measure context is replaced by the default context that EnsureContext
            ' produces for Nothing.
            If context Is Nothing Then Return Privarex.UI.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
            ' Nothing is drawn for a missing canvas or theme context, or for a target of 1 pixel
            ' or less.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _contract.AssertConsumable()
            ' A new plan is built for each frame from the current pixel bounds and theme context.
            ' If no plan can be built, the frame is skipped.
            Dim plan As DRAVOLIOExpanderLayoutPlan = DRAVOLIOExpanderLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
            If plan Is Nothing Then Return
            _lastLayoutPlan = plan

            Dim dpi As Single = plan.Dpi
            ' Snapping to whole device pixels keeps the edges crisp. The snapped rectangle is
            ' checked again because snapping can shrink it.
            Dim surfaceBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If surfaceBounds.Width <= 1.0F OrElse surfaceBounds.Height <= 1.0F Then Return

            ' The layered shadow is drawn only when the control is enabled, so a disabled expander
            ' renders flat.
            If Enabled Then
                _shadowPainter.DrawLayeredShadow(canvas, surfaceBounds, _contract, dpi, ctx.SurfaceTheme)
            End If
            Dim radiusPx As Single = PixelSnap.SafeRadius(DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, surfaceBounds, dpi))
            ' Tries the shared group-box surface first, and falls back to the control's own
            ' acrylic surface when the gateway reports that it did not draw.
            If Not DRAVOLIOSurfaceMaterialComponentGateway.TryDrawGroupBoxSurface(
                canvas,
                ctx,
                surfaceBounds,
                "auto",
                dpi,
                radiusPx,
                1.0F,
                4,
                3,
                DRAVOLIOSurfaceFrameStrength.Level3) Then
                _primitives.DrawAcrylicSurface(canvas, ctx, surfaceBounds, dpi, _contract)
            End If
            ' The overlay, separator, chevron and title are drawn after the surface so that they
            ' sit on top of it.
            DrawHeaderInteraction(canvas, ctx, surfaceBounds, plan)
            DrawSeparator(canvas, ctx, surfaceBounds, plan)
            DrawDisclosureGlyph(canvas, ctx, ResolveHeaderBoundsPx(surfaceBounds, dpi, plan), plan)
            DrawTitle(canvas, ctx, ResolveHeaderBoundsPx(surfaceBounds, dpi, plan), plan)
        End Sub

        Private Sub DrawHeaderInteraction(ByVal canvas As SKCanvas,
                                          ByVal ctx As DRAVOLIOThemeContext,
                                          ByVal bounds As SKRect,
                                          ByVal plan As DRAVOLIOExpanderLayoutPlan)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse ctx.Theme Is Nothing Then Return

            ' An idle Enabled state draws no overlay. Disabled, Pressed, Focused and Hovered
            ' states all go to the resolver, which can still turn both fill and ring off.
            Dim state As DRAVOLIOInteractionState = ResolveInteractionState()
            If state = DRAVOLIOInteractionState.Enabled OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            Dim headerBounds As SKRect = ResolveHeaderBoundsPx(bounds, dpi, plan)
            If headerBounds.Width <= 1.0F OrElse headerBounds.Height <= 1.0F Then Return

            Dim overlay As DRAVOLIOVisualInteractionOverlaySpec =
                DRAVOLIOInteractionResolver.Build(_contract, state, ctx.Theme, DRAVOLIOVisualInteractionIntent.Normal)
            If Not overlay.FillEnabled AndAlso Not overlay.RingEnabled Then Return

            ' The overlay covers only the header rectangle, not the whole control.
            DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, headerBounds, _contract, overlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
        End Sub

        Private Sub DrawSeparator(ByVal canvas As SKCanvas,
                                  ByVal ctx As DRAVOLIOThemeContext,
                                  ByVal bounds As SKRect,
                                  ByVal plan As DRAVOLIOExpanderLayoutPlan)
            ' The separator shows while expanded. It also stays while a disclosure animation is
            ' running, so it can fade out during a collapse.
            If canvas Is Nothing OrElse (Not _isExpanded AndAlso Not IsDisclosureMotionActive()) OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            ' Sits on the line where the header meets the body, snapped to the device pixel grid.
            Dim separatorY As Single = PixelSnap.Snap(bounds.Top + plan.HeaderHeightPx, dpi)
            Dim separatorLeft As Single = bounds.Left + plan.SeparatorInsetPx
            Dim separatorRight As Single = bounds.Right - plan.SeparatorInsetPx
            If separatorRight <= separatorLeft Then Return
            ' During motion, the theme alpha of 26 is scaled by progress. At progress 0.5 it
            ' becomes 13.
            Dim separatorColor As SKColor = ApplyDisclosureMotionAlpha(ResolveSeparatorColor(ctx))
            If separatorColor.Alpha = 0 Then Return

            Using separatorPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = plan.SeparatorStrokePx,
                .Color = separatorColor}
                canvas.DrawLine(separatorLeft, separatorY, separatorRight, separatorY, separatorPaint)
            End Using
        End Sub

        Private Sub DrawTitle(ByVal canvas As SKCanvas,
                              ByVal ctx As DRAVOLIOThemeContext,
                              ByVal header As SKRect,
                              ByVal plan As DRAVOLIOExpanderLayoutPlan)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            ' In right-to-left layout the chevron slot moves to the right edge. The text then
            ' keeps the left padding, gives up the slot and gap on the right, and is
            ' right-aligned.
            Dim isRightToLeft As Boolean = DRAVOLIOExpanderDisclosurePolicy.ResolveRightToLeft()
            Dim textBounds As SKRect
            If isRightToLeft Then
                textBounds = New SKRect(
                    header.Left + plan.HeaderPaddingLeftPx,
                    header.Top,
                    header.Right - (plan.HeaderPaddingRightPx + plan.GlyphSlotPx + plan.GlyphTextGapPx),
                    header.Bottom)
            Else
                textBounds = New SKRect(
                    header.Left + (plan.HeaderPaddingLeftPx + plan.GlyphSlotPx + plan.GlyphTextGapPx),
                    header.Top,
                    header.Right - plan.HeaderPaddingRightPx,
                    header.Bottom)
            End If
            ' If the padding and chevron slot leave no room, the title is skipped.
            If textBounds.Width <= 1.0F OrElse textBounds.Height <= 1.0F Then Return

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                ResolveTitleForRender(),
                textBounds,
                dpi,
                DRAVOLIOTextStyle.Button,
                ResolveTitleColor(ctx),
                If(isRightToLeft, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False,
                New SKColor(),
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                New SKColor(),
                New SKColor())
        End Sub

        Private Sub DrawDisclosureGlyph(ByVal canvas As SKCanvas,
                                        ByVal ctx As DRAVOLIOThemeContext,
                                        ByVal header As SKRect,
                                        ByVal plan As DRAVOLIOExpanderLayoutPlan)
            If canvas Is Nothing OrElse plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            Dim size As Single = plan.GlyphSizePx
            ' The chevron sits centered in its slot, on the side chosen by the right-to-left
            ' check.
            Dim glyphCenterX As Single = If(
                DRAVOLIOExpanderDisclosurePolicy.ResolveRightToLeft(),
                header.Right - (plan.HeaderPaddingRightPx + plan.GlyphSlotPx * 0.5F),
                header.Left + (plan.HeaderPaddingLeftPx + plan.GlyphSlotPx * 0.5F))
            Dim glyphCenterY As Single = header.MidY
            Dim half As Single = size * 0.5F
            Dim color As SKColor = ResolveGlyphColor(ctx)

            Using stroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = plan.GlyphStrokePx,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round,
                .Color = color}
                Using path As New SKPath()
                    ' At progress 0 the three points form a chevron opening to the left; at
                    ' progress 1 they form one opening upward. With half = 5 around (20,20), the
                    ' collapsed points are (18.75,15), (24.5,20), (18.75,25) and the expanded
                    ' points are (15,16.5), (20,21.75), (25,16.5).
                    Dim disclosureProgress As Single = ResolveDisclosureVisualProgress()
                    Dim collapsedFirstX As Single = glyphCenterX - half * 0.25F
                    Dim collapsedFirstY As Single = glyphCenterY - half
                    Dim expandedFirstX As Single = glyphCenterX + half * 0.45F
                    Dim expandedFirstY As Single = glyphCenterY
                    Dim collapsedMiddleX As Single = glyphCenterX - half * 0.25F
                    Dim collapsedMiddleY As Single = glyphCenterY + half
                    Dim expandedMiddleX As Single = glyphCenterX - half
                    Dim expandedMiddleY As Single = glyphCenterY - half * 0.35F
                    Dim collapsedLastX As Single = glyphCenterX
                    Dim collapsedLastY As Single = glyphCenterY + half * 0.35F
                    Dim expandedLastX As Single = glyphCenterX + half
                    Dim expandedLastY As Single = glyphCenterY - half * 0.35F
                    ' Each vertex is interpolated on its own between its collapsed and expanded
                    ' position. The pairing does not follow the variable names; it is read from
                    ' the arguments below.
                    path.MoveTo(
                        Lerp(collapsedFirstX, expandedMiddleX, disclosureProgress),
                        Lerp(collapsedFirstY, expandedMiddleY, disclosureProgress))
                    path.LineTo(
                        Lerp(expandedFirstX, collapsedLastX, disclosureProgress),
                        Lerp(expandedFirstY, collapsedLastY, disclosureProgress))
                    path.LineTo(
                        Lerp(collapsedMiddleX, expandedLastX, disclosureProgress),
                        Lerp(collapsedMiddleY, expandedLastY, disclosureProgress))
                    canvas.DrawPath(path, stroke)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Repaints only when the header hover state actually changes, so moving the pointer inside
        ''' the body does no work.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint)
            Dim hovered As Boolean = IsHeaderHit(ctx, ptPx)
            If hovered = _hoverHeader Then Return
            _hoverHeader = hovered
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnMouseDown(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            ' Only a left-button press on the header of an enabled control is taken. Anything else
            ' returns False and is left unhandled.
            If Not Enabled OrElse button <> CInt(System.Windows.Forms.MouseButtons.Left) OrElse Not IsHeaderHit(ctx, ptPx) Then Return False
            RequestFocus()
            ' The press is only recorded here. The toggle waits for a matching release on the
            ' header in OnMouseUp.
            _pressedHeader = True
            _hoverHeader = True
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
            ' A release with no press recorded by this control is not consumed.
            If Not _pressedHeader Then Return False
            Dim wasHit As Boolean = IsHeaderHit(ctx, ptPx)
            _pressedHeader = False
            _hoverHeader = wasHit
            ' Releasing outside the header cancels the click without toggling, but the release is
            ' still reported as handled.
            If wasHit Then Toggle()
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Sub OnMouseLeave(ByVal ctx As DRAVOLIOThemeContext)
            ' Skips the repaint when there is no hover or press state to clear.
            If Not _hoverHeader AndAlso Not _pressedHeader Then Return
            _hoverHeader = False
            _pressedHeader = False
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clears hover and press unconditionally, whether or not either was set.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ByVal ctx As DRAVOLIOThemeContext)
            _hoverHeader = False
            _pressedHeader = False
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ByVal ctx As DRAVOLIOThemeContext, ByVal keyCode As System.Windows.Forms.Keys) As Boolean
            If Not Enabled Then Return False
            ' The policy maps the key to the next state and takes the current state and text
            ' direction into account. No value means the key does not affect the disclosure.
            Dim nextExpanded As Boolean? = DRAVOLIOExpanderDisclosurePolicy.ResolveKeyboardExpandedState(
                keyCode,
                _isExpanded,
                DRAVOLIOExpanderDisclosurePolicy.ResolveRightToLeft())
            If Not nextExpanded.HasValue Then Return False
            SetExpandedInternal(nextExpanded.Value, True)
            Return True
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' The header always hits. The body area counts only while expanded, so a collapsed control
        ''' lets pointer input outside its header pass through.
        ''' </summary>
        Protected Overrides Function HitTest(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint) As Boolean
            If IsHeaderHit(ctx, ptPx) Then Return True
            If Not _isExpanded Then Return False
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' The raiseChanged parameter lets a caller change state without raising the event. Every
        ''' call in this class passes True.
        ''' </summary>
        Private Sub SetExpandedInternal(ByVal value As Boolean, ByVal raiseChanged As Boolean)
            If _isExpanded = value Then Return
            Dim previousExpanded As Boolean = _isExpanded
            ' The field is set before the motion starts, because the motion's completion callback
            ' reads _isExpanded to choose the final progress.
            _isExpanded = value
            StartDisclosureMotion(previousExpanded, value)
            ' Clears any press in progress, so a release after a keyboard toggle cannot toggle the
            ' control a second time.
            _pressedHeader = False
            ' Hides the children and gives them empty bounds on collapse, or places them in the
            ' content area on expand.
            ApplyAllChildPlacements()
            ' The intrinsic height switches between 42 and 180, so the parent layout must measure
            ' again.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOExpander.IsExpanded")
            InvalidateVisual()
            If raiseChanged Then RaiseExpandedChangedSafe()
        End Sub

        ''' <summary>
        ''' Exceptions thrown by ExpandedChanged handlers are passed to the silencer as
        ''' diagnostic-only. They do not reach the caller of Expand, Collapse, Toggle or the setter.
        ''' </summary>
        Private Sub RaiseExpandedChangedSafe()
            Try
                RaiseEvent ExpandedChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOExpander.ExpandedChanged",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RaiseExpandedChangedSafe")
            End Try
        End Sub

        ''' <summary>
        ''' The order sets the priority: disabled, then pressed, then keyboard focus, then hover.
        ''' </summary>
        Private Function ResolveInteractionState() As DRAVOLIOInteractionState
            If Not Enabled Then Return DRAVOLIOInteractionState.Disabled
            If _pressedHeader Then Return DRAVOLIOInteractionState.Pressed
            If HasKeyboardFocus Then Return DRAVOLIOInteractionState.Focused
            If _hoverHeader Then Return DRAVOLIOInteractionState.Hovered
            Return DRAVOLIOInteractionState.Enabled
        End Function

        Private Function IsHeaderHit(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint) As Boolean
            If ctx Is Nothing Then Return False
            Dim bounds As SKRect = GetPixelHitBounds(ctx)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return False
            ' Builds the same plan as Render, but from the hit bounds. When no plan can be made,
            ' the policy's own header rectangle is used with a safe DPI.
            Dim plan As DRAVOLIOExpanderLayoutPlan = DRAVOLIOExpanderLayoutPlan.Create(ctx, bounds, SizeIntent)
            Dim dpi As Single = If(plan Is Nothing, PixelSnap.SafeDpi(ctx.Dpi), plan.Dpi)
            Return ResolveHeaderBoundsPx(bounds, dpi, plan).Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' The bottom edge is clamped to the bounds. With a top of 10, a bottom of 40 and a header
        ''' height of 42, the header ends at 40 instead of 52.
        ''' </summary>
        Private Shared Function ResolveHeaderBoundsPx(ByVal bounds As SKRect, ByVal dpi As Single, ByVal plan As DRAVOLIOExpanderLayoutPlan) As SKRect
            If plan IsNot Nothing Then
                Return New SKRect(
                    bounds.Left,
                    bounds.Top,
                    bounds.Right,
                    Math.Min(bounds.Bottom, bounds.Top + plan.HeaderHeightPx))
            End If
            Return DRAVOLIOExpanderDisclosurePolicy.ResolveHeaderBoundsPx(bounds, dpi)
        End Function

        Private Sub ApplyAllChildPlacements()
            If Not HasChildLayerInternal() Then Return

            ' Iterates over a snapshot, so children added or removed during placement do not
            ' disturb the loop.
            For Each child As DRAVOLIOControlBase In ChildLayerInternal.GetSnapshot()
                If child Is Nothing Then Continue For
                ApplyChildVisibilityAndBounds(child)
            Next
        End Sub

        Private Sub ApplyChildVisibilityAndBounds(ByVal child As DRAVOLIOControlBase)
            If child Is Nothing Then Return
            ' Visibility always follows the expanded flag, and a collapsed child also gets empty
            ' bounds.
            child.Visible = _isExpanded
            If Not _isExpanded Then
                child.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If

            ' A body with no usable room gives every child empty bounds while they stay visible.
            Dim contentBounds As SKRect = GetContentBoundsLogical()
            If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
                child.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If

            Dim relativeBounds As SKRect = SKRect.Empty
            If Not _relativeChildBounds.TryGetValue(child, relativeBounds) Then
                child.SetLocalLayoutBoundsInternal(contentBounds)
                Return
            End If

            ' The relative rectangle is offset from the content's top-left and is not clipped to
            ' it. With content at (16,74) and a relative rectangle (0,0,100,30), the child is
            ' placed at (16,74,116,104).
            child.SetLocalLayoutBoundsInternal(
                New SKRect(
                    contentBounds.Left + relativeBounds.Left,
                    contentBounds.Top + relativeBounds.Top,
                    contentBounds.Left + relativeBounds.Right,
                    contentBounds.Top + relativeBounds.Bottom))
        End Sub

        Friend Function CreateExpanderReadinessManifest() As DRAVOLIOExpanderReadinessManifest
            Return DRAVOLIOExpanderReadinessManifest.CreateCurrent()
        End Function

        Private Function ResolveTitleForRender() As String
            Return DRAVOLIOExpanderDisclosurePolicy.ResolveRenderTitle(_title)
        End Function

        ''' <summary>
        ''' Measuring and drawing use the same resolved title, so the measured width matches the
        ''' painted text.
        ''' </summary>
        Private Function ResolveTitleForMeasure() As String
            Return ResolveTitleForRender()
        End Function

        ''' <summary>
        ''' The primary text color at alpha 244 comes from the theme. The static color table is used
        ''' when the context or its text theme is missing.
        ''' </summary>
        Private Shared Function ResolveTitleColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx Is Nothing OrElse ctx.TextColorTheme Is Nothing Then Return Color.Text.Primary.WithAlpha(244)
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(244)
        End Function

        Private Shared Function ResolveGlyphColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx Is Nothing OrElse ctx.TextColorTheme Is Nothing Then Return Color.Text.Secondary.WithAlpha(220)
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(220)
        End Function

        ''' <summary>
        ''' A faint secondary text color at alpha 26. DrawSeparator scales it further while the
        ''' disclosure is animating.
        ''' </summary>
        Private Shared Function ResolveSeparatorColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx Is Nothing OrElse ctx.TextColorTheme Is Nothing Then Return Color.Text.Secondary.WithAlpha(26)
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(26)
        End Function

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' Repeated Dispose calls return at once, so the runner and painters are released only
            ' once.
            If _disposedLocal Then Return
            _disposedLocal = True
            If disposing Then
                Try
                    ' The running disclosure timeline is stopped before the painters are released.
                    ' Cleanup errors are swallowed so that the base class is always disposed.
                    StopDisclosureMotion(True)
                    _primitives.Dispose()
                    _shadowPainter.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private _disclosureMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Disclosure progress from 0 (collapsed) to 1 (expanded). It is read only while
        ''' _hasDisclosureMotion is set; otherwise the expanded flag decides.
        ''' </summary>
        Private _disclosureProgress As Single = 1.0F
        Private _hasDisclosureMotion As Boolean

        ''' <summary>
        ''' Starts a timeline from the previous state's endpoint to the new one. A reversal
        ''' mid-animation restarts from 0 or 1, not from the current frame's value.
        ''' </summary>
        Private Sub StartDisclosureMotion(ByVal previousExpanded As Boolean, ByVal nextExpanded As Boolean)
            If _disposedLocal OrElse previousExpanded = nextExpanded Then Return

            ' Any runner still active is disposed first, so only one timeline can drive the
            ' progress fields at a time.
            StopDisclosureMotion(False)
            Dim fromProgress As Single = If(previousExpanded, 1.0F, 0.0F)
            Dim toProgress As Single = If(nextExpanded, 1.0F, 0.0F)
            _disclosureProgress = fromProgress
            _hasDisclosureMotion = True

            ' Uses the ItemAdd motion token when expanding and ItemRemove when collapsing.
            Dim timelinePlan As DRAVOLIOMotionTransitionPlan =
                DRAVOLIOMotionSystem.CreateTransitionPlan(
                    If(nextExpanded, DRAVOLIOMotionTokenId.ItemAdd, DRAVOLIOMotionTokenId.ItemRemove),
                    fromProgress,
                    toProgress)
            ' When the motion system declines to animate, completing at once snaps the progress to
            ' the final state.
            If Not timelinePlan.ShouldAnimate Then
                CompleteDisclosureMotionFrame(Nothing)
                Return
            End If

            ' The runner repaints through InvalidateVisual, writes each frame's value, and calls
            ' the completion handler, which clears the runner reference.
            _disclosureMotionRunner =
                DRAVOLIOMotionSystem.CreateTimelineRunner(
                    Me,
                    "DRAVOLIOExpander.Disclosure",
                    timelinePlan,
                    AddressOf InvalidateVisual,
                    AddressOf ApplyDisclosureMotionFrame,
                    AddressOf CompleteDisclosureMotionFrame,
                    Nothing)
            _disclosureMotionRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplyDisclosureMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' Frame values are clamped to the progress range before they are stored.
            _disclosureProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasDisclosureMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteDisclosureMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            ' The final value comes from the current expanded flag rather than the frame, so it
            ' always agrees with the state.
            _disclosureProgress = If(_isExpanded, 1.0F, 0.0F)
            _hasDisclosureMotion = False
            _disclosureMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' With resetToCurrentState False, only the runner is dropped and the progress fields stay,
        ''' ready for the caller to overwrite.
        ''' </summary>
        Private Sub StopDisclosureMotion(ByVal resetToCurrentState As Boolean)
            If _disclosureMotionRunner IsNot Nothing Then
                _disclosureMotionRunner.Dispose()
                _disclosureMotionRunner = Nothing
            End If
            If resetToCurrentState Then
                _disclosureProgress = If(_isExpanded, 1.0F, 0.0F)
                _hasDisclosureMotion = False
            End If
        End Sub

        ''' <summary>
        ''' All three conditions must hold. A finished or disposed runner reports no active motion
        ''' even if the flag is still set.
        ''' </summary>
        Private Function IsDisclosureMotionActive() As Boolean
            Return _hasDisclosureMotion AndAlso _disclosureMotionRunner IsNot Nothing AndAlso _disclosureMotionRunner.IsRunning
        End Function

        Private Function ResolveDisclosureVisualProgress() As Single
            If _hasDisclosureMotion Then Return DRAVOLIOMotionSystem.ClampProgress(_disclosureProgress)
            Return If(_isExpanded, 1.0F, 0.0F)
        End Function

        ''' <summary>
        ''' Leaves the color as it is outside motion. During motion the alpha is scaled by progress
        ''' and kept within 0 to 255; CInt rounds, so 26 at 0.3 gives 8.
        ''' </summary>
        Private Function ApplyDisclosureMotionAlpha(ByVal color As SKColor) As SKColor
            If Not _hasDisclosureMotion Then Return color

            Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_disclosureProgress)
            Dim alpha As Integer = CInt(CDbl(color.Alpha) * CDbl(progress))
            If alpha < 0 Then alpha = 0
            If alpha > 255 Then alpha = 255
            Return color.WithAlpha(CByte(alpha))
        End Function

        ''' <summary>
        ''' Progress is clamped first, so the chevron points never pass their end positions:
        ''' Lerp(10,20,1.5) returns 20.
        ''' </summary>
        Private Shared Function Lerp(ByVal fromValue As Single, ByVal toValue As Single, ByVal progress As Single) As Single
            Dim clamped As Single = DRAVOLIOMotionSystem.ClampProgress(progress)
            Return fromValue + ((toValue - fromValue) * clamped)
        End Function

    End Class

End Namespace
