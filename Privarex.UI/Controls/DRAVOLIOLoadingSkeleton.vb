' Draws a static loading placeholder: a secondary card surface, a faint accent wash over it, then
' rows of rounded pills laid out as plain text lines, avatar-plus-text rows or solid blocks.
' Setters and the With* presets clamp their inputs through DRAVOLIOLoadingSkeletonVisualPolicy,
' then request a layout refresh and a repaint. Measurement and painting both take row height from
' the same policy and repeat the 18 dp padding and 14 dp row gap, so changing one path means
' changing the other. Render keeps no timer or animation state, so each frame depends only on the
' properties, bounds and theme context.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls
    ''' <summary>
    ''' Feedback-class loading placeholder for list rows, cards, avatar-text rows, and block skeletons.
    ''' Motion is intentionally passive so reduced-motion and low-FPS modes stay static and clock-free.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOLoadingSkeleton
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Component contract resolved once per type and shared by all instances; used for the card
        ''' surface and its corner radius.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOLoadingSkeleton))
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Defaults: four text rows of three lines each, no avatar, and not in block mode.
        ''' </summary>
        Private _rowCount As Integer = 4
        Private _lineCount As Integer = 3
        Private _avatarVisible As Boolean
        ''' <summary>
        ''' Block mode has no public property; only the With* presets change it, which is why they
        ''' request a refresh themselves.
        ''' </summary>
        Private _blockMode As Boolean
        ''' <summary>
        ''' Guards Dispose against running its cleanup twice.
        ''' </summary>
        Private _disposedLocal As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets the field through the initializer, clamped to 1–12, bypassing the setter, so no
        ''' layout refresh or invalidation is requested.
        ''' </summary>
        Public Shared Function Create(Optional rowCount As Integer = 4) As DRAVOLIOLoadingSkeleton
            Return New DRAVOLIOLoadingSkeleton With {._rowCount = DRAVOLIOLoadingSkeletonVisualPolicy.NormalizeRowCount(rowCount)}
        End Function

        ''' <summary>
        ''' Clamped to 1–12; refresh and repaint happen only when the clamped value changes, so
        ''' setting 20 while the count is already 12 does nothing.
        ''' </summary>
        Public Property RowCount As Integer
            Get
                Return _rowCount
            End Get
            Set(value As Integer)
                Dim normalized As Integer = DRAVOLIOLoadingSkeletonVisualPolicy.NormalizeRowCount(value)
                If _rowCount <> normalized Then
                    _rowCount = normalized
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOLoadingSkeleton.RowCount")
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Clamped to 1–6; each extra line adds 18 dp to a text row once the height passes its 44
        ''' dp floor (34 dp with an avatar).
        ''' </summary>
        Public Property LineCount As Integer
            Get
                Return _lineCount
            End Get
            Set(value As Integer)
                Dim normalized As Integer = DRAVOLIOLoadingSkeletonVisualPolicy.NormalizeLineCount(value)
                If _lineCount <> normalized Then
                    _lineCount = normalized
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOLoadingSkeleton.LineCount")
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Switches to avatar-plus-text rows, but has no visual effect while block mode is on,
        ''' because DrawRows and the row height check block mode first.
        ''' </summary>
        Public Property AvatarVisible As Boolean
            Get
                Return _avatarVisible
            End Get
            Set(value As Boolean)
                If _avatarVisible <> value Then
                    _avatarVisible = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOLoadingSkeleton.AvatarVisible")
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each preset resets block mode and the avatar, then sets counts through the setters. The
        ''' explicit refresh afterwards covers a change of only _blockMode, which no setter detects.
        ''' This preset forces three lines per row.
        ''' </summary>
        Public Function WithRows(Optional rowCount As Integer = 4) As DRAVOLIOLoadingSkeleton
            _blockMode = False
            AvatarVisible = False
            Me.RowCount = rowCount
            LineCount = 3
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOLoadingSkeleton.WithRows")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Card preset: one row with the given number of lines, clamped to 1–6.
        ''' </summary>
        Public Function WithCard(Optional lineCount As Integer = 3) As DRAVOLIOLoadingSkeleton
            _blockMode = False
            AvatarVisible = False
            RowCount = 1
            Me.LineCount = lineCount
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOLoadingSkeleton.WithCard")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Like WithCard, but with the avatar circle to the left of the lines.
        ''' </summary>
        Public Function WithAvatarText(Optional lineCount As Integer = 3) As DRAVOLIOLoadingSkeleton
            _blockMode = False
            AvatarVisible = True
            RowCount = 1
            Me.LineCount = lineCount
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOLoadingSkeleton.WithAvatarText")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Block preset: blockCount solid 58 dp blocks, clamped to 1–12; LineCount becomes 1, but
        ''' block rows ignore it when drawing and sizing.
        ''' </summary>
        Public Function WithBlock(Optional blockCount As Integer = 1) As DRAVOLIOLoadingSkeleton
            _blockMode = True
            AvatarVisible = False
            RowCount = blockCount
            LineCount = 1
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOLoadingSkeleton.WithBlock")
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOLoadingSkeleton
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Both layout queries run the full intrinsic measurement against the current SizeIntent
        ''' and take one field of the result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Sizes in dp before dpi scaling: row height comes from the policy, rows are 14 dp apart,
        ''' with 18 dp above and below. Example with four text rows of three lines: row height
        ''' 3*10+2*8 = 46, rows 4*46+3*14 = 226, so the desired size is 520 x 262 and the minimum
        ''' 220 x 82, room for one row. An infinite maximum and the same 18 dp inset go to the size
        ''' resolver.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim rowHeight As Single = ResolveRowHeightDip()
            Dim desiredHeight As Single = _rowCount * rowHeight + Math.Max(0, _rowCount - 1) * 14.0F
            Dim desiredWidth As Single = 520.0F
            Dim minTotalHeight As Single = 18.0F + desiredHeight + 18.0F
            Dim minSize As New SKSize(220.0F, 18.0F + rowHeight + 18.0F)
            Dim padding As New DRAVOLIOLayoutInset(18.0F, 18.0F, 18.0F, 18.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(New SKSize(desiredWidth, minTotalHeight),
                                                 minSize,
                                                 New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                                 intent,
                                                 safeContext,
                                                 True,
                                                 False,
                                                 padding,
                                                 DRAVOLIOLayoutInset.Empty,
                                                 DRAVOLIOLayoutInset.Empty,
                                                 False)
        End Function

        Private Function ResolveRowHeightDip() As Single
            Return DRAVOLIOLoadingSkeletonVisualPolicy.ResolveRowHeightDip(_blockMode, _avatarVisible, _lineCount)
        End Function

        ''' <summary>
        ''' A missing layout context falls back to EnsureContext(Nothing) instead of being
        ''' dereferenced.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            Return If(context Is Nothing, DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing), context.ToSizeContext())
        End Function

        ''' <summary>
        ''' Skips drawing for a missing canvas or theme, or bounds of 1 pixel or less, both before
        ''' and after snapping to the pixel grid. Paint order matters: the card surface, then the
        ''' wash over it, then the pills on top.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return
            End If

            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
            DrawSurfaceWash(canvas, ctx, bounds, dpi)
            DrawRows(canvas, ctx, bounds, dpi)
        End Sub

        Private Sub DrawSurfaceWash(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single)
            ' Uses the card surface's corner radius so the wash follows its rounded edges; accent
            ' at alpha 10 only tints the card.
            Dim radius As Single = DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(_contract, bounds, dpi)
            radius = PixelSnap.SafeRadius(radius)

            Using paint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveAccentColor(ctx).WithAlpha(10)
            }
                canvas.DrawRoundRect(bounds, radius, radius, paint)
            End Using
        End Sub

        Private Sub DrawRows(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single)
            ' 18 dp inset on every side, matching the padding reported by MeasureIntrinsicSize.
            Dim content As New SKRect(bounds.Left + 18.0F * dpi, bounds.Top + 18.0F * dpi,
                                      bounds.Right - 18.0F * dpi, bounds.Bottom - 18.0F * dpi)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then
                Return
            End If

            ' The plan may hold fewer rects than _rowCount when the content is too short, so the
            ' loop follows RowRects rather than the row count.
            Dim layout As DRAVOLIOLoadingSkeletonLayoutPlan = DRAVOLIOLoadingSkeletonVisualPolicy.BuildLayoutPlan(content, _rowCount, _lineCount, _blockMode, _avatarVisible, dpi)
            For i As Integer = 0 To layout.RowRects.Length - 1
                Dim rowRect As SKRect = layout.RowRects(i)
                If rowRect.Height <= 1.0F Then
                    Continue For
                End If

                ' Block mode wins over the avatar flag; plain text rows receive their index so
                ' line widths vary from row to row.
                If _blockMode Then
                    DrawBlockRow(canvas, ctx, rowRect, dpi)
                ElseIf _avatarVisible Then
                    DrawAvatarTextRow(canvas, ctx, rowRect, dpi)
                Else
                    DrawTextRow(canvas, ctx, rowRect, dpi, i)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Stacks _lineCount pills of 10 dp with 8 dp gaps, centered vertically in the row; each
        ''' pill starts at the row's left edge and is the row width times a policy ratio wide.
        ''' </summary>
        Private Sub DrawTextRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rowRect As SKRect, dpi As Single, rowIndex As Integer)
            Dim lineHeight As Single = 10.0F * dpi
            Dim lineGap As Single = 8.0F * dpi
            Dim totalHeight As Single = _lineCount * lineHeight + Math.Max(0, _lineCount - 1) * lineGap
            Dim y As Single = rowRect.MidY - totalHeight / 2.0F
            For i As Integer = 0 To _lineCount - 1
                Dim ratio As Single = DRAVOLIOLoadingSkeletonVisualPolicy.ResolveLineWidthRatio(rowIndex, i, _lineCount)
                Dim lineRect As New SKRect(rowRect.Left, y, rowRect.Left + rowRect.Width * ratio, y + lineHeight)
                DrawSkeletonPill(canvas, ctx, lineRect, dpi, i)
                y += lineHeight + lineGap
            Next
        End Sub

        ''' <summary>
        ''' Places a 34 dp avatar circle centered vertically at the row's left edge, with text lines
        ''' starting 12 dp to its right; if that start reaches the row's right edge, only the avatar
        ''' is drawn. The text always uses row index 0, so every avatar row repeats one width
        ''' pattern.
        ''' </summary>
        Private Sub DrawAvatarTextRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rowRect As SKRect, dpi As Single)
            Dim avatarSize As Single = 34.0F * dpi
            Dim avatarRect As New SKRect(rowRect.Left, rowRect.MidY - avatarSize / 2.0F, rowRect.Left + avatarSize, rowRect.MidY + avatarSize / 2.0F)
            DrawAvatar(canvas, ctx, avatarRect, dpi)

            Dim textLeft As Single = avatarRect.Right + 12.0F * dpi
            If textLeft >= rowRect.Right Then
                Return
            End If

            Dim textRect As New SKRect(textLeft, rowRect.Top, rowRect.Right, rowRect.Bottom)
            DrawTextRow(canvas, ctx, textRect, dpi, 0)
        End Sub

        Private Sub DrawBlockRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rowRect As SKRect, dpi As Single)
            DrawSkeletonPill(canvas, ctx, rowRect, dpi, 0)
        End Sub

        ''' <summary>
        ''' A radius of half the width on a square rectangle gives a circle.
        ''' </summary>
        Private Sub DrawAvatar(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return
            End If

            Dim radius As Single = Math.Max(1.0F, bounds.Width * 0.5F)
            Using paint As New SKPaint With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveBaseColor(ctx).WithAlpha(42)
            }
                canvas.DrawRoundRect(bounds, radius, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Snaps to the pixel grid and skips slivers of 1 pixel or less. The corner radius is half
        ''' the height capped at 7 dp, so at dpi 1 a 10 dp line gets 5 and a 58 dp block gets 7.
        ''' Even line indexes fill with the base color at alpha 34, odd ones with the accent at
        ''' alpha 20, and a faint outline at least 1 pixel wide is stroked over the fill.
        ''' </summary>
        Private Sub DrawSkeletonPill(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single, lineIndex As Integer)
            Dim skeletonRect As SKRect = PixelSnap.SnapRect(bounds, dpi)
            If skeletonRect.Width <= 1.0F OrElse skeletonRect.Height <= 1.0F Then
                Return
            End If

            Dim radius As Single = Math.Min(skeletonRect.Height / 2.0F, 7.0F * dpi)
            radius = PixelSnap.SafeRadius(radius)
            Dim baseColor As SKColor = ResolveBaseColor(ctx).WithAlpha(34)
            Dim accentColor As SKColor = ResolveAccentColor(ctx).WithAlpha(20)

            Using paint As New SKPaint() With {.IsAntialias = True,
                .Style = SKPaintStyle.Fill}
                paint.Color = If(lineIndex Mod 2 = 0, baseColor, accentColor)

                canvas.DrawRoundRect(skeletonRect, radius, radius, paint)
            End Using

            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = ResolveBaseColor(ctx).WithAlpha(18)
            }
                canvas.DrawRoundRect(skeletonRect, radius, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Both color helpers forward to the policy, so the control and the policy resolve the same
        ''' colors.
        ''' </summary>
        Private Shared Function ResolveBaseColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return DRAVOLIOLoadingSkeletonVisualPolicy.ResolveBaseColor(ctx)
        End Function

        Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return DRAVOLIOLoadingSkeletonVisualPolicy.ResolveAccentColor(ctx)
        End Function

        ''' <summary>
        ''' Runs once. Disposes the primitives painter only when disposing is True, and swallows any
        ''' exception from it through the silencer, so MyBase.Dispose is still reached.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If _disposedLocal Then
                Return
            End If

            _disposedLocal = True
            If disposing Then
                Try
                    _primitives.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\LoadingSkeleton\DRAVOLIOLoadingSkeleton.vb", 371)
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub
        ''' <summary>
        ''' Returns a fresh constant manifest; the instance's own state is not consulted.
        ''' </summary>
        Friend Function CreateLoadingSkeletonReadinessManifest() As DRAVOLIOLoadingSkeletonReadinessManifest
            Return DRAVOLIOLoadingSkeletonReadinessManifest.CreateCurrent()
        End Function

    End Class

    ''' <summary>
    ''' Shared visual rules for the passive loading skeleton so geometry, reduced-motion stability,
    ''' and color behavior can be verified without creating a real Skia control.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLoadingSkeletonVisualPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Clamps to 1–12 rows; for example 0 becomes 1 and 40 becomes 12.
        ''' </summary>
        Friend Shared Function NormalizeRowCount(value As Integer) As Integer
            If value < 1 Then
                Return 1
            ElseIf value > 12 Then
                Return 12
            End If

            Return value
        End Function

        ''' <summary>
        ''' Clamps to 1–6 lines per row.
        ''' </summary>
        Friend Shared Function NormalizeLineCount(value As Integer) As Integer
            If value < 1 Then
                Return 1
            ElseIf value > 6 Then
                Return 6
            End If

            Return value
        End Function

        ''' <summary>
        ''' Row height in dp before dpi scaling: blocks are a fixed 58; otherwise lines of 10 with 8
        ''' between, floored at 44, or 34 with an avatar. One line measures 10, so the floor
        ''' applies; three lines give 46 either way.
        ''' </summary>
        Friend Shared Function ResolveRowHeightDip(blockMode As Boolean, avatarVisible As Boolean, lineCount As Integer) As Single
            If blockMode Then
                Return 58.0F
            End If

            Dim normalizedLineCount As Integer = NormalizeLineCount(lineCount)
            Dim lineBlockHeight As Single = normalizedLineCount * 10.0F + Math.Max(0, normalizedLineCount - 1) * 8.0F
            Return If(avatarVisible, Math.Max(34.0F, lineBlockHeight), Math.Max(44.0F, lineBlockHeight))
        End Function

        ''' <summary>
        ''' Stacks rows from content.Top using the dpi-scaled row height and a 14 dp gap, stopping
        ''' once y reaches the bottom. A row crossing the bottom is clipped, and rows 1 pixel or
        ''' thinner are dropped. Example at dpi 1 with content 150 tall and four rows of 46: rows
        ''' start at 0, 60 and 120, the third clipped to 30 tall, and the fourth would start at 180,
        ''' so it is never built.
        ''' </summary>
        Friend Shared Function BuildLayoutPlan(content As SKRect,
                                               rowCount As Integer,
                                               lineCount As Integer,
                                               blockMode As Boolean,
                                               avatarVisible As Boolean,
                                               dpi As Single) As DRAVOLIOLoadingSkeletonLayoutPlan

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Dim normalizedRows As Integer = NormalizeRowCount(rowCount)
            Dim rowHeight As Single = ResolveRowHeightDip(blockMode, avatarVisible, lineCount) * safeDpi
            Dim gap As Single = 14.0F * safeDpi

            Dim rows As New System.Collections.Generic.List(Of SKRect)()
            Dim y As Single = content.Top
            For i As Integer = 0 To normalizedRows - 1
                If y >= content.Bottom Then
                    Exit For
                End If

                Dim rowRect As New SKRect(content.Left, y, content.Right, Math.Min(content.Bottom, y + rowHeight))
                If rowRect.Width > 1.0F AndAlso rowRect.Height > 1.0F Then
                    rows.Add(rowRect)
                End If

                y += rowHeight + gap
            Next

            Return New DRAVOLIOLoadingSkeletonLayoutPlan(rows.ToArray(), rowHeight, gap)
        End Function

        ''' <summary>
        ''' Picks one of five fixed ratios by (rowIndex*3 + lineIndex) mod 5, with Math.Abs keeping
        ''' negative indexes in range, so consecutive rows shift the pattern. The last line of a
        ''' multi-line row is capped at 0.62, and the result is clamped to 0.24–0.96. Example for
        ''' row 1 with three lines: seeds 3, 4 and 0 give 0.84, 0.66 and 0.92, the last capped to
        ''' 0.62.
        ''' </summary>
        Friend Shared Function ResolveLineWidthRatio(rowIndex As Integer, lineIndex As Integer, lineCount As Integer) As Single
            Dim seed As Integer = Math.Abs((rowIndex * 3 + lineIndex) Mod 5)
            Dim ratio As Single
            Select Case seed
                Case 0 : ratio = 0.92F
                Case 1 : ratio = 0.74F
                Case 2 : ratio = 0.58F
                Case 3 : ratio = 0.84F
                Case Else : ratio = 0.66F
            End Select

            If NormalizeLineCount(lineCount) > 1 AndAlso lineIndex = NormalizeLineCount(lineCount) - 1 Then
                ratio = Math.Min(ratio, 0.62F)
            End If

            Return Math.Max(0.24F, Math.Min(0.96F, ratio))
        End Function

        ''' <summary>
        ''' Secondary text color from the theme, or a fixed gray when the context or its text theme
        ''' is missing; callers apply their own alpha.
        ''' </summary>
        Friend Shared Function ResolveBaseColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText
            End If

            Return New SKColor(126, 126, 126)
        End Function

        ''' <summary>
        ''' Same fallback order as the empty-state accent: brand primary, then semantic Info, then a
        ''' fixed RGB value.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return New SKColor(70, 128, 220)
        End Function

        ''' <summary>
        ''' These policy flags return constant True and inspect nothing.
        ''' </summary>
        Friend Shared Function HasReducedMotionStableRenderPolicy() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoClockOrMotionRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDataLoadingRoute() As Boolean
            Return True
        End Function
    End Class

End Namespace
