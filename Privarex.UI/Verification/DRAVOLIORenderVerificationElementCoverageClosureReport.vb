Option Strict On
Option Explicit On

Imports System.Globalization

Namespace Verification

    ''' <summary>
    ''' Result of the element coverage closure audit. Closed when no finding is an error.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationElementCoverageClosureReport

        ''' <summary>
        ''' Accumulates closure findings and derives the verdict from them. AddFinding appends a
        ''' severity and a trimmed message to two parallel lists, and the counts and IsClosed are
        ''' recomputed from the severities on every read. The detail methods pair both lists back by
        ''' index. Warnings never affect IsClosed.
        ''' </summary>
        Private ReadOnly _severities As New List(Of DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity)()
        ''' <summary>
        ''' Kept in step with _severities; only AddFinding writes either list, so index i of both
        ''' lists describes the same finding.
        ''' </summary>
        Private ReadOnly _messages As New List(Of String)()

        Friend Sub New(componentCount As Integer)
            ' Negative counts are stored as zero.
            Me.ComponentCount = Math.Max(0, componentCount)
        End Sub

        Friend ReadOnly Property ComponentCount As Integer

        Friend Sub AddFinding(severity As DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity, message As String)
            _severities.Add(severity)
            ' A null message is stored as an empty string.
            _messages.Add(If(message, String.Empty).Trim())
        End Sub

        Friend ReadOnly Property ErrorCount As Integer
            Get
                Return _severities.Where(Function(severity) severity = DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Error).Count()
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return _severities.Where(Function(severity) severity = DRAVOLIORenderVerificationElementCoverageClosureFindingSeverity.Warning).Count()
            End Get
        End Property

        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return ErrorCount = 0
            End Get
        End Property

        Friend ReadOnly Property Summary As String
            Get
                Return "Render Verification element coverage: " & ComponentCount.ToString(CultureInfo.InvariantCulture) & " component row(s), " &
                    ErrorCount.ToString(CultureInfo.InvariantCulture) & " error(s), " &
                    WarningCount.ToString(CultureInfo.InvariantCulture) & " warning(s)."
            End Get
        End Property

        ''' <summary>Findings in the order found, each as "[Severity] message".</summary>
        Friend Function CreateFindingDetails(maxItems As Integer) As IReadOnlyList(Of String)
            Dim details As New List(Of String)()
            ' The loop bound is the smaller of the finding count and maxItems, with a negative
            ' maxItems treated as zero; with 20 findings and maxItems 15, only the first 15
            ' appear.
            For index As Integer = 0 To Math.Min(_messages.Count, Math.Max(0, maxItems)) - 1
                details.Add("[" & _severities(index).ToString() & "] " & _messages(index))
            Next
            Return details.AsReadOnly()
        End Function

        Friend Function CreateSummaryDetails() As IReadOnlyList(Of String)
            Dim details As New List(Of String) From {Summary}
            ' The summary line is followed by at most 15 findings, giving at most 16 lines.
            details.AddRange(CreateFindingDetails(15))
            Return details.AsReadOnly()
        End Function

    End Class

End Namespace
