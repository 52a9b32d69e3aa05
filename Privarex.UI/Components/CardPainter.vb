' Paints a card's shadow and background surface onto a SkiaSharp canvas, and computes an evenly
' spaced grid of square tiles inside a host rectangle. CardPainter resolves the card contract and
' render scope once, in shared fields. Each Draw call paints a shadow when a surface theme is
' available, then tries a material-based root surface, and falls back to primitive surface
' painting only when that attempt returns False. DRAVOLIOCardSurfacePainter owns one CardPainter
' and forwards drawing and disposal to it. IconGridLayout_Size80_EqualSpace.Compute is a pure
' function: it derives dpi-scaled defaults unless a layout plan supplies the pixel values.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class CardPainter
        Implements IDisposable

        ''' <summary>
        ''' Resolved when the class is first used; if the resolve throws, that surfaces as a type
        ''' initialization failure on the first access to CardPainter.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCard))

        ''' <summary>
        ''' Declares the Surface, Shadow and Text layers, which is the same set that Draw later
        ''' requires.
        ''' </summary>
        Private Shared ReadOnly _scope As DRAVOLIOContractRenderScope =
            DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of DRAVOLIOCard)(
                NameOf(CardPainter), _contract, DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text)

        Private ReadOnly _shadow As New DRAVOLIOShadowPainter
        Private ReadOnly _prims As New DRAVOLIOVisualPrimitivesPainter
        ''' <summary>
        ''' Set only by Dispose; after that, Draw returns without drawing.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub Draw(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            rPx As SKRect,
            dpi As Single,
            Optional visualStyle As DRAVOLIOCardVisualStyle = DRAVOLIOCardVisualStyle.Default,
            Optional surfaceMaterialKey As String = Nothing)

            If _disposed Then Exit Sub
            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            ' An inverted rect has negative width or height, so it is rejected here too.
            If rPx.Width <= 1 OrElse rPx.Height <= 1 Then Exit Sub

            _scope.RequireAnyLayer(DRAVOLIORenderLayer.Surface, DRAVOLIORenderLayer.Shadow, DRAVOLIORenderLayer.Text)

            ' Normalized before any pixel math, so the shadow, radius and surface calls all
            ' receive the same dpi.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim surface As IMASFoundationSurfaceTheme = Nothing
            ' The surface theme is read only when a theme is set; without it, no shadow is drawn
            ' but the surface still is.
            If ctx.Theme IsNot Nothing Then surface = ctx.SurfaceTheme

            If surface IsNot Nothing Then
                ' Drawn before the surface so that the surface paints over the shadow. The final
                ' Boolean is True only for the Secondary style.
                _shadow.DrawCardShadow(
                    canvas,
                    rPx,
                    _contract,
                    dpi,
                    surface,
                    visualStyle = DRAVOLIOCardVisualStyle.Secondary
                )
            End If

            ' The corner radius is resolved per call from the contract, rect and dpi. If the
            ' gateway draws the material surface, the primitive fallback below is skipped.
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawCardRootSurface(
                canvas,
                ctx,
                rPx,
                surfaceMaterialKey,
                dpi,
                DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, rPx, dpi),
                1.0F,
                4,
                3,
                DRAVOLIOSurfaceFrameStrength.Level3) Then

                Exit Sub
            End If

            _prims.DrawCardSurface(
                canvas,
                ctx,
                rPx,
                dpi,
                _contract,
                visualStyle
            )
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Repeat calls do nothing. Each child is disposed in its own Try, so a failure in the
            ' shadow painter still lets the primitives painter be disposed.
            If _disposed Then Exit Sub
            _disposed = True
            Try
                _shadow.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try

            Try
                _prims.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End Sub
    End Class

    Friend NotInheritable Class DRAVOLIOCardSurfacePainter
        Implements IDisposable

        Private ReadOnly _inner As New CardPainter()

        Friend Sub Draw(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            rPx As SKRect,
            dpi As Single,
            Optional visualStyle As DRAVOLIOCardVisualStyle = DRAVOLIOCardVisualStyle.Default,
            Optional surfaceMaterialKey As String = Nothing)

            If canvas Is Nothing OrElse ctx Is Nothing Then Exit Sub
            ' Repeats CardPainter's size checks and adds IsEmpty. CardPainter still applies its
            ' own disposed check.
            If rPx.IsEmpty OrElse rPx.Width <= 1 OrElse rPx.Height <= 1 Then Exit Sub

            _inner.Draw(canvas, ctx, rPx, dpi, visualStyle, surfaceMaterialKey)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CType(_inner, IDisposable)?.Dispose()
        End Sub
    End Class

    Friend NotInheritable Class IconGridLayout_Size80_EqualSpace

        ''' <summary>
        ''' Private so the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returned by value. Early exits leave Cols at 1, Rows at 0, WorkRect empty and all sizes
        ''' at 0, so callers can test Rows or WorkRect.IsEmpty.
        ''' </summary>
        Friend Structure Metrics

            Friend HostRect As SKRect
            Friend BaseRect As SKRect
            Friend WorkRect As SKRect
            Friend Cols As Integer
            Friend Rows As Integer
            Friend TileSize As Single
            Friend ShadowPad As Single
            Friend Footprint As Single
            Friend GapX As Single
            Friend GapY As Single
            Friend ContentH As Single

        End Structure

        Friend Shared Function Compute(
        hostRect As SKRect,
        dpi As Single,
        total As Integer,
        Optional layoutPlan As DRAVOLIOTileBoxLayoutPlan = Nothing) As Metrics

            Dim m As New Metrics
            m.HostRect = hostRect
            m.BaseRect = hostRect
            m.WorkRect = SKRect.Empty
            m.Cols = 1
            m.Rows = 0
            m.TileSize = 0
            m.ShadowPad = 0
            m.Footprint = 0
            m.GapX = 0
            m.GapY = 0
            m.ContentH = 0

            If total <= 0 Then Return m
            ' A host smaller than 10 px in either dimension gets the default metrics.
            If hostRect.Width < 10 OrElse hostRect.Height < 10 Then Return m

            dpi = PixelSnap.SafeDpi(dpi)

            Dim baseRect As SKRect = hostRect
            m.BaseRect = baseRect

            Dim tension = ComputeSizeTension(baseRect)

            ' Example at dpi 1 with no plan and a 400x300 host: tension is about 0.087, so the
            ' inset is about 4.69 and the work rect is about 390.6x290.6.
            Dim safeInset = If(layoutPlan IsNot Nothing,
                               layoutPlan.SafeInsetPx,
                               Lerp(4 * dpi, 12 * dpi, tension))

            Dim workRect = baseRect
            workRect.Inflate(-safeInset, -safeInset)

            Dim minWorkSize = If(layoutPlan IsNot Nothing,
                                 layoutPlan.MinWorkSizePx,
                                 40.0F)
            ' This 40 px minimum is not scaled by dpi.
            If workRect.Width < minWorkSize OrElse workRect.Height < minWorkSize Then
                m.WorkRect = SKRect.Empty
                Return m
            End If

            Dim targetTile = If(layoutPlan IsNot Nothing,
                                layoutPlan.TileSizePx,
                                92 * dpi)

            Dim minTile = If(layoutPlan IsNot Nothing,
                             Math.Min(layoutPlan.TileSizePx, 72 * dpi * layoutPlan.MetricScale),
                             72 * dpi)

            ' maxByWidth is never below minTile, so on a narrow work rect the tile stays at
            ' minTile even if it is wider than the room.
            Dim maxByWidth = Math.Max(minTile, workRect.Width - 24 * dpi)
            Dim tileSize = targetTile
            If tileSize > maxByWidth Then tileSize = maxByWidth
            If tileSize < minTile Then tileSize = minTile

            ' Zero here, so footprint equals tileSize and eligibleRect equals workRect.
            Dim shadowPad = 0.0F

            Dim footprint = tileSize + shadowPad * 2.0F
            ' Returns before TileSize is stored, so it stays 0.
            If footprint <= 2 Then Return m

            m.TileSize = tileSize
            m.ShadowPad = shadowPad
            m.Footprint = footprint

            Dim eligibleRect = workRect
            eligibleRect.Inflate(-shadowPad, -shadowPad)
            If eligibleRect.Width < minWorkSize OrElse eligibleRect.Height < minWorkSize Then
                m.WorkRect = SKRect.Empty
                Return m
            End If

            m.WorkRect = eligibleRect

            Dim maxColumns = Math.Max(1, 10) ' Max column (s)
            Dim minGapX = If(layoutPlan IsNot Nothing, layoutPlan.MinGapXPx, 10 * dpi)
            Dim preferredMaxGapX = If(layoutPlan IsNot Nothing, layoutPlan.MaxGapXPx, 28 * dpi)

            ' n tiles with n-1 inner gaps fit when n*f+(n-1)*g <= W, so n = floor((W+g)/(f+g)).
            ' Example: floor(400.6/102) = 3.
            Dim cols As Integer = CInt(Math.Floor((eligibleRect.Width + minGapX) / (footprint + minGapX)))
            cols = ClampInt(cols, 1, maxColumns)

            ' Tightens the fit so that edge gaps count as well, giving cols+1 gaps in total.
            ' Example: 3*92+4*10 = 316 <= 390.6, so the loop keeps 3 columns.
            While cols > 1 AndAlso (cols * footprint + (cols + 1) * minGapX > eligibleRect.Width)
                cols -= 1
            End While

            If cols < 1 Then cols = 1
            m.Cols = cols

            ' Example: 7 items over 3 columns gives 3 rows. The last row is partly filled.
            Dim rows = CInt(Math.Ceiling(CSng(total) / CSng(cols)))
            rows = Math.Max(1, rows)
            m.Rows = rows

            Dim rawRemW = eligibleRect.Width - cols * footprint
            Dim remainingWidth = If(rawRemW > 0.0F, rawRemW, 0.0F)
            ' Example: (390.6-276)/4 gives about 28.65.
            Dim equalGapX = If(remainingWidth > 0.0F, remainingWidth / CSng(cols + 1), 0.0F)

            Dim gapX = equalGapX

            ' Example: 28.65 is capped to the preferred maximum of 28.
            If gapX > preferredMaxGapX Then gapX = preferredMaxGapX
            If gapX < minGapX Then gapX = minGapX
            ' For more than one column, the loop above already guarantees that equalGapX is at
            ' least minGapX. This line lets the minGapX floor stand only when no width remains.
            If gapX > equalGapX AndAlso equalGapX > 0.0F Then gapX = equalGapX
            If gapX < 0.0F Then gapX = 0.0F
            m.GapX = gapX

            Dim gapY = If(layoutPlan IsNot Nothing, layoutPlan.GapYPx, 14 * dpi)
            If gapY < 0.0F Then gapY = 0.0F
            m.GapY = gapY

            ' Counts a gap above the first row and below the last one. Example: 3*92+4*14 = 332.
            Dim contentH = rows * footprint + (rows + 1) * gapY
            If Single.IsNaN(contentH) OrElse Single.IsInfinity(contentH) OrElse contentH < 0.0F Then contentH = 0.0F
            m.ContentH = contentH

            Return m
        End Function

        Private Shared Function Clamp(v As Single, a As Single, b As Single) As Single
            If v < a Then Return a
            If v > b Then Return b
            Return v
        End Function

        Private Shared Function ClampInt(v As Integer, a As Integer, b As Integer) As Integer
            If v < a Then Return a
            If v > b Then Return b
            Return v
        End Function

        ''' <summary>
        ''' Not clamped, so a t outside 0..1 extrapolates beyond a and b.
        ''' </summary>
        Private Shared Function Lerp(a As Single, b As Single, t As Single) As Single
            Return a + (b - a) * t
        End Function

        ''' <summary>
        ''' Computes 6t^5-15t^4+10t^3 on a clamped t. It maps 0 to 0 and 1 to 1, with zero slope at
        ''' both ends.
        ''' </summary>
        Private Shared Function SmootherStep(x As Single) As Single
            Dim t = Clamp(x, 0.0F, 1.0F)
            Return t * t * t * (t * (t * 6 - 15) + 10)
        End Function

        ''' <summary>
        ''' Grows with width plus height and reaches 1 at a sum of 3000. Example: 700 gives about
        ''' 0.087.
        ''' </summary>
        Private Shared Function ComputeSizeTension(r As SKRect) As Single
            Return SmootherStep((r.Width + r.Height) / 3000.0F)
        End Function

    End Class

End Namespace
