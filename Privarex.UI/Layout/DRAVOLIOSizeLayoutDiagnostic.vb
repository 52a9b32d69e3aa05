Option Strict On
Option Explicit On

Namespace Layout

    ''' <summary>
    ''' One immutable finding of a size/layout pass: severity, stable code, message and detail.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutDiagnostic

        ''' <summary>
        ''' Nothing texts become empty strings.
        ''' </summary>
        Friend Sub New(severity As DRAVOLIOSizeLayoutDiagnosticSeverity, code As String, message As String, detail As String)
            Me.Severity = severity
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
            Me.Detail = If(detail, String.Empty)
        End Sub

        Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutDiagnosticSeverity
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property Detail As String

        Public Overrides Function ToString() As String
            Return Severity.ToString() & " " & Code & ": " & Message & If(Detail.Length > 0, " (" & Detail & ")", String.Empty)
        End Function

    End Class

End Namespace
