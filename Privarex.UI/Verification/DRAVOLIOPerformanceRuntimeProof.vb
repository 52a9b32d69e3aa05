' Runs a catalog of render proof scenes under a performance scenario harness and turns the
' outcomes, stage by stage, into release evidence. RunAll or RunScenes yields a proof report.
' BaselineEvidence turns that report into per-scene baseline entries paired with remediation
' contracts. The baseline report tallies verdicts and checks scene coverage.
' CommercialReadinessEvidence maps those tallies to a readiness status and summary, and
' ReleaseCertificationEvidence wraps that decision in a certification manifest. Scene errors are
' kept as messages on the result rather than thrown, so one bad scene does not stop the rest, and
' a scene with no measurement later becomes a Fail verdict.
Imports SkiaSharp
Imports Privarex.UI.Performance

Namespace Verification
    ''' <summary>
    ''' Holds only shared members, and the private constructor keeps it from being instantiated.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofRunner
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs every scene the catalog creates, in catalog order.
        ''' </summary>
        Friend Shared Function RunAll() As DRAVOLIOPerformanceRuntimeProofReport
            Return RunScenes(DRAVOLIOPerformanceRuntimeProofCatalog.CreateScenes())
        End Function

        ''' <summary>
        ''' A null sequence gives an empty report, and null scenes are skipped, so the report can
        ''' hold fewer results than scenes were passed in. Results keep the input order.
        ''' </summary>
        Friend Shared Function RunScenes(scenes As IEnumerable(Of DRAVOLIOPerformanceRuntimeProofScene)) As DRAVOLIOPerformanceRuntimeProofReport
            Dim results As New List(Of DRAVOLIOPerformanceRuntimeProofSceneResult)()
            If scenes IsNot Nothing Then
                For Each scene As DRAVOLIOPerformanceRuntimeProofScene In scenes
                    If scene IsNot Nothing Then
                        results.Add(RunScene(scene))
                    End If
                Next
            End If

            Return New DRAVOLIOPerformanceRuntimeProofReport(results)
        End Function

        ''' <summary>
        ''' Never throws for a non-null scene. An invalid scene or any exception becomes a result
        ''' with no scenario result and a message, for example "InvalidOperationException: text".
        ''' ResolveVerdict later treats either case as Fail.
        ''' </summary>
        Private Shared Function RunScene(scene As DRAVOLIOPerformanceRuntimeProofScene) As DRAVOLIOPerformanceRuntimeProofSceneResult
            If scene Is Nothing Then
                Throw New ArgumentNullException(NameOf(scene))
            End If

            If Not scene.IsValid Then
                Return New DRAVOLIOPerformanceRuntimeProofSceneResult(scene, Nothing, "Performance proof scene is not valid.")
            End If

            Try
                ' The harness runs the capture callback and produces the measured result and
                ' verdict for this scenario kind under the scene's display name.
                Dim scenarioResult As DRAVOLIOPerformanceScenarioResult = DRAVOLIOPerformanceScenarioHarness.Run(scene.ScenarioKind, scene.DisplayName, Sub()
                                                                                                                                                  ExecuteRenderProofScene(scene)
                                                                                                                                              End Sub)
                Return New DRAVOLIOPerformanceRuntimeProofSceneResult(scene, scenarioResult, String.Empty)
            Catch ex As Exception
                Return New DRAVOLIOPerformanceRuntimeProofSceneResult(scene, Nothing, ex.GetType().Name & ": " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Brackets one capture with the performance recorder. The state refresh and frame start
        ''' are recorded first. The render refresh is recorded only if the capture returns. The
        ''' Finally block always records the render stage and frame completion, so every started
        ''' frame is matched by a completed one even when capture throws.
        ''' </summary>
        Private Shared Sub ExecuteRenderProofScene(scene As DRAVOLIOPerformanceRuntimeProofScene)
            Dim scenario As DRAVOLIORenderVerificationScenario = scene.RenderScenario
            Dim captureBitmap As SKBitmap = Nothing

            DRAVOLIOPerformanceSystem.RecordConsumerStateRefresh(scene.ConsumerKind, scene.OperationName & ".Begin")
            DRAVOLIOPerformanceSystem.RecordFrameStarted(scenario.WidthPx, scenario.HeightPx)

            Try
                captureBitmap = DRAVOLIORenderVerificationShowcaseCapture.Capture(scenario)
                DRAVOLIOPerformanceSystem.RecordConsumerRenderRefresh(scene.ConsumerKind, scene.OperationName & ".Capture")
            Finally
                ' The stage name joins a fixed prefix with the scene kind's enum name, so each
                ' scene kind reports under its own stage.
                DRAVOLIOPerformanceSystem.RecordRenderStage("PerformanceProof." & scene.Kind.ToString(), 0.0R)
                DRAVOLIOPerformanceSystem.RecordFrameCompleted(scenario.WidthPx, scenario.HeightPx, 0.0R)

                ' Only the recorded side effects of the capture are used, so the bitmap is
                ' disposed at once, including when Capture returned nothing.
                If captureBitmap IsNot Nothing Then
                    captureBitmap.Dispose()
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' One row of baseline evidence per proof scene. Its text fields are never null: null becomes
    ''' an empty string, and values are trimmed.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofBaselineEntry
        Friend Sub New(sceneKind As DRAVOLIOPerformanceRuntimeProofSceneKind,
                       scenarioKind As DRAVOLIOPerformanceScenarioKind,
                       consumerKind As DRAVOLIOPerformanceConsumerKind,
                       displayName As String,
                       operationName As String,
                       verdict As DRAVOLIOPerformanceScenarioVerdict,
                       message As String,
                       remediationContract As DRAVOLIOPerformanceTargetedRemediationContract)
            Me.SceneKind = sceneKind
            Me.ScenarioKind = scenarioKind
            Me.ConsumerKind = consumerKind
            Me.DisplayName = If(displayName, String.Empty).Trim()
            Me.OperationName = If(operationName, String.Empty).Trim()
            Me.Verdict = verdict
            Me.Message = If(message, String.Empty).Trim()
            Me.RemediationContract = remediationContract
        End Sub

        Friend ReadOnly Property SceneKind As DRAVOLIOPerformanceRuntimeProofSceneKind
        Friend ReadOnly Property ScenarioKind As DRAVOLIOPerformanceScenarioKind
        Friend ReadOnly Property ConsumerKind As DRAVOLIOPerformanceConsumerKind
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property OperationName As String
        Friend ReadOnly Property Verdict As DRAVOLIOPerformanceScenarioVerdict
        Friend ReadOnly Property Message As String
        Friend ReadOnly Property RemediationContract As DRAVOLIOPerformanceTargetedRemediationContract
        ''' <summary>
        ''' Passed, HasWarning and Failed each compare Verdict to a single value, so at most one of
        ''' them is true for any entry.
        ''' </summary>
        Friend ReadOnly Property Passed As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Pass
            End Get
        End Property
        Friend ReadOnly Property HasWarning As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Warning
            End Get
        End Property
        Friend ReadOnly Property Failed As Boolean
            Get
                Return Verdict = DRAVOLIOPerformanceScenarioVerdict.Fail
            End Get
        End Property
        ''' <summary>
        ''' Every verdict other than Pass, Warning included, needs a targeted remediation decision.
        ''' </summary>
        Friend ReadOnly Property RequiresTargetedRemediation As Boolean
            Get
                Return Not Passed
            End Get
        End Property

        ''' <summary>
        ''' A decision is complete only if the contract exists, matches this entry's scenario and
        ''' consumer kinds, and has complete evidence. After that, a non-passing entry needs a
        ''' contract marked required, and a passing entry needs one whose status is NotRequired.
        ''' </summary>
        Friend ReadOnly Property HasCompleteRemediationDecision As Boolean
            Get
                If RemediationContract Is Nothing Then
                    Return False
                End If

                If Not RemediationContract.Matches(ScenarioKind, ConsumerKind) Then
                    Return False
                End If

                If Not RemediationContract.IsEvidenceComplete Then
                    Return False
                End If

                If RequiresTargetedRemediation Then
                    Return RemediationContract.IsRequired
                End If

                Return RemediationContract.Status = DRAVOLIOPerformanceTargetedRemediationStatus.NotRequired
            End Get
        End Property
    End Class

    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofBaselineReport
        Private ReadOnly _entries As IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)

        ''' <summary>
        ''' Null entries are dropped, and the rest are copied into a private list behind a read-only
        ''' wrapper. Later changes to the caller's sequence therefore do not alter the report or its
        ''' counts.
        ''' </summary>
        Friend Sub New(entries As IEnumerable(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry))
            Dim copiedEntries As New List(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)()
            If entries IsNot Nothing Then
                For Each entry As DRAVOLIOPerformanceRuntimeProofBaselineEntry In entries
                    If entry IsNot Nothing Then
                        copiedEntries.Add(entry)
                    End If
                Next
            End If

            _entries = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)(copiedEntries)

            Dim resolvedPassedCount As Integer = 0
            Dim resolvedWarningCount As Integer = 0
            Dim resolvedFailedCount As Integer = 0
            Dim resolvedRemediationCount As Integer = 0
            Dim resolvedMissingRemediationContractCount As Integer = 0
            ' Counts are computed once here and do not overlap in the way one might expect. With
            ' verdicts Pass, Warning and Fail, PassedCount, WarningCount and FailedCount are each
            ' 1, and TargetedRemediationRequiredCount is 2. Any entry lacking a complete decision
            ' adds to the missing-contract count, whatever its verdict.
            For Each entry As DRAVOLIOPerformanceRuntimeProofBaselineEntry In _entries
                If entry.Passed Then
                    resolvedPassedCount += 1
                End If

                If entry.HasWarning Then
                    resolvedWarningCount += 1
                End If

                If entry.Failed Then
                    resolvedFailedCount += 1
                End If

                If entry.RequiresTargetedRemediation Then
                    resolvedRemediationCount += 1
                End If

                If Not entry.HasCompleteRemediationDecision Then
                    resolvedMissingRemediationContractCount += 1
                End If
            Next

            PassedCount = resolvedPassedCount
            WarningCount = resolvedWarningCount
            FailedCount = resolvedFailedCount
            TargetedRemediationRequiredCount = resolvedRemediationCount
            MissingRemediationContractCount = resolvedMissingRemediationContractCount
            HasCompleteSceneCoverage = ResolveCompleteSceneCoverage(_entries)
        End Sub

        Friend ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)
            Get
                Return _entries
            End Get
        End Property

        Friend ReadOnly Property SceneCount As Integer
            Get
                Return _entries.Count
            End Get
        End Property

        Friend ReadOnly Property PassedCount As Integer

        Friend ReadOnly Property WarningCount As Integer

        Friend ReadOnly Property FailedCount As Integer

        Friend ReadOnly Property TargetedRemediationRequiredCount As Integer

        Friend ReadOnly Property MissingRemediationContractCount As Integer

        Friend ReadOnly Property HasCompleteSceneCoverage As Boolean

        ''' <summary>
        ''' Warnings do not block readiness. It needs at least one entry, full coverage, no failures
        ''' and a complete remediation decision on every entry.
        ''' </summary>
        Friend ReadOnly Property ReadyForCommercialBaseline As Boolean
            Get
                Return SceneCount > 0 AndAlso HasCompleteSceneCoverage AndAlso FailedCount = 0 AndAlso MissingRemediationContractCount = 0
            End Get
        End Property

        ''' <summary>
        ''' Coverage means exactly one entry for each value of the scene-kind enum. Every entry must
        ''' also have a non-Generic scenario kind, a non-Generic consumer kind and a non-blank
        ''' operation name. The entry count must first equal the number of enum values, so a missing
        ''' or extra row fails fast.
        ''' </summary>
        Private Shared Function ResolveCompleteSceneCoverage(entries As IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)) As Boolean
            If entries Is Nothing Then
                Return False
            End If

            Dim expectedScenes As Array = System.Enum.GetValues(GetType(DRAVOLIOPerformanceRuntimeProofSceneKind))
            If entries.Count <> expectedScenes.Length Then
                Return False
            End If

            Dim actualScenes As New HashSet(Of DRAVOLIOPerformanceRuntimeProofSceneKind)()
            For Each entry As DRAVOLIOPerformanceRuntimeProofBaselineEntry In entries
                If entry Is Nothing Then
                    Return False
                End If

                If entry.ScenarioKind = DRAVOLIOPerformanceScenarioKind.Generic Then
                    Return False
                End If

                If entry.ConsumerKind = DRAVOLIOPerformanceConsumerKind.Generic Then
                    Return False
                End If

                If String.IsNullOrWhiteSpace(entry.OperationName) Then
                    Return False
                End If

                ' HashSet.Add returns False for a scene kind already seen. With three enum values,
                ' three entries where two share a kind fail here.
                If Not actualScenes.Add(entry.SceneKind) Then
                    Return False
                End If
            Next

            ' Once counts are equal and kinds are distinct, this loop can only fail if some entry
            ' carries a scene-kind value outside the enum's declared values.
            For Each expectedScene As Object In expectedScenes
                If Not actualScenes.Contains(CType(expectedScene, DRAVOLIOPerformanceRuntimeProofSceneKind)) Then
                    Return False
                End If
            Next

            Return True
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofBaselineEvidence
        Private Sub New()
        End Sub

        ''' <summary>
        ''' With no declared contracts, only passing scenes get a synthesized NotRequired contract.
        ''' Every non-passing scene gets none and so counts as missing a remediation contract.
        ''' </summary>
        Friend Shared Function CreateFromProofReport(report As DRAVOLIOPerformanceRuntimeProofReport) As DRAVOLIOPerformanceRuntimeProofBaselineReport
            Return CreateFromProofReport(report, Nothing)
        End Function

        Friend Shared Function CreateFromProofReport(report As DRAVOLIOPerformanceRuntimeProofReport, remediationContracts As IEnumerable(Of DRAVOLIOPerformanceTargetedRemediationContract)) As DRAVOLIOPerformanceRuntimeProofBaselineReport
            If report Is Nothing Then
                Throw New ArgumentNullException(NameOf(report))
            End If

            Dim resolvedRemediations As List(Of DRAVOLIOPerformanceTargetedRemediationContract) = NormalizeRemediations(remediationContracts)
            Dim entries As New List(Of DRAVOLIOPerformanceRuntimeProofBaselineEntry)()
            For Each result As DRAVOLIOPerformanceRuntimeProofSceneResult In report.Results
                ' Skipped results produce no entry, so the baseline then has fewer rows than
                ' scenes and fails the coverage check.
                If result Is Nothing OrElse result.Scene Is Nothing Then
                    Continue For
                End If

                Dim verdict As DRAVOLIOPerformanceScenarioVerdict = ResolveVerdict(result)
                ' The scene result's message is passed unchanged into both the synthesized
                ' contract and the entry, which trims its own copy.
                Dim resolvedMessage As String = result.Message
                Dim remediationContract As DRAVOLIOPerformanceTargetedRemediationContract = ResolveRemediation(result.Scene, verdict, resolvedMessage, resolvedRemediations)
                entries.Add(New DRAVOLIOPerformanceRuntimeProofBaselineEntry(
                    result.Scene.Kind,
                    result.Scene.ScenarioKind,
                    result.Scene.ConsumerKind,
                    result.Scene.DisplayName,
                    result.Scene.OperationName,
                    verdict,
                    resolvedMessage,
                    remediationContract))
            Next

            Return New DRAVOLIOPerformanceRuntimeProofBaselineReport(entries)
        End Function

        ''' <summary>
        ''' Returns a fresh list with nulls removed. A null input gives an empty list, so later
        ''' lookups need no null checks.
        ''' </summary>
        Private Shared Function NormalizeRemediations(remediationContracts As IEnumerable(Of DRAVOLIOPerformanceTargetedRemediationContract)) As List(Of DRAVOLIOPerformanceTargetedRemediationContract)
            Dim resolved As New List(Of DRAVOLIOPerformanceTargetedRemediationContract)()
            If remediationContracts Is Nothing Then
                Return resolved
            End If

            For Each result As DRAVOLIOPerformanceTargetedRemediationContract In remediationContracts
                If result IsNot Nothing Then
                    resolved.Add(result)
                End If
            Next

            Return resolved
        End Function

        ''' <summary>
        ''' A scene that was never measured, or whose run recorded a non-empty error, counts as
        ''' Fail. Otherwise the harness verdict is used as is.
        ''' </summary>
        Private Shared Function ResolveVerdict(result As DRAVOLIOPerformanceRuntimeProofSceneResult) As DRAVOLIOPerformanceScenarioVerdict
            If result Is Nothing OrElse result.ScenarioResult Is Nothing Then
                Return DRAVOLIOPerformanceScenarioVerdict.Fail
            End If

            If result.ExecutionError.Length > 0 Then
                Return DRAVOLIOPerformanceScenarioVerdict.Fail
            End If

            Return result.ScenarioResult.Verdict
        End Function

        ''' <summary>
        ''' The first declared contract matching the scene's scenario and consumer kinds wins,
        ''' whatever the verdict, so list order decides between several matches. Without a match,
        ''' only a Pass gets a synthesized NotRequired contract, and any other verdict gets none.
        ''' </summary>
        Private Shared Function ResolveRemediation(scene As DRAVOLIOPerformanceRuntimeProofScene,
                                                   verdict As DRAVOLIOPerformanceScenarioVerdict,
                                                   message As String,
                                                   remediationContracts As IEnumerable(Of DRAVOLIOPerformanceTargetedRemediationContract)) As DRAVOLIOPerformanceTargetedRemediationContract
            If scene Is Nothing Then
                Return Nothing
            End If

            Dim declaredContract As DRAVOLIOPerformanceTargetedRemediationContract = Nothing
            If remediationContracts IsNot Nothing Then
                declaredContract = System.Linq.Enumerable.FirstOrDefault(remediationContracts, Function(contract) contract IsNot Nothing AndAlso contract.Matches(scene.ScenarioKind, scene.ConsumerKind))
            End If

            If declaredContract IsNot Nothing Then
                Return declaredContract
            End If

            If verdict = DRAVOLIOPerformanceScenarioVerdict.Pass Then
                Return DRAVOLIOPerformanceTargetedRemediationContract.NotRequired(scene.ScenarioKind, scene.ConsumerKind, message)
            End If

            Return Nothing
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofCommercialReadinessEvidence
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Copies every count and flag from the baseline report into the decision next to the
        ''' resolved status and summary. The decision repeats ReadyForCommercialBaseline as well as
        ''' the status.
        ''' </summary>
        Friend Shared Function CreateFromBaselineReport(report As DRAVOLIOPerformanceRuntimeProofBaselineReport) As DRAVOLIOPerformanceCommercialReadinessDecision
            If report Is Nothing Then
                Throw New ArgumentNullException(NameOf(report))
            End If

            Dim status As DRAVOLIOPerformanceCommercialReadinessStatus = ResolveStatus(report)
            Dim summary As String = ResolveSummary(report, status)
            Return New DRAVOLIOPerformanceCommercialReadinessDecision(
                status,
                report.SceneCount,
                report.PassedCount,
                report.WarningCount,
                report.FailedCount,
                report.TargetedRemediationRequiredCount,
                report.MissingRemediationContractCount,
                report.HasCompleteSceneCoverage,
                report.ReadyForCommercialBaseline,
                summary)
        End Function

        ''' <summary>
        ''' The order of checks matters. An empty report is IncompleteEvidence. Failures or missing
        ''' contracts block even when coverage is also incomplete. Coverage is only checked after
        ''' that. For example, five fully covered scenes with one Warning that has a complete
        ''' required contract give ReadyWithMonitoredRemediation. The same scenes with that contract
        ''' absent give BlockedByRegression.
        ''' </summary>
        Private Shared Function ResolveStatus(report As DRAVOLIOPerformanceRuntimeProofBaselineReport) As DRAVOLIOPerformanceCommercialReadinessStatus
            If report.SceneCount <= 0 Then
                Return DRAVOLIOPerformanceCommercialReadinessStatus.IncompleteEvidence
            End If

            If report.FailedCount > 0 OrElse report.MissingRemediationContractCount > 0 Then
                Return DRAVOLIOPerformanceCommercialReadinessStatus.BlockedByRegression
            End If

            If Not report.HasCompleteSceneCoverage Then
                Return DRAVOLIOPerformanceCommercialReadinessStatus.IncompleteEvidence
            End If

            If report.WarningCount > 0 OrElse report.TargetedRemediationRequiredCount > 0 Then
                Return DRAVOLIOPerformanceCommercialReadinessStatus.ReadyWithMonitoredRemediation
            End If

            Return DRAVOLIOPerformanceCommercialReadinessStatus.Ready
        End Function

        Private Shared Function ResolveSummary(report As DRAVOLIOPerformanceRuntimeProofBaselineReport,
                                               status As DRAVOLIOPerformanceCommercialReadinessStatus) As String
            ' The summary depends only on the status. Case Else handles IncompleteEvidence and any
            ' other status value.
            Select Case status
                Case DRAVOLIOPerformanceCommercialReadinessStatus.Ready
                    Return "All official performance proof scenes passed and the baseline evidence is commercially ready."
                Case DRAVOLIOPerformanceCommercialReadinessStatus.ReadyWithMonitoredRemediation
                    Return "The baseline is commercially ready with measured remediation decisions that remain under monitored governance."
                Case DRAVOLIOPerformanceCommercialReadinessStatus.BlockedByRegression
                    Return "Performance readiness is blocked by a failed proof row or by a missing measured remediation contract."
                Case Else
                    Return "Performance readiness is incomplete because the official proof-scene coverage is missing or incomplete."
            End Select
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofReleaseCertificationEvidence
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the readiness decision from the baseline report, then creates the manifest from
        ''' it under a fixed title. The manifest therefore reflects the same status rules as
        ''' CommercialReadinessEvidence.
        ''' </summary>
        Friend Shared Function CreateFromBaselineReport(report As DRAVOLIOPerformanceRuntimeProofBaselineReport) As DRAVOLIOPerformanceReleaseCertificationManifest
            If report Is Nothing Then
                Throw New ArgumentNullException(NameOf(report))
            End If

            Dim decision As DRAVOLIOPerformanceCommercialReadinessDecision = DRAVOLIOPerformanceRuntimeProofCommercialReadinessEvidence.CreateFromBaselineReport(report)
            Return DRAVOLIOPerformanceReleaseCertificationManifest.CreateFromDecision(decision, "Privarex UI Performance Release Certification")
        End Function
    End Class
End Namespace
