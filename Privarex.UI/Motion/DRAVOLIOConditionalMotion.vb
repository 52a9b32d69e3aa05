' Builds a readiness report for the motion subsystem by running a fixed series of checks and
' collecting every failure as a finding. Evaluate looks up required tokens in the token catalog,
' advances a sample timeline, and asks for transition plans under different reduced-motion modes.
' It then folds in the findings and consumer counts from the integration gate. The reduced-motion
' probes switch the shared DRAVOLIOMotionSystem.ReducedMotionMode and restore it in a Finally
' block, so the global setting is left as it was even when plan creation throws. A report counts
' as ready only when no check added a finding.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Linq

Namespace Motion
    ''' <summary>
    ''' DRAVOLIO Motion readiness finding.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionReadinessFinding
        ''' <summary>Initializes a new instance of DRAVOLIOMotionReadinessFinding.</summary>
        Friend Sub New(code As String, message As String)
            ' Null code or message is stored as an empty string, so readers of a finding never
            ' receive Nothing.
            _Code = If(code, String.Empty)
            _Message = If(message, String.Empty)
        End Sub

        Private _Code As String
        ''' <summary>Code value.</summary>
        Friend ReadOnly Property Code As String
            Get
                Return _Code
            End Get
        End Property

        Private _Message As String
        ''' <summary>Message value.</summary>
        Friend ReadOnly Property Message As String
            Get
                Return _Message
            End Get
        End Property
    End Class

    ''' <summary>
    ''' DRAVOLIO Motion readiness report.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionReadinessReport
        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOMotionReadinessReport.
        ''' </summary>
        ''' <param name="tokenCount">Token count.</param>
        ''' <param name="consumerCount">Consumer count.</param>
        ''' <param name="findings">Findings.</param>
        ''' <param name="runtimeProvenConsumerCount">Runtime proven consumer count.</param>
        ''' <param name="declaredOnlyConsumerCount">Declared only consumer count.</param>
        ''' <param name="timelineRunnerConsumerCount">Timeline runner consumer count.</param>
        ''' <param name="frameConsumerCount">Frame consumer count.</param>
        ''' <param name="floatRuntimeInheritedConsumerCount">Float runtime inherited consumer count.</param>
        Friend Sub New(tokenCount As Integer, consumerCount As Integer, findings As IReadOnlyList(Of DRAVOLIOMotionReadinessFinding), Optional runtimeProvenConsumerCount As Integer = 0, Optional declaredOnlyConsumerCount As Integer = 0, Optional timelineRunnerConsumerCount As Integer = 0, Optional frameConsumerCount As Integer = 0, Optional floatRuntimeInheritedConsumerCount As Integer = 0)
            ' Counts are stored as given, with no range checks. When a caller passes only the
            ' first three arguments, the five optional counts stay 0.
            _TokenCount = tokenCount
            _ConsumerCount = consumerCount
            _RuntimeProvenConsumerCount = runtimeProvenConsumerCount
            _DeclaredOnlyConsumerCount = declaredOnlyConsumerCount
            _TimelineRunnerConsumerCount = timelineRunnerConsumerCount
            _FrameConsumerCount = frameConsumerCount
            _FloatRuntimeInheritedConsumerCount = floatRuntimeInheritedConsumerCount
            ' A null findings list becomes an empty list, so Findings and
            ' ReadyForCommercialFoundation work without a null check. A non-null list is kept as
            ' the same reference.
            _Findings = If(findings, New List(Of DRAVOLIOMotionReadinessFinding)())
        End Sub

        Private _TokenCount As Integer
        ''' <summary>Token count value.</summary>
        Friend ReadOnly Property TokenCount As Integer
            Get
                Return _TokenCount
            End Get
        End Property

        Private _ConsumerCount As Integer
        ''' <summary>Consumer count value.</summary>
        Friend ReadOnly Property ConsumerCount As Integer
            Get
                Return _ConsumerCount
            End Get
        End Property

        Private _RuntimeProvenConsumerCount As Integer
        ''' <summary>Runtime proven consumer count value.</summary>
        Friend ReadOnly Property RuntimeProvenConsumerCount As Integer
            Get
                Return _RuntimeProvenConsumerCount
            End Get
        End Property

        Private _DeclaredOnlyConsumerCount As Integer
        ''' <summary>Declared only consumer count value.</summary>
        Friend ReadOnly Property DeclaredOnlyConsumerCount As Integer
            Get
                Return _DeclaredOnlyConsumerCount
            End Get
        End Property

        Private _TimelineRunnerConsumerCount As Integer
        ''' <summary>Timeline runner consumer count value.</summary>
        Friend ReadOnly Property TimelineRunnerConsumerCount As Integer
            Get
                Return _TimelineRunnerConsumerCount
            End Get
        End Property

        Private _FrameConsumerCount As Integer
        ''' <summary>Frame consumer count value.</summary>
        Friend ReadOnly Property FrameConsumerCount As Integer
            Get
                Return _FrameConsumerCount
            End Get
        End Property

        Private _FloatRuntimeInheritedConsumerCount As Integer
        ''' <summary>Float runtime inherited consumer count value.</summary>
        Friend ReadOnly Property FloatRuntimeInheritedConsumerCount As Integer
            Get
                Return _FloatRuntimeInheritedConsumerCount
            End Get
        End Property

        Private _Findings As IReadOnlyList(Of DRAVOLIOMotionReadinessFinding)
        ''' <summary>Findings value.</summary>
        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOMotionReadinessFinding)
            Get
                Return _Findings
            End Get
        End Property

        ''' <summary>Indicates whether ready for commercial foundation is true.</summary>
        Friend ReadOnly Property ReadyForCommercialFoundation As Boolean
            Get
                ' Readiness depends only on whether the findings list is empty; none of the counts
                ' affect it. For example, a report with 0 tokens but no findings is still ready.
                Return Not Findings.Any()
            End Get
        End Property
    End Class

    ''' <summary>
    ''' DRAVOLIO Motion readiness gate.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOMotionReadinessGate
        ''' <summary>
        ''' Initializes a new instance of DRAVOLIOMotionReadinessGate.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each check appends to one shared findings list and none of them stops early, so a single
        ''' call reports every failing check at once. The order is: token presence, timeline
        ''' progress, reduced-motion plans, then integration findings.
        ''' </summary>
        Friend Shared Function Evaluate() As DRAVOLIOMotionReadinessReport
            Dim findings As New List(Of DRAVOLIOMotionReadinessFinding)()
            ' The catalog is read once, and that same collection is used by all the RequireToken
            ' calls and for the final token count.
            Dim tokens As IReadOnlyCollection(Of DRAVOLIOMotionToken) = DRAVOLIOMotionTokenCatalog.GetTokens()

            ' Each required token id is paired with the purpose it must carry. Several ids share
            ' one purpose, for example FloatOpen and FloatClose both expect FloatTransition.
            RequireToken(tokens, DRAVOLIOMotionTokenId.HoverEnter, DRAVOLIOMotionPurpose.HoverFeedback, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.PressDown, DRAVOLIOMotionPurpose.PressFeedback, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.FloatOpen, DRAVOLIOMotionPurpose.FloatTransition, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.FloatClose, DRAVOLIOMotionPurpose.FloatTransition, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.SelectionMove, DRAVOLIOMotionPurpose.SelectionMovement, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.FocusIn, DRAVOLIOMotionPurpose.FocusTransition, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.DisclosureOpen, DRAVOLIOMotionPurpose.DisclosureTransition, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.DisclosureClose, DRAVOLIOMotionPurpose.DisclosureTransition, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.IndicatorMove, DRAVOLIOMotionPurpose.NavigationIndicator, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.RowSelectionMove, DRAVOLIOMotionPurpose.SelectionMovement, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.ValueScrub, DRAVOLIOMotionPurpose.ValueFeedback, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.ValidationReveal, DRAVOLIOMotionPurpose.ValidationFeedback, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.BadgePulse, DRAVOLIOMotionPurpose.ValueFeedback, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.ItemAdd, DRAVOLIOMotionPurpose.ItemMutation, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.ItemRemove, DRAVOLIOMotionPurpose.ItemMutation, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.PanelReveal, DRAVOLIOMotionPurpose.PanelTransition, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.DragFeedback, DRAVOLIOMotionPurpose.DragFeedback, findings)
            RequireToken(tokens, DRAVOLIOMotionTokenId.DropFeedback, DRAVOLIOMotionPurpose.DragFeedback, findings)

            ' A HoverEnter timeline from 0 to 1 is advanced by 60, and the frame must land
            ' strictly between the ends. A progress of 0.5 passes, while 0 (nothing moved) or 1
            ' (already finished) adds a finding.
            Dim frame As DRAVOLIOMotionFrame = DRAVOLIOMotionSystem.CreateTimeline(DRAVOLIOMotionTokenId.HoverEnter, 0F, 1F).Advance(60)
            If frame.LinearProgress <= 0F OrElse frame.LinearProgress >= 1F Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.InvalidTimelineProgress", "Timeline did not produce an in-flight frame for a partial tick."))
            End If

            ' ReducedMotionMode is shared static state, so its value is saved before forcing
            ' DisableNonEssentialMotion. It is put back in Finally even if CreateTransitionPlan
            ' throws.
            Dim previousReducedMotionMode As DRAVOLIOMotionReducedMotionMode = DRAVOLIOMotionSystem.ReducedMotionMode
            Dim reducedPlan As DRAVOLIOMotionTransitionPlan = Nothing
            Try
                DRAVOLIOMotionSystem.ReducedMotionMode = DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion
                reducedPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.HoverEnter, 0F, 1F)
            Finally
                DRAVOLIOMotionSystem.ReducedMotionMode = previousReducedMotionMode
            End Try

            ' A missing plan fails the check just as an animating plan does; both mean hover
            ' motion was not collapsed.
            If reducedPlan Is Nothing OrElse reducedPlan.ShouldAnimate Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.ReducedMotionNotApplied", "Non-essential hover motion must collapse when reduced motion disables non-essential motion."))
            End If

            ' Expected policy: under DisableNonEssentialMotion, row selection and badge pulse must
            ' collapse to 0 ms, while panel reveal and drag feedback still animate within 80 ms.
            ' Under PreferReducedMotion, row selection is capped at 60 ms and panel reveal at 120
            ' ms.
            RequireReducedMotionPlan(DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion, DRAVOLIOMotionTokenId.RowSelectionMove, False, 0, findings)
            RequireReducedMotionPlan(DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion, DRAVOLIOMotionTokenId.BadgePulse, False, 0, findings)
            RequireReducedMotionPlan(DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion, DRAVOLIOMotionTokenId.PanelReveal, True, 80, findings)
            RequireReducedMotionPlan(DRAVOLIOMotionReducedMotionMode.DisableNonEssentialMotion, DRAVOLIOMotionTokenId.DragFeedback, True, 80, findings)
            RequireReducedMotionPlan(DRAVOLIOMotionReducedMotionMode.PreferReducedMotion, DRAVOLIOMotionTokenId.RowSelectionMove, True, 60, findings)
            RequireReducedMotionPlan(DRAVOLIOMotionReducedMotionMode.PreferReducedMotion, DRAVOLIOMotionTokenId.PanelReveal, True, 120, findings)

            ' Integration findings are re-wrapped with their code and message unchanged, so
            ' callers see one combined list.
            Dim integrationReport As DRAVOLIOMotionIntegrationReport = DRAVOLIOMotionIntegrationGate.EvaluateCurrentConsumers()
            For Each integrationFinding As DRAVOLIOMotionIntegrationFinding In integrationReport.Findings
                findings.Add(New DRAVOLIOMotionReadinessFinding(integrationFinding.Code, integrationFinding.Message))
            Next

            ' The token count covers every catalog entry, including tokens not required above. All
            ' consumer counts come straight from the integration report.
            Return New DRAVOLIOMotionReadinessReport(tokens.Count, integrationReport.ConsumerCount, findings, integrationReport.RuntimeProvenConsumerCount, integrationReport.DeclaredOnlyConsumerCount, integrationReport.TimelineRunnerConsumerCount, integrationReport.FrameConsumerCount, integrationReport.FloatRuntimeInheritedConsumerCount)
        End Function

        ''' <summary>
        ''' This uses the same save, switch and restore pattern on the shared mode as Evaluate. The
        ''' plan is then checked in order for existence, animate flag and duration.
        ''' </summary>
        Private Shared Sub RequireReducedMotionPlan(mode As DRAVOLIOMotionReducedMotionMode, tokenId As DRAVOLIOMotionTokenId, shouldAnimate As Boolean, maximumDurationMs As Integer, findings As List(Of DRAVOLIOMotionReadinessFinding))
            Dim previousReducedMotionMode As DRAVOLIOMotionReducedMotionMode = DRAVOLIOMotionSystem.ReducedMotionMode
            Dim plan As DRAVOLIOMotionTransitionPlan = Nothing
            Try
                DRAVOLIOMotionSystem.ReducedMotionMode = mode
                plan = DRAVOLIOMotionSystem.CreateTransitionPlan(tokenId, 0F, 1F)
            Finally
                DRAVOLIOMotionSystem.ReducedMotionMode = previousReducedMotionMode
            End Try

            ' Without a plan, the later checks would dereference Nothing, so the method records
            ' one finding and stops.
            If plan Is Nothing Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.MissingReducedMotionPlan", tokenId.ToString() & " did not produce a reduced-motion transition plan for " & mode.ToString() & "."))
                Return
            End If

            ' A wrong animate flag does not return early, so one call can add both a policy
            ' finding and a duration finding.
            If plan.ShouldAnimate <> shouldAnimate Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.ReducedMotionPolicyMismatch", tokenId.ToString() & " ShouldAnimate=" & plan.ShouldAnimate.ToString() & " under " & mode.ToString() & "; expected " & shouldAnimate.ToString() & "."))
            End If

            ' A maximum of 0 or less means the plan must collapse to exactly 0 ms. Any positive
            ' maximum instead requires an effective duration from 1 up to that bound.
            If maximumDurationMs <= 0 Then
                If plan.EffectiveDurationMs <> 0 Then
                    findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.ReducedMotionDurationMismatch", tokenId.ToString() & " must collapse to duration 0 under " & mode.ToString() & "."))
                    Return
                End If
            ElseIf plan.EffectiveDurationMs <= 0 OrElse plan.EffectiveDurationMs > maximumDurationMs Then
                ' Example with a maximum of 80: 80 passes, while 81 or 0 adds a finding.
                ' Formatting the number with the invariant culture keeps the message text the same
                ' in every locale.
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.ReducedMotionDurationMismatch", tokenId.ToString() & " effective duration under " & mode.ToString() & " must be between 1 and " & maximumDurationMs.ToString(Globalization.CultureInfo.InvariantCulture) & " ms."))
            End If
        End Sub

        ''' <summary>
        ''' Finds the first catalog entry with the requested id and skips null entries. If a
        ''' duplicate id exists, only the first one found is checked.
        ''' </summary>
        Private Shared Sub RequireToken(tokens As IReadOnlyCollection(Of DRAVOLIOMotionToken), id As DRAVOLIOMotionTokenId, purpose As DRAVOLIOMotionPurpose, findings As List(Of DRAVOLIOMotionReadinessFinding))
            Dim token As DRAVOLIOMotionToken = tokens.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso candidate.Id = id)
            ' A missing token records one finding and returns, because the purpose and duration
            ' checks need the token.
            If token Is Nothing Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.MissingToken", "Missing motion token " & id.ToString()))
                Return
            End If

            ' A purpose mismatch does not stop the duration check, so one token can produce two
            ' findings.
            If token.Purpose <> purpose Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.TokenPurposeMismatch", id.ToString() & " does not have purpose " & purpose.ToString()))
            End If

            ' The None id is exempt from the duration rule; every other id must have a positive
            ' DurationMs.
            If id <> DRAVOLIOMotionTokenId.None AndAlso token.DurationMs <= 0 Then
                findings.Add(New DRAVOLIOMotionReadinessFinding("DRAVOLIOMotion.InvalidDuration", id.ToString() & " has no duration."))
            End If
        End Sub
    End Class
End Namespace
