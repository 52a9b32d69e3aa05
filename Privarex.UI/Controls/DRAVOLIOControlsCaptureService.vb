' Manages pointer capture stored in a field owned by the caller and passed ByRef; this class has
' no state and cannot be instantiated. SetCapturedControl keeps the requested control only if the
' routing predicate accepts it, and otherwise clears capture. CancelPointerCapture clears the
' field before telling the old control its pointer interaction was cancelled.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming

Namespace Controls
    Friend NotInheritable Class DRAVOLIOControlsCaptureService
        Private Sub New()
        End Sub

        Friend Shared Sub SetCapturedControl(ByRef capturedControl As DRAVOLIOControlBase,
                                             requestedControl As DRAVOLIOControlBase,
                                             canRoutePointerTo As Func(Of DRAVOLIOControlBase, Boolean))
            Dim resolvedControl As DRAVOLIOControlBase = requestedControl
            If resolvedControl IsNot Nothing Then
                ' A missing predicate rejects every control, so capture is cleared rather than
                ' set.
                If canRoutePointerTo Is Nothing OrElse Not canRoutePointerTo(resolvedControl) Then
                    resolvedControl = Nothing
                End If
            End If

            If ReferenceEquals(capturedControl, resolvedControl) Then Return

            capturedControl = resolvedControl
        End Sub

        Friend Shared Sub CancelPointerCapture(ByRef capturedControl As DRAVOLIOControlBase, ctx As DRAVOLIOThemeContext)
            If capturedControl Is Nothing Then Return

            ' The field is cleared before MouseCancelInternal runs. A re-entrant call from the
            ' handler then sees no capture, and a throwing handler still leaves capture released.
            Dim snapshot = capturedControl
            capturedControl = Nothing

            Try
                snapshot.MouseCancelInternal(ctx)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "ControlsLayer.Capture.Cancel", "CancelPointerCapture", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\Core\Services\DRAVOLIOControlsCaptureService.vb", 45)
            End Try
        End Sub
    End Class
End Namespace
