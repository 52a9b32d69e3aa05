' Replaces the caller's hover-tracked control, tells the previous one that the pointer has left,
' and optionally requests a repaint.
Option Strict On
Option Explicit On

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming

Namespace Controls

    Friend NotInheritable Class DRAVOLIOControlsHotTrackingService

        Private Sub New()
        End Sub

        Friend Shared Sub SetHotControl(ByRef hotControl As DRAVOLIOControlBase,
                                        ctx As DRAVOLIOThemeContext,
                                        requestedControl As DRAVOLIOControlBase,
                                        invalidate As Boolean,
                                        requestInvalidate As Action)
            ' The same control, including Nothing to Nothing, gets neither a leave call nor a
            ' repaint request.
            If ReferenceEquals(hotControl, requestedControl) Then Return

            Dim oldHot As DRAVOLIOControlBase = hotControl
            ' The reference changes before the leave call, so a throwing MouseLeave still leaves
            ' the new control tracked; no enter call is made here.
            hotControl = requestedControl
            If oldHot IsNot Nothing Then
                Try
                    oldHot.MouseLeaveInternal(ctx)
                Catch hoverLeaveEx As System.Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(hoverLeaveEx, "ControlsLayer.Hover.Leave", "SetHotControl")
                End Try
            End If

            ' Runs even when the leave call threw.
            If invalidate AndAlso requestInvalidate IsNot Nothing Then requestInvalidate()
        End Sub

    End Class

End Namespace
