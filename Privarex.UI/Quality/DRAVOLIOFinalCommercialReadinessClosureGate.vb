' Collects the result of the product-controls readiness matrix and forty other gates into one
' immutable set of Boolean flags, then reduces them to a single go/no-go answer. BuildSnapshot
' scans the matrix itself for record count, stage and blocker text. It then calls each other
' gate's Passes in argument order and hands all 43 results positionally to the snapshot
' constructor. The snapshot keeps each flag in a read-only field behind a matching property, and
' ReadyForFinalCommercialReadinessClosure ANDs all of them. Passes rebuilds the snapshot on every
' call and treats a missing snapshot, which means a step threw, as a failure.
Option Strict On
Option Explicit On

Namespace Quality

    ''' <summary>
    ''' Internal v2.21 closure snapshot for the full production-control commercial-readiness track.
    ''' This record is intentionally compact so editors and runtime diagnostics both consume
    ''' the same final production-readiness decision boundary.
    ''' </summary>
    ''' <remarks>Language: English.</remarks>
    Friend NotInheritable Class DRAVOLIOFinalCommercialReadinessClosureSnapshot

        ''' <summary>Initializes the final closure snapshot.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend Sub New(matrixHasExpectedCoverage As Boolean,
                       allControlsHaveValidStageBoundary As Boolean,
                       allPreviewControlsHaveBlockers As Boolean,
                       publicAdapterPolicyPasses As Boolean,
                       productionPromotionRulesPass As Boolean,
                       controlSpecificGapGatePasses As Boolean,
                       documentationSamplesPass As Boolean,
                       measuredRuntimeBenchmarksPass As Boolean,
                       benchmarkBaselineThresholdPolicyPasses As Boolean,
                       keyboardAccessibilityStressPasses As Boolean,
                       inputFocusRuntimeHardeningPasses As Boolean,
                       multiWindowMotionIsolationPasses As Boolean,
                       frameSchedulerDispatcherBoundaryPasses As Boolean,
                       floatTransitionDisposePasses As Boolean,
                       motionConsumerPressurePasses As Boolean,
                       reducedMotionMutationDuringAnimationPasses As Boolean,
                       themeDpiRtlMutationDuringMotionPasses As Boolean,
                       renderCanvasStateIsolationPasses As Boolean,
                       controlsSubtreeClipContractPasses As Boolean,
                       runtimeEnvironmentMutationCoordinatorPasses As Boolean,
                       hostSurfaceThemeAwareClearPasses As Boolean,
                       repeatedRenderFaultDiagnosticsPasses As Boolean,
                       officialDispatcherAsyncCompletionPasses As Boolean,
                       dataGridLargeDataSummaryPolicyPasses As Boolean,
                       dataGridAddRowMisuseDiagnosticsPasses As Boolean,
                       dataGridRuntimeCultureIntegrationPasses As Boolean,
                       dataGridCultureInvalidationRegressionPasses As Boolean,
                       dataGridMalformedValueDiagnosticsPasses As Boolean,
                       dataGridAccessibilitySemanticsPasses As Boolean,
                       dataGridDataViewResidualReviewPasses As Boolean,
                       diagnosticsQualityResidualReviewPasses As Boolean,
                       localizationRtlResidualReviewPasses As Boolean,
                       virtualizationResidualReviewPasses As Boolean,
                       publicSurfaceMaterialGatewayManifestPasses As Boolean,
                       runtimeFaultStrictModePasses As Boolean,
                       timeMotionOwnershipPasses As Boolean,
                       hostingContractClosurePasses As Boolean,
                       providerStateClosurePasses As Boolean,
                       masterDetailSplitViewClosurePasses As Boolean,
                       routingShellBoundaryClosurePasses As Boolean,
                       providerHostAdoptionClosurePasses As Boolean,
                       dashboardResizeHostSampleClosurePasses As Boolean,
                       releaseFreezeEvidenceLockdownPasses As Boolean)
            ' Each argument is copied unchanged into the field of the same name. All 43 parameters
            ' are Boolean and BuildSnapshot passes them by position, so two swapped arguments
            ' still compile and silently move a result to the wrong flag. A new flag needs a
            ' parameter, an assignment, a field, a property, an argument at the matching position
            ' in BuildSnapshot and a term in ReadyForFinalCommercialReadinessClosure.
            _MatrixHasExpectedCoverage = matrixHasExpectedCoverage
            _AllControlsHaveValidStageBoundary = allControlsHaveValidStageBoundary
            _AllPreviewControlsHaveBlockers = allPreviewControlsHaveBlockers
            ' The three flags above come from BuildSnapshot's own scan of the matrix. This one and
            ' every flag after it come from one gate's Passes call each, in the same order as the
            ' arguments in BuildSnapshot.
            _PublicAdapterPolicyPasses = publicAdapterPolicyPasses
            _ProductionPromotionRulesPass = productionPromotionRulesPass
            _ControlSpecificGapGatePasses = controlSpecificGapGatePasses
            _DocumentationSamplesPass = documentationSamplesPass
            _MeasuredRuntimeBenchmarksPass = measuredRuntimeBenchmarksPass
            _BenchmarkBaselineThresholdPolicyPasses = benchmarkBaselineThresholdPolicyPasses
            _KeyboardAccessibilityStressPasses = keyboardAccessibilityStressPasses
            _InputFocusRuntimeHardeningPasses = inputFocusRuntimeHardeningPasses
            _MultiWindowMotionIsolationPasses = multiWindowMotionIsolationPasses
            _FrameSchedulerDispatcherBoundaryPasses = frameSchedulerDispatcherBoundaryPasses
            _FloatTransitionDisposePasses = floatTransitionDisposePasses
            _MotionConsumerPressurePasses = motionConsumerPressurePasses
            _ReducedMotionMutationDuringAnimationPasses = reducedMotionMutationDuringAnimationPasses
            _ThemeDpiRtlMutationDuringMotionPasses = themeDpiRtlMutationDuringMotionPasses
            _RenderCanvasStateIsolationPasses = renderCanvasStateIsolationPasses
            _ControlsSubtreeClipContractPasses = controlsSubtreeClipContractPasses
            _RuntimeEnvironmentMutationCoordinatorPasses = runtimeEnvironmentMutationCoordinatorPasses
            _HostSurfaceThemeAwareClearPasses = hostSurfaceThemeAwareClearPasses
            _RepeatedRenderFaultDiagnosticsPasses = repeatedRenderFaultDiagnosticsPasses
            _OfficialDispatcherAsyncCompletionPasses = officialDispatcherAsyncCompletionPasses
            ' These seven DataGrid flags are fed, in this same order, by the seven DataGrid gates
            ' that BuildSnapshot calls one after another.
            _DataGridLargeDataSummaryPolicyPasses = dataGridLargeDataSummaryPolicyPasses
            _DataGridAddRowMisuseDiagnosticsPasses = dataGridAddRowMisuseDiagnosticsPasses
            _DataGridRuntimeCultureIntegrationPasses = dataGridRuntimeCultureIntegrationPasses
            _DataGridCultureInvalidationRegressionPasses = dataGridCultureInvalidationRegressionPasses
            _DataGridMalformedValueDiagnosticsPasses = dataGridMalformedValueDiagnosticsPasses
            _DataGridAccessibilitySemanticsPasses = dataGridAccessibilitySemanticsPasses
            _DataGridDataViewResidualReviewPasses = dataGridDataViewResidualReviewPasses
            _DiagnosticsQualityResidualReviewPasses = diagnosticsQualityResidualReviewPasses
            _LocalizationRtlResidualReviewPasses = localizationRtlResidualReviewPasses
            _VirtualizationResidualReviewPasses = virtualizationResidualReviewPasses
            _PublicSurfaceMaterialGatewayManifestPasses = publicSurfaceMaterialGatewayManifestPasses
            _RuntimeFaultStrictModePasses = runtimeFaultStrictModePasses
            _TimeMotionOwnershipPasses = timeMotionOwnershipPasses
            _HostingContractClosurePasses = hostingContractClosurePasses
            _ProviderStateClosurePasses = providerStateClosurePasses
            _MasterDetailSplitViewClosurePasses = masterDetailSplitViewClosurePasses
            _RoutingShellBoundaryClosurePasses = routingShellBoundaryClosurePasses
            _ProviderHostAdoptionClosurePasses = providerHostAdoptionClosurePasses
            _DashboardResizeHostSampleClosurePasses = dashboardResizeHostSampleClosurePasses
            ' The constructor validates nothing, so a snapshot built directly with any mix of
            ' flags is accepted as is, and ReadyForFinalCommercialReadinessClosure then reflects
            ' only those values.
            _ReleaseFreezeEvidenceLockdownPasses = releaseFreezeEvidenceLockdownPasses
        End Sub

        ''' <summary>
        ''' Every field is ReadOnly and assigned only in the constructor, so a snapshot never
        ''' changes after BuildSnapshot returns it. Seeing newer gate results takes a new snapshot.
        ''' </summary>
        Private ReadOnly _MatrixHasExpectedCoverage As Boolean
        Private ReadOnly _AllControlsHaveValidStageBoundary As Boolean
        Private ReadOnly _AllPreviewControlsHaveBlockers As Boolean
        Private ReadOnly _PublicAdapterPolicyPasses As Boolean
        Private ReadOnly _ProductionPromotionRulesPass As Boolean
        Private ReadOnly _ControlSpecificGapGatePasses As Boolean
        Private ReadOnly _DocumentationSamplesPass As Boolean
        Private ReadOnly _MeasuredRuntimeBenchmarksPass As Boolean
        Private ReadOnly _BenchmarkBaselineThresholdPolicyPasses As Boolean
        Private ReadOnly _KeyboardAccessibilityStressPasses As Boolean
        Private ReadOnly _InputFocusRuntimeHardeningPasses As Boolean
        Private ReadOnly _MultiWindowMotionIsolationPasses As Boolean
        Private ReadOnly _FrameSchedulerDispatcherBoundaryPasses As Boolean
        Private ReadOnly _FloatTransitionDisposePasses As Boolean
        Private ReadOnly _MotionConsumerPressurePasses As Boolean
        Private ReadOnly _ReducedMotionMutationDuringAnimationPasses As Boolean
        Private ReadOnly _ThemeDpiRtlMutationDuringMotionPasses As Boolean
        Private ReadOnly _RenderCanvasStateIsolationPasses As Boolean
        Private ReadOnly _ControlsSubtreeClipContractPasses As Boolean
        Private ReadOnly _RuntimeEnvironmentMutationCoordinatorPasses As Boolean
        Private ReadOnly _HostSurfaceThemeAwareClearPasses As Boolean
        Private ReadOnly _RepeatedRenderFaultDiagnosticsPasses As Boolean
        Private ReadOnly _OfficialDispatcherAsyncCompletionPasses As Boolean
        Private ReadOnly _DataGridLargeDataSummaryPolicyPasses As Boolean
        Private ReadOnly _DataGridAddRowMisuseDiagnosticsPasses As Boolean
        Private ReadOnly _DataGridRuntimeCultureIntegrationPasses As Boolean
        Private ReadOnly _DataGridCultureInvalidationRegressionPasses As Boolean
        Private ReadOnly _DataGridMalformedValueDiagnosticsPasses As Boolean
        Private ReadOnly _DataGridAccessibilitySemanticsPasses As Boolean
        Private ReadOnly _DataGridDataViewResidualReviewPasses As Boolean
        Private ReadOnly _DiagnosticsQualityResidualReviewPasses As Boolean
        Private ReadOnly _LocalizationRtlResidualReviewPasses As Boolean
        Private ReadOnly _VirtualizationResidualReviewPasses As Boolean
        Private ReadOnly _PublicSurfaceMaterialGatewayManifestPasses As Boolean
        Private ReadOnly _RuntimeFaultStrictModePasses As Boolean
        Private ReadOnly _TimeMotionOwnershipPasses As Boolean
        Private ReadOnly _HostingContractClosurePasses As Boolean
        Private ReadOnly _ProviderStateClosurePasses As Boolean
        Private ReadOnly _MasterDetailSplitViewClosurePasses As Boolean
        Private ReadOnly _RoutingShellBoundaryClosurePasses As Boolean
        Private ReadOnly _ProviderHostAdoptionClosurePasses As Boolean
        Private ReadOnly _DashboardResizeHostSampleClosurePasses As Boolean
        Private ReadOnly _ReleaseFreezeEvidenceLockdownPasses As Boolean

        ''' <summary>Gets the expected production-control matrix coverage flag.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property MatrixHasExpectedCoverage As Boolean
            Get
                ' True only when the matrix was not Nothing and its Count equalled
                ' ExpectedProductControlCount exactly (8). A count of 7 or 9 makes it False.
                Return _MatrixHasExpectedCoverage
            End Get
        End Property

        ''' <summary>Gets whether every production control has a valid stage boundary.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property AllControlsHaveValidStageBoundary As Boolean
            Get
                ' Besides a stage other than CompactPreview or ProductionReady, this is also False
                ' when the matrix was missing or empty, or when any record was Nothing.
                Return _AllControlsHaveValidStageBoundary
            End Get
        End Property

        ''' <summary>Gets whether every compact preview control still declares blockers.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property AllPreviewControlsHaveBlockers As Boolean
            Get
                ' ProductionReady records never affect this flag. It turns False only for a
                ' missing or empty matrix, a Nothing record, or a CompactPreview record whose
                ' BlockerSummary is null, empty or whitespace.
                Return _AllPreviewControlsHaveBlockers
            End Get
        End Property

        ''' <summary>Gets whether the public adapter policy gate passed.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property PublicAdapterPolicyPasses As Boolean
            Get
                ' Holds the value DRAVOLIOPublicAdapterPolicyGate.Passes() returned when the
                ' snapshot was built. The gate is not queried again when the property is read.
                Return _PublicAdapterPolicyPasses
            End Get
        End Property

        ''' <summary>Gets whether the production promotion rule gate passed.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property ProductionPromotionRulesPass As Boolean
            Get
                ' Fed from DRAVOLIOProductionPromotionRuleGate.Passes(). The gate name uses the
                ' singular Rule where this flag uses Rules, which matters when searching.
                Return _ProductionPromotionRulesPass
            End Get
        End Property

        ''' <summary>Gets whether the control-specific production gap gate passed.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property ControlSpecificGapGatePasses As Boolean
            Get
                ' Fed from DRAVOLIOControlSpecificProductionGapGate.Passes(), whose name contains
                ' Production where this flag's name does not.
                Return _ControlSpecificGapGatePasses
            End Get
        End Property

        ''' <summary>Gets whether the documentation sample evidence gate passed.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property DocumentationSamplesPass As Boolean
            Get
                ' Fed from DRAVOLIODocumentationSampleEvidenceGate.Passes(). The gate name adds
                ' Evidence and uses Sample where this flag uses Samples.
                Return _DocumentationSamplesPass
            End Get
        End Property

        ''' <summary>Gets whether the measured runtime benchmark gate passed.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property MeasuredRuntimeBenchmarksPass As Boolean
            Get
                ' Fed from DRAVOLIOMeasuredRuntimeBenchmarkGate.Passes(). The baseline threshold
                ' policy is a separate flag, so closure needs both benchmark flags to be True.
                Return _MeasuredRuntimeBenchmarksPass
            End Get
        End Property

        ''' <summary>
        ''' Like each later property without a summary, this holds the build-time result of the gate
        ''' whose name is DRAVOLIO plus the flag name with its trailing Passes replaced by Gate.
        ''' Here that gate is DRAVOLIOBenchmarkBaselineThresholdPolicyGate, passed as the ninth
        ''' constructor argument.
        ''' </summary>
        Friend ReadOnly Property BenchmarkBaselineThresholdPolicyPasses As Boolean
            Get
                Return _BenchmarkBaselineThresholdPolicyPasses
            End Get
        End Property

        ''' <summary>
        ''' Fed from DRAVOLIOKeyboardAccessibilityStressGate.Passes in BuildSnapshot.
        ''' </summary>
        Friend ReadOnly Property KeyboardAccessibilityStressPasses As Boolean
            Get
                Return _KeyboardAccessibilityStressPasses
            End Get
        End Property

        ''' <summary>
        ''' Fed from DRAVOLIOInputFocusRuntimeHardeningGate.Passes(), the eleventh argument. It is
        ''' separate from the keyboard stress flag above, so each can fail closure on its own.
        ''' </summary>
        Friend ReadOnly Property InputFocusRuntimeHardeningPasses As Boolean
            Get
                Return _InputFocusRuntimeHardeningPasses
            End Get
        End Property

        Friend ReadOnly Property MultiWindowMotionIsolationPasses As Boolean
            Get
                Return _MultiWindowMotionIsolationPasses
            End Get
        End Property

        ''' <summary>
        ''' Fed from DRAVOLIOFrameSchedulerDispatcherBoundaryGate.Passes(). The official dispatcher
        ''' async completion result is kept in its own flag further down.
        ''' </summary>
        Friend ReadOnly Property FrameSchedulerDispatcherBoundaryPasses As Boolean
            Get
                Return _FrameSchedulerDispatcherBoundaryPasses
            End Get
        End Property

        Friend ReadOnly Property FloatTransitionDisposePasses As Boolean
            Get
                Return _FloatTransitionDisposePasses
            End Get
        End Property

        Friend ReadOnly Property MotionConsumerPressurePasses As Boolean
            Get
                Return _MotionConsumerPressurePasses
            End Get
        End Property

        Friend ReadOnly Property ReducedMotionMutationDuringAnimationPasses As Boolean
            Get
                Return _ReducedMotionMutationDuringAnimationPasses
            End Get
        End Property

        Friend ReadOnly Property ThemeDpiRtlMutationDuringMotionPasses As Boolean
            Get
                Return _ThemeDpiRtlMutationDuringMotionPasses
            End Get
        End Property

        Friend ReadOnly Property RenderCanvasStateIsolationPasses As Boolean
            Get
                Return _RenderCanvasStateIsolationPasses
            End Get
        End Property

        Friend ReadOnly Property ControlsSubtreeClipContractPasses As Boolean
            Get
                Return _ControlsSubtreeClipContractPasses
            End Get
        End Property

        Friend ReadOnly Property RuntimeEnvironmentMutationCoordinatorPasses As Boolean
            Get
                Return _RuntimeEnvironmentMutationCoordinatorPasses
            End Get
        End Property

        Friend ReadOnly Property HostSurfaceThemeAwareClearPasses As Boolean
            Get
                Return _HostSurfaceThemeAwareClearPasses
            End Get
        End Property

        Friend ReadOnly Property RepeatedRenderFaultDiagnosticsPasses As Boolean
            Get
                Return _RepeatedRenderFaultDiagnosticsPasses
            End Get
        End Property

        Friend ReadOnly Property OfficialDispatcherAsyncCompletionPasses As Boolean
            Get
                Return _OfficialDispatcherAsyncCompletionPasses
            End Get
        End Property

        ''' <summary>
        ''' First of the seven consecutive DataGrid flags. Each one alone can make
        ''' ReadyForFinalCommercialReadinessClosure False.
        ''' </summary>
        Friend ReadOnly Property DataGridLargeDataSummaryPolicyPasses As Boolean
            Get
                Return _DataGridLargeDataSummaryPolicyPasses
            End Get
        End Property

        Friend ReadOnly Property DataGridAddRowMisuseDiagnosticsPasses As Boolean
            Get
                Return _DataGridAddRowMisuseDiagnosticsPasses
            End Get
        End Property

        Friend ReadOnly Property DataGridRuntimeCultureIntegrationPasses As Boolean
            Get
                Return _DataGridRuntimeCultureIntegrationPasses
            End Get
        End Property

        Friend ReadOnly Property DataGridCultureInvalidationRegressionPasses As Boolean
            Get
                Return _DataGridCultureInvalidationRegressionPasses
            End Get
        End Property

        Friend ReadOnly Property DataGridMalformedValueDiagnosticsPasses As Boolean
            Get
                Return _DataGridMalformedValueDiagnosticsPasses
            End Get
        End Property

        Friend ReadOnly Property DataGridAccessibilitySemanticsPasses As Boolean
            Get
                Return _DataGridAccessibilitySemanticsPasses
            End Get
        End Property

        Friend ReadOnly Property DataGridDataViewResidualReviewPasses As Boolean
            Get
                Return _DataGridDataViewResidualReviewPasses
            End Get
        End Property

        Friend ReadOnly Property DiagnosticsQualityResidualReviewPasses As Boolean
            Get
                Return _DiagnosticsQualityResidualReviewPasses
            End Get
        End Property

        Friend ReadOnly Property LocalizationRtlResidualReviewPasses As Boolean
            Get
                Return _LocalizationRtlResidualReviewPasses
            End Get
        End Property

        Friend ReadOnly Property VirtualizationResidualReviewPasses As Boolean
            Get
                Return _VirtualizationResidualReviewPasses
            End Get
        End Property

        ''' <summary>
        ''' Fed from DRAVOLIOPublicSurfaceMaterialGatewayManifestGate.Passes(). It is separate from
        ''' PublicAdapterPolicyPasses, and both are required.
        ''' </summary>
        Friend ReadOnly Property PublicSurfaceMaterialGatewayManifestPasses As Boolean
            Get
                Return _PublicSurfaceMaterialGatewayManifestPasses
            End Get
        End Property


        Friend ReadOnly Property RuntimeFaultStrictModePasses As Boolean
            Get
                Return _RuntimeFaultStrictModePasses
            End Get
        End Property

        Friend ReadOnly Property TimeMotionOwnershipPasses As Boolean
            Get
                Return _TimeMotionOwnershipPasses
            End Get
        End Property
        ''' <summary>
        ''' Fed from DRAVOLIOHostingContractClosureGate.Passes(), the first of the gates
        ''' BuildSnapshot calls whose names end in ClosureGate.
        ''' </summary>
        Friend ReadOnly Property HostingContractClosurePasses As Boolean
            Get
                Return _HostingContractClosurePasses
            End Get
        End Property
        ''' <summary>
        ''' Fed from DRAVOLIODashboardProviderMasterDetailStateClosureGate, whose name differs from this
        ''' flag's name.
        ''' </summary>
        Friend ReadOnly Property ProviderStateClosurePasses As Boolean
            Get
                Return _ProviderStateClosurePasses
            End Get
        End Property
        Friend ReadOnly Property MasterDetailSplitViewClosurePasses As Boolean
            Get
                Return _MasterDetailSplitViewClosurePasses
            End Get
        End Property
        Friend ReadOnly Property RoutingShellBoundaryClosurePasses As Boolean
            Get
                Return _RoutingShellBoundaryClosurePasses
            End Get
        End Property

        ''' <summary>
        ''' Fed from DRAVOLIODashboardProviderHostAdoptionClosureGate, whose name differs from this
        ''' flag's name.
        ''' </summary>
        Friend ReadOnly Property ProviderHostAdoptionClosurePasses As Boolean
            Get
                Return _ProviderHostAdoptionClosurePasses
            End Get
        End Property

        Friend ReadOnly Property DashboardResizeHostSampleClosurePasses As Boolean
            Get
                Return _DashboardResizeHostSampleClosurePasses
            End Get
        End Property

        ''' <summary>
        ''' The last constructor argument and the last term of the conjunction. Its gate is the
        ''' final call BuildSnapshot makes, so an exception there still discards every earlier
        ''' result.
        ''' </summary>
        Friend ReadOnly Property ReleaseFreezeEvidenceLockdownPasses As Boolean
            Get
                Return _ReleaseFreezeEvidenceLockdownPasses
            End Get
        End Property

        ''' <summary>Gets whether the full production-control stream can be declared complete.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend ReadOnly Property ReadyForFinalCommercialReadinessClosure As Boolean
            Get
                ' AndAlso stops at the first False operand. For example, a snapshot where only
                ' MatrixHasExpectedCoverage is False returns False without reading the other 42
                ' flags. Every operand is a plain field read, so term order changes only how far
                ' evaluation goes, not the result. A flag that is stored but left out of this
                ' chain never affects the closure decision.
                Return MatrixHasExpectedCoverage AndAlso
                       AllControlsHaveValidStageBoundary AndAlso
                       AllPreviewControlsHaveBlockers AndAlso
                       PublicAdapterPolicyPasses AndAlso
                       ProductionPromotionRulesPass AndAlso
                       ControlSpecificGapGatePasses AndAlso
                       DocumentationSamplesPass AndAlso
                       MeasuredRuntimeBenchmarksPass AndAlso
                       BenchmarkBaselineThresholdPolicyPasses AndAlso
                       KeyboardAccessibilityStressPasses AndAlso
                       InputFocusRuntimeHardeningPasses AndAlso
                       MultiWindowMotionIsolationPasses AndAlso
                       FrameSchedulerDispatcherBoundaryPasses AndAlso
                       FloatTransitionDisposePasses AndAlso
                       MotionConsumerPressurePasses AndAlso
                       ReducedMotionMutationDuringAnimationPasses AndAlso
                       ThemeDpiRtlMutationDuringMotionPasses AndAlso
                       RenderCanvasStateIsolationPasses AndAlso
                       ControlsSubtreeClipContractPasses AndAlso
                       RuntimeEnvironmentMutationCoordinatorPasses AndAlso
                       HostSurfaceThemeAwareClearPasses AndAlso
                       RepeatedRenderFaultDiagnosticsPasses AndAlso
                       OfficialDispatcherAsyncCompletionPasses AndAlso
                       DataGridLargeDataSummaryPolicyPasses AndAlso
                       DataGridAddRowMisuseDiagnosticsPasses AndAlso
                       DataGridRuntimeCultureIntegrationPasses AndAlso
                       DataGridCultureInvalidationRegressionPasses AndAlso
                       DataGridMalformedValueDiagnosticsPasses AndAlso
                       DataGridAccessibilitySemanticsPasses AndAlso
                       DataGridDataViewResidualReviewPasses AndAlso
                       DiagnosticsQualityResidualReviewPasses AndAlso
                       LocalizationRtlResidualReviewPasses AndAlso
                       VirtualizationResidualReviewPasses AndAlso
                       PublicSurfaceMaterialGatewayManifestPasses AndAlso
                       RuntimeFaultStrictModePasses AndAlso
                       TimeMotionOwnershipPasses AndAlso
                       HostingContractClosurePasses AndAlso
                       ProviderStateClosurePasses AndAlso
                       MasterDetailSplitViewClosurePasses AndAlso
                       RoutingShellBoundaryClosurePasses AndAlso
                       ProviderHostAdoptionClosurePasses AndAlso
                       DashboardResizeHostSampleClosurePasses AndAlso
                       ReleaseFreezeEvidenceLockdownPasses
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Internal v2.21 final closure gate.
    ''' It declares the full production-control commercial readiness stream closed only
    ''' when coverage, stage boundary, adapter policy, promotion policy, control-specific
    ''' gaps, documentation samples, runtime benchmarks, keyboard/accessibility stress,
    ''' input/focus hardening, motion isolation, dispatcher boundary, motion consumer
    ''' pressure, reduced-motion mutation safety, theme/DPI/RTL motion mutation safety,
    ''' render canvas state isolation, controls subtree clipping, runtime environment
    ''' mutation coordination, host-surface theme-aware clearing, repeated fault diagnostics,
    ''' dispatcher async completion, and the remaining data-grid, review and closure gates
    ''' all pass.
    ''' </summary>
    ''' <remarks>Language: English.</remarks>
    Friend NotInheritable Class DRAVOLIOFinalCommercialReadinessClosureGate
        ''' <summary>
        ''' The private constructor stops the class from being instantiated, so it is used only
        ''' through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The exact number of entries the product-controls matrix must report. Changing the
        ''' matrix's size without changing this constant makes MatrixHasExpectedCoverage False and
        ''' fails closure even when every record is valid.
        ''' </summary>
        Private Const ExpectedProductControlCount As Integer = 8

        ''' <summary>Returns whether the final production-control closure gate passes.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend Shared Function Passes() As Boolean
            ' Every call rebuilds the snapshot from scratch, running the matrix build and all 40
            ' gate Passes calls again. Nothing is cached between calls.
            Dim snapshot = BuildSnapshot()
            ' A Nothing snapshot, which BuildSnapshot returns when any step threw, counts as not
            ' passing. The exception is not propagated to the caller.
            Return snapshot IsNot Nothing AndAlso snapshot.ReadyForFinalCommercialReadinessClosure
        End Function

        ''' <summary>Builds the final production-control closure snapshot.</summary>
        ''' <remarks>Language: English.</remarks>
        Friend Shared Function BuildSnapshot() As DRAVOLIOFinalCommercialReadinessClosureSnapshot
            ' One Try covers the matrix build, the record scan and every gate call. An exception
            ' from any of them discards all results gathered so far, and the method returns
            ' Nothing instead.
            Try
                Dim matrix = DRAVOLIOCommercialReadinessMatrixBuilder.BuildProductControlsMatrix()
                ' A null matrix makes this False without reading Count. Otherwise Count must equal
                ' ExpectedProductControlCount exactly.
                Dim matrixHasExpectedCoverage = matrix IsNot Nothing AndAlso matrix.Count = ExpectedProductControlCount
                ' Both record flags start True and can only be switched to False, so one bad
                ' record is enough to fail each.
                Dim allControlsHaveValidStageBoundary = True
                Dim allPreviewControlsHaveBlockers = True

                ' A missing or empty matrix fails both record checks outright. Without this
                ' branch, a matrix with no records would leave both flags at their initial True.
                If matrix Is Nothing OrElse matrix.Count = 0 Then
                    allControlsHaveValidStageBoundary = False
                    allPreviewControlsHaveBlockers = False
                Else
                    ' Every record is visited with no early exit. Because a flag that has turned
                    ' False stays False, the outcome does not depend on record order.
                    For Each record In matrix.Records
                        ' A Nothing entry fails both record checks and is skipped, since reading
                        ' Stage or BlockerSummary on it would throw.
                        If record Is Nothing Then
                            allControlsHaveValidStageBoundary = False
                            allPreviewControlsHaveBlockers = False
                            Continue For
                        End If

                        ' Only CompactPreview and ProductionReady are accepted. Any other stage
                        ' value on a single record fails the stage boundary check for the whole
                        ' matrix.
                        If record.Stage <> DRAVOLIOCommercialReadinessStage.CompactPreview AndAlso
                           record.Stage <> DRAVOLIOCommercialReadinessStage.ProductionReady Then
                            allControlsHaveValidStageBoundary = False
                        End If

                        ' Preview records must state what still blocks them; ProductionReady
                        ' records are never checked here. For example, eight well-staged records
                        ' where one CompactPreview record has a BlockerSummary of only spaces give
                        ' AllPreviewControlsHaveBlockers False, and closure fails.
                        If record.Stage = DRAVOLIOCommercialReadinessStage.CompactPreview AndAlso
                           String.IsNullOrWhiteSpace(record.BlockerSummary) Then
                            allPreviewControlsHaveBlockers = False
                        End If
                    Next
                End If

                ' Arguments are evaluated left to right and every gate is called whatever the
                ' earlier results, since argument lists do not short-circuit. The order must match
                ' the constructor's parameters exactly, because a mismatch between Boolean
                ' positions still compiles. The two DRAVOLIODashboardProvider gates feed flags
                ' whose names drop the Dashboard prefix.
                Return New DRAVOLIOFinalCommercialReadinessClosureSnapshot(
                    matrixHasExpectedCoverage,
                    allControlsHaveValidStageBoundary,
                    allPreviewControlsHaveBlockers,
                    DRAVOLIOPublicAdapterPolicyGate.Passes(),
                    DRAVOLIOProductionPromotionRuleGate.Passes(),
                    DRAVOLIOControlSpecificProductionGapGate.Passes(),
                    DRAVOLIODocumentationSampleEvidenceGate.Passes(),
                    DRAVOLIOMeasuredRuntimeBenchmarkGate.Passes(),
                    DRAVOLIOBenchmarkBaselineThresholdPolicyGate.Passes(),
                    DRAVOLIOKeyboardAccessibilityStressGate.Passes(),
                    DRAVOLIOInputFocusRuntimeHardeningGate.Passes(),
                    DRAVOLIOMultiWindowMotionIsolationGate.Passes(),
                    DRAVOLIOFrameSchedulerDispatcherBoundaryGate.Passes(),
                    DRAVOLIOFloatTransitionDisposeGate.Passes(),
                    DRAVOLIOMotionConsumerPressureGate.Passes(),
                    DRAVOLIOReducedMotionMutationDuringAnimationGate.Passes(),
                    DRAVOLIOThemeDpiRtlMutationDuringMotionGate.Passes(),
                    DRAVOLIORenderCanvasStateIsolationGate.Passes(),
                    DRAVOLIOControlsSubtreeClipContractGate.Passes(),
                    DRAVOLIORuntimeEnvironmentMutationCoordinatorGate.Passes(),
                    DRAVOLIOHostSurfaceThemeAwareClearGate.Passes(),
                    DRAVOLIORepeatedRenderFaultDiagnosticsGate.Passes(),
                    DRAVOLIOOfficialDispatcherAsyncCompletionGate.Passes(),
                    DRAVOLIODataGridLargeDataSummaryPolicyGate.Passes(),
                    DRAVOLIODataGridAddRowMisuseDiagnosticsGate.Passes(),
                    DRAVOLIODataGridRuntimeCultureIntegrationGate.Passes(),
                    DRAVOLIODataGridCultureInvalidationRegressionGate.Passes(),
                    DRAVOLIODataGridMalformedValueDiagnosticsGate.Passes(),
                    DRAVOLIODataGridAccessibilitySemanticsGate.Passes(),
                    DRAVOLIODataGridDataViewResidualReviewGate.Passes(),
                    DRAVOLIODiagnosticsQualityResidualReviewGate.Passes(),
                    DRAVOLIOLocalizationRtlResidualReviewGate.Passes(),
                    DRAVOLIOVirtualizationResidualReviewGate.Passes(),
                    DRAVOLIOPublicSurfaceMaterialGatewayManifestGate.Passes(),
                    DRAVOLIORuntimeFaultStrictModeGate.Passes(),
                    DRAVOLIOTimeMotionOwnershipGate.Passes(),
                    DRAVOLIOHostingContractClosureGate.Passes(),
                    DRAVOLIODashboardProviderMasterDetailStateClosureGate.Passes(),
                    DRAVOLIOMasterDetailSplitViewClosureGate.Passes(),
                    DRAVOLIORoutingShellBoundaryClosureGate.Passes(),
                    DRAVOLIODashboardProviderHostAdoptionClosureGate.Passes(),
                    DRAVOLIODashboardResizeHostSampleClosureGate.Passes(),
                    DRAVOLIOReleaseFreezeEvidenceLockdownGate.Passes())
            Catch ex As Exception
                ' The exception goes to DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly together
                ' with the qualified method name, the method name and a source location, and is
                ' not rethrown.
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOFinalCommercialReadinessClosureGate) & "." & NameOf(BuildSnapshot), NameOf(BuildSnapshot), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Quality\CommercialReadiness\DRAVOLIOFinalCommercialReadinessClosureGate.vb", 99)
                ' Callers get Nothing rather than a partial snapshot. Passes maps this to False,
                ' and any other caller of BuildSnapshot must check for Nothing before reading a
                ' flag.
                Return Nothing
            End Try
        End Function

    End Class

End Namespace
