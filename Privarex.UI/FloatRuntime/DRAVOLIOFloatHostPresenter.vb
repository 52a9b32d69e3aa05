' Draws every float in a host whose lifecycle state is Opening, Open or Closing and whose content
' can render itself, in the order of host.State.Records. A float is skipped when its bounds are
' missing or 0.5 px or less wide or tall. A render failure in one float is swallowed so the rest
' still draw. When a record has an active transition, its opacity, offset and scale are applied to
' the canvas around the content's own RenderFloat call.
Option Strict On
Option Explicit On

Imports System
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace FloatRuntime
Friend NotInheritable Class DRAVOLIOFloatHostPresenter

    Friend Sub Render(host As DRAVOLIOFloatHost, canvas As SKCanvas, ctx As DRAVOLIOThemeContext)
        If host Is Nothing OrElse canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        For Each record As DRAVOLIOFloatLifecycleRecord In host.State.Records
            If record Is Nothing Then
                Continue For
            End If
            If record.State <> DRAVOLIOFloatLifecycleState.Open AndAlso
               record.State <> DRAVOLIOFloatLifecycleState.Opening AndAlso
               record.State <> DRAVOLIOFloatLifecycleState.Closing Then
                Continue For
            End If

            Dim renderable As IMASFloatRenderableContent =
                TryCast(record.ResolvedRequest.Request.Content, IMASFloatRenderableContent)
            If renderable Is Nothing Then
                Continue For
            End If

            Dim boundsPx As SKRect = SKRect.Empty
            If Not host.State.TryGetBoundsPx(record.Handle, boundsPx) OrElse
               boundsPx.Width <= 0.5F OrElse
               boundsPx.Height <= 0.5F Then
                Continue For
            End If

            Try
                RenderFloatWithTransition(record, renderable, canvas, ctx, boundsPx)
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(Render))
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Without an active transition, content renders directly. Otherwise the canvas is translated
    ''' by the offset, then scaled about the origin, then faded through a layer. A fully faded float
    ''' is not drawn at all. Scale is clamped to 0.85 to 1.1.
    ''' </summary>
    Private Shared Sub RenderFloatWithTransition(record As DRAVOLIOFloatLifecycleRecord, content As IMASFloatRenderableContent, canvas As SKCanvas, ctx As DRAVOLIOThemeContext, boundsPx As SKRect)
        If record Is Nothing OrElse content Is Nothing OrElse canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        If Not record.HasActiveTransitionVisual Then
            content.RenderFloat(canvas, ctx, boundsPx)
            Return
        End If

        Dim opacity As Single = Clamp01(record.TransitionOpacity)
        If opacity <= 0.001F Then
            Return
        End If

        Dim saved As Integer = canvas.Save()
        Try
            Dim scale As Single = ClampScale(record.TransitionScale)
            Dim offsetX As Single = record.TransitionOffsetXPx
            Dim offsetY As Single = record.TransitionOffsetYPx

            If Math.Abs(offsetX) > 0.01F OrElse Math.Abs(offsetY) > 0.01F Then
                canvas.Translate(offsetX, offsetY)
            End If

            ' Translating to the origin, scaling and translating back keeps the origin fixed.
            ' Example: origin X 100 and scale 0.9 move X 200 to 100 + 0.9 × 100 = 190.
            If Math.Abs(scale - 1.0F) > 0.0001F Then
                Dim originX As Single = ResolveTransitionOriginX(record, boundsPx)
                Dim originY As Single = ResolveTransitionOriginY(record, boundsPx)
                canvas.Translate(originX, originY)
                canvas.Scale(scale, scale)
                canvas.Translate(-originX, -originY)
            End If

            If opacity < 0.999F Then
                Using paint As New SKPaint()
                    ' Only the alpha of the layer paint matters. Opacity 0.5 gives CInt(127.5) =
                    ' 128.
                    paint.Color = New SKColor(255, 255, 255, CByte(Math.Max(0, Math.Min(255, CInt(opacity * 255.0F)))))
                    canvas.SaveLayer(paint)
                    Try
                        content.RenderFloat(canvas, ctx, boundsPx)
                    Finally
                        canvas.Restore()
                    End Try
                End Using
            Else
                content.RenderFloat(canvas, ctx, boundsPx)
            End If
        Finally
            ' Restoring to the saved count undoes the translate and scale even if rendering
            ' throws.
            canvas.RestoreToCount(saved)
        End Try
    End Sub

    ''' <summary>
    ''' A NaN or infinite origin falls back to the horizontal centre of the bounds.
    ''' </summary>
    Private Shared Function ResolveTransitionOriginX(record As DRAVOLIOFloatLifecycleRecord, boundsPx As SKRect) As Single
        If record IsNot Nothing AndAlso Not Single.IsNaN(record.TransitionOriginXPx) AndAlso Not Single.IsInfinity(record.TransitionOriginXPx) Then
            Return record.TransitionOriginXPx
        End If

        Return boundsPx.Left + (boundsPx.Width * 0.5F)
    End Function

    ''' <summary>
    ''' A NaN or infinite origin falls back to the vertical centre of the bounds.
    ''' </summary>
    Private Shared Function ResolveTransitionOriginY(record As DRAVOLIOFloatLifecycleRecord, boundsPx As SKRect) As Single
        If record IsNot Nothing AndAlso Not Single.IsNaN(record.TransitionOriginYPx) AndAlso Not Single.IsInfinity(record.TransitionOriginYPx) Then
            Return record.TransitionOriginYPx
        End If

        Return boundsPx.Top + (boundsPx.Height * 0.5F)
    End Function

    ''' <summary>
    ''' NaN or infinite opacity is treated as fully visible.
    ''' </summary>
    Private Shared Function Clamp01(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 1.0F
        End If
        If value < 0.0F Then
            Return 0.0F
        End If
        If value > 1.0F Then
            Return 1.0F
        End If
        Return value
    End Function

    ''' <summary>
    ''' NaN or infinite scale means no scaling, and other values are held between 0.85 and 1.1.
    ''' </summary>
    Private Shared Function ClampScale(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 1.0F
        End If
        If value < 0.85F Then
            Return 0.85F
        End If
        If value > 1.1F Then
            Return 1.1F
        End If
        Return value
    End Function

End Class
End Namespace
