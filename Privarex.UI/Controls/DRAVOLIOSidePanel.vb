' A side panel control that paints an acrylic shell, a header 56 units tall (scaled by DPI)
' holding a title, a separator and an optional close glyph, and that hosts child controls inside a
' content rectangle. Children go into the base class's child layer, and optional relative bounds
' kept per child are offset from the content rectangle whenever a child is added and whenever the
' panel's bounds change. The mouse handlers track hover and press on the close button's rectangle
' and raise CloseRequested only when both the press and the release land on it. Two timeline
' runners drive a reveal overlay and a close-button pulse; each start disposes the runner it
' replaces, and Dispose stops both before base disposal. Intrinsic sizing reports fixed preferred,
' minimum and maximum sizes to the layout system.
Option Strict On
Option Explicit On
Option Infer Off

#Region "Imports"

Imports System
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

#End Region

Namespace Controls

    Public NotInheritable Class DRAVOLIOSidePanel
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

#Region "Runtime"

        ''' <summary>
        ''' Painter owned by this panel and disposed only on Dispose(True); Render hands it the
        ''' resolved contract along with the snapped bounds.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

        ''' <summary>
        ''' Offsets measured from the content rectangle's top-left corner. A child with no entry, or
        ''' whose entry has a width or height of zero or less, fills the whole content rectangle.
        ''' RemoveChild and ClearChildren drop entries together with the children.
        ''' </summary>
        Private ReadOnly _relativeChildBounds As New Dictionary(Of DRAVOLIOControlBase, SKRect)()

        ''' <summary>
        ''' Always holds the output of NormalizeTitle, so the setter can compare with it directly
        ''' using ordinal comparison.
        ''' </summary>
        Private _title As String = String.Empty
        Private _showCloseButton As Boolean = True

        ''' <summary>
        ''' Hover and press flags for the close button only; they decide whether the button
        ''' background is painted and whether OnMouseUp acts.
        ''' </summary>
        Private _hoverClose As Boolean
        Private _pressedClose As Boolean
        ''' <summary>
        ''' Set once by Dispose; it stops repeated disposal and keeps both Start motion methods from
        ''' creating runners afterwards.
        ''' </summary>
        Private _disposedLocal As Boolean

        Private _sidePanelRevealRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' A value of 1 means fully revealed. The overlay alpha comes from 1 minus this value, so
        ''' any reset to 1 removes the tint.
        ''' </summary>
        Private _sidePanelRevealProgress As Single = 1.0F
        ''' <summary>
        ''' Drawing needs this flag, a live runner and a running timeline all together; see
        ''' IsSidePanelRevealMotionActive.
        ''' </summary>
        Private _hasSidePanelRevealMotion As Boolean

        Private _sidePanelCloseButtonRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Same scheme as the reveal fields: 0 when a press starts, 1 when it is at rest. The pulse
        ''' fades as the value rises.
        ''' </summary>
        Private _sidePanelCloseButtonProgress As Single = 1.0F
        Private _hasSidePanelCloseButtonMotion As Boolean

#End Region

#Region "Architecture"

        ''' <summary>
        ''' Resolved once per type. If the resolve throws, the static initializer fails and every
        ''' use of DRAVOLIOSidePanel fails with it.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = _
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSidePanel))

#End Region

#Region "Constructors"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The title goes through the same normalization as the Title setter, but no TextChanged or
        ''' layout refresh is raised because the panel is only being built.
        ''' </summary>
        Public Sub New(title As String)
            Me.New()
            _title = DRAVOLIOSidePanelSurfacePolicy.NormalizeTitle(title)
        End Sub

        ''' <summary>
        ''' Factory equivalent to New(title). A Nothing title is passed to NormalizeTitle like any
        ''' other value.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOSidePanel
            Return New DRAVOLIOSidePanel(title)
        End Function

        Friend Shared Function [Default]() As DRAVOLIOSidePanel
            Return Create()
        End Function

#End Region

#Region "UX API"

        ''' <summary>
        ''' Raised only from OnMouseUp through RaiseCloseRequestedSafe. The panel does not hide or
        ''' dispose itself; handlers decide what closing means.
        ''' </summary>
        Public Event CloseRequested As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' The value is normalized before the comparison, so two inputs that normalize to
                ' the same string count as no change and trigger no refresh.
                Dim normalized As String = DRAVOLIOSidePanelSurfacePolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    Exit Property
                End If

                _title = normalized
                ' Order is text notification, then a size-affecting layout refresh (the title can
                ' change measured size), then a repaint.
                RaiseTextChanged()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOSidePanel.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowCloseButton As Boolean
            Get
                Return _showCloseButton
            End Get
            Set(value As Boolean)
                If _showCloseButton = value Then
                    Exit Property
                End If

                _showCloseButton = value
                ' Hiding the button clears hover and press, so showing it again cannot paint a
                ' stale highlight and a pending release is ignored by OnMouseUp.
                If Not value Then
                    _hoverClose = False
                    _pressedClose = False
                End If

                ' Only a repaint is needed: the measured size does not depend on this flag, and
                ' only the title rectangle's reserved right margin changes.
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Fluent wrappers over the properties and child methods return Me for chaining, for
        ''' example Create("Filters").WithCloseButton(False).Add(list).
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOSidePanel
            Title = value
            Return Me
        End Function

        Public Function WithCloseButton(value As Boolean) As DRAVOLIOSidePanel
            ShowCloseButton = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSidePanel
            SetSize(sizeIntent)
            Return Me
        End Function

        Public Function Add(control As DRAVOLIOControlBase) As DRAVOLIOSidePanel
            AddChild(control)
            Return Me
        End Function

        ''' <summary>
        ''' The relative bounds are normalized by the surface policy and stored before the child
        ''' joins the layer, so its first placement already uses them.
        ''' </summary>
        Public Function Add(control As DRAVOLIOControlBase, relativeContentBounds As SKRect) As DRAVOLIOSidePanel
            AddChild(control, relativeContentBounds)
            Return Me
        End Function

        ''' <summary>
        ''' Remove and Clear also discard stored relative bounds; they do not throw on a Nothing
        ''' child.
        ''' </summary>
        Public Function Remove(control As DRAVOLIOControlBase) As DRAVOLIOSidePanel
            RemoveChild(control)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIOSidePanel
            ClearChildren()
            Return Me
        End Function

#End Region

#Region "Owner Child Surface"

        ''' <summary>
        ''' Exposes the base class's child layer, the same collection that AddChild fills and
        ''' placement iterates.
        ''' </summary>
        Friend ReadOnly Property Controls As ControlsLayer
            Get
                Return ChildLayerInternal
            End Get
        End Property

        ''' <summary>
        ''' The child is placed right away against the current content bounds. If the panel has no
        ''' usable size yet it gets empty bounds, and OnBoundsChanged places it again later.
        ''' </summary>
        Friend Sub AddChild(child As DRAVOLIOControlBase)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            ChildLayerInternal.Add(child)
            ApplyChildPlacement(child)
            InvalidateVisual()
        End Sub

        Friend Sub AddChild(child As DRAVOLIOControlBase, relativeContentBounds As SKRect)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            ' The entry is written before the child joins the layer so that ApplyChildPlacement
            ' finds it. Adding a child that is already present overwrites its previous bounds.
            _relativeChildBounds(child) = NormalizeRelativeBounds(relativeContentBounds)
            ChildLayerInternal.Add(child)
            ApplyChildPlacement(child)
            InvalidateVisual()
        End Sub

        Friend Sub RemoveChild(child As DRAVOLIOControlBase)
            ' Unlike the Add methods, a Nothing child is silently ignored here.
            If child Is Nothing Then Exit Sub
            If HasChildLayerInternal() Then ChildLayerInternal.Remove(child)
            ' The stored bounds are removed even when no child layer exists.
            _relativeChildBounds.Remove(child)
            InvalidateVisual()
        End Sub

        Friend Sub ClearChildren()
            If HasChildLayerInternal() Then ChildLayerInternal.Clear()
            _relativeChildBounds.Clear()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Prefers the content bounds computed by the layout pass when both sides exceed 1. Before
        ''' any layout (for example 0x0), it falls back to the policy's content rectangle derived
        ''' from BoundsLogical, and it returns Empty when the panel itself is 1 unit or smaller in
        ''' either direction.
        ''' </summary>
        Friend Function GetContentBoundsLogical() As SKRect
            Dim layoutBounds As SKRect = GetLayoutContentBoundsLogicalInternal()
            If layoutBounds.Width > 1.0F AndAlso layoutBounds.Height > 1.0F Then
                Return layoutBounds
            End If

            Dim bounds As SKRect = MyBase.BoundsLogical
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Return DRAVOLIOSidePanelSurfacePolicy.ResolveContentBounds(bounds)
        End Function

        ''' <summary>
        ''' Replaces a child's relative bounds and re-places it at once. It does not add the child
        ''' to the layer and does not request a repaint.
        ''' </summary>
        Friend Sub SetChildBoundsInContent(child As DRAVOLIOControlBase, relativeContentBounds As SKRect)
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            _relativeChildBounds(child) = NormalizeRelativeBounds(relativeContentBounds)
            ApplyChildPlacement(child)
        End Sub

        ''' <summary>
        ''' Base handling runs first, then every child is re-placed against the new content
        ''' rectangle.
        ''' </summary>
        Protected Overrides Sub OnBoundsChanged()
            MyBase.OnBoundsChanged()
            ApplyAllChildPlacements()
        End Sub

#End Region

#Region "Size Contract"

        ''' <summary>
        ''' Preferred and minimum sizes both run the full intrinsic measurement and keep one field
        ''' of the result. A Nothing context falls back to the default size context.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetPreferredLayoutSize

            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize _
            Implements IMASLayoutParticipant.GetMinLayoutSize

            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
            Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Fixed figures: preferred 360x420, minimum 260x240, maximum width 520 with unbounded
            ' height. The caller's intent is normalized before the resolver combines it with these
            ' figures and the policy's content inset.
            Dim preferred As New SKSize(360.0F, 420.0F)
            Dim min As New SKSize(260.0F, 240.0F)
            Dim contentInset As DRAVOLIOLayoutInset = DRAVOLIOSidePanelSurfacePolicy.ResolveContentInset()

            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                min,
                New SKSize(520.0F, Single.PositiveInfinity),
                DRAVOLIOSize.Normalize(intent),
                sizeContext,
                True,
                True,
                contentInset,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Converts the layout measure context to a size context. Nothing maps to the default
        ''' context produced by EnsureContext.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function


#End Region

#Region "Render"

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)

            ' Nothing is drawn without a canvas, a theme context, or bounds larger than 1 pixel on
            ' both sides.
            If canvas Is Nothing Then Exit Sub
            If ctx Is Nothing Then Exit Sub
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Exit Sub

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Snapping to the pixel grid can change the rectangle's size, so the degenerate-size
            ' check repeats on the snapped result.
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Exit Sub

            ' Paint order matters: shell, then header, then the reveal overlay last, so the
            ' overlay tints everything below it.
            _primitives.DrawPanelShellAcrylic_NoShadow(canvas, ctx, bounds, dpi, _contract)
            DrawHeader(canvas, ctx, bounds, dpi)
            DrawSidePanelRevealMotionOverlay(canvas, ctx, bounds, dpi)

        End Sub

        Private Sub DrawHeader(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            bounds As SKRect,
            dpi As Single)

            ' The header is 56 units times DPI, for example 84 px at DPI 1.5. IsCloseHit rebuilds
            ' the same rectangle, so the hit area matches what is drawn.
            Dim header As New SKRect(
                bounds.Left,
                bounds.Top,
                bounds.Right,
                bounds.Top + (56.0F * dpi))

            Using line As New SKPaint()
                line.IsAntialias = True
                line.Style = SKPaintStyle.Stroke
                ' The stroke is never thinner than 1 px, even at DPI below 1.
                line.StrokeWidth = Math.Max(1.0F, 1.0F * dpi)
                line.Color = ResolveSeparatorColor(ctx)

                ' The separator runs along the header's bottom edge, inset 18 units times DPI from
                ' each side.
                canvas.DrawLine(
                    header.Left + (18.0F * dpi),
                    header.Bottom,
                    header.Right - (18.0F * dpi),
                    header.Bottom,
                    line)
            End Using

            ' The right margin reserves room for the close button: 52 units times DPI when it is
            ' shown, otherwise 18. At DPI 2 on a 400 px wide panel, the title ends at x=296 with
            ' the button and x=364 without it.
            Dim titleRect As New SKRect(
                header.Left + (18.0F * dpi),
                header.Top,
                header.Right - ResolveCloseReservePx(dpi),
                header.Bottom)

            ' The title is drawn as a single left-aligned line in the Body style using the primary
            ' text color.
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                ResolveTitleText(),
                titleRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                ResolveTitleColor(ctx),
                TypographyTextPrimitives.TextAlign.Left,
                False,
                Nothing,
                0.6F,
                18,
                0,
                0.75F,
                Nothing,
                Nothing)

            If _showCloseButton Then
                DrawCloseButton(canvas, ctx, header, dpi)
            End If

        End Sub

        Private Sub DrawCloseButton(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            header As SKRect,
            dpi As Single)

            ' The button rectangle comes from the surface policy, given the header rectangle. A
            ' degenerate result skips the whole button.
            Dim rect As SKRect = ResolveCloseButtonBoundsPx(header, dpi)

            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Exit Sub

            ' The rounded background appears only while the button is hovered or pressed: alpha 45
            ' when pressed, 28 when only hovered.
            If _hoverClose OrElse _pressedClose Then
                Using fill As New SKPaint()
                    fill.IsAntialias = True
                    fill.Style = SKPaintStyle.Fill
                    fill.Color = ResolveCloseFillColor(ctx, _pressedClose)

                    Dim radius As Single = 9.0F * dpi
                    canvas.DrawRoundRect(rect, radius, radius, fill)
                End Using
            End If

            ' The pulse is drawn between the background and the glyph, so the X stays on top of
            ' the pulse outline.
            DrawSidePanelCloseButtonPulse(canvas, ctx, rect, dpi)

            Using stroke As New SKPaint()
                stroke.IsAntialias = True
                stroke.Style = SKPaintStyle.Stroke
                stroke.StrokeWidth = Math.Max(1.0F, 1.7F * dpi)
                stroke.StrokeCap = SKStrokeCap.Round
                stroke.Color = ResolveTitleColor(ctx).WithAlpha(230)

                ' The X is two diagonals inset 10 units times DPI from each corner. At DPI 1, a 32
                ' px square runs from (10,10) to (22,22) inside the rectangle.
                Dim inset As Single = 10.0F * dpi
                canvas.DrawLine(
                    rect.Left + inset,
                    rect.Top + inset,
                    rect.Right - inset,
                    rect.Bottom - inset,
                    stroke)

                canvas.DrawLine(
                    rect.Right - inset,
                    rect.Top + inset,
                    rect.Left + inset,
                    rect.Bottom - inset,
                    stroke)
            End Using

        End Sub

#End Region

#Region "Mouse"

        ''' <summary>
        ''' A repaint is requested only when the hover state actually changes, not on every move.
        ''' IsCloseHit returns False while the button is hidden.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim hoverClose As Boolean = IsCloseHit(ctx, ptPx)
            If hoverClose <> _hoverClose Then
                _hoverClose = hoverClose
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' A press is claimed only when the panel is enabled, the button is shown, the button
            ' code equals &H100000 and the point lies in the close rectangle. Any other press
            ' returns False and is not consumed.
            If Not Enabled OrElse Not _showCloseButton Then Return False
            If button <> &H100000 Then Return False
            If Not IsCloseHit(ctx, ptPx) Then Return False

            ' Focus is requested and the press pulse starts before the repaint, so the first
            ' repainted frame already includes the pulse.
            RequestFocus()
            _pressedClose = True
            _hoverClose = True
            StartSidePanelCloseButtonMotion()
            InvalidateVisual()
            Return True
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only a release that follows a press claimed by OnMouseDown is handled. The button
            ' code and Enabled are not checked again here.
            If Not _pressedClose Then Return False

            ' Closing requires the release to fall inside the close rectangle too, so dragging off
            ' the button before releasing cancels. The release returns True and is consumed either
            ' way.
            Dim shouldClose As Boolean = IsCloseHit(ctx, ptPx)
            _pressedClose = False
            _hoverClose = shouldClose
            If shouldClose Then
                RaiseCloseRequestedSafe()
            End If
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Leaving the panel clears both flags, which cancels a pending press. The repaint happens
        ''' only if something changed.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            If _hoverClose OrElse _pressedClose Then
                _hoverClose = False
                _pressedClose = False
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Cancel clears both flags and repaints unconditionally.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            _hoverClose = False
            _pressedClose = False
            InvalidateVisual()
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return True
        End Function

#End Region

#Region "Placement"

        Private Sub ApplyAllChildPlacements()
            If Not HasChildLayerInternal() Then Exit Sub
            ' Iterates a snapshot array of the child layer, where AddChild puts children, so
            ' placing a child cannot disturb the enumeration.
            Dim children As DRAVOLIOControlBase() = ChildLayerInternal.GetSnapshot()
            For Each child As DRAVOLIOControlBase In children
                ApplyChildPlacement(child)
            Next
        End Sub

        ''' <summary>
        ''' There are three outcomes. Degenerate content gives the child empty bounds. A missing or
        ''' empty relative entry gives the full content rectangle. Otherwise the offsets are shifted
        ''' by the content origin: content (16,72,344,404) with relative (0,0,100,40) places the
        ''' child at (16,72,116,112).
        ''' </summary>
        Private Sub ApplyChildPlacement(child As DRAVOLIOControlBase)
            If child Is Nothing Then Exit Sub

            Dim content As SKRect = GetContentBoundsLogical()
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
                child.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Exit Sub
            End If

            Dim relativeBounds As SKRect = SKRect.Empty
            If Not _relativeChildBounds.TryGetValue(child, relativeBounds) OrElse
                relativeBounds.Width <= 0.0F OrElse
                relativeBounds.Height <= 0.0F Then

                child.SetLocalLayoutBoundsInternal(content)
                Exit Sub
            End If

            child.SetLocalLayoutBoundsInternal(New SKRect(
                content.Left + relativeBounds.Left,
                content.Top + relativeBounds.Top,
                content.Left + relativeBounds.Right,
                content.Top + relativeBounds.Bottom))
        End Sub

        Private Shared Function NormalizeRelativeBounds(value As SKRect) As SKRect
            Return DRAVOLIOSidePanelSurfacePolicy.NormalizeRelativeBounds(value)
        End Function

        ''' <summary>
        ''' The header rectangle is rebuilt from the current pixel bounds with the same 56-unit
        ''' height as DrawHeader. A Nothing context falls back to DPI 1.
        ''' </summary>
        Private Function IsCloseHit(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If Not _showCloseButton Then Return False

            Dim bounds As SKRect = GetPixelBounds(ctx)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return False

            Dim dpi As Single = PixelSnap.SafeDpi(If(ctx Is Nothing, 1.0F, ctx.Dpi))
            Dim rect As SKRect = ResolveCloseButtonBoundsPx(
                New SKRect(bounds.Left, bounds.Top, bounds.Right, bounds.Top + (56.0F * dpi)),
                dpi)

            Return rect.Contains(ptPx.X, ptPx.Y)
        End Function

        Private Shared Function ResolveCloseButtonBoundsPx(header As SKRect, dpi As Single) As SKRect
            Return DRAVOLIOSidePanelSurfacePolicy.ResolveCloseButtonBoundsPx(header, dpi)
        End Function

        ''' <summary>
        ''' These widths match DrawHeader: 18 units matches the left title inset, and 52 leaves room
        ''' for the button.
        ''' </summary>
        Private Function ResolveCloseReservePx(dpi As Single) As Single
            If Not _showCloseButton Then Return 18.0F * dpi
            Return 52.0F * dpi
        End Function

        Private Function ResolveTitleText() As String
            Return DRAVOLIOSidePanelSurfacePolicy.ResolveRenderTitle(_title)
        End Function

        Private Shared Function NormalizeText(value As String) As String
            Return DRAVOLIOSidePanelSurfacePolicy.NormalizeTitle(value)
        End Function

        ''' <summary>
        ''' The theme's primary text color is used when present, otherwise the static palette. Both
        ''' are given alpha 245.
        ''' </summary>
        Private Shared Function ResolveTitleColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(245)
            End If

            Return Color.Text.Primary.WithAlpha(245)
        End Function

        ''' <summary>
        ''' The separator uses the secondary text color at alpha 74, with the same fallback rule as
        ''' the title color.
        ''' </summary>
        Private Shared Function ResolveSeparatorColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(74)
            End If

            Return Color.Text.Secondary.WithAlpha(74)
        End Function

        ''' <summary>
        ''' The button background is the title color at low alpha, stronger when pressed (45) than
        ''' when hovered (28).
        ''' </summary>
        Private Shared Function ResolveCloseFillColor(
            ctx As DRAVOLIOThemeContext,
            pressed As Boolean) As SKColor

            Dim primary As SKColor = ResolveTitleColor(ctx)
            Return primary.WithAlpha(If(pressed, CByte(45), CByte(28)))
        End Function

        ''' <summary>
        ''' An exception from a handler is caught and reported as diagnostic-only, so it never
        ''' leaves the mouse-up path. Handlers after the one that threw are not called.
        ''' </summary>
        Private Sub RaiseCloseRequestedSafe()
            Try
                RaiseEvent CloseRequested(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOSidePanel.CloseRequested", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Returns CreateCurrent() and does not depend on this instance's state.
        ''' </summary>
        Friend Function CreateSidePanelReadinessManifest() As DRAVOLIOSidePanelReadinessManifest
            Return DRAVOLIOSidePanelReadinessManifest.CreateCurrent()
        End Function

#End Region

#Region "Disposal"

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The flag is set before any cleanup, so a repeated or re-entrant Dispose exits at
            ' once.
            If _disposedLocal Then Exit Sub
            _disposedLocal = True

            ' Runners are stopped, and their state reset, whether or not disposing is True. The
            ' painter is released only on the managed path, and base disposal runs last.
            StopSidePanelRevealMotion(True)
            StopSidePanelCloseButtonMotion(True)
            If disposing Then
                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region "Motion"

        ''' <summary>
        ''' Starts the reveal tint from full strength: progress goes to 0 and a 0-to-1 plan is
        ''' requested. If the plan says not to animate, completion runs at once and resets progress
        ''' to 1, so no overlay is ever drawn.
        ''' </summary>
        Friend Sub StartSidePanelRevealMotion()
            If _disposedLocal Then Exit Sub

            ' The old runner is disposed without resetting state, so two runners never write the
            ' same progress and the fresh start values set next are kept.
            StopSidePanelRevealMotion(False)

            _sidePanelRevealProgress = 0.0F
            _hasSidePanelRevealMotion = True

            Dim plan As DRAVOLIOMotionTransitionPlan =
                DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.PanelReveal, 0.0F, 1.0F)

            If Not plan.ShouldAnimate Then
                CompleteSidePanelRevealMotionFrame(Nothing)
                Exit Sub
            End If

            ' The runner repaints through InvalidateVisual, reports each frame to the Apply method
            ' and calls the Complete method when the timeline ends.
            _sidePanelRevealRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOSidePanel.PanelReveal",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplySidePanelRevealMotionFrame,
                AddressOf CompleteSidePanelRevealMotionFrame,
                Nothing)

            _sidePanelRevealRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplySidePanelRevealMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Exit Sub

            ' Eased progress is clamped before storing, so overshooting easing cannot push the
            ' overlay alpha outside its range.
            _sidePanelRevealProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _hasSidePanelRevealMotion = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The frame argument is ignored; completion disposes the runner and restores the rest
        ''' state (progress 1).
        ''' </summary>
        Private Sub CompleteSidePanelRevealMotionFrame(frame As DRAVOLIOMotionFrame)
            StopSidePanelRevealMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Passing False keeps the progress values, which the restart path overwrites right away;
        ''' True returns to the rest state.
        ''' </summary>
        Private Sub StopSidePanelRevealMotion(resetState As Boolean)
            If _sidePanelRevealRunner IsNot Nothing Then
                _sidePanelRevealRunner.Dispose()
                _sidePanelRevealRunner = Nothing
            End If

            If resetState Then
                _sidePanelRevealProgress = 1.0F
                _hasSidePanelRevealMotion = False
            End If
        End Sub

        ''' <summary>
        ''' All three conditions must hold, so the overlay disappears as soon as the runner is
        ''' disposed, even if progress was never reset.
        ''' </summary>
        Private Function IsSidePanelRevealMotionActive() As Boolean
            Return _hasSidePanelRevealMotion AndAlso _sidePanelRevealRunner IsNot Nothing AndAlso _sidePanelRevealRunner.IsRunning
        End Function

        ''' <summary>
        ''' Same lifecycle as the reveal motion, driven by the PressRelease token and started by
        ''' each accepted press on the close button.
        ''' </summary>
        Private Sub StartSidePanelCloseButtonMotion()
            If _disposedLocal Then Exit Sub

            StopSidePanelCloseButtonMotion(False)

            _sidePanelCloseButtonProgress = 0.0F
            _hasSidePanelCloseButtonMotion = True

            Dim plan As DRAVOLIOMotionTransitionPlan =
                DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.PressRelease, 0.0F, 1.0F)

            If Not plan.ShouldAnimate Then
                CompleteSidePanelCloseButtonMotionFrame(Nothing)
                Exit Sub
            End If

            _sidePanelCloseButtonRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOSidePanel.CloseButton",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplySidePanelCloseButtonMotionFrame,
                AddressOf CompleteSidePanelCloseButtonMotionFrame,
                Nothing)

            _sidePanelCloseButtonRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplySidePanelCloseButtonMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Exit Sub

            ' Progress is clamped so the pulse alpha and its growth stay within their bounds.
            _sidePanelCloseButtonProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _hasSidePanelCloseButtonMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteSidePanelCloseButtonMotionFrame(frame As DRAVOLIOMotionFrame)
            StopSidePanelCloseButtonMotion(True)
            InvalidateVisual()
        End Sub

        Private Sub StopSidePanelCloseButtonMotion(resetState As Boolean)
            If _sidePanelCloseButtonRunner IsNot Nothing Then
                _sidePanelCloseButtonRunner.Dispose()
                _sidePanelCloseButtonRunner = Nothing
            End If

            If resetState Then
                _sidePanelCloseButtonProgress = 1.0F
                _hasSidePanelCloseButtonMotion = False
            End If
        End Sub

        Private Function IsSidePanelCloseButtonMotionActive() As Boolean
            Return _hasSidePanelCloseButtonMotion AndAlso _sidePanelCloseButtonRunner IsNot Nothing AndAlso _sidePanelCloseButtonRunner.IsRunning
        End Function

        Private Sub DrawSidePanelRevealMotionOverlay(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            bounds As SKRect,
            dpi As Single)

            If canvas Is Nothing Then Exit Sub
            If Not IsSidePanelRevealMotionActive() Then Exit Sub
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Exit Sub

            ' Opening is how much of the reveal remains. The overlay is skipped once it falls to
            ' 0.001 or below.
            Dim opening As Single = 1.0F - DRAVOLIOMotionSystem.ClampProgress(_sidePanelRevealProgress)

            If opening <= 0.001F Then Exit Sub

            ' Alpha is 54 times opening, truncated into 0..72. At progress 0.25, opening is 0.75
            ' and CInt(40.5) rounds to even, giving 40.
            Dim accentAlpha As Byte =
                CType(Math.Max(0,
                    Math.Min(72,
                        CInt(54.0 * opening))), Byte)

            Dim accent As SKColor =
                ResolveSidePanelMotionAccent(ctx).WithAlpha(accentAlpha)

            ' Resolves to 12 units times DPI, the larger of the two values.
            Dim radius As Single =
                Math.Max(12.0F * dpi, 9.0F * dpi)

            Using fill As New SKPaint()
                fill.IsAntialias = True
                fill.Style = SKPaintStyle.Fill
                fill.Color = accent
                fill.BlendMode = SKBlendMode.SrcOver

                canvas.DrawRoundRect(
                    bounds,
                    radius,
                    radius,
                    fill)
            End Using

        End Sub

        Private Sub DrawSidePanelCloseButtonPulse(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            buttonRect As SKRect,
            dpi As Single)

            If canvas Is Nothing Then Exit Sub
            If Not IsSidePanelCloseButtonMotionActive() Then Exit Sub
            If buttonRect.Width <= 1.0F OrElse buttonRect.Height <= 1.0F Then Exit Sub

            ' The pulse fades while it grows. At progress 0.5 the alpha is CInt(36) = 36 and the
            ' outline expands 1 unit times DPI on each side; at progress 1 it is skipped.
            Dim pulseProgress As Single =
                DRAVOLIOMotionSystem.ClampProgress(_sidePanelCloseButtonProgress)

            Dim pulseFade As Single = 1.0F - pulseProgress
            If pulseFade <= 0.001F Then Exit Sub

            ' Alpha is 72 times the fade, truncated into 0..96, so the strongest outline, just
            ' after the press starts, is 72.
            Dim pulseAlpha As Byte =
                CType(Math.Max(0,
                    Math.Min(96,
                        CInt(72.0 * pulseFade))), Byte)

            Dim expand As Single =
                pulseProgress * 2.0F * dpi

            Dim pulseRect As New SKRect(
                buttonRect.Left - expand,
                buttonRect.Top - expand,
                buttonRect.Right + expand,
                buttonRect.Bottom + expand)

            Dim radius As Single = 11.0F * dpi

            Using pulsePaint As New SKPaint()
                pulsePaint.IsAntialias = True
                pulsePaint.Style = SKPaintStyle.Stroke
                pulsePaint.StrokeWidth = Math.Max(1.0F, 1.25F * dpi)
                pulsePaint.Color = ResolveSidePanelMotionAccent(ctx).WithAlpha(pulseAlpha)
                pulsePaint.BlendMode = SKBlendMode.SrcOver

                canvas.DrawRoundRect(
                    pulseRect,
                    radius,
                    radius,
                    pulsePaint)
            End Using

        End Sub

        ''' <summary>
        ''' Fallback chain for the motion accent: brand primary, then the semantic Info color, then
        ''' the static accent palette.
        ''' </summary>
        Private Shared Function ResolveSidePanelMotionAccent(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return Color.Accent.Accent2
        End Function

#End Region

    End Class

End Namespace
