Imports System.Collections.ObjectModel
Imports Privarex.UI.Performance

Namespace Verification
    ''' <summary>
    ''' Defines reproducible runtime proof scenes used by Performance and Optimization developer documentation.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofCatalog
        ''' <summary>
        ''' Only shared members are exposed, so the private constructor blocks instances.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates the stable runtime proof scene catalog in documentation order.
        ''' </summary>
        ''' <returns>Read-only proof scene list.</returns>
        Friend Shared Function CreateScenes() As IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofScene)
            ' The list order is the documentation order. Each call builds a new list behind a
            ' read-only wrapper.
            Return New ReadOnlyCollection(Of DRAVOLIOPerformanceRuntimeProofScene)(New List(Of DRAVOLIOPerformanceRuntimeProofScene) From {
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.TileBoxSelection,
                            DRAVOLIOPerformanceScenarioKind.TileBoxSelection,
                            "TileBox selection proof",
                            "PerformanceProof.TileBox.Selection",
                            DRAVOLIOPerformanceConsumerKind.TileBox,
                            "DRAVOLIOTileBox",
                            "tiles"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.TileBoxScroll,
                            DRAVOLIOPerformanceScenarioKind.TileBoxScroll,
                            "TileBox scroll proof",
                            "PerformanceProof.TileBox.Scroll",
                            DRAVOLIOPerformanceConsumerKind.TileBox,
                            "DRAVOLIOTileBox",
                            "tiles"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.DropDownOpen,
                            DRAVOLIOPerformanceScenarioKind.DropDownOpen,
                            "DropDown open proof",
                            "PerformanceProof.DropDown.Open",
                            DRAVOLIOPerformanceConsumerKind.DropDownList,
                            "DRAVOLIOTextInputs",
                            "inputs"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.ComboBoxScroll,
                            DRAVOLIOPerformanceScenarioKind.ComboBoxScroll,
                            "ComboBox scroll proof",
                            "PerformanceProof.ComboBox.Scroll",
                            DRAVOLIOPerformanceConsumerKind.ComboBox,
                            "DRAVOLIOTextInputs",
                            "inputs"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.DataGridScroll,
                            DRAVOLIOPerformanceScenarioKind.DataGridScroll,
                            "DataGrid scroll proof",
                            "PerformanceProof.DataGrid.Scroll",
                            DRAVOLIOPerformanceConsumerKind.DataGrid,
                            "DRAVOLIODataGrid",
                            "large-virtualized"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.TextInputTyping,
                            DRAVOLIOPerformanceScenarioKind.TextInputTyping,
                            "TextInput typing proof",
                            "PerformanceProof.TextInput.Typing",
                            DRAVOLIOPerformanceConsumerKind.TextInput,
                            "DRAVOLIOTextInputs",
                            "inputs"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.FileExplorerLoad,
                            DRAVOLIOPerformanceScenarioKind.FileExplorerLoad,
                            "FileExplorer load proof",
                            "PerformanceProof.FileExplorer.Load",
                            DRAVOLIOPerformanceConsumerKind.FileExplorer,
                            "DRAVOLIOFileExplorer",
                            "details"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.VirtualizationJump,
                            DRAVOLIOPerformanceScenarioKind.VirtualizationJump,
                            "Virtualization jump proof",
                            "PerformanceProof.Virtualization.Jump",
                            DRAVOLIOPerformanceConsumerKind.VirtualizationConsumer,
                            "DRAVOLIOListView",
                            "details"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.TopBarMenuMorph,
                            DRAVOLIOPerformanceScenarioKind.TopBarMenuMorph,
                            "TopBar menu morph proof",
                            "PerformanceProof.TopBar.MenuMorph",
                            DRAVOLIOPerformanceConsumerKind.TopBar,
                            "DRAVOLIOTopBar",
                            "standard"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.MotionTransition,
                            DRAVOLIOPerformanceScenarioKind.MotionTransition,
                            "Motion transition proof",
                            "PerformanceProof.Motion.Transition",
                            DRAVOLIOPerformanceConsumerKind.MotionConsumer,
                            "DRAVOLIOTopBar",
                            "standard"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.MotionMultipleConsumers,
                            DRAVOLIOPerformanceScenarioKind.MotionTransition,
                            "Motion multiple-consumer proof",
                            "PerformanceProof.Motion.MultipleConsumers",
                            DRAVOLIOPerformanceConsumerKind.MotionConsumer,
                            "DRAVOLIOProductSystems",
                            "motion-full"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.MotionReducedMotion,
                            DRAVOLIOPerformanceScenarioKind.MotionTransition,
                            "Motion reduced-mode proof",
                            "PerformanceProof.Motion.ReducedMotion",
                            DRAVOLIOPerformanceConsumerKind.MotionConsumer,
                            "DRAVOLIOProductSystems",
                            "motion-reduced"),
                CreateScene(DRAVOLIOPerformanceRuntimeProofSceneKind.MotionFloatContent,
                            DRAVOLIOPerformanceScenarioKind.MotionTransition,
                            "Motion float-content proof",
                            "PerformanceProof.Motion.FloatContent",
                            DRAVOLIOPerformanceConsumerKind.MotionConsumer,
                            "DRAVOLIOProductSystems",
                            "motion-float-content")
            })
        End Function

        ''' <summary>
        ''' Pairs the given scene metadata with the render scenario found for its component and
        ''' state keys.
        ''' </summary>
        Private Shared Function CreateScene(kind As DRAVOLIOPerformanceRuntimeProofSceneKind,
                                            scenarioKind As DRAVOLIOPerformanceScenarioKind,
                                            displayName As String,
                                            operationName As String,
                                            consumerKind As DRAVOLIOPerformanceConsumerKind,
                                            componentKey As String,
                                            stateKey As String) As DRAVOLIOPerformanceRuntimeProofScene
            ' FindRenderScenario runs before the scene constructor, so a key pair with no
            ' registered scenario throws InvalidOperationException and CreateScenes fails as a
            ' whole rather than returning a partial list. Scenes may share a key pair. For
            ' example, TileBoxSelection and TileBoxScroll both pass "DRAVOLIOTileBox" and "tiles",
            ' so both get the first scenario that matches that pair. The scene kind and the
            ' scenario kind are passed separately, so the three motion scenes that share the
            ' MotionTransition scenario kind stay distinct scenes through their own kinds and
            ' state keys.
            Return New DRAVOLIOPerformanceRuntimeProofScene(kind,
                                                       scenarioKind,
                                                       displayName,
                                                       operationName,
                                                       consumerKind,
                                                       FindRenderScenario(componentKey, stateKey))
        End Function

        ''' <summary>
        ''' Both keys are trimmed and compared case-insensitively. The first match in catalog order
        ''' wins.
        ''' </summary>
        Private Shared Function FindRenderScenario(componentKey As String,
                                                   stateKey As String) As DRAVOLIORenderVerificationScenario
            ' The catalog keys are compared without trimming, so a catalog key with surrounding
            ' spaces never matches.
            Dim expectedComponentKey As String = If(componentKey, String.Empty).Trim()
            ' Because null keys become empty strings, the expected values are never Nothing. A
            ' catalog scenario whose own ComponentKey or StateKey is Nothing therefore never
            ' matches, since String.Equals returns False when exactly one side is Nothing.
            Dim expectedStateKey As String = If(stateKey, String.Empty).Trim()

            ' Showcase targets are rebuilt on each lookup, once per scene in CreateScenes. The
            ' scenarios come back without a theme scope.
            For Each target As DRAVOLIORenderVerificationTarget In DRAVOLIORenderVerificationTargetCatalog.CreateShowcaseTargets()
                ' Null entries in the showcase target list are skipped instead of dereferenced, so
                ' one null target does not end the search early.
                If target Is Nothing Then
                    Continue For
                End If

                ' The nested loops search targets in catalog order and then each target's
                ' scenarios in list order. "First match" means the first scenario in that
                ' flattened order. Null entries in a target's scenario list are handled by the
                ' check below, not here.
                For Each scenario As DRAVOLIORenderVerificationScenario In target.Scenarios
                    ' The null check comes first and AndAlso short-circuits, so a null scenario
                    ' never reaches the key comparisons. Both keys must match. For example, a
                    ' componentKey of " DRAVOLIOTileBox " is trimmed to "DRAVOLIOTileBox". It then
                    ' matches a scenario with ComponentKey "dravoliotilebox" and StateKey "TILES",
                    ' because OrdinalIgnoreCase ignores case but still requires the same
                    ' characters.
                    If scenario IsNot Nothing AndAlso
                       String.Equals(scenario.ComponentKey, expectedComponentKey, StringComparison.OrdinalIgnoreCase) AndAlso
                       String.Equals(scenario.StateKey, expectedStateKey, StringComparison.OrdinalIgnoreCase) Then
                        ' Returning here leaves both loops at once, so any later scenario with the
                        ' same component and state keys is never examined. Reaching the end of
                        ' both loops without a return is the only path to the exception below.
                        Return scenario
                    End If
                Next
            Next

            ' A missing pair is an error rather than a null result, because the scene constructor
            ' rejects a null render scenario.
            Throw New InvalidOperationException(
                "No Render Verification scenario is registered for performance proof component '" &
                expectedComponentKey &
                "' and state '" &
                expectedStateKey &
                "'.")
        End Function
    End Class
End Namespace
