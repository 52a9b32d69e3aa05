' Runs one render callback between a canvas Save and RestoreToCount, so any clip or transform the
' callback leaves behind is undone before the next caller draws. Before the callback it records
' the total matrix and the local clip bounds. Afterwards it compares them within a small
' tolerance, restores the canvas to the saved depth and, if they differed, logs a new
' InvalidOperationException through the render-fallback diagnostics. Exceptions thrown by the
' callback are not caught here; they reach the caller after the restore.
Imports SkiaSharp
Imports MainInternal = Privarex.UI.Diagnostics

Namespace Host
''' <summary>
''' Protects the per-frame SKCanvas clip and matrix from dirty render stages.
''' </summary>
Friend NotInheritable Class DRAVOLIOSkiaCanvasStateIsolation
    ''' <summary>
    ''' Tolerance for each component when matrices and clip rectangles are compared, so float noise
    ''' up to 0.001 is not reported as a change.
    ''' </summary>
    Private Const StateEpsilon As Single = 0.001F

    Private Sub New()
    End Sub

    Friend Shared Sub Invoke(context As String,
                             canvas As SKCanvas,
                             action As Action)
        If action Is Nothing Then Return
        ' Without a canvas there is nothing to record or restore, so the action still runs, just
        ' without the guard.
        If canvas Is Nothing Then
            action()
            Return
        End If

        Dim normalizedContext As String = NormalizeContext(context)
        ' The baselines are taken before the stage runs and compared before the restore, so the
        ' check finds what the stage left behind rather than the restored state.
        Dim baselineMatrix As SKMatrix = canvas.TotalMatrix
        Dim baselineClip As SKRect = canvas.LocalClipBounds
        ' Save returns the depth before its own push, and RestoreToCount with that value also pops
        ' any saves the action left open: depth 1 becomes 2 after Save, the action saves twice
        ' more to reach 4, and RestoreToCount(1) brings it back to 1.
        Dim saveCount As Integer = canvas.Save()
        Dim stateChanged As Boolean = False

        Try
            action()
        Finally
            ' The check sits in Finally, so it runs even when the action throws. It must come
            ' before RestoreToCount, because after the restore the state is back at the baseline.
            stateChanged = HasVisibleCanvasStateChanged(canvas, baselineMatrix, baselineClip, normalizedContext)
            Try
                canvas.RestoreToCount(saveCount)
            Catch ex As Exception
                MainInternal.DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                    ex,
                    "Render.CanvasStateIsolation.Restore." & normalizedContext,
                    NameOf(Invoke))
            End Try

            ' A dirty stage is only logged, never rethrown; the canvas has already been restored
            ' by this point.
            If stateChanged Then
                MainInternal.DRAVOLIOExceptionSilencer.SwallowRenderFallback(
                    New InvalidOperationException("Render stage left SKCanvas clip or matrix state dirty; host canvas state was restored by the render-stage guard."),
                    "Render.CanvasStateIsolation." & normalizedContext,
                    NameOf(Invoke))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when any of the nine matrix entries or four clip edges moved by more than
    ''' StateEpsilon. If reading the canvas state throws, the error is logged as diagnostic-only and
    ''' False is returned, so a failed probe never produces a dirty-state report.
    ''' </summary>
    Private Shared Function HasVisibleCanvasStateChanged(canvas As SKCanvas,
                                                         baselineMatrix As SKMatrix,
                                                         baselineClip As SKRect,
                                                         context As String) As Boolean
        Try
            Return Not SameMatrix(canvas.TotalMatrix, baselineMatrix) OrElse
                   Not SameRect(canvas.LocalClipBounds, baselineClip)
        Catch ex As Exception
            MainInternal.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                "Render.CanvasStateIsolation.Probe." & context,
                NameOf(HasVisibleCanvasStateChanged))
            Return False
        End Try
    End Function

    Private Shared Function NormalizeContext(context As String) As String
        ' A null or blank context becomes "<unknown>", which keeps keys such as
        ' "Render.CanvasStateIsolation.<unknown>" well formed.
        Return If(String.IsNullOrWhiteSpace(context), "<unknown>", context.Trim())
    End Function

    ''' <summary>
    ''' All nine entries, perspective included, must match: a translation drift of 0.0005 passes,
    ''' while 0.002 counts as changed.
    ''' </summary>
    Private Shared Function SameMatrix(left As SKMatrix,
                                       right As SKMatrix) As Boolean
        Return NearlyEqual(left.ScaleX, right.ScaleX) AndAlso
               NearlyEqual(left.SkewX, right.SkewX) AndAlso
               NearlyEqual(left.TransX, right.TransX) AndAlso
               NearlyEqual(left.SkewY, right.SkewY) AndAlso
               NearlyEqual(left.ScaleY, right.ScaleY) AndAlso
               NearlyEqual(left.TransY, right.TransY) AndAlso
               NearlyEqual(left.Persp0, right.Persp0) AndAlso
               NearlyEqual(left.Persp1, right.Persp1) AndAlso
               NearlyEqual(left.Persp2, right.Persp2)
    End Function

    Private Shared Function SameRect(left As SKRect,
                                     right As SKRect) As Boolean
        Return NearlyEqual(left.Left, right.Left) AndAlso
               NearlyEqual(left.Top, right.Top) AndAlso
               NearlyEqual(left.Right, right.Right) AndAlso
               NearlyEqual(left.Bottom, right.Bottom)
    End Function

    Private Shared Function NearlyEqual(left As Single,
                                        right As Single) As Boolean
        ' The comparison is inclusive, so a difference of exactly 0.001 counts as equal. A NaN
        ' component never compares equal, because Math.Abs of NaN is not less than or equal to
        ' anything.
        Return Math.Abs(left - right) <= StateEpsilon
    End Function
End Class

End Namespace
