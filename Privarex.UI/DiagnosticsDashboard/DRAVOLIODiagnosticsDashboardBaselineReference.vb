Option Strict On
Option Explicit On

Imports Privarex.UI.Performance

Namespace DiagnosticsDashboard

    ''' <summary>
    ''' The baseline benchmark facts the dashboard shows, copied from an already-built baseline
    ''' benchmark report. Unavailable stands for a missing report.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODiagnosticsDashboardBaselineReference

        ''' <summary>
        ''' One shared instance serves every missing report; all counts are 0 and both flags False,
        ''' so HasRegressionRiskWarning is False for it.
        ''' </summary>
        Private Shared ReadOnly _unavailable As New DRAVOLIODiagnosticsDashboardBaselineReference(False, String.Empty, 0, 0, 0, 0, 0, False, False)

        ''' <summary>
        ''' Negative counts are clamped to 0 and the id is trimmed with Nothing as empty, so the
        ''' dashboard never shows a negative count or a null id.
        ''' </summary>
        Private Sub New(isAvailable As Boolean, baselineId As String, entryCount As Integer, readyEntryCount As Integer, requiredBenchmarkCount As Integer, warningCount As Integer, failedCount As Integer, hasRequiredCoverage As Boolean, readyForRegressionComparison As Boolean)
            Me.IsAvailable = isAvailable
            Me.BaselineId = If(baselineId, String.Empty).Trim()
            Me.EntryCount = Math.Max(0, entryCount)
            Me.ReadyEntryCount = Math.Max(0, readyEntryCount)
            Me.RequiredBenchmarkCount = Math.Max(0, requiredBenchmarkCount)
            Me.WarningCount = Math.Max(0, warningCount)
            Me.FailedCount = Math.Max(0, failedCount)
            Me.HasRequiredCoverage = hasRequiredCoverage
            Me.ReadyForRegressionComparison = readyForRegressionComparison
        End Sub

        Friend Shared ReadOnly Property Unavailable As DRAVOLIODiagnosticsDashboardBaselineReference
            Get
                ' The same object is returned every time, so it can be compared by reference with
                ' the result of FromReport(Nothing).
                Return _unavailable
            End Get
        End Property

        ''' <summary>Unavailable for a missing report.</summary>
        Friend Shared Function FromReport(report As DRAVOLIOPerformanceBaselineBenchmarkReport) As DRAVOLIODiagnosticsDashboardBaselineReference
            If report Is Nothing Then
                Return _unavailable
            End If
            ' The report's values are copied once here; every property is read-only, so later
            ' changes to the report do not reach this object.
            Return New DRAVOLIODiagnosticsDashboardBaselineReference(True, report.BaselineId, report.EntryCount, report.ReadyEntryCount, report.RequiredBenchmarkCount, report.WarningCount, report.FailedCount, report.HasRequiredCoverage, report.ReadyForRegressionComparison)
        End Function

        Friend ReadOnly Property IsAvailable As Boolean
        Friend ReadOnly Property BaselineId As String
        Friend ReadOnly Property EntryCount As Integer
        Friend ReadOnly Property ReadyEntryCount As Integer
        Friend ReadOnly Property RequiredBenchmarkCount As Integer
        Friend ReadOnly Property WarningCount As Integer
        Friend ReadOnly Property FailedCount As Integer
        Friend ReadOnly Property HasRequiredCoverage As Boolean
        Friend ReadOnly Property ReadyForRegressionComparison As Boolean

        ''' <summary>An available baseline with a warning or failed row.</summary>
        Friend ReadOnly Property HasRegressionRiskWarning As Boolean
            Get
                ' Counts raise the flag only when a baseline exists: WarningCount 0 with
                ' FailedCount 2 gives True, while the Unavailable instance always gives False.
                Return IsAvailable AndAlso (WarningCount > 0 OrElse FailedCount > 0)
            End Get
        End Property

    End Class

End Namespace
