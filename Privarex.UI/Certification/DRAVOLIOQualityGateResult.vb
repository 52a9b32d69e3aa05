Imports System.Collections.ObjectModel

Namespace Certification

    ''' <summary>
    ''' The outcome of one quality gate: its keys, status, counts, summary and detail lines.
    ''' Immutable; built only through the Passed, PassedWithWarnings, Failed and Skipped factories.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOQualityGateResult

        ''' <summary>
        ''' The constructor is private, so the status and the counts can only be set together
        ''' through the four factories below.
        ''' </summary>
        Private Sub New(gateKey As String,
                        displayName As String,
                        ownerSystem As String,
                        certificationSystemKey As String,
                        status As DRAVOLIOQualityGateStatus,
                        errorCount As Integer,
                        warningCount As Integer,
                        summary As String,
                        details As IEnumerable(Of String))
            ' Keys and the display name are trimmed and nulls become empty; the summary below is
            ' kept as given apart from null.
            Me.GateKey = If(gateKey, String.Empty).Trim()
            Me.DisplayName = If(displayName, String.Empty).Trim()
            Me.CertificationSystemKey = If(certificationSystemKey, String.Empty).Trim()
            Me.Status = status
            ' Negative counts are raised to zero, so Failed(..., -3, ...) stores an ErrorCount of
            ' 0.
            Me.ErrorCount = Math.Max(0, errorCount)
            Me.WarningCount = Math.Max(0, warningCount)
            Me.Summary = If(summary, String.Empty)
            Dim lines As New List(Of String)()
            If details IsNot Nothing Then
                ' Blank detail lines are dropped, order is kept, and the lines are copied, so
                ' later changes to the caller's sequence do not show through Details.
                lines.AddRange(details.Where(Function(d) Not String.IsNullOrWhiteSpace(d)))
            End If
            Me.Details = New ReadOnlyCollection(Of String)(lines)
        End Sub

        ''' <summary>
        ''' Both counts are fixed at zero, so a Passed result never blocks and has no problem.
        ''' </summary>
        Friend Shared Function Passed(gateKey As String, displayName As String, ownerSystem As String, certificationSystemKey As String,
                                      summary As String, details As IEnumerable(Of String)) As DRAVOLIOQualityGateResult
            Return New DRAVOLIOQualityGateResult(gateKey, displayName, ownerSystem, certificationSystemKey,
                                                 DRAVOLIOQualityGateStatus.Passed, 0, 0, summary, details)
        End Function

        ''' <summary>
        ''' The error count is forced to zero, so this result never blocks; only its status, not its
        ''' warning count, makes HasProblem true.
        ''' </summary>
        Friend Shared Function PassedWithWarnings(gateKey As String, displayName As String, ownerSystem As String, certificationSystemKey As String,
                                                  warningCount As Integer, summary As String, details As IEnumerable(Of String)) As DRAVOLIOQualityGateResult
            Return New DRAVOLIOQualityGateResult(gateKey, displayName, ownerSystem, certificationSystemKey,
                                                 DRAVOLIOQualityGateStatus.PassedWithWarnings, 0, warningCount, summary, details)
        End Function

        ''' <summary>
        ''' The status is Failed even when errorCount is 0, so the result blocks whatever counts are
        ''' passed.
        ''' </summary>
        Friend Shared Function Failed(gateKey As String, displayName As String, ownerSystem As String, certificationSystemKey As String,
                                      errorCount As Integer, warningCount As Integer, summary As String, details As IEnumerable(Of String)) As DRAVOLIOQualityGateResult
            Return New DRAVOLIOQualityGateResult(gateKey, displayName, ownerSystem, certificationSystemKey,
                                                 DRAVOLIOQualityGateStatus.Failed, errorCount, warningCount, summary, details)
        End Function

        ''' <summary>A gate that could not run here; it counts as monitored, not as blocking.</summary>
        Friend Shared Function Skipped(gateKey As String, displayName As String, ownerSystem As String, certificationSystemKey As String,
                                       summary As String, details As IEnumerable(Of String)) As DRAVOLIOQualityGateResult
            ' Both counts are zero, so IsBlocking is False while HasProblem is True.
            Return New DRAVOLIOQualityGateResult(gateKey, displayName, ownerSystem, certificationSystemKey,
                                                 DRAVOLIOQualityGateStatus.Skipped, 0, 0, summary, details)
        End Function

        Friend ReadOnly Property GateKey As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property CertificationSystemKey As String
        Friend ReadOnly Property Status As DRAVOLIOQualityGateStatus
        Friend ReadOnly Property ErrorCount As Integer
        Friend ReadOnly Property WarningCount As Integer
        Friend ReadOnly Property Summary As String
        Friend ReadOnly Property Details As IReadOnlyList(Of String)

        ''' <summary>A failed gate, or any gate that reports errors, blocks certification.</summary>
        Friend ReadOnly Property IsBlocking As Boolean
            Get
                ' Only the Failed factory can set a positive ErrorCount, so this is True exactly
                ' for Failed results; the count check keeps the rule in force if another path ever
                ' sets errors.
                Return Status = DRAVOLIOQualityGateStatus.Failed OrElse ErrorCount > 0
            End Get
        End Property

        ''' <summary>Every status other than Passed needs attention.</summary>
        Friend ReadOnly Property HasProblem As Boolean
            Get
                ' PassedWithWarnings, Failed and Skipped all count as problems, even though only
                ' Failed blocks.
                Return Status <> DRAVOLIOQualityGateStatus.Passed
            End Get
        End Property

    End Class

End Namespace
