' A card-style placeholder control that shows an optional illustration above a wrapped, centered
' title and description. Text passes through DRAVOLIOEmptyStateContentPolicy when it is set and
' again when it is resolved for measuring or drawing. Setters that change a value request a
' size-layout refresh and a repaint. Measurement adds fixed logical metrics (a 300×190 floor,
' 28/26 padding, a 64-unit illustration slot) and passes the result to DRAVOLIOSizeResolver.
' Render paints the card surface, then a faint accent wash, then the content placed by the
' policy's content plan. The per-type contract feeds both the surface painter and the
' corner-radius lookup.
Imports System.ComponentModel
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Privarex.UI.TextRendering
Imports SkiaSharp

Namespace Controls

    Public NotInheritable Class DRAVOLIOEmptyState
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; Render passes it to the surface
        ''' painter, and DrawSubtleWash uses it to get the same corner radius so the wash matches
        ''' the card's shape.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOEmptyState))

        ''' <summary>
        ''' Owned by this instance and released in Dispose only when disposing is True.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

        ''' <summary>
        ''' Stored already normalized. Measuring and drawing do not read these fields directly; they
        ''' go through ResolveTitleText and ResolveDescriptionText, which pass the values through
        ''' the policy again.
        ''' </summary>
        Private _title As String = String.Empty
        Private _description As String = String.Empty
        Private _showIllustration As Boolean = True
        Private _disposedLocal As Boolean

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The object initializer writes the fields directly and bypasses the property setters. A
        ''' control built here therefore raises no TextChanged, layout refresh or invalidation for
        ''' its initial text.
        ''' </summary>
        Public Shared Function Create(
            Optional ByVal title As String = Nothing,
            Optional ByVal description As String = Nothing
        ) As DRAVOLIOEmptyState

            Return New DRAVOLIOEmptyState() With {
                ._title = DRAVOLIOEmptyStateContentPolicy.NormalizeText(title),
                ._description = DRAVOLIOEmptyStateContentPolicy.NormalizeText(description)
            }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                ' The comparison is ordinal and uses the normalized value, so assigning text that
                ' normalizes to the current value returns early with no events.
                Dim normalized = DRAVOLIOEmptyStateContentPolicy.NormalizeText(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return

                _title = normalized
                ' The order is: notify listeners of the text change, then request a layout refresh
                ' because measured width depends on the text, then repaint.
                RaiseTextChanged()
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOEmptyState) & "." & NameOf(Title))
                InvalidateVisual()
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                Dim normalized = DRAVOLIOEmptyStateContentPolicy.NormalizeText(value)
                If String.Equals(_description, normalized, StringComparison.Ordinal) Then Return

                _description = normalized
                RaiseTextChanged()
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOEmptyState) & "." & NameOf(Description))
                InvalidateVisual()
            End Set
        End Property

        Public Property ShowIllustration As Boolean
            Get
                Return _showIllustration
            End Get
            Set(ByVal value As Boolean)
                If _showIllustration = value Then Return

                _showIllustration = value
                ' Toggling this changes the preferred height by 80 logical units (the 64 slot plus
                ' the 16 gap), so a layout refresh is needed as well as a repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOEmptyState) & "." & NameOf(ShowIllustration))
                InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' The fluent helpers assign through the public setters, so they have the same early return
        ''' and side effects, and each one returns the same instance for chaining.
        ''' </summary>
        Public Function WithTitle(ByVal value As String) As DRAVOLIOEmptyState
            Me.Title = value
            Return Me
        End Function

        Public Function WithDescription(ByVal value As String) As DRAVOLIOEmptyState
            Me.Description = value
            Return Me
        End Function

        Public Function WithIllustration(ByVal value As Boolean) As DRAVOLIOEmptyState
            Me.ShowIllustration = value
            Return Me
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOEmptyState
            Me.SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both the preferred-size and minimum-size queries run the full intrinsic measurement,
        ''' including text measurement, and keep only one field of the result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(
            ByVal context As DRAVOLIOLayoutMeasureContext
        ) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize

            Return MeasureIntrinsicSize(
                CreateSizeContext(context),
                MyBase.SizeIntent
            ).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(
            ByVal context As DRAVOLIOLayoutMeasureContext
        ) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize

            Return MeasureIntrinsicSize(
                CreateSizeContext(context),
                MyBase.SizeIntent
            ).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(
            ByVal context As DRAVOLIOSizeContext,
            ByVal intent As DRAVOLIOSize
        ) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            ' The context is passed through EnsureContext first, so the text measurement below has
            ' a context even when CreateSizeContext received Nothing.
            Dim sizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

            Dim titleSize = MeasureText(sizeContext, ResolveTitleText(), DRAVOLIOTextStyle.Title)
            Dim descriptionSize = MeasureText(sizeContext, ResolveDescriptionText(), DRAVOLIOTextStyle.Body)
            Dim illustrationHeight = ResolveIllustrationSlotHeight()

            ' Width follows the wider text block, capped at 420 and widened by 56 (28 padding on
            ' each side), with a floor of 300. For example, text 250 wide gives 306, text 500 wide
            ' gives 476, and text 100 wide gives 300.
            Dim contentWidth = Math.Max(titleSize.Width, descriptionSize.Width)
            Dim preferredWidth = Math.Max(300.0F, 56.0F + Math.Min(contentWidth, 420.0F))

            Dim preferredHeight =
                26.0F +
                illustrationHeight +
                If(_showIllustration, 16.0F, 0.0F) +
                56.0F +
                7.0F +
                66.0F +
                26.0F

            preferredHeight = Math.Max(190.0F, preferredHeight)

            ' The 28/26 padding here matches the values DrawContent scales by dpi. Measured size
            ' and drawn layout therefore use the same insets.
            Dim minimumSize = New SKSize(300.0F, 190.0F)
            Dim padding = New DRAVOLIOLayoutInset(28.0F, 26.0F, 28.0F, 26.0F)

            ' The maximum size is unbounded in both directions, so only the minimum and the size
            ' intent limit what the resolver returns.
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(preferredWidth, preferredHeight),
                minimumSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                sizeContext,
                True,
                False,
                padding,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Function MeasureText(
            ByVal context As DRAVOLIOSizeContext,
            ByVal text As String,
            ByVal style As DRAVOLIOTextStyle
        ) As SKSize

            ' Empty text is measured as a single space, so a blank title still yields a line's
            ' height instead of a zero size. The 420 wrap width matches the width cap in
            ' measurement and in DrawContent.
            Return DRAVOLIOLayoutTextMeasureGateway.Measure(context?.IntegrationContext, If(String.IsNullOrEmpty(text), " ", text), style, 420.0F, True).Size
        End Function

        Private Function ResolveIllustrationSlotHeight() As Single
            If Not _showIllustration Then Return 0.0F

            Return 64.0F
        End Function

        Private Shared Function CreateSizeContext(
            ByVal context As DRAVOLIOLayoutMeasureContext
        ) As DRAVOLIOSizeContext

            ' A Nothing layout context still produces a usable size context instead of failing.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)

            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(
            ByVal canvas As SKCanvas,
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal pixelBounds As SKRect)

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bounds are checked both before and after snapping, because snapping to the device
            ' pixel grid can shrink a rect that was just over one pixel.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' The drawing order matters: the wash is drawn over the card surface, and the content
            ' is drawn last so it sits on top of both.
            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
            DrawSubtleWash(canvas, ctx, bounds, dpi)
            DrawContent(canvas, ctx, bounds, dpi)
        End Sub

        Private Sub DrawSubtleWash(
            ByVal canvas As SKCanvas,
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal bounds As SKRect,
            ByVal dpi As Single
        )

            ' The accent is drawn at alpha 18 of 255 (about 7%), giving a faint tint over the
            ' whole card. It uses the card's own radius so the tint stays inside the rounded
            ' corners.
            Dim accent = DRAVOLIOEmptyStateContentPolicy.ResolveAccentColor(ctx)

            Dim radius = DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(
                _contract,
                bounds,
                dpi)

            radius = PixelSnap.SafeRadius(radius)

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(18)
            }

                canvas.DrawRoundRect(
                    bounds,
                    radius,
                    radius,
                    paint)

            End Using
        End Sub

        Private Sub DrawContent(
            ByVal canvas As SKCanvas,
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal bounds As SKRect,
            ByVal dpi As Single
        )

            ' Without typography no text paints can be created, so only the card and wash appear.
            If ctx.Typography Is Nothing Then Return

            ' This is the logical 28/26 padding used in measurement, converted to pixels. At dpi 2
            ' it becomes 56 px horizontally and 52 px vertically.
            Dim paddingX = 28.0F * dpi
            Dim paddingY = 26.0F * dpi

            Dim contentBounds = New SKRect(
                bounds.Left + paddingX,
                bounds.Top + paddingY,
                bounds.Right - paddingX,
                bounds.Bottom - paddingY)

            If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then Return

            Dim titleText = ResolveTitleText()
            Dim descriptionText = ResolveDescriptionText()

            Dim titlePaint = ctx.Typography.GetPaint(
                DRAVOLIOTextStyle.Title,
                DRAVOLIOEmptyStateContentPolicy.ResolveTitleColor(ctx))

            Dim bodyPaint = ctx.Typography.GetPaint(
                DRAVOLIOTextStyle.Body,
                DRAVOLIOEmptyStateContentPolicy.ResolveDescriptionColor(ctx))

            If titlePaint Is Nothing OrElse bodyPaint Is Nothing Then Return

            ' Text wraps at the narrower of the content width and 420 logical units in pixels. At
            ' dpi 1.5 on a 900 px wide content area, lines wrap at 630 px.
            Dim maxTextWidth = Math.Min(contentBounds.Width, 420.0F * dpi)
            ' The title is given a line cap of 2 and the description a cap of 3. The resulting
            ' line counts then drive the vertical plan below.
            Dim titleLines = DRAVOLIOEmptyStateContentPolicy.BuildWrappedLines(
                titleText,
                titlePaint,
                maxTextWidth,
                2)

            Dim descriptionLines = DRAVOLIOEmptyStateContentPolicy.BuildWrappedLines(
                descriptionText,
                bodyPaint,
                maxTextWidth,
                3)

            ' Direction is decided once from both texts, so the title and description always share
            ' the same alignment.
            Dim isRtl = DRAVOLIOEmptyStateContentPolicy.ResolveTextIsRtl(
                titleText,
                descriptionText)

            ' The plan receives the actual wrapped line counts. A one-line title therefore shifts
            ' the description up, rather than leaving space for two lines.
            Dim contentPlan = DRAVOLIOEmptyStateContentPolicy.BuildContentPlan(
                contentBounds,
                dpi,
                _showIllustration,
                titleLines.Count,
                descriptionLines.Count)

            If contentPlan.HasIllustration Then
                DrawIllustration(
                    canvas,
                    ctx,
                    contentPlan.IllustrationRect,
                    dpi)
            End If

            DrawLines(
                canvas,
                titleLines,
                titlePaint,
                contentPlan.TitleRect,
                contentPlan.TitleLineHeightPx,
                isRtl)

            DrawLines(
                canvas,
                descriptionLines,
                bodyPaint,
                contentPlan.DescriptionRect,
                contentPlan.DescriptionLineHeightPx,
                isRtl)
        End Sub

        Private Shared Sub DrawIllustration(
            ByVal canvas As SKCanvas,
            ByVal ctx As DRAVOLIOThemeContext,
            ByVal bounds As SKRect,
            ByVal dpi As Single
        )
            ' The illustration is built relative to the rect size. For a 100 px square: the glow
            ' radius is 50, the card spans 21..79 horizontally and 25..79 vertically (58×54), the
            ' corner radius is 12, and the icon is inset 27% and 18% of the card, giving about
            ' 26.7×34.6.
            If canvas Is Nothing OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Dim accent = DRAVOLIOEmptyStateContentPolicy.ResolveAccentColor(ctx)
            Dim detail = DRAVOLIOEmptyStateContentPolicy.ResolveDescriptionColor(ctx)
            Dim cornerRadius = Math.Max(1.0F, bounds.Width * 0.12F)

            Using glow As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(30)
            }

                ' The glow radius comes from the width alone, so in a rect that is not square the
                ' circle can extend past the top and bottom.
                canvas.DrawCircle(bounds.MidX, bounds.MidY, bounds.Width * 0.5F, glow)
            End Using

            Dim cardRect = New SKRect(
                bounds.Left + bounds.Width * 0.21F,
                bounds.Top + bounds.Height * 0.25F,
                bounds.Right - bounds.Width * 0.21F,
                bounds.Bottom - bounds.Height * 0.21F)

            ' A translucent white fill (alpha 76, about 30%) comes first, then an accent outline
            ' at alpha 150. The stroke is at least 1 px wide, even at low dpi.
            Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = SKColors.White.WithAlpha(76)
            }

                canvas.DrawRoundRect(
                    cardRect,
                    cornerRadius,
                    cornerRadius,
                    fill)
            End Using

            Using stroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.2F * dpi),
                .Color = accent.WithAlpha(150)
            }

                canvas.DrawRoundRect(
                    cardRect,
                    cornerRadius,
                    cornerRadius,
                    stroke)
            End Using

            Dim iconBounds = New SKRect(
                cardRect.Left + cardRect.Width * 0.27F,
                cardRect.Top + cardRect.Height * 0.18F,
                cardRect.Right - cardRect.Width * 0.27F,
                cardRect.Bottom - cardRect.Height * 0.18F)

            DRAVOLIOIconPainter.Draw(
                canvas,
                iconBounds,
                dpi,
                DRAVOLIOEmptyStateContentPolicy.ResolveIllustrationKind(),
                detail.WithAlpha(130),
                DRAVOLIOIconStyle.Outline,
                Nothing)
        End Sub

        Private Shared Sub DrawLines(
            ByVal canvas As SKCanvas,
            ByVal lines As List(Of String),
            ByVal paint As SKPaint,
            ByVal bounds As SKRect,
            ByVal lineHeight As Single,
            ByVal isRtl As Boolean
        )
            If canvas Is Nothing OrElse lines Is Nothing OrElse paint Is Nothing Then Return
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            ' SkiaSharp reports Ascent as a negative value, so subtracting it puts the first
            ' baseline one ascent below the top edge.
            Dim y = bounds.Top - paint.FontMetrics.Ascent

            For Each line In lines
                ' Drawing stops at the first line whose top would lie at or below the bottom, so
                ' one line may extend past the bounds but none lies wholly below them.
                If y + paint.FontMetrics.Ascent >= bounds.Bottom Then Exit For

                ' Empty lines draw nothing but still advance y, so blank wrapped lines keep their
                ' vertical space.
                If Not String.IsNullOrEmpty(line) Then
                    Dim measuredWidth = DRAVOLIOShapedText.MeasureWidth(line, paint)
                    ' Left-to-right lines are centered, while right-to-left lines sit flush
                    ' against the right edge. In bounds 100..300, a 120 px line starts at x 140
                    ' when centered and at x 180 when right-to-left.
                    Dim x = If(isRtl,
                               bounds.Right - measuredWidth,
                               bounds.Left + (bounds.Width - measuredWidth) / 2.0F)
                    DRAVOLIOShapedText.Draw(canvas, line, x, y, paint)
                End If

                y += lineHeight
            Next
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            ' The local flag makes the cleanup run only once, even if Dispose is called
            ' repeatedly.
            If _disposedLocal Then Return

            _disposedLocal = True

            If disposing Then
                ' An exception from the painter's disposal is handed to the silencer, so the base
                ' class dispose on the next lines still runs.
                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

        Private Function ResolveTitleText() As String
            Return DRAVOLIOEmptyStateContentPolicy.ResolveTitleText(_title)
        End Function

        Private Function ResolveDescriptionText() As String
            Return DRAVOLIOEmptyStateContentPolicy.ResolveDescriptionText(_description)
        End Function

        ''' <summary>
        ''' A new manifest is built on each call, and it reads nothing from this instance's state.
        ''' </summary>
        Friend Function CreateEmptyStateReadinessManifest() As DRAVOLIOEmptyStateReadinessManifest
            Return DRAVOLIOEmptyStateReadinessManifest.CreateCurrent()
        End Function
    End Class

End Namespace
