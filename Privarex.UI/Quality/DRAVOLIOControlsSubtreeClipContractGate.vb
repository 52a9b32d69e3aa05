' Self-check that a control's rendering and hit testing stay inside its parent's clip. Passes runs
' three probes that each build the same scene: a green parent placed with a 90x90 rect and a 0..50
' square second rect, plus a child whose rect 60..86 by 10..36 lies past that square; the child is
' attached directly or through the parent's child layer. Rendering goes through ControlsLayer's
' non-public RenderControlTree by reflection onto a 96x96 bitmap whose pixels are then sampled,
' while the hit-test probe queries the hit-test service at the same point. Any exception makes a
' probe return False.
Option Strict On
Option Explicit On

Imports Privarex.UI.Controls
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Quality
Friend NotInheritable Class DRAVOLIOControlsSubtreeClipContractGate

	Private Sub New()
	End Sub

	''' <summary>
	''' Short-circuits, so the first failing probe stops the rest and a False result does not say
	''' which later probes would pass.
	''' </summary>
	Friend Shared Function Passes() As Boolean

		Return ProbeDirectChildCannotRenderOutsideParentClip() AndAlso
				ProbeChildLayerCannotRenderOutsideParentClip() AndAlso
				ProbeHitTestRejectsSameOutsideClipPoint()

	End Function

	''' <summary>
	''' Minimal control that fills its whole pixel bounds with one opaque color, so a sampled pixel
	''' shows exactly which control drew there.
	''' </summary>
	Private NotInheritable Class SolidProbeControl
		Inherits DRAVOLIOControlBase

		Private ReadOnly _fill As SKColor

		Friend Sub New(name As String, fill As SKColor)
			' A null name becomes an empty string.
			Me.Name = If(name, String.Empty)
			_fill = fill
		End Sub

		''' <summary>
		''' Exposes the protected RegisterChild so probes can attach a direct child.
		''' </summary>
		Friend Sub AddProbeChild(child As DRAVOLIOControlBase)
			RegisterChild(child)
		End Sub

		Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)

			If canvas Is Nothing Then Return
			' Skips bounds of half a pixel or less in either dimension.
			If pixelBounds.Width <= 0.5F OrElse pixelBounds.Height <= 0.5F Then Return

			Using paint As New SKPaint()
				' Antialiasing is off so edge pixels keep the exact fill color, which the probes
				' compare with Equals.
				paint.IsAntialias = False
				paint.Style = SKPaintStyle.Fill
				paint.Color = _fill
				canvas.DrawRect(pixelBounds, paint)
			End Using

		End Sub

	End Class

	Private Shared Function ProbeDirectChildCannotRenderOutsideParentClip() As Boolean

		Try
			ThemeManager.EnsureInitializedCore()
			Dim ctx As DRAVOLIOThemeContext = CreateThemeContext()
			Dim parent As New SolidProbeControl("clip-parent", New SKColor(0, 96, 0, 255))
			Dim child As New SolidProbeControl("direct-child-outside-clip", New SKColor(220, 0, 0, 255))
			' The probe treats the 0..50 second rect as the clip: (65,15) lies inside the 90x90
			' rect and inside the child's 60..86 by 10..36 rect, but outside 0..50, so only
			' clipping can leave it white.
			parent.SetLayoutPlacementInternal(New SKRect(0F, 0F, 90F, 90F), New SKRect(0F, 0F, 50F, 50F))
			child.SetLocalLayoutBoundsInternal(New SKRect(60F, 10F, 86F, 36F))
			parent.AddProbeChild(child)

			Using surface As New SKBitmap(96, 96, False)
				Using canvas As New SKCanvas(surface)
					canvas.Clear(SKColors.White)
					RenderSingleControlTreeForGate(canvas, ctx, parent)

					' (10,10) must be the parent's green, which proves the tree rendered at all,
					' so the white check at (65,15) cannot pass just because nothing was drawn.
					Return surface.GetPixel(10, 10).Equals(New SKColor(0, 96, 0, 255)) AndAlso
						surface.GetPixel(65, 15).Equals(SKColors.White)
				End Using
			End Using
		Catch ex As Exception
			Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
				"DRAVOLIOControlsSubtreeClipContractGate.DirectChildClip",
				"ProbeDirectChildCannotRenderOutsideParentClip")
			Return False
		End Try

	End Function

	Private Shared Function ProbeChildLayerCannotRenderOutsideParentClip() As Boolean

		Try
			ThemeManager.EnsureInitializedCore()
			Dim ctx As DRAVOLIOThemeContext = CreateThemeContext()
			Dim parent As New SolidProbeControl("clip-parent-child-layer", New SKColor(0, 96, 0, 255))
			Dim childLayerOpacity As New SolidProbeControl("child-layer-outside-clip", New SKColor(0, 0, 220, 255))
			parent.SetLayoutPlacementInternal(New SKRect(0F, 0F, 90F, 90F), New SKRect(0F, 0F, 50F, 50F))
			childLayerOpacity.SetLocalLayoutBoundsInternal(New SKRect(60F, 10F, 86F, 36F))
			' Same scene as the direct-child probe, but the blue control enters through the
			' parent's child layer, filled by reflection rather than RegisterChild.
			AddControlToLayerForGate(parent.ChildLayerInternal, childLayerOpacity)

			Using surface As New SKBitmap(96, 96, False)
				Using canvas As New SKCanvas(surface)
					canvas.Clear(SKColors.White)
					RenderSingleControlTreeForGate(canvas, ctx, parent)

					Return surface.GetPixel(10, 10).Equals(New SKColor(0, 96, 0, 255)) AndAlso
						surface.GetPixel(65, 15).Equals(SKColors.White)
				End Using
			End Using
		Catch ex As Exception
			Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
				"DRAVOLIOControlsSubtreeClipContractGate.ChildLayerClip",
				"ProbeChildLayerCannotRenderOutsideParentClip")
			Return False
		End Try

	End Function

	Private Shared Function ProbeHitTestRejectsSameOutsideClipPoint() As Boolean

		Try
			ThemeManager.EnsureInitializedCore()
			Dim ctx As DRAVOLIOThemeContext = CreateThemeContext()
			Dim parent As New SolidProbeControl("hit-parent", New SKColor(0, 96, 0, 255))
			Dim child As New SolidProbeControl("hit-child-outside-clip", New SKColor(220, 0, 0, 255))
			' Counts predicate calls; the probe expects zero, so the clip must reject the point
			' before any control is offered to the predicate.
			Dim visited As Integer = 0
			parent.SetLayoutPlacementInternal(New SKRect(0F, 0F, 90F, 90F), New SKRect(0F, 0F, 50F, 50F))
			child.SetLocalLayoutBoundsInternal(New SKRect(60F, 10F, 86F, 36F))
			parent.AddProbeChild(child)

			Dim hit = DRAVOLIOControlsHitTestService.HitTestTopPointerEnabled(
				New DRAVOLIOControlBase() {parent},
				ctx,
				New SKPoint(65F, 15F),
				Function(ctrl)
					visited += 1
					Return True
				End Function)

			' Both conditions are needed, because a predicate that returns True would accept any
			' control it was shown.
			Return hit Is Nothing AndAlso visited = 0
		Catch ex As Exception
			Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex,
				"DRAVOLIOControlsSubtreeClipContractGate.HitRejectsOutsideClip",
				"ProbeHitTestRejectsSameOutsideClipPoint")
			Return False
		End Try

	End Function

	Private Shared Function CreateThemeContext() As DRAVOLIOThemeContext

		' Reads ThemeManager.CurrentCore, so callers run EnsureInitializedCore first, as every
		' probe here does.
		Return New DRAVOLIOThemeContext(1F, New DRAVOLIOTypography(1F), ThemeManager.CurrentCore, 0)

	End Function

	Private Shared Sub RenderSingleControlTreeForGate(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, root As DRAVOLIOControlBase)

		Dim layer As New ControlsLayer()
		' RenderControlTree is non-public and found by reflection; if it is renamed, the
		' MissingMethodException is caught by the calling probe and turned into False.
		Dim method = GetType(ControlsLayer).GetMethod("RenderControlTree", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
		If method Is Nothing Then Throw New MissingMethodException(GetType(ControlsLayer).FullName, "RenderControlTree")

		' Uses a fresh layer and a 96x96 rect matching the bitmap; an exception raised inside the
		' render arrives wrapped by Invoke and is still caught by the probe's general Catch.
		method.Invoke(layer, New Object() {canvas, ctx, root, New SKRect(0F, 0F, 96F, 96F)})

	End Sub

	Private Shared Sub AddControlToLayerForGate(layer As ControlsLayer, control As DRAVOLIOControlBase)

		If layer Is Nothing Then Throw New ArgumentNullException(NameOf(layer))
		If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))

		Dim itemsField = GetType(ControlsLayer).GetField("_items", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
		Dim dirtyField = GetType(ControlsLayer).GetField("_snapshotDirty", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
		Dim cacheField = GetType(ControlsLayer).GetField("_snapshotCache", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
		' All three fields are checked before anything is changed, so a missing one never leaves
		' the layer half-updated.
		If itemsField Is Nothing OrElse dirtyField Is Nothing OrElse cacheField Is Nothing Then
			Throw New MissingFieldException(GetType(ControlsLayer).FullName, "ControlsLayer snapshot fields")
		End If

		' TryCast yields Nothing if the field stops being a List(Of DRAVOLIOControlBase).
		Dim items = TryCast(itemsField.GetValue(layer), List(Of DRAVOLIOControlBase))
		If items Is Nothing Then
			Throw New InvalidOperationException("ControlsLayer items store has an unexpected shape.")
		End If

		items.Add(control)
		' After the append, the snapshot is flagged dirty and its cache emptied so the next render
		' rebuilds it with the new control instead of reusing the old cached array.
		dirtyField.SetValue(layer, True)
		cacheField.SetValue(layer, Array.Empty(Of DRAVOLIOControlBase)())

	End Sub

End Class
End Namespace
