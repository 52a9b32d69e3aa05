' Immutable record of one readiness finding: a code, a message and a severity, with null strings
' turned into empty ones.
Namespace Components

    Friend NotInheritable Class DRAVOLIODataGridReadinessFinding
        Friend Sub New(code As String, message As String, severity As DRAVOLIODataGridFindingSeverity)
            _Code = If(code, String.Empty)
            _Message = If(message, String.Empty)
            _Severity = severity
        End Sub

        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property Severity As DRAVOLIODataGridFindingSeverity
    End Class

End Namespace
