Option Strict On
Option Explicit On

Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Virtualization

    ''' <summary>
    ''' Runs a real data grid in a controls layer whose invalidate callback is counted: render-pass
    ''' scroll updates must not reach the host, while an update outside a render pass must.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridRenderInvalidationCoalescingGate

        ''' <summary>
        ''' The report's requested pass count is ResizePasses + ScrollPasses, 4 + 4 = 8, and IsReady
        ''' needs the probe's resize and scroll pass counts to add up to exactly that, so both
        ''' constants and the probe must stay in step.
        ''' </summary>
        Friend Const ResizePasses As Integer = 4
        Friend Const ScrollPasses As Integer = 4
        ''' <summary>
        ''' Each code tags an error finding, and any error finding makes the report not ready.
        ''' </summary>
        Friend Const ExceptionCode As String = "DRAVOLIODataGridRenderInvalidationCoalescing.Exception"
        Friend Const RenderPhaseForwardedCode As String = "DRAVOLIODataGridRenderInvalidationCoalescing.RenderPhaseForwarded"
        Friend Const OutsideNotForwardedCode As String = "DRAVOLIODataGridRenderInvalidationCoalescing.OutsideNotForwarded"

        ''' <summary>
        ''' The private constructor leaves EvaluateDefault as the only entry point.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>Any exception becomes an ExceptionCode finding and a not-ready report.</summary>
        Friend Shared Function EvaluateDefault() As DRAVOLIODataGridRenderInvalidationCoalescingReport
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()
            Try
                Dim forwarded As Integer = 0
                Dim ctx As New DRAVOLIOThemeContext(1.0F, New DRAVOLIOTypography(1.0F), ThemeManager.CurrentCore, 0)
                ' The layer's invalidate callback only increments the captured local forwarded, so
                ' every invalidation that reaches the host shows up as one more count that can be
                ' read after each step.
                Using layer As New ControlsLayer(Sub() forwarded += 1)
                    Dim grid As New DRAVOLIODataGrid()
                    layer.Add(grid)

                    ' The baseline is taken after the grid is added, so only forwards raised while
                    ' the probe runs its render passes are judged.
                    Dim beforeRender As Integer = forwarded
                    Dim probe As DRAVOLIODataGridRenderInvalidationCoalescingProbeResult = grid.CreateRenderInvalidationCoalescingProbe(ctx, ResizePasses, ScrollPasses)
                    ' Exact equality is required: a single forward across all eight render passes
                    ' fails this check.
                    Dim noRenderPhaseForwarded As Boolean = forwarded = beforeRender
                    If Not noRenderPhaseForwarded Then
                        findings.Add(New DRAVOLIOVirtualizationReadinessFinding(RenderPhaseForwardedCode, "Data grid forwarded a scroll invalidation raised during a render pass.", DRAVOLIOVirtualizationFindingSeverity.Error))
                    End If

                    ' The baseline is reset here so that forwards from the render phase cannot
                    ' satisfy the outside check; at least one new forward is needed.
                    Dim beforeOutside As Integer = forwarded
                    grid.ProbeScrollAdapterInvalidateOutsideRenderPass(ctx)
                    Dim outsideForwarded As Boolean = forwarded > beforeOutside
                    If Not outsideForwarded Then
                        findings.Add(New DRAVOLIOVirtualizationReadinessFinding(OutsideNotForwardedCode, "Data grid dropped a scroll invalidation raised outside a render pass.", DRAVOLIOVirtualizationFindingSeverity.Error))
                    End If

                    ' Returning inside Using still disposes the layer once the report is built.
                    Return New DRAVOLIODataGridRenderInvalidationCoalescingReport(ResizePasses + ScrollPasses, probe, noRenderPhaseForwarded, outsideForwarded, findings)
                End Using
            Catch ex As Exception
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ExceptionCode, "Data grid render invalidation coalescing proof threw: " & ex.GetType().Name & " - " & ex.Message, DRAVOLIOVirtualizationFindingSeverity.Error))
                ' With a null probe and both flags False the report is never ready, and findings
                ' added before the throw are kept.
                Return New DRAVOLIODataGridRenderInvalidationCoalescingReport(ResizePasses + ScrollPasses, Nothing, False, False, findings)
            End Try
        End Function

    End Class

End Namespace
