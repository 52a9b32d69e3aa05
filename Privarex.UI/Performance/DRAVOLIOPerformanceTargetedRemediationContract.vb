' Records how one measured performance pressure, keyed by scenario kind and consumer kind, is to
' be remediated, together with its before and after proof. Callers build it through three
' factories that fix the status and decide which proof slots are filled: NotRequired copies one
' proof result into both slots, Required leaves the after-proof empty, and Verified takes both.
' IsEvidenceComplete applies status-specific rules to those slots, and IsVerified builds on it.
' Matches lets callers find the contract for a given scenario and consumer pair.
Option Strict On
Option Explicit On

Namespace Performance

''' <summary>
''' Declares how a measured performance pressure may be remediated without guesswork.
''' </summary>
Friend NotInheritable Class DRAVOLIOPerformanceTargetedRemediationContract
    Friend Sub New(scenarioKind As DRAVOLIOPerformanceScenarioKind,
                   consumerKind As DRAVOLIOPerformanceConsumerKind,
                   status As DRAVOLIOPerformanceTargetedRemediationStatus,
                   measuredPressure As String,
                   rootCause As String,
                   changedOwnerSystem As String,
                   proofBefore As String,
                   proofAfter As String)
        ' The constructor accepts any status with any texts. All five text fields are trimmed and
        ' null becomes empty, so the HasText checks below see normalized values.
        Me.ScenarioKind = scenarioKind
        Me.ConsumerKind = consumerKind
        Me.Status = status
        Me.MeasuredPressure = NormalizeText(measuredPressure)
        Me.RootCause = NormalizeText(rootCause)
        Me.ChangedOwnerSystem = NormalizeText(changedOwnerSystem)
        Me.ProofBefore = NormalizeText(proofBefore)
        Me.ProofAfter = NormalizeText(proofAfter)
    End Sub

    ''' <summary>
    ''' Creates a remediation contract for a scenario that stayed within budget.
    ''' </summary>
    Friend Shared Function NotRequired(scenarioKind As DRAVOLIOPerformanceScenarioKind,
                                       consumerKind As DRAVOLIOPerformanceConsumerKind,
                                       proofResult As String) As DRAVOLIOPerformanceTargetedRemediationContract
        ' The three fixed texts satisfy the pressure, cause and owner-system checks, so
        ' completeness here depends only on the two kinds and on proofResult being non-blank.
        Return New DRAVOLIOPerformanceTargetedRemediationContract(
            scenarioKind,
            consumerKind,
            DRAVOLIOPerformanceTargetedRemediationStatus.NotRequired,
            "Scenario stayed inside budget.",
            "No remediation required.",
            "No owner-system change.",
            proofResult,
            proofResult)
    End Function

    ''' <summary>
    ''' Creates a remediation contract for an open performance pressure.
    ''' </summary>
    Friend Shared Function Required(scenarioKind As DRAVOLIOPerformanceScenarioKind,
                                     consumerKind As DRAVOLIOPerformanceConsumerKind,
                                     measuredPressure As String,
                                     rootCause As String,
                                     changedOwnerSystem As String,
                                     proofBefore As String) As DRAVOLIOPerformanceTargetedRemediationContract
        ' The after-proof is left empty, and IsEvidenceComplete does not ask for one while the
        ' status is Required.
        Return New DRAVOLIOPerformanceTargetedRemediationContract(
            scenarioKind,
            consumerKind,
            DRAVOLIOPerformanceTargetedRemediationStatus.Required,
            measuredPressure,
            rootCause,
            changedOwnerSystem,
            proofBefore,
            String.Empty)
    End Function

    ''' <summary>
    ''' Creates a remediation contract after a measured after-proof verified the improvement.
    ''' </summary>
    Friend Shared Function Verified(scenarioKind As DRAVOLIOPerformanceScenarioKind,
                                    consumerKind As DRAVOLIOPerformanceConsumerKind,
                                    measuredPressure As String,
                                    rootCause As String,
                                    changedOwnerSystem As String,
                                    proofBefore As String,
                                    proofAfter As String) As DRAVOLIOPerformanceTargetedRemediationContract
        ' Both proofs are taken as given. IsVerified only becomes true if both are non-blank after
        ' trimming.
        Return New DRAVOLIOPerformanceTargetedRemediationContract(
            scenarioKind,
            consumerKind,
            DRAVOLIOPerformanceTargetedRemediationStatus.Verified,
            measuredPressure,
            rootCause,
            changedOwnerSystem,
            proofBefore,
            proofAfter)
    End Function

    Friend ReadOnly Property ScenarioKind As DRAVOLIOPerformanceScenarioKind
    Friend ReadOnly Property ConsumerKind As DRAVOLIOPerformanceConsumerKind
    Friend ReadOnly Property Status As DRAVOLIOPerformanceTargetedRemediationStatus
    Friend ReadOnly Property MeasuredPressure As String
    Friend ReadOnly Property RootCause As String
    Friend ReadOnly Property ChangedOwnerSystem As String
    Friend ReadOnly Property ProofBefore As String
    Friend ReadOnly Property ProofAfter As String

    Friend ReadOnly Property IsRequired As Boolean
        Get
            ' True for both Required and Verified, so a verified remediation still counts as
            ' required.
            Return Status <> DRAVOLIOPerformanceTargetedRemediationStatus.NotRequired
        End Get
    End Property

    Friend ReadOnly Property IsEvidenceComplete As Boolean
        Get
            ' A Generic (unassigned) kind or a blank pressure, cause or owner system fails every status. This
            ' includes NotRequired, whose factory fills those three with fixed text.
            If ScenarioKind = DRAVOLIOPerformanceScenarioKind.Generic Then Return False
            If ConsumerKind = DRAVOLIOPerformanceConsumerKind.Generic Then Return False
            If Not HasText(MeasuredPressure) Then Return False
            If Not HasText(RootCause) Then Return False
            If Not HasText(ChangedOwnerSystem) Then Return False

            If Status = DRAVOLIOPerformanceTargetedRemediationStatus.NotRequired Then
                ' Example: NotRequired built with a proofResult of "   " trims to empty in both
                ' slots and returns False. With any non-blank proofResult, both slots hold the
                ' same text and the result is True.
                Return HasText(ProofBefore) AndAlso HasText(ProofAfter)
            End If

            ' Any status other than NotRequired needs a before-proof. A Required contract with a
            ' before-proof and an empty after-proof counts as complete.
            If Not HasText(ProofBefore) Then Return False
            If Status = DRAVOLIOPerformanceTargetedRemediationStatus.Verified AndAlso Not HasText(ProofAfter) Then Return False
            Return True
        End Get
    End Property

    Friend ReadOnly Property IsVerified As Boolean
        Get
            ' A Verified status is not enough on its own. A Verified contract with a blank
            ' after-proof or a Generic kind reports False.
            Return Status = DRAVOLIOPerformanceTargetedRemediationStatus.Verified AndAlso IsEvidenceComplete
        End Get
    End Property

    Friend Function Matches(scenarioKind As DRAVOLIOPerformanceScenarioKind,
                             consumerKind As DRAVOLIOPerformanceConsumerKind) As Boolean
        ' Both kinds must match. Generic is compared like any other value here, even though a
        ' contract with a Generic kind is never evidence-complete.
        Return Me.ScenarioKind = scenarioKind AndAlso Me.ConsumerKind = consumerKind
    End Function

    Private Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    Private Shared Function HasText(value As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(value)
    End Function
End Class
End Namespace
