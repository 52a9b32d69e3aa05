Option Explicit On
Option Strict On
Option Infer Off

Namespace Layout

    ''' <summary>
    ''' One traceable finding of the render/hit-bounds closure audit.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderHitBoundsClosureFinding

        ''' <summary>
        ''' Private, so instances come only from Info, Warning and Error. Text fields are trimmed
        ''' and never Nothing.
        ''' </summary>
        Private Sub New(severity As DRAVOLIORenderHitBoundsClosureFindingSeverity, kind As DRAVOLIORenderHitBoundsClosureFindingKind, code As String, subject As String, message As String)
            Me.Severity = severity
            Me.Kind = kind
            ' For example, a code of "  R12 " is stored as "R12", so ToString shows no stray
            ' padding around its separators.
            Me.Code = NormalizeText(code)
            Me.Subject = NormalizeText(subject)
            Me.Message = NormalizeText(message)
        End Sub

        Friend ReadOnly Property Severity As DRAVOLIORenderHitBoundsClosureFindingSeverity
        Friend ReadOnly Property Kind As DRAVOLIORenderHitBoundsClosureFindingKind
        Friend ReadOnly Property Code As String
        Friend ReadOnly Property Subject As String
        Friend ReadOnly Property Message As String

        ''' <summary>
        ''' Info, Warning and Error differ only in the severity they pass. The report counts Error
        ''' findings to decide IsClosed and leaves Info findings out of its summary details.
        ''' </summary>
        Friend Shared Function Info(kind As DRAVOLIORenderHitBoundsClosureFindingKind, code As String, subject As String, message As String) As DRAVOLIORenderHitBoundsClosureFinding
            Return New DRAVOLIORenderHitBoundsClosureFinding(DRAVOLIORenderHitBoundsClosureFindingSeverity.Info, kind, code, subject, message)
        End Function

        Friend Shared Function Warning(kind As DRAVOLIORenderHitBoundsClosureFindingKind, code As String, subject As String, message As String) As DRAVOLIORenderHitBoundsClosureFinding
            Return New DRAVOLIORenderHitBoundsClosureFinding(DRAVOLIORenderHitBoundsClosureFindingSeverity.Warning, kind, code, subject, message)
        End Function

        ''' <summary>
        ''' The name is bracketed because Error is a Visual Basic keyword; callers still write
        ''' DRAVOLIORenderHitBoundsClosureFinding.Error(...).
        ''' </summary>
        Friend Shared Function [Error](kind As DRAVOLIORenderHitBoundsClosureFindingKind, code As String, subject As String, message As String) As DRAVOLIORenderHitBoundsClosureFinding
            Return New DRAVOLIORenderHitBoundsClosureFinding(DRAVOLIORenderHitBoundsClosureFindingSeverity.Error, kind, code, subject, message)
        End Function

        ''' <summary>
        ''' Pipe-separated severity, kind, code, subject and message.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Severity and Kind print as their enum member names. Because text is normalized, an
            ' empty code shows as nothing between two separators, so every line keeps five fields.
            Return Severity.ToString() & " | " & Kind.ToString() & " | " & Code & " | " & Subject & " | " & Message
        End Function

        Private Shared Function NormalizeText(value As String) As String
            ' If(value, String.Empty) keeps Trim from being called on Nothing, which would throw a
            ' NullReferenceException.
            Return If(value, String.Empty).Trim()
        End Function

    End Class

End Namespace
