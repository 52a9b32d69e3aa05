' Shows text next to the pointer as an overlay tooltip, with a delayed or instant fade-in,
' optional hover-rectangle tracking and a fading or instant close. ShowAt and ShowForRect go
' through ShowCore, which resolves text from the text store and sets flags on the shared state
' object. StartAnimation registers a per-frame consumer whose timeline step advances that state
' until nothing is pending or visible, then unregisters. Drawing happens only while opacity and
' text make the tooltip visible, and viewport pixel bounds are placed on the state only for the
' length of each render call. Lifecycle events mostly force an instant close, while a mouse cancel
' fades out.
Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Timing
Imports SkiaSharp

Namespace Controls

    ''' <summary>
    ''' Represents the canonical Privarex tooltip component.
    ''' Follows the unified DRAVOLIO component lifecycle/input/render model.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltip
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Callback that supplies tooltip text on demand; AttachProvider hands it to the text store
        ''' and ClearProvider detaches it.
        ''' </summary>
        Friend Delegate Function TooltipTextProvider() As String

        ''' <summary>
        ''' The values are explicit; GetVisiblePlacement reports whichever one the state last
        ''' recorded.
        ''' </summary>
        Friend Enum TooltipPlacement
            Top = 0
            Bottom = 1
            Right = 2
            Left = 3
        End Enum

        ''' <summary>
        ''' Resolved once for the type when the class is first initialized; an exception raised here
        ''' stops every instance from being created.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTooltip))

        Private ReadOnly _renderer As TooltipRenderer
        ''' <summary>
        ''' Mutable tooltip state shared by the show, pointer and hide paths, the timeline and the
        ''' layout engine.
        ''' </summary>
        Private ReadOnly _state As New DRAVOLIOTooltipState()
        Private ReadOnly _text As New DRAVOLIOTooltipTextStore()
        Private ReadOnly _layout As New DRAVOLIOTooltipLayoutEngine()
        Private ReadOnly _timeline As New DRAVOLIOTooltipTimeline()
        ''' <summary>
        ''' Optional extra redraw callback, run after InvalidateVisual on each invalidate request;
        ''' any exception it throws is swallowed.
        ''' </summary>
        Private ReadOnly _externalInvalidate As Action
        ''' <summary>
        ''' Stored material key, kept in the normalized form the setter produces.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"

        Friend Sub New(Optional externalInvalidate As Action = Nothing)
            _externalInvalidate = externalInvalidate
            _renderer = New TooltipRenderer()
            Visible = True
            Enabled = True
            ' Placeholder 1x1 logical bounds until a viewport is set or RenderAsFloat assigns real
            ' bounds.
            SetLocalLayoutBoundsInternal(New SKRect(0F, 0F, 1F, 1F))
        End Sub

        Friend Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                ' The key is normalized before the case-insensitive comparison, so a value equal
                ' to the stored key after normalizing causes no redraw.
                Dim normalized = Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then Return
                _surfaceMaterialKey = normalized
                RequestTooltipInvalidate()
            End Set
        End Property

        Friend Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOTooltip
            SurfaceMaterial = materialKey
            Return Me
        End Function

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return _state.IsOpen
            End Get
        End Property

        Friend ReadOnly Property HasVisibleTooltip As Boolean
            Get
                ' Opacity must exceed 0.01 and the rendered text must not be blank; for example,
                ' opacity 0.005 counts as hidden, so nothing is drawn.
                Return _state.Opacity > 0.01F AndAlso Not String.IsNullOrWhiteSpace(_state.GetRenderedTooltipText())
            End Get
        End Property

        Friend Sub SetStaticText(text As String)
            _text.SetStaticText(text)
        End Sub

        Friend Sub AttachProvider(provider As TooltipTextProvider)
            _text.AttachProvider(provider)
        End Sub

        Friend Sub ClearProvider()
            _text.ClearProvider()
        End Sub

        Friend Sub SetViewportLogicalBounds(viewportLogical As SKRect)
            ' Invalid bounds are ignored without error, and the previous layout bounds stay in
            ' place.
            If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 0F OrElse viewportLogical.Height <= 0F Then Return
            If Not IsFinite(viewportLogical.Left) OrElse Not IsFinite(viewportLogical.Top) OrElse Not IsFinite(viewportLogical.Right) OrElse Not IsFinite(viewportLogical.Bottom) Then Return

            SetLocalLayoutBoundsInternal(viewportLogical)
            RequestTooltipInvalidate()
        End Sub

        Friend Sub SetViewportSizeLogical(width As Single, height As Single)
            ' For example, 800 by 600 becomes the rectangle (0, 0, 800, 600) at the origin.
            If width <= 0F OrElse height <= 0F OrElse Not IsFinite(width) OrElse Not IsFinite(height) Then Return
            SetViewportLogicalBounds(New SKRect(0F, 0F, width, height))
        End Sub

        Friend Sub ShowAt(clientX As Single, clientY As Single, Optional text As String = Nothing)
            ' No hover rectangle, and the tooltip shows at once; ShowForRect passes False instead,
            ' so it waits for the delayed show.
            ShowCore(New SKPoint(clientX, clientY), SKRect.Empty, False, text, True)
        End Sub

        Friend Sub ShowForRect(hoverRectClientPx As SKRect, clientX As Single, clientY As Single, Optional text As String = Nothing)
            ShowCore(New SKPoint(clientX, clientY), hoverRectClientPx, True, text, False)
        End Sub

        Private Sub ShowCore(anchorPt As SKPoint,
                             hoverRectClientPx As SKRect,
                             hasHoverRect As Boolean,
                             text As String,
                             showImmediately As Boolean)
            ' Show requests are ignored while the control is hidden or disabled.
            If Not Visible OrElse Not Enabled Then Return

            ' A NaN or infinite anchor cannot be placed, so any current tooltip is closed at once
            ' instead.
            If Not IsFinite(anchorPt.X) OrElse Not IsFinite(anchorPt.Y) Then
                HideTooltipImmediate()
                Return
            End If

            ' hasHoverRect is True only from ShowForRect, so only that path rejects an unusable
            ' rectangle.
            If hasHoverRect AndAlso Not IsUsableRect(hoverRectClientPx) Then
                HideTooltipImmediate()
                Return
            End If

            ' Nothing keeps the current store contents, such as an attached provider; any other
            ' string replaces the static text.
            If text IsNot Nothing Then
                _text.SetStaticText(text)
            End If

            Dim resolvedText = _text.ResolveText()

            ' Blank resolved text starts a fading hide rather than showing an empty panel.
            If String.IsNullOrWhiteSpace(resolvedText) Then
                HideTooltip()
                Return
            End If

            _state.WantsVisible = True
            _state.AnchorClientPx = anchorPt
            _state.LastPointerClientPx = anchorPt

            ' The smoothed anchor is seeded only the first time, so smoothing starts from the real
            ' pointer position.
            If Not _state.HasAnchor Then
                _state.SmoothAnchorClientPx = anchorPt
                _state.HasAnchor = True
            End If

            If hasHoverRect Then
                _state.HoverRectClientPx = hoverRectClientPx
                ' Usability was already checked above, so for a usable rectangle this evaluates to
                ' True.
                _state.HasHoverRect = (Not hoverRectClientPx.IsEmpty AndAlso
                                       hoverRectClientPx.Width > 0F AndAlso
                                       hoverRectClientPx.Height > 0F)
            Else
                _state.ClearHoverRect()
            End If

            ' A new show request cancels any fade-out in progress.
            _state.PendingHide = False

            ' Already open or still fading: retarget to full opacity and swap the text with no new
            ' delay.
            If _state.IsOpen OrElse _state.Opacity > 0.01F OrElse _state.TargetOpacity > 0F Then
                _state.PendingShow = False
                _state.IsOpen = True
                _state.TargetOpacity = 1F
                _state.VisibleText = resolvedText
                StartAnimation()
                RequestTooltipInvalidate()
                Return
            End If

            ' A repeat request for the same pending text leaves PendingShowStartedUtc as it is, so
            ' the delay keeps running.
            If _state.PendingShow AndAlso
               String.Equals(_state.PendingShowText, resolvedText, StringComparison.Ordinal) Then
                _state.PendingShowText = resolvedText
                _state.VisibleText = resolvedText
                StartAnimation()
                RequestTooltipInvalidate()
                Return
            End If

            ' ShowAt path: opacity jumps straight to 1 with no fade-in.
            If showImmediately Then
                _state.PendingShow = False
                _state.PendingShowText = resolvedText
                _state.VisibleText = resolvedText
                _state.IsOpen = True
                _state.Opacity = 1F
                _state.TargetOpacity = 1F
                StartAnimation()
                RequestTooltipInvalidate()
                Return
            End If

            ' Delayed show: the start time is recorded and TargetOpacity stays 0, so nothing fades
            ' in yet.
            _state.PendingShow = True
            _state.PendingShowText = resolvedText
            _state.VisibleText = resolvedText
            _state.PendingShowStartedUtc = DRAVOLIOVisualClock.UtcNow()
            _state.TargetOpacity = 0F
            StartAnimation()
            RequestTooltipInvalidate()
        End Sub

        Friend Sub UpdatePointer(clientX As Single, clientY As Single)
            If Not Visible OrElse Not Enabled Then Return

            If Not IsFinite(clientX) OrElse Not IsFinite(clientY) Then
                HideTooltipImmediate()
                Return
            End If

            Dim pt As New SKPoint(clientX, clientY)
            ' The distance is taken against the previous pointer position, before
            ' LastPointerClientPx is overwritten below.
            Dim moveDist = DRAVOLIOTooltipTimeline.Distance(_state.LastPointerClientPx, pt)

            _state.LastPointerClientPx = pt
            _state.AnchorClientPx = pt

            ' Leaving the tracked hover rectangle starts a fading hide.
            If _state.HasHoverRect AndAlso Not DRAVOLIOTooltipTimeline.IsPointerInsideHoverRect(_state, pt) Then
                HideTooltip()
                Return
            End If

            If Not _state.HasAnchor Then
                _state.SmoothAnchorClientPx = pt
                _state.HasAnchor = True
            End If

            ' A pending hide is cancelled if visibility is still wanted and the pointer moved at
            ' most 12.5 px; for example, a 10 px move reopens the tooltip, while a 20 px move lets
            ' the hide continue.
            If _state.PendingHide AndAlso _state.WantsVisible AndAlso moveDist <= 12.5F Then
                _state.PendingHide = False
                _state.IsOpen = True
                _state.TargetOpacity = 1F
            End If

            ' A move of more than 10 px restarts the show delay, so a delayed tooltip appears only
            ' once the pointer rests; for example, repeated 15 px moves keep pushing it back.
            If _state.PendingShow AndAlso moveDist > 10F Then
                _state.PendingShowStartedUtc = DRAVOLIOVisualClock.UtcNow()
            End If

            ' Frames are requested only while something is shown, fading or pending, so an idle
            ' tooltip costs nothing.
            If _state.IsOpen OrElse _state.TargetOpacity > 0F OrElse _state.PendingShow OrElse _state.PendingHide Then
                StartAnimation()
                RequestTooltipInvalidate()
            End If
        End Sub

        Friend Sub HideTooltip()
            _state.WantsVisible = False
            _state.PendingShow = False
            _state.ClearHoverRect()

            ' Something is still visible or heading there, so fade out and let the timeline finish
            ' the hide.
            If _state.IsOpen OrElse _state.Opacity > 0.01F OrElse _state.TargetOpacity > 0F Then
                _state.PendingHide = True
                _state.PendingHideStartedUtc = DRAVOLIOVisualClock.UtcNow()
                StartAnimation()
                RequestTooltipInvalidate()
                Return
            End If

            ' Nothing is visible, so the state goes straight to hidden without animating.
            _state.CompleteHiddenState()
            RequestTooltipInvalidate()
        End Sub

        Friend Sub HideTooltipImmediate()
            ForceCloseImmediately()
        End Sub

        Friend Sub ClearTooltip()
            ' Unlike HideTooltipImmediate, this also empties the text store before closing.
            _text.Clear()
            ForceCloseImmediately()
        End Sub

        Friend Function GetTooltipText() As String
            ' Resolves from the store, which may call the provider; GetVisibleTooltipText instead
            ' returns what the state renders.
            Return _text.ResolveText()
        End Function

        Friend Function GetVisibleTooltipText() As String
            Return _state.GetRenderedTooltipText()
        End Function

        Friend Function GetVisibleOpacity() As Single
            ' Clamped so callers never see opacity outside the progress range.
            Return DRAVOLIOMotionSystem.ClampProgress(_state.Opacity)
        End Function

        Friend Function GetVisiblePlacement() As TooltipPlacement
            Return _state.LastPlacement
        End Function

        Friend Function GetVisibleAnchorPx(ctx As Theming.DRAVOLIOThemeContext) As SKPoint
            Return _layout.GetAnchorPx(ctx, _state)
        End Function

        Friend Function GetArrowSizePx(ctx As Theming.DRAVOLIOThemeContext) As Single
            Return _layout.GetArrowSizePx(ctx)
        End Function

        Friend Function GetVisiblePanelRectPx(ctx As Theming.DRAVOLIOThemeContext) As SKRect
            If ctx Is Nothing Then Return SKRect.Empty
            Return _layout.GetPanelRectPx(ctx, _state, GetPixelBounds(ctx))
        End Function

        Friend Function GetVisibleTextRectPx(ctx As Theming.DRAVOLIOThemeContext) As SKRect
            If ctx Is Nothing Then Return SKRect.Empty
            Return _layout.GetTextRectPx(ctx, _state, GetPixelBounds(ctx))
        End Function

        Friend Function GetVisibleWrappedLines(ctx As Theming.DRAVOLIOThemeContext, dpi As Single) As List(Of String)
            ' Wraps using the width limit the state recorded from the last layout.
            Return _layout.BuildWrappedLines(ctx, dpi, _state.GetRenderedTooltipText(), _state.LastTextMaxWidthPx, 8)
        End Function

        Friend Function GetVisibleLineHeightPx(ctx As Theming.DRAVOLIOThemeContext) As Single
            Return _layout.GetLineHeightPx(ctx)
        End Function

        ''' <summary>
        ''' The tooltip never takes keyboard focus.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Returns the tooltip overlay's intrinsic preferred layout size.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout hooks measure with the control's current SizeIntent and return different
            ' parts of one result.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Returns the tooltip overlay's smallest readable measured size.
        ''' </summary>
        Friend Function GetMinLayoutSize(context As Composition.DRAVOLIOLayoutMeasureContext) As SKSize Implements Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Text is measured in the Small style with a width limit of Math.Max(32, 300), which
            ' is 300; the measured size is then fitted to the available size.
            Dim measured = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTooltipDesiredSize(
                DRAVOLIOLayoutTextMeasureGateway.Measure(sizeContext?.IntegrationContext, GetTooltipText(), Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small, Math.Max(32F, 300F), True).Size,
                sizeContext.AvailableSize)
            Dim minSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTooltipMinimumSize()
            ' The maximum size is 320 wide with unbounded height, so long text grows downward.
            Return DRAVOLIOSizeResolver.FromMeasured(
                measured,
                minSize,
                New SKSize(320F, Single.PositiveInfinity),
                intent,
                sizeContext,
                False,
                False,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateTooltipContentInset(),
                DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' With no measure context, the available space is unbounded, with default density and
            ' a scale of 1.
            If context Is Nothing Then Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            Return context.ToSizeContext()
        End Function

        Friend Sub RenderAsFloat(canvas As SKCanvas,
                                 ctx As Theming.DRAVOLIOThemeContext,
                                 boundsPx As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bounds of half a pixel or less in either dimension are treated as nothing to draw.
            If boundsPx.IsEmpty OrElse boundsPx.Width <= 0.5F OrElse boundsPx.Height <= 0.5F Then Return

            ' Pixel bounds are turned into logical bounds by dividing by the sanitized dpi; for
            ' example, (0, 0, 1600, 1200) with a factor of 2 becomes (0, 0, 800, 600).
            Dim dpi = General.PixelSnap.SafeDpi(ctx.Dpi)
            SetLocalLayoutBoundsInternal(New SKRect(
                boundsPx.Left / dpi,
                boundsPx.Top / dpi,
                boundsPx.Right / dpi,
                boundsPx.Bottom / dpi))

            ' Layout bounds are updated above even when nothing is visible, so they track the
            ' float area.
            If Not HasVisibleTooltip Then Return

            ' The viewport bounds exist only during the render; Finally clears them even if the
            ' renderer throws.
            _state.SetViewportBoundsPx(boundsPx)
            Try
                _renderer.Render(canvas, ctx, ctx.Dpi, Me)
            Finally
                _state.ClearViewportBoundsPx()
            End Try
        End Sub

        Private Sub RequestTooltipInvalidate()
            ' After disposal, invalidation is skipped entirely.
            If IsDisposed Then Return

            ' Each target is guarded separately, so a failing InvalidateVisual still lets the
            ' external callback run.
            Try
                InvalidateVisual()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    "DRAVOLIOTooltip.RequestTooltipInvalidate.InvalidateVisual")
            End Try

            If _externalInvalidate IsNot Nothing Then
                Try
                    _externalInvalidate()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(
                        ex,
                        "DRAVOLIOTooltip.RequestTooltipInvalidate.ExternalInvalidate")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Unlike RenderAsFloat, this path draws within the control's own pixel bounds and does not
        ''' touch the layout bounds.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas,
                                       ctx As Theming.DRAVOLIOThemeContext,
                                       pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If Not HasVisibleTooltip Then Return

            _state.SetViewportBoundsPx(pixelBounds)
            Try
                _renderer.Render(canvas, ctx, ctx.Dpi, Me)
            Finally
                _state.ClearViewportBoundsPx()
            End Try
        End Sub

        Protected Overrides Function HitTest(ctx As Theming.DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            ' The tooltip is never hit, so pointer input passes through to whatever lies beneath.
            Return False
        End Function

        ''' <summary>
        ''' Becoming hidden, disabled or detached, or losing host focus, closes instantly with no
        ''' fade.
        ''' </summary>
        Protected Overrides Sub OnVisibleChanged()
            MyBase.OnVisibleChanged()
            If Not Visible Then
                ForceCloseImmediately()
            End If
        End Sub

        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            If Not Enabled Then
                ForceCloseImmediately()
            End If
        End Sub

        Protected Overrides Sub OnDetached()
            MyBase.OnDetached()
            ForceCloseImmediately()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As Theming.DRAVOLIOThemeContext)
            MyBase.OnMouseCancel(ctx)
            ' A cancelled mouse interaction fades out instead of closing instantly.
            HideTooltip()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As Theming.DRAVOLIOThemeContext)
            MyBase.OnHostLostFocus(ctx)
            ForceCloseImmediately()
        End Sub

        ''' <summary>
        ''' Per-frame callback; returning True keeps the consumer registered and False ends it.
        ''' </summary>
        Private Function AdvanceTooltipMotionFrame(deltaMs As Integer) As Boolean
            If AdvanceTooltipTimeline(deltaMs) Then
                RequestTooltipInvalidate()
            End If

            ' The consumer is unregistered only when nothing is alive and neither a show nor a
            ' hide is pending.
            If Not WantsAnimationAlive() AndAlso
               Not _state.PendingShow AndAlso
               Not _state.PendingHide Then
                StopAnimation()
                Return False
            End If

            Return True
        End Function

        Private Function AdvanceTooltipTimeline(deltaMs As Integer) As Boolean
            Dim canInvalidate = _timeline.Advance(_state, deltaMs)
            ' StartAnimation is called again while anything is still moving or above 0.001
            ' opacity, so frames keep coming.
            If _state.PendingShow OrElse _state.PendingHide OrElse _state.TargetOpacity <> _state.Opacity OrElse _state.Opacity > 0.001F Then
                StartAnimation()
            End If
            Return canInvalidate
        End Function

        ''' <summary>
        ''' This uses a 0.001 opacity threshold, lower than the 0.01 one for visibility, so a fade
        ''' runs on for a while after drawing has stopped.
        ''' </summary>
        Private Function WantsAnimationAlive() As Boolean
            If Not Visible OrElse Not Enabled Then Return False

            Return _state.PendingShow OrElse
                   _state.PendingHide OrElse
                   _state.IsOpen OrElse
                   _state.TargetOpacity > 0F OrElse
                   _state.Opacity > 0.001F
        End Function

        Private Sub StartAnimation()
            ' Registered under a fixed name, with RequestTooltipInvalidate as the redraw callback
            ' and AdvanceTooltipMotionFrame as the per-frame step.
            DRAVOLIOMotionSystem.RegisterFrameConsumer(
                Me,
                "DRAVOLIOTooltip.Timeline",
                AddressOf RequestTooltipInvalidate,
                AddressOf AdvanceTooltipMotionFrame,
                Nothing)
        End Sub

        Private Sub StopAnimation()
            DRAVOLIOMotionSystem.UnregisterFrameConsumer(Me)
        End Sub

        ''' <summary>
        ''' Flags are cleared before the hidden state is completed, frames are stopped, and a final
        ''' redraw removes any drawn panel.
        ''' </summary>
        Private Sub ForceCloseImmediately()
            _state.WantsVisible = False
            _state.PendingShow = False
            _state.PendingHide = False
            _state.ClearHoverRect()
            _state.CompleteHiddenState()
            StopAnimation()
            RequestTooltipInvalidate()
        End Sub

        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            If rect.IsEmpty Then Return False
            If rect.Width <= 0F OrElse rect.Height <= 0F Then Return False
            Return IsFinite(rect.Left) AndAlso
                   IsFinite(rect.Top) AndAlso
                   IsFinite(rect.Right) AndAlso
                   IsFinite(rect.Bottom)
        End Function

        ''' <summary>
        ''' Rejects NaN and both infinities, which would corrupt the anchor or bounds math.
        ''' </summary>
        Private Shared Function IsFinite(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso
                   Not Single.IsInfinity(value)
        End Function

        ''' <summary>
        ''' Each cleanup step is guarded on its own, so renderer disposal still runs if
        ''' unregistering fails, and the base Dispose always runs.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try
                    StopAnimation()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex,
                        "DRAVOLIOTooltip.Dispose.StopAnimation")
                End Try
                Try
                    _renderer.Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex,
                        "DRAVOLIOTooltip.Dispose.Renderer")
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Fluent size helpers: each sets the size intent used by measurement and returns the same
        ''' instance for chaining.
        ''' </summary>
        Friend Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOTooltip
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function WithDefaultSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.Default)
            Return Me
        End Function

        Friend Function WithCompactSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Function WithLargeSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Function WithFillWidthSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Function WithHugContentSize() As DRAVOLIOTooltip
            SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function

        Friend Function CreateTooltipReadinessManifest() As DRAVOLIOTooltipReadinessManifest
            ' The manifest comes from CreateCurrent and does not depend on this instance's state.
            Return DRAVOLIOTooltipReadinessManifest.CreateCurrent()
        End Function

    End Class

End Namespace
