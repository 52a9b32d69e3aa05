Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp

Imports Privarex.UI.General
Imports Privarex.UI.Rendering

Namespace Components

	''' <summary>
	''' Public draw API for woven-slate surfaces.
	''' Internally routes to the dedicated woven-slate shadow + painter bundle so this style's depth profile
	''' can evolve independently from other layout/component styles.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOWovenSlateSurface

		Private Shared ReadOnly _shadowPainter As New DRAVOLIOShadowPainter

		Private Sub New()
		End Sub

		Friend Shared Sub Draw(canvas As SKCanvas, rectPx As SKRect, dpi As Single, Optional cornerRadiusDip As Single = 11.0F)
			' A missing canvas or an empty or non-positive rectangle draws nothing.
			If canvas Is Nothing OrElse rectPx.IsEmpty OrElse rectPx.Width <= 0.0F OrElse rectPx.Height <= 0.0F Then Return
			dpi = PixelSnap.SafeDpi(dpi)
			rectPx = PixelSnap.SnapRectHalf(rectPx)

			' For example, 11 DIP at dpi 1.5 gives a 16.5 px radius. The radius never drops below
			' 4 px, however small the dpi or the requested radius.
			Dim radius As Single = Math.Max(4.0F, cornerRadiusDip * dpi)
			' At dpi 1 the shadow starts 0.8 px lower and ends 2.2 px below the panel, so it shows
			' mostly along the bottom edge.
			Dim shadowRect As SKRect = New SKRect(rectPx.Left, rectPx.Top + (0.8F * dpi), rectPx.Right, rectPx.Bottom + (2.2F * dpi))

			' The shadow is drawn before the texture so the texture paints over it.
			_shadowPainter.DrawShadow(canvas, shadowRect, radius, dpi, New SKColor(10, 18, 30), DRAVOLIOAmbientSurfaceShadowProfiles.ResolveWovenSlate())

			Using texture As New DRAVOLIOWovenSlateTexturePainter()
				' The texture gets the radius in DIP, not the pixel radius computed above.
				texture.Draw(canvas, rectPx, dpi, cornerRadiusDip)
			End Using
		End Sub

	End Class

End Namespace
