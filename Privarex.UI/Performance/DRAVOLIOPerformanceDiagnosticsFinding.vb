Option Strict On
Option Explicit On

Namespace Performance

    ''' <summary>
    ''' One finding of the Performance/Diagnostics orchestration audit.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceDiagnosticsFinding

        ''' <summary>
        ''' Code and message are trimmed and Nothing becomes empty, so ToString never sees Nothing.
        ''' </summary>
        Friend Sub New(severity As DRAVOLIOPerformanceDiagnosticsFindingSeverity, kind As DRAVOLIOPerformanceDiagnosticsFindingKind, code As String, message As String)
            Me.Severity = severity
            Me.Kind = kind
            Me.Code = If(code, String.Empty).Trim()
            Me.Message = If(message, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property Severity As DRAVOLIOPerformanceDiagnosticsFindingSeverity
        Friend ReadOnly Property Kind As DRAVOLIOPerformanceDiagnosticsFindingKind
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String

        ''' <summary>For example "Error BudgetContract DRAVOLIOPerformanceDiagnostics.Budget.Null: Frame budget is missing."</summary>
        Public Overrides Function ToString() As String
            ' Severity and Kind print as their enum member names. With an empty Code the text
            ' reads like "Error BudgetContract : Frame budget is missing.", keeping the space
            ' before the colon.
            Return Severity.ToString() & " " & Kind.ToString() & " " & Code & ": " & Message
        End Function

    End Class

End Namespace
