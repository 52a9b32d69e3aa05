Option Strict On
Option Explicit On

Namespace Performance

    ''' <summary>
    ''' The commercial readiness verdict drawn from the runtime-proof baseline: scene counts by
    ''' verdict, remediation counts, coverage and the resulting status. Counts are clamped at zero.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceCommercialReadinessDecision

        ''' <summary>
        ''' Each kept count goes through Math.Max, so an argument of -2 reads 0. The status and the
        ''' two flags are kept exactly as given, and the derived properties below combine them with
        ''' the counts.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOPerformanceCommercialReadinessStatus,
                       sceneCount As Integer,
                       passedCount As Integer,
                       warningCount As Integer,
                       failedCount As Integer,
                       targetedRemediationRequiredCount As Integer,
                       missingRemediationContractCount As Integer,
                       hasCompleteSceneCoverage As Boolean,
                       readyForCommercialBaseline As Boolean,
                       summary As String)
            Me.Status = status
            Me.SceneCount = Math.Max(0, sceneCount)
            Me.FailedCount = Math.Max(0, failedCount)
            Me.TargetedRemediationRequiredCount = Math.Max(0, targetedRemediationRequiredCount)
            Me.MissingRemediationContractCount = Math.Max(0, missingRemediationContractCount)
            Me.HasCompleteSceneCoverage = hasCompleteSceneCoverage
            Me.ReadyForCommercialBaseline = readyForCommercialBaseline
            ' Nothing becomes an empty summary, and surrounding white space is removed.
            Me.Summary = If(summary, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOPerformanceCommercialReadinessStatus
        Friend ReadOnly Property SceneCount As Integer
        Friend ReadOnly Property FailedCount As Integer
        Friend ReadOnly Property TargetedRemediationRequiredCount As Integer
        Friend ReadOnly Property MissingRemediationContractCount As Integer
        Friend ReadOnly Property HasCompleteSceneCoverage As Boolean
        Friend ReadOnly Property ReadyForCommercialBaseline As Boolean
        Friend ReadOnly Property Summary As String

        ''' <summary>Blocked status, a failed scene or a missing remediation contract.</summary>
        Friend ReadOnly Property HasRegressionBlocker As Boolean
            Get
                ' The blocker holds even when Status is not BlockedByRegression. A
                ' ReadyWithMonitoredRemediation status with FailedCount 1 still reports a blocker.
                ' Counts are clamped, so a negative failed count passed in can never trigger it.
                Return Status = DRAVOLIOPerformanceCommercialReadinessStatus.BlockedByRegression OrElse
                    FailedCount > 0 OrElse
                    MissingRemediationContractCount > 0
            End Get
        End Property

        ''' <summary>At least one scene, full scene coverage and a commercial baseline.</summary>
        Friend ReadOnly Property IsEvidenceComplete As Boolean
            Get
                ' A decision with SceneCount 0 is never complete, even when both flags are True.
                Return SceneCount > 0 AndAlso HasCompleteSceneCoverage AndAlso ReadyForCommercialBaseline
            End Get
        End Property

        Friend ReadOnly Property RequiresTargetedRemediation As Boolean
            Get
                ' Either source is enough: a TargetedRemediationRequiredCount of 3 with any
                ' status, or the monitored-remediation status with a count of 0. This property and
                ' HasRegressionBlocker are independent, so both can be True at once.
                Return TargetedRemediationRequiredCount > 0 OrElse
                    Status = DRAVOLIOPerformanceCommercialReadinessStatus.ReadyWithMonitoredRemediation
            End Get
        End Property

    End Class

End Namespace
