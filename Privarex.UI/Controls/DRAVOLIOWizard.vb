' Builds a wizard from one stepper child plus one optional body control per step, kept in a list
' that runs parallel to the stepper's steps. Each step mutation updates the stepper and the list
' together, then recomputes which body is visible, re-lays out children, requests a size refresh
' and invalidates. Layout reads DRAVOLIOWizardLayoutPlan from the logical bounds and places the
' stepper either in a left column or in a top strip, giving the current step's body the remaining
' area. Step changes flow from the stepper's CurrentStepChanged event into visibility updates and
' then the wizard's own event. Rendering draws only the card surface, and a readiness manifest
' reports flow-policy flags.
Option Strict On

Imports System
Imports System.Collections.Generic
Imports Privarex.UI.Accessibility
Imports Privarex.UI.Animation
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture
Imports Privarex.UI.Behavior
Imports SkiaSharp

Namespace Controls

    ''' <summary>DRAVOLIOWizard is a passive DRAVOLIO control that composes DRAVOLIOStepper and one optional DRAVOLIOControlBase body for each step.</summary>
    Public NotInheritable Class DRAVOLIOWizard
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant

        Implements IMASIntrinsicSizeContract
        ''' <summary>
        ''' Resolved once for the type and shared by all instances; Render asserts it is consumable
        ''' and passes it to the card painter.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOWizard))

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Created in the constructor and never replaced; it owns the step list and current index,
        ''' and the wizard reads CurrentIndex and StepCount straight from it.
        ''' </summary>
        Private ReadOnly _stepper As DRAVOLIOStepper
        ''' <summary>
        ''' Slot i holds the body for stepper step i, or Nothing; AddStep, RemoveStep and ClearSteps
        ''' change this list and the stepper together so the indexes stay aligned.
        ''' </summary>
        Private ReadOnly _contents As New List(Of DRAVOLIOControlBase)()
        ''' <summary>
        ''' Guards Dispose so the cleanup runs once even if Dispose is called repeatedly.
        ''' </summary>
        Private _disposedLocal As Boolean

        Public Event CurrentStepChanged As EventHandler

        ''' <summary>
        ''' The handler is attached before any step exists so that no current-step change is missed,
        ''' and the stepper joins the child layer so it is laid out and drawn as a child.
        ''' </summary>
        Public Sub New()
            _stepper = DRAVOLIOStepper.Create(DRAVOLIOWizardFlowPolicy.NormalizeOrientation(DRAVOLIOStepperOrientation.Horizontal))
            AddHandler _stepper.CurrentStepChanged, AddressOf OnStepperCurrentStepChanged
            ChildLayerInternal.Add(_stepper)
        End Sub

        Public Shared Function Create(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal) As DRAVOLIOWizard
            ' Assigning through the Orientation setter, rather than only at construction, runs
            ' normalization, the size refresh and child layout.
            Return New DRAVOLIOWizard() With {.Orientation = orientation}
        End Function

        Friend Shared Function [Default]() As DRAVOLIOWizard
            Return Create(DRAVOLIOStepperOrientation.Horizontal)
        End Function

        Public Property Orientation As DRAVOLIOStepperOrientation
            Get
                Return _stepper.Orientation
            End Get
            Set(value As DRAVOLIOStepperOrientation)
                ' The flow policy may normalize the value, so the getter can return something
                ' other than what was assigned.
                _stepper.Orientation = DRAVOLIOWizardFlowPolicy.NormalizeOrientation(value)
                ' Orientation changes which axis the stepper occupies, so size and child layout
                ' are refreshed before repainting.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.Orientation")
                ApplyChildLayout()
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property CurrentIndex As Integer
            Get
                Return _stepper.CurrentIndex
            End Get
        End Property

        Public ReadOnly Property StepCount As Integer
            Get
                Return _stepper.StepCount
            End Get
        End Property

        Public ReadOnly Property CanMoveNext As Boolean
            Get
                Return DRAVOLIOWizardFlowPolicy.CanMoveNext(CurrentIndex, StepCount)
            End Get
        End Property

        Public ReadOnly Property CanMovePrevious As Boolean
            Get
                Return DRAVOLIOWizardFlowPolicy.CanMovePrevious(CurrentIndex, StepCount)
            End Get
        End Property

        ''' <summary>
        ''' The stepper returns the new step's index, and a Nothing placeholder is appended first so
        ''' that ValidateIndex inside SetStepContent accepts it; for example, with two steps,
        ''' AddStep returns 2 and _contents grows to three slots before slot 2 is filled.
        ''' </summary>
        Public Function AddStep(title As String, Optional description As String = Nothing, Optional content As DRAVOLIOControlBase = Nothing) As DRAVOLIOWizard
            Dim index As Integer = _stepper.AddStep(title, description)
            _contents.Add(Nothing)
            If content IsNot Nothing Then
                SetStepContent(index, content)
            End If
            UpdateContentVisibilityAndLayout()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.AddStep")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Passing Nothing empties the slot and detaches the old body, which leaves the step
        ''' without a body.
        ''' </summary>
        Public Function SetStepContent(index As Integer, content As DRAVOLIOControlBase) As DRAVOLIOWizard
            ValidateIndex(index)
            Dim old As DRAVOLIOControlBase = _contents(index)
            ' Removal touches the child layer only when one exists, while adding a new body
            ' accesses ChildLayerInternal directly.
            If old IsNot Nothing AndAlso HasChildLayerInternal() Then
                ChildLayerInternal.Remove(old)
            End If
            _contents(index) = content
            If content IsNot Nothing Then
                ChildLayerInternal.Add(content)
            End If
            ' Recomputing visibility makes the new body visible only if its index is the current
            ' step.
            UpdateContentVisibilityAndLayout()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.SetStepContent")
            InvalidateVisual()
            Return Me
        End Function

        Public Function GetStepContent(index As Integer) As DRAVOLIOControlBase
            ValidateIndex(index)
            Return _contents(index)
        End Function

        ''' <summary>
        ''' The body and the stepper step are removed at the same index, so both lists shift
        ''' together; removing index 1 of three steps moves step 2 and its body to index 1.
        ''' </summary>
        Public Function RemoveStep(index As Integer) As DRAVOLIOWizard
            ValidateIndex(index)
            Dim old As DRAVOLIOControlBase = _contents(index)
            If old IsNot Nothing AndAlso HasChildLayerInternal() Then
                ChildLayerInternal.Remove(old)
            End If
            _contents.RemoveAt(index)
            _stepper.RemoveStep(index)
            UpdateContentVisibilityAndLayout()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.RemoveStep")
            InvalidateVisual()
            Return Me
        End Function

        Public Function ClearSteps() As DRAVOLIOWizard
            ' With nothing to clear, this returns before the refresh and invalidation calls.
            If _contents.Count = 0 AndAlso _stepper.StepCount = 0 Then
                Return Me
            End If

            For Each content As DRAVOLIOControlBase In _contents
                If content IsNot Nothing AndAlso HasChildLayerInternal() Then
                    ChildLayerInternal.Remove(content)
                End If
            Next

            _contents.Clear()
            _stepper.ClearSteps()
            UpdateContentVisibilityAndLayout()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOWizard.ClearSteps")
            InvalidateVisual()

            Return Me
        End Function

        ''' <summary>
        ''' Navigation is delegated to the stepper; body visibility and layout are updated only when
        ''' the stepper raises CurrentStepChanged.
        ''' </summary>
        Public Sub SetCurrentStep(index As Integer)
            _stepper.SetCurrentStep(index)
        End Sub

        Public Sub MoveNext()
            _stepper.MoveNext()
        End Sub

        Public Sub MovePrevious()
            _stepper.MovePrevious()
        End Sub

        Public Function WithOrientation(value As DRAVOLIOStepperOrientation) As DRAVOLIOWizard
            Orientation = value
            Return Me
        End Function

        Public Function WithCurrentStep(index As Integer) As DRAVOLIOWizard
            SetCurrentStep(index)
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOWizard
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' The preferred size and the minimum size both come from MeasureIntrinsicSize with the
        ''' control's own SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The measured size is fixed at 560×420 with a 320×260 minimum and an unbounded maximum,
        ''' and it does not depend on the steps or their bodies.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim defaultLogicalSize As New SKSize(560.0F, 420.0F)
            Dim minimumLogicalSize As New SKSize(320.0F, 260.0F)
            ' This is the same 18/16/18/18 padding that DRAVOLIOWizardLayoutPlan uses at a chrome scale
            ' of 1.
            Dim defaultPadding As New DRAVOLIOLayoutInset(18.0F, 16.0F, 18.0F, 18.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(defaultLogicalSize, minimumLogicalSize, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOSize.Normalize(intent), normalizedContext, True, True, defaultPadding, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing measure context falls back to the default size context instead of failing.
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub OnBoundsChanged()
            ' The base class handles the bounds change first, then the children are re-placed
            ' inside the new bounds.
            MyBase.OnBoundsChanged()
            ApplyChildLayout()
        End Sub

        ''' <summary>
        ''' Lays out children in logical units; degenerate bounds at any stage leave the stepper and
        ''' all bodies with empty bounds.
        ''' </summary>
        Private Sub ApplyChildLayout()
            Dim bounds As SKRect = BoundsLogical
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                _stepper.SetLocalLayoutBoundsInternal(SKRect.Empty)
                ClearContentBounds()
                Return
            End If

            Dim responsiveLayout As DRAVOLIOWizardLayoutPlan = DRAVOLIOWizardLayoutPlan.CreateForLogical(New SKSize(bounds.Width, bounds.Height), SizeIntent)
            ' Padding is taken from the plan, so it shrinks or grows with the plan's chrome scale.
            Dim contentBounds As New SKRect(bounds.Left + responsiveLayout.PaddingLeftDip, bounds.Top + responsiveLayout.PaddingTopDip, bounds.Right - responsiveLayout.PaddingRightDip, bounds.Bottom - responsiveLayout.PaddingBottomDip)
            If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
                _stepper.SetLocalLayoutBoundsInternal(SKRect.Empty)
                ClearContentBounds()
                Return
            End If

            Dim stepperBounds As SKRect
            Dim stepContentBounds As SKRect
            ' Horizontal orientation always stacks, and ForceStacked also turns a vertical wizard
            ' into a stacked one in compact, minimal and collapsed modes.
            If _stepper.Orientation = DRAVOLIOStepperOrientation.Vertical AndAlso Not responsiveLayout.ForceStacked Then
                ' The column is at most the plan width and at least 96 DIP or 42% of the content
                ' width; with a content width of 400 and content scale 1, the result is min(200,
                ' max(96, 168)) = 168.
                Dim stepperWidth As Single = Math.Min(responsiveLayout.VerticalStepperWidthDip, Math.Max(96.0F, contentBounds.Width * 0.42F))
                stepperBounds = New SKRect(contentBounds.Left, contentBounds.Top, contentBounds.Left + stepperWidth, contentBounds.Bottom)
                stepContentBounds = New SKRect(stepperBounds.Right + responsiveLayout.ContentGapDip, contentBounds.Top, contentBounds.Right, contentBounds.Bottom)
            Else
                ' The strip is at most the plan height and at least 44 DIP or 34% of the content
                ' height; with a content height of 300 and content scale 1, the result is min(96,
                ' max(44, 102)) = 96.
                Dim stepperHeight As Single = Math.Min(responsiveLayout.StepperSlotHeightDip, Math.Max(44.0F, contentBounds.Height * 0.34F))
                stepperBounds = New SKRect(contentBounds.Left, contentBounds.Top, contentBounds.Right, contentBounds.Top + stepperHeight)
                stepContentBounds = New SKRect(contentBounds.Left, stepperBounds.Bottom + responsiveLayout.ContentGapDip, contentBounds.Right, contentBounds.Bottom)
            End If

            ' When collapsed, the stepper keeps its slot but no body gets an area.
            If responsiveLayout.HideContent Then
                stepContentBounds = SKRect.Empty
            End If

            _stepper.SetLocalLayoutBoundsInternal(stepperBounds)
            ' A gap larger than the remaining space leaves a content area of 1 or less, which is
            ' treated like hidden content.
            If stepContentBounds.Width <= 1.0F OrElse stepContentBounds.Height <= 1.0F Then
                ClearContentBounds()
                Return
            End If

            Dim i As Integer
            ' Only the body at CurrentIndex receives the content area; every other body gets empty
            ' bounds, which matches the Visible flags set in UpdateContentVisibilityAndLayout.
            For i = 0 To _contents.Count - 1
                Dim content As DRAVOLIOControlBase = _contents(i)
                If content IsNot Nothing Then
                    If i = _stepper.CurrentIndex Then
                        content.SetLocalLayoutBoundsInternal(stepContentBounds)
                    Else
                        content.SetLocalLayoutBoundsInternal(SKRect.Empty)
                    End If
                End If
            Next
        End Sub

        Private Sub ClearContentBounds()
            For Each content As DRAVOLIOControlBase In _contents
                If content IsNot Nothing Then
                    content.SetLocalLayoutBoundsInternal(SKRect.Empty)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Draws only the card background; the stepper and the bodies are separate children and are
        ''' not painted here.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _contract.AssertConsumable()
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' The bounds are snapped to the DPI grid and checked again, because snapping can
            ' shrink a rectangle to 1 pixel or less.
            Dim safeBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If safeBounds.Width <= 1.0F OrElse safeBounds.Height <= 1.0F Then Return
            _primitives.DrawCardSurface(canvas, ctx, safeBounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
        End Sub

        ''' <summary>
        ''' Visibility and layout are updated before the event is raised, so subscribers see the new
        ''' step's body already in place.
        ''' </summary>
        Private Sub OnStepperCurrentStepChanged(sender As Object, e As EventArgs)
            UpdateContentVisibilityAndLayout()
            RaiseCurrentStepChangedSafe()
        End Sub

        ''' <summary>
        ''' Each body's Visible flag is set only when its index matches CurrentIndex, so if no slot
        ''' matches, every body is hidden; layout runs afterwards so bounds agree with the flags.
        ''' </summary>
        Private Sub UpdateContentVisibilityAndLayout()
            Dim i As Integer
            For i = 0 To _contents.Count - 1
                Dim content As DRAVOLIOControlBase = _contents(i)
                If content IsNot Nothing Then
                    content.Visible = (i = _stepper.CurrentIndex)
                End If
            Next
            ApplyChildLayout()
        End Sub

        ''' <summary>
        ''' Returns a fresh manifest built from the flow policy; it does not read this wizard's
        ''' steps or state.
        ''' </summary>
        Friend Function CreateWizardReadinessManifest() As DRAVOLIOWizardReadinessManifest
            Return DRAVOLIOWizardReadinessManifest.CreateCurrent()
        End Function

        Private Sub ValidateIndex(index As Integer)
            ' Checked against the body list, which AddStep, RemoveStep and ClearSteps keep the
            ' same length as the stepper's step list.
            If index < 0 OrElse index >= _contents.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(index))
            End If
        End Sub

        Private Sub RaiseCurrentStepChangedSafe()
            Try
                ' If one handler throws, handlers after it in the invocation list do not run,
                ' because RaiseEvent stops at the first exception.
                RaiseEvent CurrentStepChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                ' External event subscriber failure must not corrupt wizard state.
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOWizard.CurrentStepChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ''' <summary>
        ''' The wizard itself never asks for keyboard focus or, below, pointer focus.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The unsubscribe and the painter disposal each have their own Try, so a failure in one
        ''' still lets the other run, and MyBase.Dispose runs in every case.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not _disposedLocal Then
                _disposedLocal = True
                If disposing Then
                    Try
                        RemoveHandler _stepper.CurrentStepChanged, AddressOf OnStepperCurrentStepChanged
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                    End Try
                    Try
                        _primitives.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                    End Try
                End If
                MyBase.Dispose(disposing)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Derives the wizard's padding, content gap and stepper slot sizes in DIPs from a responsive
    ''' profile, along with flags for forced stacking and hidden content.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWizardLayoutPlan

        ''' <summary>
        ''' These breakpoints are used both by CreateForLogical and by the constructor's Nothing
        ''' fallback.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds = New DRAVOLIOResponsiveLayoutThresholds(560.0F, 420.0F, 430.0F, 320.0F, 310.0F, 230.0F, 190.0F, 130.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' When no profile is given, one is resolved from an empty context, an empty size and
            ' the default intent.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            ' These clamp ranges differ from the stepper plan's (1.26 for chrome, 1.22 for
            ' content); at the chrome maximum, the left padding is 18 × 1.26 = 22.68.
            Dim chromeScale As Single = Clamp(resolvedProfile.ChromeScale, 0.64F, 1.26F)
            Dim gapScale As Single = Clamp(resolvedProfile.GapScale, 0.5F, 1.2F)
            Dim contentScale As Single = Clamp(resolvedProfile.ContentScale, 0.64F, 1.22F)

            Me.ResponsiveProfile = resolvedProfile
            Me.PaddingLeftDip = 18.0F * chromeScale
            Me.PaddingTopDip = 16.0F * chromeScale
            Me.PaddingRightDip = 18.0F * chromeScale
            Me.PaddingBottomDip = 18.0F * chromeScale
            Me.ContentGapDip = 16.0F * gapScale
            ' These two sizes are upper limits; ApplyChildLayout also caps them by a share of the
            ' available content area.
            Me.StepperSlotHeightDip = 96.0F * contentScale
            Me.VerticalStepperWidthDip = 200.0F * contentScale
            ' Stacking is forced in three modes, while HideContent below applies only to
            ' collapsed, so compact and minimal wizards stack but still show their bodies.
            Me.ForceStacked = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
            Me.HideContent = resolvedProfile.IsCollapsed
        End Sub

        Friend Shared Function CreateForLogical(availableSizeDip As SKSize, sizeIntent As DRAVOLIOSize) As DRAVOLIOWizardLayoutPlan
            ' The context is built from the current runtime size profile at scale 1.0, so the
            ' values stay in logical units.
            Dim context As DRAVOLIOSizeLayoutIntegrationContext = DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIORuntimeSizeProfileService.Current, 1.0F, Nothing)
            Return New DRAVOLIOWizardLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(context, availableSizeDip, sizeIntent, Thresholds))
        End Function

        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            ' As in the stepper plan, a non-finite or non-positive scale becomes 1 rather than the
            ' minimum.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property PaddingLeftDip As Single
        Friend ReadOnly Property PaddingTopDip As Single
        Friend ReadOnly Property PaddingRightDip As Single
        Friend ReadOnly Property PaddingBottomDip As Single
        Friend ReadOnly Property ContentGapDip As Single
        Friend ReadOnly Property StepperSlotHeightDip As Single
        Friend ReadOnly Property VerticalStepperWidthDip As Single
        Friend ReadOnly Property ForceStacked As Boolean
        Friend ReadOnly Property HideContent As Boolean
    End Class

    ''' <summary>
    ''' Holds a snapshot of a status plus five flow-policy flags, which IsReady combines.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWizardReadinessManifest

        Private Sub New(status As DRAVOLIOWizardReadinessStatus, composesOfficialStepper As Boolean, hasFocusScopeBoundary As Boolean, publicWizardPageAbsent As Boolean, workflowServiceAbsent As Boolean, actionOrValidationOwnerAbsent As Boolean)
            Me.Status = status
            Me.ComposesOfficialStepper = composesOfficialStepper
            Me.HasFocusScopeBoundary = hasFocusScopeBoundary
            Me.PublicWizardPageAbsent = publicWizardPageAbsent
            Me.WorkflowServiceAbsent = workflowServiceAbsent
            Me.ActionOrValidationOwnerAbsent = actionOrValidationOwnerAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOWizardReadinessStatus
        Friend ReadOnly Property ComposesOfficialStepper As Boolean
        Friend ReadOnly Property HasFocusScopeBoundary As Boolean
        Friend ReadOnly Property PublicWizardPageAbsent As Boolean
        Friend ReadOnly Property WorkflowServiceAbsent As Boolean
        Friend ReadOnly Property ActionOrValidationOwnerAbsent As Boolean

        ''' <summary>
        ''' This is a plain AND, so any single false flag or a status other than Ready makes the
        ''' wizard not ready.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOWizardReadinessStatus.Ready AndAlso ComposesOfficialStepper AndAlso HasFocusScopeBoundary AndAlso PublicWizardPageAbsent AndAlso WorkflowServiceAbsent AndAlso ActionOrValidationOwnerAbsent
            End Get
        End Property

        ''' <summary>
        ''' The status passed in is always Ready, so IsReady depends only on the five policy flags.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOWizardReadinessManifest
            ' The flags are read from DRAVOLIOWizardFlowPolicy on every call, not cached.
            Return New DRAVOLIOWizardReadinessManifest(DRAVOLIOWizardReadinessStatus.Ready, DRAVOLIOWizardFlowPolicy.ComposesOfficialStepper, DRAVOLIOWizardFlowPolicy.HasFocusScopeBoundary, DRAVOLIOWizardFlowPolicy.HasNoPublicWizardPage, DRAVOLIOWizardFlowPolicy.HasNoWorkflowService, DRAVOLIOWizardFlowPolicy.HasNoActionOrValidationOwner)
        End Function

    End Class

End Namespace
