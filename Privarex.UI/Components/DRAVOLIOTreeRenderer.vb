' Paints a virtualized tree view with SkiaSharp from rows whose geometry, depth and state are
' already computed by the caller. Render draws the rounded container, then clips to the content
' area and paints each supplied row, then draws the scrollbar outside that clip. Each row is drawn
' in layers: the shared list-row painter supplies background and text, then the expander chevron
' and the icon are drawn on top. The renderer owns its painters and one reusable stroke paint, and
' after Dispose every later Render call does nothing.
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components.ListPopup
Imports Privarex.UI.Components.ListRendering
Imports SkiaSharp

Namespace Components
    Friend NotInheritable Class DRAVOLIOTreeRenderer
        Implements IDisposable

        ''' <summary>
        ''' Tree-specific row states, translated by MapRowState into the interaction states the
        ''' shared row painter understands.
        ''' </summary>
        Friend Enum TreeRowState
            Normal = 0
            Hover = 1
            Selected = 2
            Pressed = 3
            Disabled = 4
        End Enum

        ''' <summary>
        ''' Per-row layout snapshot built outside this class; the renderer only reads these rects
        ''' and flags and never measures or positions anything itself.
        ''' </summary>
        Friend Structure TreeRowVisual
            Friend Index As Integer
            Friend Node As DRAVOLIOTreeNode
            Friend Depth As Integer
            Friend IconRect As SKRect
            Friend Icon As Icons.DRAVOLIOIconResult
            Friend Metrics As ListRowLayout.RowMetrics
            Friend ExpanderRect As SKRect
            Friend TextRect As SKRect
            Friend HasExpander As Boolean
            Friend State As TreeRowState
        End Structure

        Private ReadOnly _contract As DRAVOLIOResolvedComponentContract
        Private ReadOnly _scope As DRAVOLIOContractRenderScope
        Private ReadOnly _surface As New Rendering.DRAVOLIOSurfaceFramePainter()
        Private ReadOnly _rowPainter As ListRowPainter
        Private ReadOnly _shadow As New Rendering.DRAVOLIOShadowPainter()
        ''' <summary>
        ''' Stroke paint reused across rows for expander chevrons; DrawExpander overwrites its color
        ''' and stroke width before every use, so no row inherits another's settings.
        ''' </summary>
        Private ReadOnly _glyph As New SKPaint() With {
            .IsAntialias = True,
            .IsDither = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeCap = SKStrokeCap.Round,
            .StrokeJoin = SKStrokeJoin.Round
        }

        ''' <summary>
        ''' Set once by Dispose, after which Render returns immediately and repeated Dispose calls
        ''' do nothing.
        ''' </summary>
        Private _disposed As Boolean

        Friend Sub New(typography As Values.DRAVOLIOTypography, contract As DRAVOLIOResolvedComponentContract)
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            _contract = contract
            _scope = DRAVOLIOArchitectureRuntime.CreateRenderScopeForComponent(Of ListRendering.DRAVOLIOTreeRowContract)(
                NameOf(DRAVOLIOTreeRenderer),
                _contract,
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed)

            _rowPainter = New ListRowPainter(typography)
        End Sub

        Friend Sub Render(
            canvas As SKCanvas,
            ctx As Theming.DRAVOLIOThemeContext,
            hostRectPx As SKRect,
            contentRectPx As SKRect,
            railRectPx As SKRect,
            visibleRows As IReadOnlyList(Of TreeRowVisual),
            scroll As SkiaScroll.SkiaScrollAdapter,
            isScrollbarHover As Boolean)

            ' Host rects of 1px or less in either dimension are treated as empty, and nothing at
            ' all is drawn, not even the container.
            If _disposed OrElse
               canvas Is Nothing OrElse
               ctx Is Nothing OrElse
               hostRectPx.Width <= 1.0F OrElse
               hostRectPx.Height <= 1.0F Then
                Return
            End If

            _scope.RequireAnyLayer(
                DRAVOLIORenderLayer.Surface,
                DRAVOLIORenderLayer.Shadow,
                DRAVOLIORenderLayer.Text,
                DRAVOLIORenderLayer.Hover,
                DRAVOLIORenderLayer.Pressed)

            Dim dpi = General.PixelSnap.SafeDpi(ctx.Dpi)

            ' The container is painted before the canvas is saved and clipped, so its frame and
            ' shadow may use the full host rect.
            DrawContainer(canvas, ctx, hostRectPx, dpi)

            ' The save token lets the Finally block undo the content clip even if a row throws, so
            ' the scrollbar and later drawing are never clipped by it.
            Dim tokenContent = canvas.Save()

            Try
                ' With a degenerate content rect no clip is applied, and rows are painted against
                ' whatever clip the caller already set.
                If contentRectPx.Width > 1.0F AndAlso contentRectPx.Height > 1.0F Then
                    canvas.ClipRect(contentRectPx, SKClipOperation.Intersect, antialias:=False)
                End If

                If visibleRows IsNot Nothing Then
                    For Each row In visibleRows
                        DrawRow(canvas, ctx, row, dpi)
                    Next
                End If
            Finally
                canvas.RestoreToCount(tokenContent)
            End Try

            ' The scrollbar is drawn after the restore, so it can sit in the rail outside the
            ' content clip; a rail of 1px or less suppresses it.
            If scroll IsNot Nothing AndAlso
               railRectPx.Width > 1.0F AndAlso
               railRectPx.Height > 1.0F Then
                scroll.Draw(canvas, isScrollbarHover)
            End If
        End Sub
        ''' <summary>
        ''' Draws the row icon at full opacity, skipping rows without an icon result, without a
        ''' drawable icon, or with an icon rect of 1px or less on either side.
        ''' </summary>
        Private Shared Sub DrawIcon(canvas As SKCanvas, row As TreeRowVisual, dpi As Single)
            If canvas Is Nothing OrElse row.Icon Is Nothing OrElse Not row.Icon.HasIcon Then
                Return
            End If

            If row.IconRect.Width <= 1.0F OrElse row.IconRect.Height <= 1.0F Then
                Return
            End If

            Icons.DRAVOLIOIconResultPainter.Draw(canvas, row.Icon, row.IconRect, dpi, 1.0F)
        End Sub


        Private Sub DrawContainer(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, hostRectPx As SKRect, dpi As Single)
            Dim theme As Theming.IMASAppTheme = ctx.Theme

            If theme Is Nothing Then
                Return
            End If

            ' A theme without a frame-surface family leaves the container undrawn, while rows are
            ' still painted by Render.
            Dim frame As Theming.IMASFrameSurfaceTheme = Theming.DRAVOLIOAppThemeContracts.Families(theme).FrameSurface

            If frame Is Nothing Then
                Return
            End If

            Dim radius = General.CornerRadii.ResolveFamilyPx(Values.CommonEnums.SurfaceFamily.ListSurface, hostRectPx, dpi)

            ' The switchable viewport card surface takes precedence; the generic framed surface is
            ' only the fallback when that attempt reports false.
            If Not _surface.TryDrawSwitchableViewportCardSurface(canvas, ctx, hostRectPx, radius, dpi) Then
                _surface.Draw(
                    canvas,
                    hostRectPx,
                    radius,
                    dpi,
                    frame,
                    Rendering.DRAVOLIOSurfaceFrameStrength.Level5,
                    Rendering.DRAVOLIOSurfaceFrameStrength.Level5)
            End If

            ' A faint wash of the frame's top surface color, alpha 28 of 255, drawn with the same
            ' corner radius as the frame so it stays inside the rounded shape.
            Using overlay = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = frame.SurfaceTop.WithAlpha(28)
            }
                canvas.DrawRoundRect(hostRectPx, radius, radius, overlay)
            End Using
        End Sub

        ''' <summary>
        ''' Order matters: the shared painter fills the row background first, so the expander and
        ''' icon must follow or they would be covered.
        ''' </summary>
        Private Sub DrawRow(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, row As TreeRowVisual, dpi As Single)
            _rowPainter.DrawRow(
                canvas,
                ctx,
                row.Metrics,
                dpi,
                If(row.Node.Text, String.Empty),
                MapRowState(row.State),
                _contract)

            DrawExpander(canvas, ctx, row, dpi)
            DrawIcon(canvas, row, dpi)
        End Sub

        Private Sub DrawExpander(canvas As SKCanvas, ctx As Theming.DRAVOLIOThemeContext, row As TreeRowVisual, dpi As Single)
            If Not row.HasExpander OrElse row.ExpanderRect.Width <= 1.0F OrElse row.ExpanderRect.Height <= 1.0F Then
                Return
            End If

            ' Color chooses the disabled text color for disabled rows, and falls back to the
            ' primary text color when the list theme leaves the chosen color fully transparent.
            Dim color = ctx.ListTheme.RowText.Normal

            If row.State = TreeRowState.Disabled Then
                color = ctx.ListTheme.RowText.Disabled
            End If

            If color.Alpha = 0 Then
                color = ctx.TextColorTheme.PrimaryText
            End If

            _glyph.Color = color.WithAlpha(190)
            ' Both sizes scale with dpi but have floors; at dpi 1 the stroke is 1.45 and r is 3.8,
            ' and at dpi 0.5 they clamp to 1.0 and 3.0.
            _glyph.StrokeWidth = Math.Max(1.0F, 1.45F * dpi)

            Dim cx = row.ExpanderRect.MidX
            Dim cy = row.ExpanderRect.MidY
            Dim r = Math.Max(3.0F, 3.8F * dpi)

            Using path As New SKPath()
                ' Expanded nodes get a downward chevron and collapsed ones a rightward chevron,
                ' each centered on the expander rect; with r = 3.8 the downward one spans 7.6
                ' wide, from 1.71 above center to 2.09 below.
                If row.Node.IsExpanded Then
                    path.MoveTo(cx - r, cy - r * 0.45F)
                    path.LineTo(cx, cy + r * 0.55F)
                    path.LineTo(cx + r, cy - r * 0.45F)
                Else
                    path.MoveTo(cx - r * 0.45F, cy - r)
                    path.LineTo(cx + r * 0.55F, cy)
                    path.LineTo(cx - r * 0.45F, cy + r)
                End If

                canvas.DrawPath(path, _glyph)
            End Using
        End Sub

        ''' <summary>
        ''' Normal and any value not listed map to None, so the row painter draws its resting
        ''' appearance for them.
        ''' </summary>
        Private Shared Function MapRowState(state As TreeRowState) As DRAVOLIOInteractionState
            Select Case state
                Case TreeRowState.Hover
                    Return DRAVOLIOInteractionState.Hovered
                Case TreeRowState.Selected
                    Return DRAVOLIOInteractionState.Selected
                Case TreeRowState.Pressed
                    Return DRAVOLIOInteractionState.Pressed
                Case TreeRowState.Disabled
                    Return DRAVOLIOInteractionState.Disabled
                Case Else
                    Return DRAVOLIOInteractionState.None
            End Select
        End Function

        ''' <summary>
        ''' Each owned resource is released in its own Try so that one failing Dispose cannot stop
        ''' the rest from being released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True

            Try : _surface.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _rowPainter.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _shadow.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
            Try : _glyph.Dispose() : Catch ex As Exception : Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose") : End Try
        End Sub
    End Class
End Namespace
