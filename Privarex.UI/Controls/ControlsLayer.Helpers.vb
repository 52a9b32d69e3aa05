' Shared plumbing for the layer. Redraw requests are counted in a version number, held back while
' an update batch is open, and guarded against re-entry. The theme context is read from the host,
' with failures swallowed. Client-pixel points are scaled into surface pixels by a cleaned-up
' scale factor.
Imports Privarex.UI.Common
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls
Partial Friend NotInheritable Class ControlsLayer


#Region "Shared helpers"
    Private Sub RequestInvalidate()
        If _disposed Then Return

        ' The version rises on every request, including deferred and dropped re-entrant ones, so
        ' input handlers can compare before/after values to report whether a redraw was asked for.
        _visualInvalidationVersion += 1
        If _updateDepth > 0 Then
            _invalidateDeferred = True
            Return
        End If

        RequestInvalidateCore()
    End Sub

    Private Sub RequestInvalidateCore()
        If _disposed OrElse _invalidate Is Nothing OrElse _invalidatePending Then Return

        ' Set before the callback runs, so a nested request raised from inside it is dropped
        ' instead of recursing. It is reset in Finally even if the callback throws.
        _invalidatePending = True
        Try
            _invalidate.Invoke()

        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing)

        Finally
            _invalidatePending = False
        End Try
    End Sub

    Private Function TryGetContext() As DRAVOLIOThemeContext
        If _host Is Nothing Then Return Nothing
        Try
            Return _host.TryGetContext
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                           Nothing,
                                           DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            Return Nothing

        End Try
    End Function

    Private Shared Function NormalizeDpi(dpi As Single) As Single
        ' Zero, negative, NaN or infinite values fall back to 1; otherwise the value is rounded to
        ' two decimals and used directly as a multiplier, e.g. 1.254 becomes 1.25 and maps (10,
        ' 20) to (12.5, 25).
        If dpi <= 0 OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then Return 1.0F
        Return CSng(Math.Round(dpi, 2))
    End Function

#End Region

#Region "Render"

    Friend Shared Function ConvertClientInputToSurfacePxForContract(ctx As DRAVOLIOThemeContext, ptClientPx As SKPoint) As SKPoint
        If ctx Is Nothing Then Return SKPoint.Empty
        Return ToSurfacePx(ctx, ptClientPx)
    End Function

    Private Shared Function ToSurfacePx(ctx As DRAVOLIOThemeContext, ptClientPx As SKPoint) As SKPoint
        Dim scale As Single = NormalizeDpi(ctx.Dpi)
        Return New SKPoint(ptClientPx.X * scale,
                           ptClientPx.Y * scale)
    End Function

#End Region

End Class
End Namespace
