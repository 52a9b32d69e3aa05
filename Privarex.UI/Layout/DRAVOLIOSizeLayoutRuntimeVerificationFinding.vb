' Holds one immutable size/layout verification finding, with a severity, a kind and two trimmed
' text fields, and renders it as a single pipe-separated line.
Namespace Layout
''' <summary>
''' Stable report model for Size/Layout verification findings.
''' </summary>
Friend NotInheritable Class DRAVOLIOSizeLayoutRuntimeVerificationFinding
    Friend ReadOnly Property Severity As DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity
    Friend ReadOnly Property Kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind
    Friend ReadOnly Property Code As String
    Friend ReadOnly Property Message As String

    Friend Sub New(severity As DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity,
                   kind As DRAVOLIOSizeLayoutRuntimeVerificationFindingKind,
                   code As String,
                   message As String)
        Me.Severity = severity
        Me.Kind = kind
        ' Null becomes an empty string and surrounding whitespace is dropped, so Code and Message
        ' are never Nothing.
        Me.Code = If(code, String.Empty).Trim()
        Me.Message = If(message, String.Empty).Trim()
    End Sub

    Public Overrides Function ToString() As String
        ' Enum values print by name, so code " X1 " prints as "... | X1 | ...".
        Return Severity.ToString() & " | " & Kind.ToString() & " | " & Code & " | " & Message
    End Function
End Class

End Namespace
