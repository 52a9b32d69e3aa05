Option Explicit On
Option Strict On

Namespace Layout

    ''' <summary>
    ''' One finding of the behavioral lockdown audit; texts are never Nothing.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutBehavioralLockdownFinding

        ''' <summary>
        ''' A Nothing code or message becomes an empty string, so ToString and readers of the texts
        ''' never meet Nothing.
        ''' </summary>
        Friend Sub New(severity As DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity, code As String, message As String)
            Me.Severity = severity
            Me.Code = If(code, String.Empty)
            Me.Message = If(message, String.Empty)
        End Sub

        Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutBehavioralLockdownFindingSeverity
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String

        ''' <summary>
        ''' Produces the form "Error | code | message".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Severity.ToString() & " | " & Code & " | " & Message
        End Function

    End Class

End Namespace
