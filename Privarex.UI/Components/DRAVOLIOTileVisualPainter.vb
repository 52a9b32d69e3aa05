' Paints a tile item with SkiaSharp: shadow, base fill, inset highlight and rim strokes, a state
' overlay and a fitted bitmap icon. DrawTile validates its inputs and resolves per-state colors
' and geometry from the tile theme. It then calls the private helpers back to front inside a saved
' canvas state. The three owned paints are reused and reset on each call, and Dispose releases
' only them.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Components

Friend NotInheritable Class DRAVOLIOTileVisualPainter
	Implements System.IDisposable

	''' <summary>
	''' Medium filter quality smooths the icon when it is scaled into its fitted rect.
	''' </summary>
	Private ReadOnly _pIcon As New SKPaint With {.IsAntialias = True, .IsDither = True, .FilterQuality = SKFilterQuality.Medium}

	''' <summary>
	''' Reused stroke paints; their helpers reset width, color and shader before each draw.
	''' </summary>
	Private ReadOnly _pInnerLift As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round, .Shader = Nothing}
	Private ReadOnly _pInnerRim As New SKPaint With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Stroke, .StrokeJoin = SKStrokeJoin.Round, .StrokeCap = SKStrokeCap.Round, .Shader = Nothing}

	''' <summary>
	''' Injected painters supply the base fill and the shadow; Dispose leaves them alone.
	''' </summary>
	Private ReadOnly _p As DRAVOLIOVisualPrimitivesPainter
	Private ReadOnly _shadow As DRAVOLIOShadowPainter
	Private _disposed As Boolean

	Friend Sub New(primitives As DRAVOLIOVisualPrimitivesPainter, shadow As DRAVOLIOShadowPainter)
		If primitives Is Nothing Then Throw New ArgumentNullException("primitives")
		If shadow Is Nothing Then Throw New ArgumentNullException("shadow")
		_p = primitives
		_shadow = shadow
	End Sub

#Region "Tile Items"

	''' <summary>
	''' A radiusPx of zero or less takes the radius from the contract; a Nothing bmp just draws no
	''' icon.
	''' </summary>
	Friend Sub DrawTile(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, contract As DRAVOLIOResolvedComponentContract, r As SKRect, dpi As Single, radiusPx As Single, isHover As Boolean, isPressed As Boolean, isSel As Boolean, bmp As SKBitmap, enabled As Boolean)

		If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse contract Is Nothing Then Return
		contract.AssertConsumable()

		Dim aTheme As IMASAppTheme = ctx.Theme
		If aTheme Is Nothing Then Exit Sub
		Dim ctxTile As IMASTileTheme = ctx.TileTheme
		If ctxTile Is Nothing OrElse ctxTile.Surface Is Nothing Then Exit Sub

		' Rects of 1 px or less in either dimension are skipped, both before and after snapping.
		dpi = PixelSnap.SafeDpi(dpi)
		If r.Width <= 1.0F OrElse r.Height <= 1.0F Then Exit Sub

		Dim metrics As DRAVOLIOSurfaceInteractionRing.Metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)
		Dim baseR As SKRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(r, metrics)
		If baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Exit Sub

		radiusPx = PixelSnap.SafeRadius(radiusPx)
		If radiusPx <= 0.0F Then
			radiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, baseR, dpi)
			radiusPx = PixelSnap.SafeRadius(radiusPx)
		End If

		Dim tileState As DRAVOLIOTileStateResolver.TileStateRenderSpec = DRAVOLIOTileStateResolver.ResolveRenderSpec(ctx, ctxTile, contract, baseR, dpi, enabled, isHover, isPressed, isSel)
		Dim shadowGeometry As IMASFoundationSurfaceTheme = DRAVOLIOAppThemeContracts.Foundation(aTheme).Surface
		' Drawn before canvas.Save, so the shadow lies beneath the tile and outside the restored
		' state.
		If shadowGeometry IsNot Nothing Then
			_shadow.DrawLayeredShadow(canvas, tileState.ShadowRect, contract, dpi, shadowGeometry)
		End If

		' Finally restores to this count, so canvas changes made by helpers or left by an
		' exception don't leak to the caller.
		Dim restoreCount As Integer = canvas.Save()

		Try
			' Order is back to front; the icon is drawn last so it sits above the overlay.
			Dim baseSpec As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec = BuildTileBaseSpec(tileState.Surface)
			_p.DrawChipBaseNoShadow(canvas, baseR, radiusPx, dpi, baseSpec)
			DrawTileInnerLift(canvas, baseR, radiusPx, dpi, tileState.Surface.InnerHighlight)
			DrawTileIdleRim(canvas, baseR, radiusPx, dpi, tileState.Surface.BorderHairline)
			DrawTileInnerRim(canvas, baseR, radiusPx, dpi, tileState.Surface.BorderInner)
			If tileState.Overlay.FillEnabled OrElse tileState.Overlay.RingEnabled Then
				DRAVOLIOSurfaceInteractionRing.DrawOverlay(canvas, baseR, radiusPx, tileState.Overlay, dpi, -1.0F, -1.0F, -1.0F, -1.0F)
			End If
			DrawBitmapContent(canvas, baseR, bmp, dpi, tileState.IconOffsetY, tileState.IconScaleMul)
		Finally
			canvas.RestoreToCount(restoreCount)
		End Try

	End Sub

	Private Shared Function BuildTileBaseSpec(surface As DRAVOLIOTileStateResolver.ResolvedTileSurface) As DRAVOLIOVisualPrimitivesPainter.ChipBaseSpec
		' Zero alpha falls back to a default, so a BaseTop with alpha 0 paints at 236. Colors are
		' passed opaque, so opacity comes only from these alphas, and BaseMid contributes only its
		' alpha.
		Dim topA As Byte = If(surface.BaseTop.Alpha = 0, CByte(236), surface.BaseTop.Alpha)
		Dim midA As Byte = If(surface.BaseMid.Alpha = 0, CByte(248), surface.BaseMid.Alpha)
		Dim bottomA As Byte = If(surface.BaseBottom.Alpha = 0, CByte(242), surface.BaseBottom.Alpha)
		Return DRAVOLIOVisualPrimitivesPainter.BuildChipBaseSpec(New SKColor(surface.BaseTop.Red, surface.BaseTop.Green, surface.BaseTop.Blue, 255), New SKColor(surface.BaseBottom.Red, surface.BaseBottom.Green, surface.BaseBottom.Blue, 255), 0.55F, topA, midA, bottomA)
	End Function

	Private Sub DrawTileInnerLift(canvas As SKCanvas, baseR As SKRect, radiusPx As Single, dpi As Single, innerHighlight As SKColor)
		If canvas Is Nothing OrElse baseR.Width <= 2.0F OrElse baseR.Height <= 2.0F Then Exit Sub
		If innerHighlight.Alpha = 0 Then Exit Sub
		' Inset and stroke follow DPI with a 1 px floor: at dpi 1.5 the lift sits 1.5 px in with a
		' 1.35 px stroke.
		Dim liftOut As Single = Math.Max(1.0F, 1.0F * dpi)
		Dim lift As SKRect = PixelSnap.SnapRectHalf(PixelSnap.InsetAll(baseR, liftOut))
		If lift.Width <= 2.0F OrElse lift.Height <= 2.0F Then Exit Sub
		Dim liftRadiusPx As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, liftOut)
		_pInnerLift.StrokeWidth = Math.Max(1.0F, 0.9F * dpi)
		_pInnerLift.Color = innerHighlight
		_pInnerLift.Shader = Nothing
		canvas.DrawRoundRect(lift, liftRadiusPx, liftRadiusPx, _pInnerLift)
	End Sub

	Private Shared Sub DrawTileIdleRim(canvas As SKCanvas, baseR As SKRect, radiusPx As Single, dpi As Single, borderHairline As SKColor)
		If canvas Is Nothing OrElse baseR.Width <= 1.0F OrElse baseR.Height <= 1.0F Then Exit Sub
		If borderHairline.Alpha = 0 Then Exit Sub
		' Hairline on the base edge itself, with a stroke of 1.05 × dpi and a 1 px floor.
		DRAVOLIOSurfaceInteractionRing.DrawIdleRim(canvas, baseR, radiusPx, borderHairline, borderHairline.Alpha, Math.Max(1.05F * dpi, 1.0F), dpi, 0.0F, DRAVOLIOVisualInteractionOverlayShape.Closed)
	End Sub

	Private Sub DrawTileInnerRim(canvas As SKCanvas, baseR As SKRect, radiusPx As Single, dpi As Single, borderInner As SKColor)
		If canvas Is Nothing OrElse baseR.Width <= 2.0F OrElse baseR.Height <= 2.0F Then Exit Sub
		If borderInner.Alpha = 0 Then Exit Sub
		' 0 × dpi leaves the 1 px floor as the inset at any finite DPI, so at dpi 2 the rim is 1
		' px in with a 2.1 px stroke.
		Dim innerRimInset As Single = Math.Max((0.0F * dpi), 1.0F)
		Dim innerRimStrokeW As Single = Math.Max((1.05F * dpi), 1.0F)
		Dim rim As SKRect = baseR
		rim.Inflate(-innerRimInset, -innerRimInset)
		rim = PixelSnap.SnapRectHalf(rim)
		If rim.Width <= 2.0F OrElse rim.Height <= 2.0F Then Exit Sub
		Dim rimRadiusPx As Single = CornerRadii.ResolveInsetRadiusPx(radiusPx, innerRimInset)
		_pInnerRim.StrokeWidth = innerRimStrokeW
		_pInnerRim.Color = borderInner
		_pInnerRim.Shader = Nothing
		canvas.DrawRoundRect(rim, rimRadiusPx, rimRadiusPx, _pInnerRim)
	End Sub

	Private Sub DrawBitmapContent(canvas As SKCanvas, baseR As SKRect, bmp As SKBitmap, dpi As Single, offsetY As Single, scaleMul As Single)
		If canvas Is Nothing OrElse bmp Is Nothing Then Exit Sub

		Dim info As SKImageInfo = bmp.Info
		Dim w As Integer = info.Width
		Dim h As Integer = info.Height
		If w <= 0 OrElse h <= 0 Then Exit Sub

		' Padding is 6 × dpi capped at 10 × dpi, plus a 3 × dpi icon inset, and non-finite or
		' negative values become 0. At dpi 1 a 48 × 48 tile leaves 30 × 30 for the icon.
		Dim pad As Single = 6.0F * dpi
		Dim minR As Single = 10.0F * dpi
		If Single.IsNaN(pad) OrElse Single.IsInfinity(pad) OrElse pad < 0.0F Then pad = 0.0F
		If Single.IsNaN(minR) OrElse Single.IsInfinity(minR) OrElse minR < 0.0F Then minR = 0.0F
		If pad > minR Then pad = minR

		Dim inner As SKRect = baseR
		inner.Inflate(-pad, -pad)
		Dim iconIn As Single = 3.0F * dpi
		If Single.IsNaN(iconIn) OrElse Single.IsInfinity(iconIn) OrElse iconIn < 0.0F Then iconIn = 0.0F
		inner.Inflate(-iconIn, -iconIn)
		Dim dst As SKRect = AspectFitRect(inner, w, h)
		' Scales about the fitted rect's center and is skipped within 0.0001 of 1: a 20 × 20 rect
		' at 1.1 becomes 22 × 22 with the same center.
		If Math.Abs(scaleMul - 1.0F) > 0.0001F Then
			Dim cx As Single = dst.MidX
			Dim cy As Single = dst.MidY
			Dim hw As Single = dst.Width * scaleMul
			Dim hh As Single = dst.Height * scaleMul
			dst = New SKRect(cx - hw / 2.0F, cy - hh / 2.0F, cx + hw / 2.0F, cy + hh / 2.0F)
		End If
		If offsetY <> 0.0F Then dst = New SKRect(dst.Left, dst.Top + offsetY, dst.Right, dst.Bottom + offsetY)
		dst = PixelSnap.SnapRectHalf(dst)
		canvas.DrawBitmap(bmp, dst, _pIcon)
		' Keeps the bitmap reachable until DrawBitmap returns, so its native pixels can't be
		' finalized mid-draw.
		System.GC.KeepAlive(bmp)
	End Sub
#End Region

	''' <summary>
	''' Invalid sizes or a container of 1 px or less return the container unchanged.
	''' </summary>
	Private Shared Function AspectFitRect(container As SKRect, srcW As Integer, srcH As Integer) As SKRect
		If srcW <= 0 OrElse srcH <= 0 Then Return container
		Dim cw As Single = container.Width
		Dim ch As Single = container.Height
		If cw <= 1.0F OrElse ch <= 1.0F Then Return container
		Dim sw As Single = CSng(srcW)
		Dim sh As Single = CSng(srcH)
		' The smaller factor wins: a 64 × 32 source in a 40 × 30 container gives s = 0.625, a 40 ×
		' 20 rect placed 5 down.
		Dim s As Single = Math.Min(cw / sw, ch / sh)
		If Single.IsNaN(s) OrElse Single.IsInfinity(s) OrElse s <= 0.0F Then s = 1.0F
		Dim dw As Single = sw * s
		Dim dh As Single = sh * s
		Dim x As Single = container.Left + (cw - dw) * 0.5F
		Dim y As Single = container.Top + (ch - dh) * 0.5F
		Return New SKRect(x, y, x + dw, y + dh)
	End Function

#Region "IDisposable"
	''' <summary>
	''' _disposed is set first so repeat calls return; each paint has its own Try so one failure
	''' doesn't skip the rest.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		If _disposed Then Return
		_disposed = True

		Try
			_pIcon.Dispose()
		Catch ex As Exception
			DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
		End Try

		Try
			_pInnerLift.Dispose()
		Catch ex As Exception
			DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
		End Try

		Try
			_pInnerRim.Dispose()
		Catch ex As Exception
			DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
		End Try

	End Sub
#End Region

End Class

End Namespace
