Namespace Controls


    ''' <summary>
    ''' Gathers the validation summary control's readiness checks into one immutable record: nine
    ''' pass/fail flags plus one combined status. CreateDefault calls each probe on
    ''' DRAVOLIOFormValidationSummaryPolicy, reduces the nine results to a single
    ''' DRAVOLIOFormValidationSummaryReadinessStatus, and passes the status together with the raw
    ''' flags to the constructor. The properties are ReadOnly auto-properties, so they are assigned
    ''' only in the constructor and stay fixed afterwards. Because the status names at most one
    ''' failing check, callers who need every cause must read the individual flags as well.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFormValidationSummaryReadinessManifest

        ''' <summary>
        ''' Stores the flags as given. Nothing checks that they agree with status.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOFormValidationSummaryReadinessStatus,
                       hasOfficialSurface As Boolean,
                       hasSemanticToneRoute As Boolean,
                       hasRtlAwareLayout As Boolean,
                       hasNoRuleExecutionPath As Boolean,
                       hasNoBindingEnginePath As Boolean,
                       hasNoSubmitOrchestrationPath As Boolean,
                       hasNoStoragePath As Boolean,
                       hasNoNativeValidationHostPath As Boolean,
                       hasMouseFocusRingSuppressed As Boolean)
            Me.Status = status
            Me.HasOfficialSurface = hasOfficialSurface
            Me.HasSemanticToneRoute = hasSemanticToneRoute
            Me.HasRtlAwareLayout = hasRtlAwareLayout
            Me.HasNoRuleExecutionPath = hasNoRuleExecutionPath
            Me.HasNoBindingEnginePath = hasNoBindingEnginePath
            Me.HasNoSubmitOrchestrationPath = hasNoSubmitOrchestrationPath
            Me.HasNoStoragePath = hasNoStoragePath
            Me.HasNoNativeValidationHostPath = hasNoNativeValidationHostPath
            Me.HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
        End Sub

        ''' <summary>
        ''' When several checks fail, this names only one of them, so inspect the flags below to see
        ''' every failure.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOFormValidationSummaryReadinessStatus
        Friend ReadOnly Property HasOfficialSurface As Boolean
        Friend ReadOnly Property HasSemanticToneRoute As Boolean
        Friend ReadOnly Property HasRtlAwareLayout As Boolean
        ''' <summary>
        ''' The HasNo* flags are True when the unwanted path is absent. That makes True mean "check
        ''' passed" and False mean "check failed" for all nine flags, including the first three,
        ''' which are True when the wanted feature is present.
        ''' </summary>
        Friend ReadOnly Property HasNoRuleExecutionPath As Boolean
        Friend ReadOnly Property HasNoBindingEnginePath As Boolean
        Friend ReadOnly Property HasNoSubmitOrchestrationPath As Boolean
        Friend ReadOnly Property HasNoStoragePath As Boolean
        Friend ReadOnly Property HasNoNativeValidationHostPath As Boolean
        Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean

        ''' <summary>
        ''' Every probe runs, even after an earlier one fails, so the manifest always reports all
        ''' flags.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOFormValidationSummaryReadinessManifest
            ' Status precedence comes from the order of the If blocks below, not from the order in
            ' which these probes are called.
            Dim officialSurface = DRAVOLIOFormValidationSummaryPolicy.HasOfficialVisualSurface()
            Dim semanticToneRoute = DRAVOLIOFormValidationSummaryPolicy.HasSemanticToneRoute()
            Dim rtlAwareLayout = DRAVOLIOFormValidationSummaryPolicy.HasRtlAwareLayout()
            Dim noRuleExecutionPath = DRAVOLIOFormValidationSummaryPolicy.HasNoRuleExecutionPath()
            Dim noBindingEnginePath = DRAVOLIOFormValidationSummaryPolicy.HasNoBindingEnginePath()
            Dim noSubmitOrchestrationPath = DRAVOLIOFormValidationSummaryPolicy.HasNoSubmitOrchestrationPath()
            Dim noStoragePath = DRAVOLIOFormValidationSummaryPolicy.HasNoStoragePath()
            Dim noNativeValidationHostPath = DRAVOLIOFormValidationSummaryPolicy.HasNoNativeValidationHostPath()
            Dim mouseFocusRingSuppressed = DRAVOLIOFormValidationSummaryPolicy.HasMouseFocusRingSuppressed()

            ' Each later failing check overwrites the status. Any Blocked* status therefore
            ' outranks IncompleteEvidence, and among blocked checks the last one wins, with the
            ' mouse focus ring check highest.
            Dim readinessStatus = DRAVOLIOFormValidationSummaryReadinessStatus.Ready
            ' The three evidence flags share one outcome. For example, official surface True,
            ' semantic tone False and RTL layout True give IncompleteEvidence, unless a later
            ' blocked check also fails. OrElse short-circuits only these Boolean tests, because
            ' every probe has already run above.
            If Not officialSurface OrElse
               Not semanticToneRoute OrElse
               Not rtlAwareLayout Then
                readinessStatus = DRAVOLIOFormValidationSummaryReadinessStatus.IncompleteEvidence
            End If
            ' Worked case: if the rule execution and storage checks both fail, the status ends as
            ' BlockedByStorageLeak. HasNoRuleExecutionPath still reports False, so that failure
            ' stays visible only through its flag.
            If Not noRuleExecutionPath Then
                readinessStatus = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByRuleExecutionLeak
            End If
            If Not noBindingEnginePath Then
                readinessStatus = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByBindingEngineLeak
            End If
            If Not noSubmitOrchestrationPath Then
                readinessStatus = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedBySubmitOrchestrationLeak
            End If
            If Not noStoragePath Then
                readinessStatus = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByStorageLeak
            End If
            If Not noNativeValidationHostPath Then
                readinessStatus = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByNativeValidationHostLeak
            End If
            If Not mouseFocusRingSuppressed Then
                readinessStatus = DRAVOLIOFormValidationSummaryReadinessStatus.BlockedByMouseFocusRingLeak
            End If
            ' The raw flags are passed alongside the status rather than derived from it. A Ready
            ' manifest therefore has all nine flags True, and any other status has at least one
            ' flag False.
            Return New DRAVOLIOFormValidationSummaryReadinessManifest(
                readinessStatus,
                officialSurface,
                semanticToneRoute,
                rtlAwareLayout,
                noRuleExecutionPath,
                noBindingEnginePath,
                noSubmitOrchestrationPath,
                noStoragePath,
                noNativeValidationHostPath,
                mouseFocusRingSuppressed)
        End Function

    End Class

End Namespace
