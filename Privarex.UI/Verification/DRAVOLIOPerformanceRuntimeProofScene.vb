' Describes, records and tallies page-level performance proof runs. A scene pairs performance
' scenario and consumer kinds with a render-verification scenario. A scene result wraps one scene
' together with the scenario result it produced and any execution error text, and turns them into
' pass, fail, warning and message values. A report copies a set of scene results and counts them
' once, at construction. None of these types has a member that changes its state after the
' constructor returns.
Namespace Verification
    ''' <summary>
    ''' Represents one reproducible runtime proof scene for page-level performance execution.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofScene
        ''' <summary>
        ''' The constructor is the only code that writes these fields, so a scene's values are fixed
        ''' once it is built.
        ''' </summary>
        Private _Kind As DRAVOLIOPerformanceRuntimeProofSceneKind
        Private _ScenarioKind As Privarex.UI.Performance.DRAVOLIOPerformanceScenarioKind
        Private _DisplayName As String
        Private _OperationName As String
        Private _ConsumerKind As Privarex.UI.Performance.DRAVOLIOPerformanceConsumerKind
        Private _RenderScenario As DRAVOLIORenderVerificationScenario

        Friend Sub New(kind As DRAVOLIOPerformanceRuntimeProofSceneKind,
                       scenarioKind As Privarex.UI.Performance.DRAVOLIOPerformanceScenarioKind,
                       displayName As String,
                       operationName As String,
                       consumerKind As Privarex.UI.Performance.DRAVOLIOPerformanceConsumerKind,
                       renderScenario As DRAVOLIORenderVerificationScenario)
            ' Only the render scenario is rejected when null. The other arguments are value kinds
            ' or strings, and null strings are normalized below.
            If renderScenario Is Nothing Then
                Throw New ArgumentNullException(NameOf(renderScenario))
            End If

            _Kind = kind
            _ScenarioKind = scenarioKind
            ' A null name becomes empty and padding is trimmed: " Load " is stored as "Load", and
            ' a whitespace-only name becomes empty, which IsValid then rejects.
            _DisplayName = If(displayName, String.Empty).Trim()
            _OperationName = If(operationName, String.Empty).Trim()
            _ConsumerKind = consumerKind
            _RenderScenario = renderScenario
        End Sub

        Friend ReadOnly Property Kind As DRAVOLIOPerformanceRuntimeProofSceneKind
            Get
                Return _Kind
            End Get
        End Property

        Friend ReadOnly Property ScenarioKind As Privarex.UI.Performance.DRAVOLIOPerformanceScenarioKind
            Get
                Return _ScenarioKind
            End Get
        End Property

        Friend ReadOnly Property DisplayName As String
            Get
                Return _DisplayName
            End Get
        End Property

        Friend ReadOnly Property OperationName As String
            Get
                Return _OperationName
            End Get
        End Property

        Friend ReadOnly Property ConsumerKind As Privarex.UI.Performance.DRAVOLIOPerformanceConsumerKind
            Get
                Return _ConsumerKind
            End Get
        End Property

        Friend ReadOnly Property RenderScenario As DRAVOLIORenderVerificationScenario
            Get
                Return _RenderScenario
            End Get
        End Property

        ''' <summary>
        ''' A scene is valid only when both trimmed names are non-blank and the render scenario
        ''' reports itself valid.
        ''' </summary>
        Friend ReadOnly Property IsValid As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(DisplayName) AndAlso
                       Not String.IsNullOrWhiteSpace(OperationName) AndAlso
                       RenderScenario IsNot Nothing AndAlso
                       RenderScenario.IsValid
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Represents the result normalization needed by page-level runtime proof reports.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofSceneResult
        Private _Scene As DRAVOLIOPerformanceRuntimeProofScene
        Private _ScenarioResult As Privarex.UI.Performance.DRAVOLIOPerformanceScenarioResult
        Private _ExecutionError As String

        Friend Sub New(scene As DRAVOLIOPerformanceRuntimeProofScene,
                       scenarioResult As Privarex.UI.Performance.DRAVOLIOPerformanceScenarioResult,
                       executionError As String)
            If scene Is Nothing Then
                Throw New ArgumentNullException(NameOf(scene))
            End If

            _Scene = scene
            _ScenarioResult = scenarioResult
            ' A null error is stored as empty, so Passed, HasWarning and Message can test Length
            ' directly. The text is not trimmed, so an error of " " still counts as an error.
            _ExecutionError = If(executionError, String.Empty)
        End Sub

        Friend ReadOnly Property Scene As DRAVOLIOPerformanceRuntimeProofScene
            Get
                Return _Scene
            End Get
        End Property

        Friend ReadOnly Property ScenarioResult As Privarex.UI.Performance.DRAVOLIOPerformanceScenarioResult
            Get
                Return _ScenarioResult
            End Get
        End Property

        Friend ReadOnly Property ExecutionError As String
            Get
                Return _ExecutionError
            End Get
        End Property

        ''' <summary>
        ''' Passing needs three things: no error text, a scenario result, and that result not
        ''' Failed. For example, no error with a null result gives False, and error "timeout" with a
        ''' good result gives False.
        ''' </summary>
        Friend ReadOnly Property Passed As Boolean
            Get
                Return ExecutionError.Length = 0 AndAlso
                       ScenarioResult IsNot Nothing AndAlso
                       Not ScenarioResult.Failed
            End Get
        End Property

        ''' <summary>
        ''' Failed is the exact complement of Passed, so a scene with no error and no scenario
        ''' result counts as failed.
        ''' </summary>
        Friend ReadOnly Property Failed As Boolean
            Get
                Return Not Passed
            End Get
        End Property

        ''' <summary>
        ''' This check does not look at Failed, so a warning can be reported alongside either a pass
        ''' or a failure. It is False whenever there is error text or no scenario result.
        ''' </summary>
        Friend ReadOnly Property HasWarning As Boolean
            Get
                Return ExecutionError.Length = 0 AndAlso
                       ScenarioResult IsNot Nothing AndAlso
                       ScenarioResult.HasWarning
            End Get
        End Property

        ''' <summary>
        ''' The message comes from the first source that applies: the execution error text, then a
        ''' fixed notice when no scenario result exists, then the scenario result's own message.
        ''' </summary>
        Friend ReadOnly Property Message As String
            Get
                If ExecutionError.Length > 0 Then
                    Return ExecutionError
                End If

                If ScenarioResult Is Nothing Then
                    Return "Performance proof scene did not produce a scenario result."
                End If

                Return ScenarioResult.Message
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Aggregates runtime proof scene outcomes for Performance and Optimization documentation pages.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPerformanceRuntimeProofReport
        Private ReadOnly _results As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofSceneResult)
        Private _PassedCount As Integer
        Private _WarningCount As Integer
        Private _FailedCount As Integer

        Friend Sub New(results As System.Collections.Generic.IEnumerable(Of DRAVOLIOPerformanceRuntimeProofSceneResult))
            ' Results are copied into a private list with null entries dropped. SceneCount
            ' therefore counts only non-null results, and later changes to the source sequence do
            ' not affect the report.
            Dim copied As New System.Collections.Generic.List(Of DRAVOLIOPerformanceRuntimeProofSceneResult)()
            If results IsNot Nothing Then
                For Each result As DRAVOLIOPerformanceRuntimeProofSceneResult In results
                    If result IsNot Nothing Then
                        copied.Add(result)
                    End If
                Next
            End If

            _results = New System.Collections.ObjectModel.ReadOnlyCollection(Of DRAVOLIOPerformanceRuntimeProofSceneResult)(copied)

            ' The counts are computed once here because the results are fixed. The property
            ' getters simply return these totals.
            Dim passedCount As Integer = 0
            Dim warningCount As Integer = 0
            Dim failedCount As Integer = 0
            For Each result As DRAVOLIOPerformanceRuntimeProofSceneResult In _results
                If result.Passed Then
                    passedCount += 1
                End If

                If result.HasWarning Then
                    warningCount += 1
                End If

                ' Failed is Not Passed, so PassedCount + FailedCount always equals SceneCount,
                ' while warnings overlap both. For example, results {pass, pass with warning,
                ' error} give Passed 2, Warning 1, Failed 1.
                If result.Failed Then
                    failedCount += 1
                End If
            Next

            _PassedCount = passedCount
            _WarningCount = warningCount
            _FailedCount = failedCount
        End Sub

        Friend ReadOnly Property Results As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOPerformanceRuntimeProofSceneResult)
            Get
                Return _results
            End Get
        End Property

        Friend ReadOnly Property SceneCount As Integer
            Get
                Return _results.Count
            End Get
        End Property

        Friend ReadOnly Property PassedCount As Integer
            Get
                Return _PassedCount
            End Get
        End Property

        Friend ReadOnly Property WarningCount As Integer
            Get
                Return _WarningCount
            End Get
        End Property

        Friend ReadOnly Property FailedCount As Integer
            Get
                Return _FailedCount
            End Get
        End Property

        Friend ReadOnly Property Passed As Boolean
            Get
                ' An empty report is not passed. At least one scene must exist and none may have
                ' failed.
                Return SceneCount > 0 AndAlso FailedCount = 0
            End Get
        End Property
    End Class
End Namespace
