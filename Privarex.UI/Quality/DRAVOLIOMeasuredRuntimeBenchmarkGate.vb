' Runs the default measured runtime benchmark and reduces it to pass or fail. BuildReport logs any
' exception diagnostically and returns Nothing instead of throwing. Passes is True only for a
' non-Nothing report flagged ReadyForCommercialEvidence.
Imports System
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Performance

Namespace Quality
    Friend NotInheritable Class DRAVOLIOMeasuredRuntimeBenchmarkGate
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Dim report = BuildReport()
            Return report IsNot Nothing AndAlso report.ReadyForCommercialEvidence
        End Function

        Friend Shared Function BuildReport() As DRAVOLIOProductControlRuntimeBenchmarkReport
            Try
                Return DRAVOLIOProductControlRuntimeBenchmarkRunner.RunDefault()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOMeasuredRuntimeBenchmarkGate.BuildReport")
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
