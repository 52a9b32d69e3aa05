' Checks a catalog of large-data windowing bindings and builds a report of Error findings plus the
' ids whose proof passed. EvaluateCurrentSurfaces hands the current catalog to Evaluate. Evaluate
' runs in two passes. The first checks each binding's structure, its ownership flags and duplicate
' ids, then checks that every required id appears. The second proves each binding:
' shared-controller bindings are proved by the consumer behavior report, and domain-specific
' bindings are proved by running their own proof. Findings and proved ids collect in local lists
' that go straight into the report, which decides readiness from them.
Imports Privarex.UI.Diagnostics

Namespace Virtualization
''' <summary>
''' Evaluates exact large-data/windowing coverage for current DRAVOLIO surfaces.
''' </summary>
Friend NotInheritable Class DRAVOLIOLargeDataWindowingGate

    Friend Const RequiredSharedControllerSurfaceCount As Integer = 7
    Friend Const RequiredDomainSpecificWindowingSurfaceCount As Integer = 5
    Friend Const EmptyCatalogCode As String = "DRAVOLIOLargeDataWindowing.EmptyCatalog"
    Friend Const DuplicateSurfaceCode As String = "DRAVOLIOLargeDataWindowing.DuplicateSurface"
    Friend Const MissingRequiredSurfaceCode As String = "DRAVOLIOLargeDataWindowing.MissingRequiredSurface"
    Friend Const InvalidBindingCode As String = "DRAVOLIOLargeDataWindowing.InvalidBinding"
    Friend Const ProofFailedCode As String = "DRAVOLIOLargeDataWindowing.ProofFailed"

    ''' <summary>
    ''' Ids the catalog must contain, compared ordinally and case-sensitively against untrimmed
    ''' binding ids; the list holds twelve entries.
    ''' </summary>
    Private Shared ReadOnly RequiredSurfaceIds As IReadOnlyList(Of String) =
        New String() _
            {
                "DRAVOLIOListBox",
                "DRAVOLIOListView",
                "DRAVOLIODataGrid",
                "DRAVOLIOTreeView",
                "DRAVOLIOTileBox",
                "DRAVOLIODropDownListFloatContent",
                "DRAVOLIOFileExplorerView",
                "DRAVOLIOTreeGrid",
                "DRAVOLIOPivotTable",
                "DRAVOLIOKanbanBoard",
                "DRAVOLIOAgendaView",
                "DRAVOLIODashboardGrid"
            }

    ''' <summary>
    ''' The constructor is private, so the type is used only through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Evaluates the large-data/windowing catalog against compiled DRAVOLIO surfaces.
    ''' </summary>
    Friend Shared Function EvaluateCurrentSurfaces(consumerBehaviorReport As DRAVOLIOVirtualizationConsumerBehaviorReport) As DRAVOLIOLargeDataWindowingReport
        Return Evaluate(DRAVOLIOLargeDataWindowingCatalog.GetCurrentWindowedSurfaces(), consumerBehaviorReport)
    End Function

    ''' <summary>
    ''' Evaluates a catalog slice for structural and proof coverage.
    ''' </summary>
    Friend Shared Function Evaluate(bindings As IEnumerable(Of DRAVOLIOLargeDataWindowingBinding),
                                    consumerBehaviorReport As DRAVOLIOVirtualizationConsumerBehaviorReport) As DRAVOLIOLargeDataWindowingReport
        ' A null sequence counts as empty and null entries are dropped, so the later loops never
        ' see Nothing.
        Dim catalog As DRAVOLIOLargeDataWindowingBinding() =
            If(bindings, Enumerable.Empty(Of DRAVOLIOLargeDataWindowingBinding)()) _
            .Where(Function(binding) binding IsNot Nothing) _
            .ToArray()
        Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()
        Dim proved As New List(Of String)()

        ' With an empty catalog the method returns at once with one Error finding, so no
        ' missing-required findings are added; the report then holds zero bindings and is not
        ' ready.
        If catalog.Length = 0 Then
            findings.Add(New DRAVOLIOVirtualizationReadinessFinding(EmptyCatalogCode,
                                                               "Large-data/windowing catalog must not be empty.",
                                                               DRAVOLIOVirtualizationFindingSeverity.Error))
            Return New DRAVOLIOLargeDataWindowingReport(catalog, findings, proved)
        End If

        Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
        ' The checks in this loop are independent, so one binding can collect several
        ' InvalidBinding findings. A structurally bad binding still goes on to the proof pass
        ' below.
        For Each binding As DRAVOLIOLargeDataWindowingBinding In catalog
            If Not binding.IsStructurallyValid Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidBindingCode,
                                                                   "Large-data/windowing binding is missing identity, type, ownership facts, or proof route: " & binding.Id,
                                                                   DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' The class-type rule applies only when a type is present.
            If binding.SurfaceType IsNot Nothing AndAlso Not binding.SurfaceType.IsClass Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidBindingCode,
                                                                   "Large-data/windowing binding must reference a class type: " & binding.Id,
                                                                   DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            If Not binding.SourceProjectionRemainsSurfaceOwned OrElse
               Not binding.LayoutRemainsSurfaceOwned OrElse
               Not binding.InputRemainsSurfaceOwned Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidBindingCode,
                                                                   "Large-data/windowing binding leaks source projection, layout, or input ownership out of the surface: " & binding.Id,
                                                                   DRAVOLIOVirtualizationFindingSeverity.Error))
            End If

            ' HashSet.Add returns False for an id already seen. Each extra copy therefore adds its
            ' own Duplicate finding, and the first copy still counts toward the required-id check.
            If Not seen.Add(binding.Id) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(DuplicateSurfaceCode,
                                                                   "Duplicate large-data/windowing surface id: " & binding.Id,
                                                                   DRAVOLIOVirtualizationFindingSeverity.Error))
            End If
        Next

        For Each requiredId As String In RequiredSurfaceIds
            If Not seen.Contains(requiredId) Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(MissingRequiredSurfaceCode,
                                                                   "Missing large-data/windowing binding for current surface: " & requiredId,
                                                                   DRAVOLIOVirtualizationFindingSeverity.Error))
            End If
        Next

        ' Starting from an empty list means the Contains test below works when the report or its
        ' id list is Nothing; a missing report fails every shared-controller binding.
        Dim consumerProved As IReadOnlyList(Of String) = Array.Empty(Of String)()
        If consumerBehaviorReport IsNot Nothing AndAlso consumerBehaviorReport.ProvedConsumerIds IsNot Nothing Then
            consumerProved = consumerBehaviorReport.ProvedConsumerIds
        End If

        For Each binding As DRAVOLIOLargeDataWindowingBinding In catalog
            If binding.IsSharedControllerSurface Then
                ' A shared-controller binding passes only if the consumer report is ready and
                ' lists its exact id. If that report is not ready, every shared-controller binding
                ' fails, even ones it lists.
                If consumerBehaviorReport IsNot Nothing AndAlso
                   consumerBehaviorReport.IsReady AndAlso
                   consumerProved.Contains(binding.Id) Then
                    AddProved(proved, binding.Id)
                Else
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ProofFailedCode,
                                                                       "Shared-controller large-data surface is not covered by consumer behavior proof: " & binding.Id,
                                                                       DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
                ' Skipping ahead means a binding flagged as both kinds is judged only by the
                ' consumer proof, and its own proof never runs.
                Continue For
            End If

            If binding.IsDomainSpecificWindowingSurface Then
                Dim proofResult As Boolean = False
                Try
                    proofResult = binding.ExecuteProof()
                Catch ex As Exception
                    ' If the proof throws, proofResult stays False. The binding then gets two
                    ' ProofFailed findings: one naming the exception type and one naming the
                    ' proof.
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOLargeDataWindowingGate." & binding.Id)
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ProofFailedCode,
                                                                       "Domain-specific windowing proof threw for " & binding.Id & ": " & ex.GetType().Name,
                                                                       DRAVOLIOVirtualizationFindingSeverity.Error))
                End Try

                ' Example: twelve valid, unique bindings where one domain proof returns False give
                ' 11 proved ids and one Error finding, so the report is not ready.
                If proofResult Then
                    AddProved(proved, binding.Id)
                Else
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(ProofFailedCode,
                                                                       "Domain-specific windowing proof failed for " & binding.Id & " via " & binding.ProofName & ".",
                                                                       DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
                Continue For
            End If

            ' A binding with neither flag is never added to proved, so the report cannot become
            ' ready while it is present.
            findings.Add(New DRAVOLIOVirtualizationReadinessFinding(InvalidBindingCode,
                                                               "Large-data/windowing binding is neither shared-controller nor domain-specific: " & binding.Id,
                                                               DRAVOLIOVirtualizationFindingSeverity.Error))
        Next

        ' The report filters the bindings and findings again and normalizes the proved ids, so
        ' passing the local lists in directly is enough.
        Return New DRAVOLIOLargeDataWindowingReport(catalog, findings, proved)
    End Function

    ''' <summary>
    ''' Ids are trimmed and stored once each, in the order they were proved, and blank ids are
    ''' ignored. Duplicate bindings therefore add only one proved id between them.
    ''' </summary>
    Private Shared Sub AddProved(provedSurfaceIds As List(Of String), id As String)
        Dim trimmed As String = If(id, String.Empty).Trim()
        If trimmed.Length <> 0 AndAlso Not provedSurfaceIds.Contains(trimmed) Then
            provedSurfaceIds.Add(trimmed)
        End If
    End Sub

End Class
End Namespace
