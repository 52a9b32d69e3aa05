' Records, for each product control, whether a public data adapter exists or is required and
' whether that holds back production promotion. Each policy record holds a component id, an
' exposure status and evidence flags. From these it derives whether its policy is ready and
' whether it blocks promotion. The manifest is built only through CreateDefault, which registers
' eight controls as not needing a public adapter. It offers case-insensitive lookup by id and a
' coverage check that exactly the expected eight controls are present.
Namespace Quality
    ''' <summary>
    ''' Immutable after construction; strings are trimmed and null becomes empty, so the length
    ''' checks below never see null.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPublicAdapterPolicyRecord
        Friend Sub New(componentId As String,
                       displayName As String,
                       exposureStatus As DRAVOLIOPublicAdapterExposureStatus,
                       hasInternalProjectionPath As Boolean,
                       hasPublicAdapterContract As Boolean,
                       requiresPublicAdapterForProduction As Boolean,
                       hasWriteBackContract As Boolean,
                       hasValidationPipeline As Boolean,
                       hasBatchUpdatePolicy As Boolean,
                       hasAdapterDocsAndSamples As Boolean,
                       hasMeasuredAdapterStressProof As Boolean,
                       blockerSummary As String)
            _ComponentId = If(componentId, String.Empty).Trim()
            _DisplayName = If(displayName, String.Empty).Trim()
            _ExposureStatus = exposureStatus
            _HasInternalProjectionPath = hasInternalProjectionPath
            _HasPublicAdapterContract = hasPublicAdapterContract
            _RequiresPublicAdapterForProduction = requiresPublicAdapterForProduction
            _HasWriteBackContract = hasWriteBackContract
            _HasValidationPipeline = hasValidationPipeline
            _HasBatchUpdatePolicy = hasBatchUpdatePolicy
            _HasAdapterDocsAndSamples = hasAdapterDocsAndSamples
            _HasMeasuredAdapterStressProof = hasMeasuredAdapterStressProof
            _BlockerSummary = If(blockerSummary, String.Empty).Trim()
        End Sub

        Friend ReadOnly Property ComponentId As String

        Friend ReadOnly Property DisplayName As String

        Friend ReadOnly Property ExposureStatus As DRAVOLIOPublicAdapterExposureStatus

        Friend ReadOnly Property HasInternalProjectionPath As Boolean

        Friend ReadOnly Property HasPublicAdapterContract As Boolean

        Friend ReadOnly Property RequiresPublicAdapterForProduction As Boolean

        Friend ReadOnly Property HasWriteBackContract As Boolean

        Friend ReadOnly Property HasValidationPipeline As Boolean

        Friend ReadOnly Property HasBatchUpdatePolicy As Boolean

        Friend ReadOnly Property HasAdapterDocsAndSamples As Boolean

        Friend ReadOnly Property HasMeasuredAdapterStressProof As Boolean

        Friend ReadOnly Property BlockerSummary As String

        ''' <summary>
        ''' Enum.IsDefined rejects an exposure value cast from an integer outside the enumeration,
        ''' so such a record is invalid even with a non-empty id and name.
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                Return ComponentId.Length > 0 AndAlso
                       DisplayName.Length > 0 AndAlso
                       [Enum].IsDefined(GetType(DRAVOLIOPublicAdapterExposureStatus), ExposureStatus)
            End Get
        End Property

        ''' <summary>
        ''' Each exposure status has its own readiness rule, and any other value is not ready.
        ''' NotApplicable is always ready. FriendOnlyPrototype needs an internal projection path, no
        ''' public contract and a blocker. PublicContractApproved needs all six contract and proof
        ''' flags. PublicCandidateBlocked needs a blocker and no public contract. Example: a record
        ''' from CreateFriendOnlyDataAdapterRecord with a non-empty blocker is ready, but the same
        ''' record with an empty blocker is not.
        ''' </summary>
        Friend ReadOnly Property IsPublicAdapterPolicyReady As Boolean
            Get
                If ExposureStatus = DRAVOLIOPublicAdapterExposureStatus.NotApplicable Then
                    Return True
                End If

                If ExposureStatus = DRAVOLIOPublicAdapterExposureStatus.FriendOnlyPrototype Then
                    Return HasInternalProjectionPath AndAlso
                           Not HasPublicAdapterContract AndAlso
                           BlockerSummary.Length > 0
                End If

                If ExposureStatus = DRAVOLIOPublicAdapterExposureStatus.PublicContractApproved Then
                    Return HasPublicAdapterContract AndAlso
                           HasWriteBackContract AndAlso
                           HasValidationPipeline AndAlso
                           HasBatchUpdatePolicy AndAlso
                           HasAdapterDocsAndSamples AndAlso
                           HasMeasuredAdapterStressProof
                End If

                If ExposureStatus = DRAVOLIOPublicAdapterExposureStatus.PublicCandidateBlocked Then
                    Return BlockerSummary.Length > 0 AndAlso
                           Not HasPublicAdapterContract
                End If

                Return False
            End Get
        End Property

        ''' <summary>
        ''' Only records that require a public adapter can block, and approved exposure lifts the
        ''' block. Example: the friend-only data adapter record requires one and is
        ''' FriendOnlyPrototype, so it blocks; every default record has the requirement off, so none
        ''' blocks.
        ''' </summary>
        Friend ReadOnly Property BlocksProductionPromotion As Boolean
            Get
                Return RequiresPublicAdapterForProduction AndAlso
                       ExposureStatus <> DRAVOLIOPublicAdapterExposureStatus.PublicContractApproved
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Instances come only from CreateDefault because the constructor is private.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPublicAdapterPolicyManifest
        ''' <summary>
        ''' Matches the number of controls CreateDefault registers;
        ''' HasExpectedProductControlCoverage requires exactly this many records.
        ''' </summary>
        Private Const ExpectedProductControlCount As Integer = 8

        ''' <summary>
        ''' Null records are skipped and the rest copied into an array, so later changes to the
        ''' caller's sequence do not alter the manifest.
        ''' </summary>
        Private Sub New(records As IEnumerable(Of DRAVOLIOPublicAdapterPolicyRecord))
            Dim collected As New List(Of DRAVOLIOPublicAdapterPolicyRecord)

            If records IsNot Nothing Then
                For Each record As DRAVOLIOPublicAdapterPolicyRecord In records
                    If record IsNot Nothing Then
                        collected.Add(record)
                    End If
                Next
            End If

            _records = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOPublicAdapterPolicyRecord)(collected.ToArray())
        End Sub

        Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOPublicAdapterPolicyRecord)
            Get
                Return _records
            End Get
        End Property

        Friend ReadOnly Property Count As Integer
            Get
                Return _records.Count
            End Get
        End Property

        ''' <summary>
        ''' Both the exact count and every id must hold. Adding a ninth record makes this False even
        ''' if all eight ids exist. Eight records with one id repeated also fail, because one
        ''' expected id is then missing.
        ''' </summary>
        Friend ReadOnly Property HasExpectedProductControlCoverage As Boolean
            Get
                Return Count = ExpectedProductControlCount AndAlso
                       FindById("treegrid") IsNot Nothing AndAlso
                       FindById("pivottable") IsNot Nothing AndAlso
                       FindById("kanban") IsNot Nothing AndAlso
                       FindById("agenda") IsNot Nothing AndAlso
                       FindById("dashboardgrid") IsNot Nothing AndAlso
                       FindById("masterdetail") IsNot Nothing AndAlso
                       FindById("applayout") IsNot Nothing AndAlso
                       FindById("splitview") IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Trims the requested id and compares case-insensitively, so " TreeGrid " finds
        ''' "treegrid"; returns the first match, or Nothing for a blank id or no match.
        ''' </summary>
        Friend Function FindById(componentId As String) As DRAVOLIOPublicAdapterPolicyRecord
            Dim key As String = If(componentId, String.Empty).Trim()
            If key.Length = 0 Then
                Return Nothing
            End If

            For Each record As DRAVOLIOPublicAdapterPolicyRecord In _records
                If record IsNot Nothing AndAlso String.Equals(record.ComponentId, key, StringComparison.OrdinalIgnoreCase) Then
                    Return record
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Every record here comes from CreateNoPublicAdapterRequiredRecord, so each reports
        ''' IsPublicAdapterPolicyReady as True, none blocks production promotion, and the coverage
        ''' check passes for this manifest.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOPublicAdapterPolicyManifest
            Dim records As New List(Of DRAVOLIOPublicAdapterPolicyRecord)

            records.Add(CreateNoPublicAdapterRequiredRecord(
                "treegrid",
                "TreeGrid",
                "TreeGrid is promoted as a public visual hierarchy-with-columns control. Its production boundary is the public AddTreeGrid surface plus public row/column/selection/editing members; Friend-only source projection, source write-back, incremental delta handling, and stress proofs remain internal, and no public external provider/database adapter is required for ProductionReady promotion."))

            records.Add(CreateNoPublicAdapterRequiredRecord(
                "pivottable",
                "PivotTable",
                "PivotTable is promoted as a public visual cross-tab summary control. Its production boundary is the public AddPivotTable/manual row-column-cell surface plus Friend-only pivot source projection, grouping policy, drilldown/export snapshot, and in-memory export writer proof; no public external provider/database/OLAP/Excel adapter is required for ProductionReady promotion."))

            records.Add(CreateNoPublicAdapterRequiredRecord(
                "kanban",
                "KanbanBoard",
                "KanbanBoard is promoted as a public visual workflow-board control. Its production boundary is the public AddKanbanBoard surface plus public column/card/snapshot/reorder members; Friend-only source projection, drop-rule diagnostics, source-detach write-back proof, and stress gates remain internal, and no public provider/database/write-back adapter is required for ProductionReady promotion."))

            records.Add(CreateNoPublicAdapterRequiredRecord(
                "agenda",
                "AgendaView",
                "AgendaView is promoted as a public visual agenda/range surface. Its production boundary is the public AddAgendaView/manual event surface plus Friend-only source projection, recurrence/time-zone visual boundary proof, event move/resize contract proof, and bounded range-window evidence; no public external calendar provider, recurrence engine, booking database, scheduler engine, reminder transport, or write-back adapter is required for ProductionReady promotion."))

            records.Add(CreateNoPublicAdapterRequiredRecord(
                "dashboardgrid",
                "DashboardGrid",
                "DashboardGrid is a visual dashboard/widget layout and hosting control. Its production boundary is the public AddDashboardGrid surface plus public layout snapshot/reorder/resize members; Friend-only provider refresh/adoption proofs remain internal and no public provider/write-back adapter is required for ProductionReady promotion."))

            records.Add(CreateNoPublicAdapterRequiredRecord(
                "masterdetail",
                "MasterDetailView",
                "MasterDetailView is promoted as a visual/source-projection master/detail control. Its production boundary is the public AddMasterDetailView surface plus public manual item and snapshot members; Friend-only source projection and routing-adapter proofs remain internal, and no public external write-back/routing adapter is required for ProductionReady promotion."))

            records.Add(CreateNoPublicAdapterRequiredRecord(
                "applayout",
                "AppLayout",
                "AppLayout is a visual application-slot layout control. Its production boundary is the public AddAppLayout surface plus public layout snapshot members; Friend-only slot-host adoption proof remains internal and no public data/provider adapter is required for ProductionReady promotion."))

            records.Add(CreateNoPublicAdapterRequiredRecord(
                "splitview",
                "SplitView",
                "SplitView is a visual hosting/layout control. Its production boundary is the public AddSplitView surface plus public pane state/snapshot members; Friend-only pane-host adoption proof remains internal and no public data/provider adapter is required for ProductionReady promotion."))

            Return New DRAVOLIOPublicAdapterPolicyManifest(records)
        End Function

        ''' <summary>
        ''' Builds a FriendOnlyPrototype record with an internal projection path and the production
        ''' requirement set, but with no public contract or proof flags. It is therefore ready only
        ''' when the blocker summary is non-empty, and it always blocks production promotion.
        ''' </summary>
        Private Shared Function CreateFriendOnlyDataAdapterRecord(componentId As String,
                                                                  displayName As String,
                                                                  blockerSummary As String) As DRAVOLIOPublicAdapterPolicyRecord
            Return New DRAVOLIOPublicAdapterPolicyRecord(
                componentId,
                displayName,
                DRAVOLIOPublicAdapterExposureStatus.FriendOnlyPrototype,
                True,
                False,
                True,
                False,
                False,
                False,
                False,
                False,
                blockerSummary)
        End Function

        ''' <summary>
        ''' The boundary summary goes into the BlockerSummary slot; with NotApplicable exposure and
        ''' no production requirement, that text affects neither readiness nor blocking.
        ''' </summary>
        Private Shared Function CreateNoPublicAdapterRequiredRecord(componentId As String,
                                                                    displayName As String,
                                                                    boundarySummary As String) As DRAVOLIOPublicAdapterPolicyRecord
            Return New DRAVOLIOPublicAdapterPolicyRecord(
                componentId,
                displayName,
                DRAVOLIOPublicAdapterExposureStatus.NotApplicable,
                True,
                False,
                False,
                False,
                False,
                False,
                False,
                False,
                boundarySummary)
        End Function

        Private ReadOnly _records As IReadOnlyList(Of DRAVOLIOPublicAdapterPolicyRecord)
    End Class
End Namespace
