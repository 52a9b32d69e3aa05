Option Strict On
Option Explicit On

Imports Privarex.UI.Performance
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Virtualization

    ''' <summary>
    ''' Drives the tile grid coordinator through the tile box's render passes over 100,000 tiles:
    ''' each pass resolves the scroll extent from the grid shape first, then plans once. Plan
    ''' updates per pass are counted from the PerformanceSystem's virtualization plan updates.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTileBoxSinglePlanningGate

        ''' <summary>
        ''' With 8 columns this gives (100000 + 7) \ 8 = 12,500 rows, and at 120 px each the extent
        ''' is 1,500,000 px.
        ''' </summary>
        Friend Const LogicalItemCount As Integer = 100000
        Friend Const ExceptionCode As String = "DRAVOLIOTileBoxSinglePlanning.Exception"
        Friend Const ExtentMismatchCode As String = "DRAVOLIOTileBoxSinglePlanning.ExtentMismatch"
        Friend Const DuplicatePlanningCode As String = "DRAVOLIOTileBoxSinglePlanning.DuplicatePlanning"
        Private Const ColumnCount As Integer = 8
        Private Const RowExtentPx As Single = 120.0F

        Private Sub New()
        End Sub

        ''' <summary>Any exception becomes an ExceptionCode finding and a not-ready report.</summary>
        Friend Shared Function EvaluateDefault() As DRAVOLIOTileBoxSinglePlanningReport
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()
            Dim passCount As Integer = 0
            Dim resolvedBeforePlanning As Integer = 0
            Dim maxCallsPerPass As Integer = 0
            Dim duplicatePasses As Integer = 0
            Dim maxRealizedRows As Integer = 0
            ' minExtent starts at Single.MaxValue so the first pass replaces it; if no pass
            ' finishes, the report gets 0 instead.
            Dim minExtent As Single = Single.MaxValue
            Dim maxExtent As Single = 0.0F
            Try
                Dim ctx As New DRAVOLIOThemeContext(1.0F, New DRAVOLIOTypography(1.0F), ThemeManager.CurrentCore, 0)
                Dim coordinator As New DRAVOLIOTileGridVirtualizationConsumerCoordinator()
                ' Initial pass, two scroll passes and a resize pass, as a tile box renders them.
                Dim viewports As SKRect() = {New SKRect(0, 0, 960, 600), New SKRect(0, 0, 960, 600), New SKRect(0, 0, 960, 600), New SKRect(0, 0, 960, 720)}
                ' The 1,000,000 and 1,499,000 offsets fall deep in the list, and the last one sits
                ' near the end.
                Dim offsets As Single() = {0.0F, 48000.0F, 1000000.0F, 1499000.0F}
                ' This is ceiling division, so a partial last row still counts as a whole row.
                Dim rowCount As Integer = (LogicalItemCount + ColumnCount - 1) \ ColumnCount
                For pass As Integer = 0 To viewports.Length - 1
                    ' The extent is computed from the grid shape before planning and is later
                    ' compared with what the coordinator resolves.
                    Dim extentPx As Single = rowCount * RowExtentPx
                    If extentPx > 0.0F Then resolvedBeforePlanning += 1
                    ' The offset is clamped to the last valid scroll position. For the 720-high
                    ' resize pass, maxOffset = 1,500,000 - 720 = 1,499,280, so 1,499,000 passes
                    ' through unchanged.
                    Dim maxOffset As Single = Math.Max(0.0F, extentPx - viewports(pass).Height)
                    ' The plan-update counter comes from a shared snapshot, so reading it before
                    ' and after the call gives the number of plan updates made during this pass.
                    Dim before As Long = DRAVOLIOPerformanceSystem.CreateSnapshot().VirtualizationPlanUpdates
                    ' The final argument is 2 on pass 3, the resize pass, and 1 on every other
                    ' pass.
                    Dim plan As DRAVOLIOVirtualizationRealizationPlan = coordinator.PrepareGridPlan(ctx, LogicalItemCount, ColumnCount, RowExtentPx, viewports(pass), Math.Min(offsets(pass), maxOffset), 1, 1 + If(pass = 3, 1, 0))
                    Dim calls As Integer = CInt(DRAVOLIOPerformanceSystem.CreateSnapshot().VirtualizationPlanUpdates - before)
                    passCount += 1
                    maxCallsPerPass = Math.Max(maxCallsPerPass, calls)
                    ' Only more than one update in a pass is flagged; a pass that made zero
                    ' updates raises no finding here.
                    If calls > 1 Then
                        duplicatePasses += 1
                        findings.Add(New DRAVOLIOVirtualizationReadinessFinding(DuplicatePlanningCode, "Tile grid pass " & pass & " planned " & calls & " times.", DRAVOLIOVirtualizationFindingSeverity.Error))
                    End If
                    maxRealizedRows = Math.Max(maxRealizedRows, If(plan Is Nothing, 0, plan.RealizedCount))
                    Dim plannedExtent As Single = coordinator.ResolveGridTotalExtentPx()
                    ' The coordinator's extent after planning must match the pre-planning extent
                    ' within half a pixel.
                    If Math.Abs(plannedExtent - extentPx) > 0.5F Then
                        findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ExtentMismatchCode, "Tile grid extent resolved before planning (" & extentPx & ") differs from the planned extent (" & plannedExtent & ").", DRAVOLIOVirtualizationFindingSeverity.Error))
                    End If
                    minExtent = Math.Min(minExtent, extentPx)
                    maxExtent = Math.Max(maxExtent, extentPx)
                Next
            Catch ex As Exception
                ' The counters keep the values from passes that finished before the throw, and the
                ' report is still built below.
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ExceptionCode, "Tile box single planning proof threw: " & ex.GetType().Name & " - " & ex.Message, DRAVOLIOVirtualizationFindingSeverity.Error))
            End Try

            Return New DRAVOLIOTileBoxSinglePlanningReport(LogicalItemCount, passCount, resolvedBeforePlanning, maxCallsPerPass, duplicatePasses, maxRealizedRows, If(passCount = 0, 0.0F, minExtent), maxExtent, findings)
        End Function

    End Class

End Namespace
