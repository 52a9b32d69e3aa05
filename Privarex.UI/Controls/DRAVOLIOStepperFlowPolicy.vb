' Holds stateless Shared helpers for the stepper and wizard shells, plus a readiness manifest
' built from some of their flags. DRAVOLIOStepperFlowPolicy clamps counts and indexes, trims and
' truncates step text, and falls back when enum values are undefined. It also derives a step's
' displayed state and maps navigation keys to a target step index, using a caller-supplied
' predicate that says which steps are usable. DRAVOLIOWizardFlowPolicy answers whether next and
' previous moves are possible, clamps content indexes and forwards orientation normalization to
' the stepper policy. DRAVOLIOStepperReadinessManifest reads three stepper policy properties, so
' its IsReady result follows them.
Option Strict On
Option Explicit On

Imports Privarex.UI.Localization

Namespace Controls
''' <summary>
''' Immutable snapshot of readiness flags; the private constructor makes CreateCurrent the only way
''' to obtain one.
''' </summary>
Friend NotInheritable Class DRAVOLIOStepperReadinessManifest
    Private Sub New(ByVal status As DRAVOLIOStepperReadinessStatus, ByVal hasFlowPolicy As Boolean, ByVal hasConnectorPolicy As Boolean, ByVal hasKeyboardPolicy As Boolean, ByVal hasRtlPolicy As Boolean, ByVal parallelFlowServiceAbsent As Boolean, ByVal validationSessionOwnerAbsent As Boolean)
        Me.Status = status
        Me.HasFlowPolicy = hasFlowPolicy
        Me.HasConnectorPolicy = hasConnectorPolicy
        Me.HasKeyboardPolicy = hasKeyboardPolicy
        Me.HasRtlPolicy = hasRtlPolicy
        Me.ParallelFlowServiceAbsent = parallelFlowServiceAbsent
        Me.ValidationSessionOwnerAbsent = validationSessionOwnerAbsent
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOStepperReadinessStatus
    Friend ReadOnly Property HasFlowPolicy As Boolean
    Friend ReadOnly Property HasConnectorPolicy As Boolean
    Friend ReadOnly Property HasKeyboardPolicy As Boolean
    Friend ReadOnly Property HasRtlPolicy As Boolean
    Friend ReadOnly Property ParallelFlowServiceAbsent As Boolean
    Friend ReadOnly Property ValidationSessionOwnerAbsent As Boolean

    ''' <summary>
    ''' All seven conditions must hold. CreateCurrent passes status Ready, and every flag it passes
    ''' is True, either directly or from stepper policy properties that return True, so a manifest
    ''' from CreateCurrent reports ready.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            Return Me.Status = DRAVOLIOStepperReadinessStatus.Ready AndAlso
                   Me.HasFlowPolicy AndAlso
                   Me.HasConnectorPolicy AndAlso
                   Me.HasKeyboardPolicy AndAlso
                   Me.HasRtlPolicy AndAlso
                   Me.ParallelFlowServiceAbsent AndAlso
                   Me.ValidationSessionOwnerAbsent
        End Get
    End Property

    ''' <summary>
    ''' The flow, keyboard and right-to-left flags are fixed to True here. The other three are read
    ''' from DRAVOLIOStepperFlowPolicy, so a change there changes readiness.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOStepperReadinessManifest
        Return New DRAVOLIOStepperReadinessManifest(DRAVOLIOStepperReadinessStatus.Ready,
                                               True,
                                               DRAVOLIOStepperFlowPolicy.HasConnectorPolicy,
                                               True,
                                               True,
                                               DRAVOLIOStepperFlowPolicy.HasNoParallelFlowService,
                                               DRAVOLIOStepperFlowPolicy.HasNoValidationSessionOwner)
    End Function
End Class

''' <summary>
''' Wizard shell boundary policy. Step indicator state, current content, and focus scope
''' live in DRAVOLIOStepper/DRAVOLIOStepperItem. The wizard owns only same-control content navigation.
''' Action strips, form repeaters, form-state persistence, validation sessions, and
''' workflow orchestration stay above Privarex.UI.
''' </summary>
Friend NotInheritable Class DRAVOLIOWizardFlowPolicy
    ''' <summary>
    ''' The private constructor leaves only the Shared members usable.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeOrientation(ByVal value As DRAVOLIOStepperOrientation) As DRAVOLIOStepperOrientation
        Return DRAVOLIOStepperFlowPolicy.NormalizeOrientation(value)
    End Function

    ''' <summary>
    ''' True when a later step exists: for 3 steps, indexes 0 and 1 qualify and index 2 does not,
    ''' while -1 or an empty count gives False.
    ''' </summary>
    Friend Shared Function CanMoveNext(ByVal currentIndex As Integer, ByVal stepCount As Integer) As Boolean
        Return currentIndex >= 0 AndAlso currentIndex < stepCount - 1
    End Function

    ''' <summary>
    ''' Checks only that the index is above 0 and that some step exists; for 3 steps, indexes 1 and
    ''' 2 give True and index 0 gives False.
    ''' </summary>
    Friend Shared Function CanMovePrevious(ByVal currentIndex As Integer, ByVal stepCount As Integer) As Boolean
        Return currentIndex > 0 AndAlso stepCount > 0
    End Function

    ''' <summary>
    ''' Clamps into the content range, or returns -1 when there is no content; for 4 items, 7
    ''' becomes 3 and -2 becomes 0.
    ''' </summary>
    Friend Shared Function NormalizeContentIndex(ByVal index As Integer, ByVal contentCount As Integer) As Integer
        If contentCount <= 0 Then Return -1
        If index < 0 Then Return 0
        If index >= contentCount Then Return contentCount - 1
        Return index
    End Function

    ''' <summary>
    ''' This property and the four after it are constants that return True; nothing is computed.
    ''' </summary>
    Friend Shared ReadOnly Property ComposesOfficialStepper As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasFocusScopeBoundary As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoPublicWizardPage As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoWorkflowService As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoActionOrValidationOwner As Boolean
        Get
            Return True
        End Get
    End Property
End Class

''' <summary>
''' Bounded flow-control policy for the stepper component.
''' This class intentionally owns no motion, paint, theme lookup, form workflow,
''' validation, persistence, or command execution. It normalizes interaction state and
''' provides deterministic keyboard target calculation for the control shell.
''' </summary>
Friend NotInheritable Class DRAVOLIOStepperFlowPolicy
    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property HasConnectorPolicy As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Null or blank titles become "Step"; longer titles are cut to 72 characters after trimming.
    ''' </summary>
    Friend Shared Function NormalizeStepTitle(ByVal value As String) As String
        Return NormalizeText(value, "Step", 72)
    End Function

    ''' <summary>
    ''' Blank descriptions stay empty; longer ones are cut to 120 characters.
    ''' </summary>
    Friend Shared Function NormalizeStepDescription(ByVal value As String) As String
        Return NormalizeText(value, String.Empty, 120)
    End Function

    ''' <summary>
    ''' Values not defined in the enum, such as an arbitrary integer cast to it, fall back to
    ''' Horizontal.
    ''' </summary>
    Friend Shared Function NormalizeOrientation(ByVal value As DRAVOLIOStepperOrientation) As DRAVOLIOStepperOrientation
        If [Enum].IsDefined(GetType(DRAVOLIOStepperOrientation), value) Then Return value
        Return DRAVOLIOStepperOrientation.Horizontal
    End Function

    ''' <summary>
    ''' The five listed states pass through unchanged; any other value becomes Pending.
    ''' </summary>
    Friend Shared Function NormalizeState(ByVal value As DRAVOLIOStepperStepState) As DRAVOLIOStepperStepState
        Select Case value
            Case DRAVOLIOStepperStepState.Pending,
                 DRAVOLIOStepperStepState.Current,
                 DRAVOLIOStepperStepState.Completed,
                 DRAVOLIOStepperStepState.Disabled,
                 DRAVOLIOStepperStepState.Error
                Return value
            Case Else
                Return DRAVOLIOStepperStepState.Pending
        End Select
    End Function

    ''' <summary>
    ''' Clamps into 0..stepCount-1, or returns -1 when there are no steps; for 5 steps, 9 becomes 4
    ''' and -3 becomes 0.
    ''' </summary>
    Friend Shared Function NormalizeCurrentIndex(ByVal value As Integer, ByVal stepCount As Integer) As Integer
        If stepCount <= 0 Then Return -1
        If value < 0 Then Return 0
        If value >= stepCount Then Return stepCount - 1
        Return value
    End Function

    ''' <summary>
    ''' Disabled and Error win over position. Otherwise the step at currentIndex shows Current, and
    ''' an earlier step still marked Pending shows Completed. Example with current 2: index 0
    ''' Pending gives Completed, index 2 Error stays Error, and index 3 Pending stays Pending.
    ''' </summary>
    Friend Shared Function ResolveRenderState(ByVal index As Integer,
                                              ByVal currentIndex As Integer,
                                              ByVal explicitState As DRAVOLIOStepperStepState) As DRAVOLIOStepperStepState
        Dim state As DRAVOLIOStepperStepState = NormalizeState(explicitState)

        If state = DRAVOLIOStepperStepState.Disabled OrElse state = DRAVOLIOStepperStepState.Error Then Return state
        If index = currentIndex Then Return DRAVOLIOStepperStepState.Current
        If index < currentIndex AndAlso state = DRAVOLIOStepperStepState.Pending Then Return DRAVOLIOStepperStepState.Completed

        Return state
    End Function

    ''' <summary>
    ''' Scans forward from the step after currentIndex (from 0 when currentIndex is -1) for the
    ''' first usable step; if none is found it returns currentIndex unchanged rather than -1.
    ''' Example: with 5 steps, current 1 and only step 3 usable, it gives 3; with step 3 unusable
    ''' too, it gives 1.
    ''' </summary>
    Friend Shared Function ResolveNextEnabledIndex(ByVal currentIndex As Integer,
                                                   ByVal stepCount As Integer,
                                                   ByVal canUseStep As Func(Of Integer, Boolean)) As Integer
        If stepCount <= 0 OrElse canUseStep Is Nothing Then Return -1

        Dim startIndex As Integer = Math.Max(0, currentIndex + 1)
        For i As Integer = startIndex To stepCount - 1
            If canUseStep(i) Then Return i
        Next

        Return currentIndex
    End Function

    Friend Shared Function ResolvePreviousEnabledIndex(ByVal currentIndex As Integer,
                                                       ByVal stepCount As Integer,
                                                       ByVal canUseStep As Func(Of Integer, Boolean)) As Integer
        If stepCount <= 0 OrElse canUseStep Is Nothing Then Return -1

        ' A negative current index starts the backward scan at the last step, otherwise at the
        ' step before the current one; if nothing is usable, currentIndex is returned unchanged.
        Dim startIndex As Integer = If(currentIndex < 0, stepCount - 1, currentIndex - 1)
        For i As Integer = startIndex To 0 Step -1
            If canUseStep(i) Then Return i
        Next

        Return currentIndex
    End Function

    ''' <summary>
    ''' Unlike the next and previous resolvers, this method and ResolveLastEnabledIndex return -1
    ''' when no step is usable.
    ''' </summary>
    Friend Shared Function ResolveFirstEnabledIndex(ByVal stepCount As Integer,
                                                    ByVal canUseStep As Func(Of Integer, Boolean)) As Integer
        If stepCount <= 0 OrElse canUseStep Is Nothing Then Return -1

        For i As Integer = 0 To stepCount - 1
            If canUseStep(i) Then Return i
        Next
        Return -1
    End Function

    Friend Shared Function ResolveLastEnabledIndex(ByVal stepCount As Integer,
                                                   ByVal canUseStep As Func(Of Integer, Boolean)) As Integer
        If stepCount <= 0 OrElse canUseStep Is Nothing Then Return -1

        For i As Integer = stepCount - 1 To 0 Step -1
            If canUseStep(i) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Home and End ignore orientation. Up and Down move only in a vertical stepper and Left and
    ''' Right only in a horizontal one; other keys and cross-axis arrows return currentIndex.
    ''' Orientation is compared as given, so a value that is neither orientation leaves every arrow
    ''' key at currentIndex.
    ''' </summary>
    Friend Shared Function ResolveKeyboardStepIndex(ByVal keyCode As System.Windows.Forms.Keys,
                                                    ByVal currentIndex As Integer,
                                                    ByVal stepCount As Integer,
                                                    ByVal orientation As DRAVOLIOStepperOrientation,
                                                    ByVal isRtl As Boolean,
                                                    ByVal canUseStep As Func(Of Integer, Boolean)) As Integer
        Select Case keyCode
            Case System.Windows.Forms.Keys.Home
                Return ResolveFirstEnabledIndex(stepCount, canUseStep)
            Case System.Windows.Forms.Keys.End
                Return ResolveLastEnabledIndex(stepCount, canUseStep)
            Case System.Windows.Forms.Keys.Down
                Return If(orientation = DRAVOLIOStepperOrientation.Vertical,
                          ResolveNextEnabledIndex(currentIndex, stepCount, canUseStep),
                          currentIndex)
            Case System.Windows.Forms.Keys.Up
                Return If(orientation = DRAVOLIOStepperOrientation.Vertical,
                          ResolvePreviousEnabledIndex(currentIndex, stepCount, canUseStep),
                          currentIndex)
            ' In right-to-left layouts Right means previous and Left means next; for example,
            ' horizontal, RTL, current 2 and all steps usable makes Right give 1.
            Case System.Windows.Forms.Keys.Right
                If orientation <> DRAVOLIOStepperOrientation.Horizontal Then Return currentIndex
                Return If(isRtl,
                          ResolvePreviousEnabledIndex(currentIndex, stepCount, canUseStep),
                          ResolveNextEnabledIndex(currentIndex, stepCount, canUseStep))
            Case System.Windows.Forms.Keys.Left
                If orientation <> DRAVOLIOStepperOrientation.Horizontal Then Return currentIndex
                Return If(isRtl,
                          ResolveNextEnabledIndex(currentIndex, stepCount, canUseStep),
                          ResolvePreviousEnabledIndex(currentIndex, stepCount, canUseStep))
            Case Else
                Return currentIndex
        End Select
    End Function

    ''' <summary>
    ''' Reads the current localization direction on every call; nothing is cached here.
    ''' </summary>
    Friend Shared Function ResolveRightToLeft() As Boolean
        Return DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

    ''' <summary>
    ''' Negative counts become 0 and counts above 64 are capped; for example, 100 becomes 64.
    ''' </summary>
    Friend Shared Function NormalizeStepCount(ByVal count As Integer) As Integer
        If count < 0 Then Return 0
        Return Math.Min(count, 64)
    End Function

    ''' <summary>
    ''' Constant True, read by the readiness manifest along with HasNoValidationSessionOwner and
    ''' HasConnectorPolicy.
    ''' </summary>
    Friend Shared ReadOnly Property HasNoParallelFlowService As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoValidationSessionOwner As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Null is treated as empty, the value is trimmed, a blank result takes the fallback, and the
    ''' result is then cut to maxLength characters. The fallback is not trimmed but is truncated
    ''' like any other value, and a maxLength of 0 or less disables truncation.
    ''' </summary>
    Private Shared Function NormalizeText(ByVal value As String,
                                          ByVal fallback As String,
                                          ByVal maxLength As Integer) As String
        Dim resolved As String = If(value, String.Empty).Trim()
        If resolved.Length = 0 Then resolved = If(fallback, String.Empty)

        Dim limit As Integer = Math.Max(0, maxLength)
        If limit > 0 AndAlso resolved.Length > limit Then
            resolved = resolved.Substring(0, limit)
        End If

        Return resolved
    End Function
End Class
End Namespace
