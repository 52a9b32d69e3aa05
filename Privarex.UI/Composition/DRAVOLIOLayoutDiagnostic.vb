' Describes a single layout diagnostic with a severity, a code, a message and an optional detail.
' It is created through the constructor or the Error and Warning factories and rendered as one
' line of text by ToString.
Imports System.ComponentModel

Namespace Composition
<EditorBrowsable(EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOLayoutDiagnostic

    Friend Sub New(severity As DRAVOLIOLayoutDiagnosticSeverity,
                   code As String,
                   message As String,
                   Optional detail As String = "")

        _Severity = severity
        ' Only Nothing falls back to "DRAVOLIOLayout.Unknown". An empty or whitespace code is kept as
        ' given.
        _Code = If(code, "DRAVOLIOLayout.Unknown")
        ' Message and detail turn Nothing into empty strings, so ToString can concatenate them
        ' without null checks.
        _Message = If(message, "")
        _Detail = If(detail, "")

    End Sub

    Public ReadOnly Property Severity As DRAVOLIOLayoutDiagnosticSeverity
    Public ReadOnly Property Code As String
    Public ReadOnly Property Message As String
    Public ReadOnly Property Detail As String

    ''' <summary>
    ''' The factories fix the severity and pass the other arguments through unchanged, so the
    ''' constructor's Nothing fallbacks still apply.
    ''' </summary>
    Public Shared Function [Error](code As String,
                                   message As String,
                                   Optional detail As String = "") As DRAVOLIOLayoutDiagnostic

        Return New DRAVOLIOLayoutDiagnostic(
            DRAVOLIOLayoutDiagnosticSeverity.Error,
            code,
            message,
            detail
        )

    End Function

    Public Shared Function Warning(code As String,
                                   message As String,
                                   Optional detail As String = "") As DRAVOLIOLayoutDiagnostic

        Return New DRAVOLIOLayoutDiagnostic(
            DRAVOLIOLayoutDiagnosticSeverity.Warning,
            code,
            message,
            detail
        )

    End Function

    Public Overrides Function ToString() As String

        ' A detail that is empty or only whitespace is dropped, giving "Error: code - message";
        ' otherwise the detail follows the message after one space.
        If String.IsNullOrWhiteSpace(Detail) Then
            Return Severity.ToString() & ": " & Code & " - " & Message
        End If

        Return Severity.ToString() & ": " & Code & " - " & Message & " " & Detail

    End Function

End Class
End Namespace
