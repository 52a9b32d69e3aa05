' Checks a list of virtualization consumer bindings against fixed structural rules and turns each
' broken rule into an Error-severity readiness finding. It returns the bindings and findings
' together in an integration report. EvaluateCurrentConsumers feeds in the catalog's current
' consumers, while Evaluate accepts any list. The checks run in three ordered passes: per-binding
' checks that also collect ids, then composed consumers whose children are looked up in those ids,
' then the fixed set of required consumer ids. Apart from an empty input, which returns at once,
' evaluation never stops early, so one binding can contribute several findings.
Namespace Virtualization

    ''' <summary>
    ''' Guards current item/grid/tree/tile consumer readiness for larger migrations.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationIntegrationGate

        ''' <summary>
        ''' These are finding codes. InvalidBindingCode and InvalidComposedConsumerCode are each
        ''' used for several distinct messages.
        ''' </summary>
        Friend Const EmptyCatalogCode As String = "DRAVOLIOVirtualizationIntegration.EmptyCatalog"
        Friend Const DuplicateConsumerCode As String = "DRAVOLIOVirtualizationIntegration.DuplicateConsumer"
        Friend Const MissingRequiredConsumerCode As String = "DRAVOLIOVirtualizationIntegration.MissingRequiredConsumer"
        Friend Const InvalidBindingCode As String = "DRAVOLIOVirtualizationIntegration.InvalidBinding"
        Friend Const OwnershipLeakCode As String = "DRAVOLIOVirtualizationIntegration.OwnershipLeak"
        Friend Const InvalidExtentStrategyCode As String = "DRAVOLIOVirtualizationIntegration.InvalidExtentStrategy"
        Friend Const MissingAutoInvalidationCode As String = "DRAVOLIOVirtualizationIntegration.MissingAutoInvalidation"
        Friend Const InvalidComposedConsumerCode As String = "DRAVOLIOVirtualizationIntegration.InvalidComposedConsumer"

        ''' <summary>
        ''' Seven ids that must each appear among the evaluated bindings. They are matched by
        ''' ordinal, case-sensitive comparison against the collected ids.
        ''' </summary>
        Private Shared ReadOnly RequiredConsumerIds As IReadOnlyList(Of String) = New String() {
            "DRAVOLIOListBox",
            "DRAVOLIOListView",
            "DRAVOLIODataGrid",
            "DRAVOLIOTreeView",
            "DRAVOLIOTileBox",
            "DRAVOLIODropDownListFloatContent",
            "DRAVOLIOFileExplorerView"
        }

        ''' <summary>
        ''' The private constructor blocks instantiation, so the gate is used only through its
        ''' shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function EvaluateCurrentConsumers() As DRAVOLIOVirtualizationIntegrationReport
            Return Evaluate(DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers())
        End Function

        Friend Shared Function Evaluate(bindings As IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding)) As DRAVOLIOVirtualizationIntegrationReport
            ' Null input becomes empty and null bindings are dropped. This filtered array is also
            ' what the report receives.
            Dim items As DRAVOLIOVirtualizationConsumerBinding() = If(bindings, Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerBinding)()).
                Where(Function(binding) binding IsNot Nothing).
                ToArray()
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()

            ' An empty input produces only the EmptyCatalog finding. Returning here skips the
            ' seven MissingRequiredConsumer findings that would otherwise follow.
            If items.Length = 0 Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    EmptyCatalogCode,
                    "Current virtualization consumer catalog must not be empty.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return New DRAVOLIOVirtualizationIntegrationReport(items, findings)
            End If

            ' Ids from every binding, valid or not, are gathered here for the duplicate check and
            ' for both later passes.
            Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
            For Each binding As DRAVOLIOVirtualizationConsumerBinding In items
                If Not binding.IsStructurallyValid Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidBindingCode,
                        "Virtualization consumer binding is missing identity, type, or ownership facts.",
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' A null ConsumerType is skipped by this check. A structure, enum or interface
                ' type adds this finding.
                If binding.ConsumerType IsNot Nothing AndAlso Not binding.ConsumerType.IsClass Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidBindingCode,
                        "Virtualization consumer binding must reference a class type: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' If any of the three ownership flags is False, the binding gets a single
                ' OwnershipLeak finding.
                If Not binding.ScrollRemainsConsumerOwned OrElse
                   Not binding.LayoutRemainsConsumerOwned OrElse
                   Not binding.SelectionRemainsConsumerOwned Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        OwnershipLeakCode,
                        "Virtualization consumer binding leaks Scroll, Layout, or Selection ownership into the virtualization engine: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If Not binding.RequiresAutoInvalidationCoordinator OrElse
                   Not binding.RequiresConsumerBoundaryAudit Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        MissingAutoInvalidationCode,
                        "Virtualization consumer binding must require auto invalidation and boundary audit metadata: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' Catches enum fields holding a number that names no member, for example a Stage
                ' cast from 99.
                If Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationConsumerKind), binding.Kind) OrElse
                   Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationIntegrationStage), binding.Stage) OrElse
                   Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationAxis), binding.RecommendedAxis) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidBindingCode,
                        "Virtualization consumer binding contains an undefined kind, stage, or axis value: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), binding.ExtentStrategy) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidExtentStrategyCode,
                        "Virtualization consumer binding contains an undefined extent strategy value: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' HashSet.Add returns False on a repeat. The first binding with an id is accepted,
                ' and each later one adds a Duplicate finding.
                If Not ids.Add(binding.Id) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        DuplicateConsumerCode,
                        "Duplicate virtualization consumer id: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            ' This pass runs after the first loop, so a child listed after its composed parent is
            ' already in ids.
            For Each binding As DRAVOLIOVirtualizationConsumerBinding In items
                If binding.Stage <> DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer Then
                    Continue For
                End If

                ' Flags a binding whose Stage says composed while its own
                ' IsComposedSharedControllerConsumer is False.
                If Not binding.IsComposedSharedControllerConsumer Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidComposedConsumerCode,
                        "Composed virtualization consumer must consume through official child consumers: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                For Each childId As String In binding.ComposedThroughConsumerIds
                    ' A child id counts as cataloged even if that child binding drew its own
                    ' findings.
                    If ids.Contains(childId) Then
                        Continue For
                    End If

                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidComposedConsumerCode,
                        "Composed virtualization consumer depends on an uncataloged child consumer: " & binding.Id & " -> " & childId,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                Next
            Next

            ' Only presence is checked here. A required consumer with invalid facts still
            ' satisfies this step, though it keeps its earlier findings.
            For Each requiredId As String In RequiredConsumerIds
                If Not ids.Contains(requiredId) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        MissingRequiredConsumerCode,
                        "Missing virtualization consumer binding for current item surface: " & requiredId,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            Return New DRAVOLIOVirtualizationIntegrationReport(items, findings)
        End Function

    End Class

End Namespace
