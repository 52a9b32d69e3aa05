' Draws a row or column of numbered step nodes joined by connectors, keeps an ordered list of
' steps with one selected index, and lets that selection move through the public API, keyboard
' input and next/previous navigation. Each mutation asks for a layout refresh when the size can
' change, then asks for a repaint. Selection changes raise CurrentStepChanged through a guard that
' swallows handler exceptions. Rendering builds a layout plan from the theme context and snaps the
' bounds, then paints connectors, an animated ring that slides from the old current node to the
' new one, the nodes and optional labels, in that order. Node positions are computed both when
' drawing and when placing the ring, so the two calculations must change together.
#Region "Imports"

Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Privarex.UI.Theming
Imports SkiaSharp

Imports System.Globalization
Imports System.Windows.Forms

#End Region

Namespace Controls

    ''' <summary>
    ''' Structured step-flow component for visual progress and step navigation.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOStepper
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant,
                   IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the whole type when the class is first used. If resolution throws, the
        ''' failure surfaces at that first use, not at each construction. Render asserts this
        ''' contract on every paint.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOStepper))

        ''' <summary>
        ''' Steps in display order. A step's position in this list is its index in every public
        ''' method and the basis of its 1-based node number.
        ''' </summary>
        Private ReadOnly _steps As New List(Of StepInfo)

        Private _orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal
        ''' <summary>
        ''' -1 means no selection and occurs only while the list is empty. Otherwise AddStep,
        ''' RemoveStep and SetCurrentStep keep it between 0 and Count - 1.
        ''' </summary>
        Private _currentIndex As Integer = -1
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' Raised after the selection changes through SetCurrentStep, RemoveStep, ClearSteps or
        ''' keyboard input. It is not raised when AddStep gives the first added step the initial
        ''' selection of 0.
        ''' </summary>
        Public Event CurrentStepChanged As EventHandler

        ''' <summary>
        ''' Present only while a selection animation is running. StopCurrentStepMotion disposes it
        ''' and clears it to Nothing.
        ''' </summary>
        Private _currentStepRunner As Motion.DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' The from/to indexes are -1 and progress is 1 when no animation is pending.
        ''' StartCurrentStepMotion sets them to the two indexes and progress 0, and each frame moves
        ''' progress toward 1.
        ''' </summary>
        Private _currentStepMotionFromIndex As Integer = -1
        Private _currentStepMotionToIndex As Integer = -1
        Private _currentStepMotionProgress As Single = 1.0F
        Private _hasCurrentStepMotion As Boolean

#Region "Constructors"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The With initializer writes the private field directly rather than going through the
        ''' Orientation setter, so a new instance triggers no layout refresh or repaint.
        ''' </summary>
        Public Shared Function Create(Optional orientation As DRAVOLIOStepperOrientation = DRAVOLIOStepperOrientation.Horizontal) As DRAVOLIOStepper
            Return New DRAVOLIOStepper() With {
                ._orientation = DRAVOLIOStepperFlowPolicy.NormalizeOrientation(orientation)
            }
        End Function

        Friend Shared Function [Default]() As DRAVOLIOStepper
            Return Create(DRAVOLIOStepperOrientation.Horizontal)
        End Function

#End Region

#Region "Public API"

        Public Property Orientation As DRAVOLIOStepperOrientation
            Get
                Return _orientation
            End Get
            Set(value As DRAVOLIOStepperOrientation)
                ' Compares after normalizing, so a value that normalizes to the current
                ' orientation causes no refresh or repaint.
                Dim normalized = DRAVOLIOStepperFlowPolicy.NormalizeOrientation(value)
                If _orientation = normalized Then Exit Property

                _orientation = normalized
                ' Orientation changes the desired and minimum sizes in MeasureIntrinsicSize, so
                ' layout must run again as well as paint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStepper.Orientation")
                InvalidateVisual()
            End Set
        End Property

        Public Property CurrentIndex As Integer
            Get
                Return _currentIndex
            End Get
            Set(value As Integer)
                ' Delegates to SetCurrentStep, so assignment follows the same rules: an
                ' out-of-range index throws, a disabled step is ignored, and -1 is accepted only
                ' when there are no steps.
                SetCurrentStep(value)
            End Set
        End Property

        Public ReadOnly Property StepCount As Integer
            Get
                Return _steps.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns the new step's index. Title and description are normalized by the StepInfo
        ''' constructor, and every new step starts as Pending.
        ''' </summary>
        Public Function AddStep(title As String, Optional description As String = Nothing) As Integer
            Dim step_ As New StepInfo(title, description)
            _steps.Add(step_)

            ' The first step added becomes selected without raising CurrentStepChanged and without
            ' starting the selection animation.
            If _currentIndex < 0 Then _currentIndex = 0

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStepper.AddStep")
            InvalidateVisual()
            Return _steps.Count - 1
        End Function

        ''' <summary>
        ''' Removes the step and then adjusts the selection so it stays in range and, where
        ''' possible, keeps pointing at the same logical step. The branches are tested in order, so
        ''' emptying the list wins over the other two.
        ''' </summary>
        Public Function RemoveStep(index As Integer) As DRAVOLIOStepper
            ValidateIndex(index)
            _steps.RemoveAt(index)

            Dim selectionChanged = False
            If _steps.Count = 0 Then
                selectionChanged = (_currentIndex <> -1)
                _currentIndex = -1
            ElseIf _currentIndex >= _steps.Count Then
                _currentIndex = _steps.Count - 1
                selectionChanged = True
            ElseIf index <= _currentIndex AndAlso _currentIndex > 0 Then
                _currentIndex -= 1
                selectionChanged = True
            End If

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStepper.RemoveStep")
            InvalidateVisual()
            ' The event is raised only after the list, index, layout request and repaint are all
            ' updated, so handlers see consistent state.
            If selectionChanged Then RaiseCurrentStepChangedSafe()

            Return Me
        End Function

        Public Function ClearSteps() As DRAVOLIOStepper
            ' Returning early on an empty list avoids a layout refresh and repaint when nothing
            ' changes.
            If _steps.Count = 0 Then
                Return Me
            End If

            _steps.Clear()
            Dim selectionChanged = (_currentIndex <> -1)
            _currentIndex = -1
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStepper.ClearSteps")
            InvalidateVisual()
            If selectionChanged Then RaiseCurrentStepChangedSafe()
            Return Me
        End Function

        Public Function GetStepTitle(index As Integer) As String
            ValidateIndex(index)
            Return _steps(index).Title
        End Function

        ''' <summary>
        ''' Both texts pass through the same normalization as in AddStep, so stored titles and
        ''' descriptions always come out of the flow policy.
        ''' </summary>
        Public Function SetStepText(index As Integer,
                                    title As String,
                                    Optional description As String = Nothing) As DRAVOLIOStepper
            ValidateIndex(index)
            _steps(index).Title = DRAVOLIOStepperFlowPolicy.NormalizeStepTitle(title)
            _steps(index).Description = DRAVOLIOStepperFlowPolicy.NormalizeStepDescription(description)
            ' Text changes are announced before layout is requested, because label content can
            ' affect measured size.
            RaiseTextChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOStepper.SetStepText")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Returns the state used for painting, not the stored state. The stored value is combined
        ''' with the current index through the flow policy, so the selected step can report
        ''' differently from what SetStepState stored.
        ''' </summary>
        Public Function GetStepState(index As Integer) As DRAVOLIOStepperStepState
            ValidateIndex(index)
            Return ResolveRenderState(index)
        End Function

        ''' <summary>
        ''' Only repaints, because state affects colors and node glyphs but not measured size.
        ''' Marking the selected step Disabled does not move the selection.
        ''' </summary>
        Public Function SetStepState(index As Integer, state As DRAVOLIOStepperStepState) As DRAVOLIOStepper
            ValidateIndex(index)
            _steps(index).State = DRAVOLIOStepperFlowPolicy.NormalizeState(state)
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' -1 is accepted only when there are no steps. In that case the selection is cleared and
        ''' the event raised only if it was not already -1. Any other out-of-range index throws.
        ''' </summary>
        Public Sub SetCurrentStep(index As Integer)
            If index = -1 AndAlso _steps.Count = 0 Then
                If _currentIndex <> -1 Then
                    _currentIndex = -1
                    InvalidateVisual()
                    RaiseCurrentStepChangedSafe()
                End If
                Return
            End If

            ValidateIndex(index)
            ' Selecting a disabled step is silently ignored rather than rejected with an
            ' exception.
            If _steps(index).State = DRAVOLIOStepperStepState.Disabled Then Return
            If _currentIndex = index Then Return

            ' The index is assigned before the animation starts, so the animation records the old
            ' and new positions. The event fires last so that handlers reading CurrentIndex see
            ' the new value.
            Dim previousIndex = _currentIndex
            _currentIndex = index
            StartCurrentStepMotion(previousIndex, _currentIndex)
            InvalidateVisual()
            RaiseCurrentStepChangedSafe()
        End Sub

        Public Sub MoveNext()
            ' The enabled-step predicate lets the flow policy skip disabled steps. A negative
            ' result or an unchanged index means there is nowhere to move.
            Dim nextIndex = DRAVOLIOStepperFlowPolicy.ResolveNextEnabledIndex(_currentIndex,
                                                                          _steps.Count,
                                                                          AddressOf IsStepEnabledForSelection)
            If nextIndex < 0 OrElse nextIndex = _currentIndex Then Return

            SetCurrentStep(nextIndex)
        End Sub

        Public Sub MovePrevious()
            ' Mirrors MoveNext in the other direction and uses the same predicate and no-op rules.
            Dim previousIndex = DRAVOLIOStepperFlowPolicy.ResolvePreviousEnabledIndex(_currentIndex,
                                                                                  _steps.Count,
                                                                                  AddressOf IsStepEnabledForSelection)
            If previousIndex < 0 OrElse previousIndex = _currentIndex Then Return

            SetCurrentStep(previousIndex)
        End Sub

        Public Function WithOrientation(value As DRAVOLIOStepperOrientation) As DRAVOLIOStepper
            Orientation = value
            Return Me
        End Function

        Public Function WithCurrentStep(index As Integer) As DRAVOLIOStepper
            SetCurrentStep(index)
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOStepper
            SetSize(sizeIntent)
            Return Me
        End Function

#End Region

#Region "Layout Participant"

        ''' <summary>
        ''' The preferred and minimum sizes both run the full intrinsic measurement and return
        ''' different parts of the same result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Dim sizeContext = CreateSizeContext(context)
            Dim result = MeasureIntrinsicSize(sizeContext, SizeIntent)
            Return result.DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Dim sizeContext = CreateSizeContext(context)
            Dim result = MeasureIntrinsicSize(sizeContext, SizeIntent)
            Return result.MinSize
        End Function

        ''' <summary>
        ''' The minimum is 220 wide and either 180 (vertical) or 86 (horizontal) tall. The maximum
        ''' is unbounded in both directions, and no insets are applied.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desired = ResolveDesiredSize()
            Dim minimum As New SKSize(220.0F, If(_orientation = DRAVOLIOStepperOrientation.Vertical, 180.0F, 86.0F))
            Return DRAVOLIOSizeResolver.FromMeasured(desired,
                                                minimum,
                                                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                                DRAVOLIOSize.Normalize(intent),
                                                resolvedContext,
                                                True,
                                                _orientation = DRAVOLIOStepperOrientation.Vertical,
                                                DRAVOLIOLayoutInset.Empty,
                                                DRAVOLIOLayoutInset.Empty,
                                                DRAVOLIOLayoutInset.Empty,
                                                False)
        End Function

        ''' <summary>
        ''' An empty stepper is measured as if it had one step. Example: 3 horizontal steps give a
        ''' width of max(220, 3 * 150 + 2 * 18) = 486 and a height of 86. 5 vertical steps give 220
        ''' by max(180, 5 * 58) = 290.
        ''' </summary>
        Private Function ResolveDesiredSize() As SKSize
            Dim stepCount = Math.Max(1, _steps.Count)
            If _orientation = DRAVOLIOStepperOrientation.Vertical Then
                Return New SKSize(220.0F, Math.Max(180.0F, stepCount * 58.0F))
            End If

            Dim width = Math.Max(220.0F, stepCount * 150.0F + (stepCount - 1) * 18.0F)
            Return New SKSize(width, 86.0F)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' With no layout context, a default size context is used so measurement still works.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

#End Region

#Region "Render"

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Very small bounds are skipped before any layout plan is built.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _contract.AssertConsumable()

            Dim layoutPlan = DRAVOLIOStepperLayoutPlan.Create(ctx, pixelBounds, SizeIntent)
            Dim dpi = layoutPlan.Dpi
            ' Bounds are snapped with the plan's DPI, and the size is checked again because
            ' snapping can shrink a rectangle below the drawable threshold.
            Dim bounds = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            If _orientation = DRAVOLIOStepperOrientation.Vertical Then
                DrawVertical(canvas, ctx, bounds, layoutPlan)
            Else
                DrawHorizontal(canvas, ctx, bounds, layoutPlan)
            End If
        End Sub

        ''' <summary>
        ''' Spreads the step centers evenly between the first and last node positions, so the
        ''' spacing follows the available width rather than a fixed pitch.
        ''' </summary>
        Private Sub DrawHorizontal(canvas As SKCanvas,
                                   ctx As DRAVOLIOThemeContext,
                                   bounds As SKRect,
                                   plan As DRAVOLIOStepperLayoutPlan)
            If plan Is Nothing Then Return

            Dim dpi = plan.Dpi
            Dim count = _steps.Count
            If count <= 0 Then Return

            Dim radius = plan.RadiusPx
            ' Node centers sit one vertical inset plus one radius below the top edge. Left and
            ' right are pulled in by radius plus inset so the end nodes lie fully inside the
            ' bounds.
            Dim centerY = bounds.Top + plan.VerticalEdgeInsetPx + radius
            Dim left = bounds.Left + radius + plan.HorizontalEdgeInsetPx
            Dim right = bounds.Right - radius - plan.HorizontalEdgeInsetPx
            Dim usable = Math.Max(1.0F, right - left)
            ' Example: bounds from 0 to 500, radius 12 and inset 8 give left 20, right 480 and
            ' usable 460. With 3 steps the gap is 230, so the centers are 20, 250 and 480. A
            ' single step has no gap and sits at the left position.
            Dim gap = If(count = 1, 0.0F, usable / (count - 1))
            Dim isRtl = DRAVOLIOStepperFlowPolicy.ResolveRightToLeft()

            For index = 0 To count - 2
                ' Connector ends are moved by one radius toward each other so the line runs
                ' between circle edges. In right-to-left layout the next step lies to the left, so
                ' the offsets swap sign.
                Dim x1 = ResolveHorizontalStepX(left, gap, index, count, isRtl) + If(isRtl, -radius, radius)
                Dim x2 = ResolveHorizontalStepX(left, gap, index + 1, count, isRtl) + If(isRtl, radius, -radius)
                ' The connector after step i is drawn as completed when i is before the current
                ' index. Example: with current 2, the connectors 0-1 and 1-2 are accented.
                DrawConnector(canvas, ctx, x1, centerY, x2, centerY, plan, index < _currentIndex)
            Next

            ' The moving ring is painted after the connectors and before the nodes, so the nodes
            ' cover it except where its larger radius extends past a node's fill.
            DrawCurrentStepMotionOverlay(canvas, ctx, bounds, plan)

            For index = 0 To count - 1
                Dim centerX = ResolveHorizontalStepX(left, gap, index, count, isRtl)
                DrawStepNode(canvas, ctx, centerX, centerY, plan, index)

                If plan.ShowLabels Then
                    ' The label box is centered under the node, is TextMaxWidthPx wide, starts
                    ' TextGapPx below the circle and runs to the bottom of the bounds.
                    Dim textRect = New SKRect(centerX - plan.TextMaxWidthPx / 2.0F,
                                              centerY + radius + plan.TextGapPx,
                                              centerX + plan.TextMaxWidthPx / 2.0F,
                                              bounds.Bottom)
                    DrawStepText(canvas, ctx, index, textRect, plan, True)
                End If
            Next
        End Sub

        ''' <summary>
        ''' In right-to-left layout the visual slot is mirrored. Example: with 3 steps, index 0
        ''' takes slot 2, the right-most position.
        ''' </summary>
        Private Shared Function ResolveHorizontalStepX(left As Single,
                                                       stepGap As Single,
                                                       index As Integer,
                                                       count As Integer,
                                                       isRtl As Boolean) As Single
            Dim visualIndex = If(isRtl, count - 1 - index, index)
            Return left + stepGap * visualIndex
        End Function

        ''' <summary>
        ''' Unlike the horizontal layout, the vertical one uses a fixed step pitch from the plan and
        ''' does not spread the steps to fill the bounds.
        ''' </summary>
        Private Sub DrawVertical(canvas As SKCanvas,
                                 ctx As DRAVOLIOThemeContext,
                                 bounds As SKRect,
                                 plan As DRAVOLIOStepperLayoutPlan)
            If plan Is Nothing Then Return

            Dim dpi = plan.Dpi
            Dim count = _steps.Count
            If count <= 0 Then Return

            Dim radius = plan.RadiusPx
            Dim centerX = bounds.Left + radius + plan.HorizontalEdgeInsetPx
            Dim top = bounds.Top + radius + plan.VerticalEdgeInsetPx
            Dim stepHeight = plan.VerticalStepHeightPx

            For index = 0 To count - 2
                ' Each connector runs from one radius below one node center to one radius above
                ' the next, so it does not overlap the circles.
                Dim y1 = top + stepHeight * index + radius
                Dim y2 = top + stepHeight * (index + 1) - radius
                DrawConnector(canvas, ctx, centerX, y1, centerX, y2, plan, index < _currentIndex)
            Next

            DrawCurrentStepMotionOverlay(canvas, ctx, bounds, plan)

            For index = 0 To count - 1
                Dim centerY = top + stepHeight * index
                DrawStepNode(canvas, ctx, centerX, centerY, plan, index)

                If plan.ShowLabels Then
                    ' Vertical labels sit to the right of the node, start level with the node's
                    ' top, and are limited to one step pitch minus the vertical inset.
                    Dim textRect = New SKRect(centerX + radius + plan.TextGapPx,
                                              centerY - radius,
                                              bounds.Right - plan.HorizontalEdgeInsetPx,
                                              centerY + stepHeight - plan.VerticalEdgeInsetPx)
                    DrawStepText(canvas, ctx, index, textRect, plan, False)
                End If
            Next
        End Sub

        Private Sub DrawConnector(canvas As SKCanvas,
                                  ctx As DRAVOLIOThemeContext,
                                  x1 As Single,
                                  y1 As Single,
                                  x2 As Single,
                                  y2 As Single,
                                  plan As DRAVOLIOStepperLayoutPlan,
                                  completed As Boolean)
            ' Completed connectors use the accent color at alpha 235. Others use the muted color
            ' at alpha 92. Without a plan the stroke falls back to 1 pixel.
            Using connectorPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = If(plan Is Nothing, 1.0F, plan.ConnectorStrokePx),
                .Color = If(completed,
                            ResolveAccentColor(ctx).WithAlpha(235),
                            ResolveMutedColor(ctx).WithAlpha(92))
            }
                canvas.DrawLine(x1, y1, x2, y2, connectorPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Fills the circle, strokes its outline at the same radius, then centers the node glyph in
        ''' the circle's bounding square.
        ''' </summary>
        Private Sub DrawStepNode(canvas As SKCanvas,
                                 ctx As DRAVOLIOThemeContext,
                                 x As Single,
                                 y As Single,
                                 plan As DRAVOLIOStepperLayoutPlan,
                                 index As Integer)
            If plan Is Nothing Then Return

            Dim dpi = plan.Dpi
            Dim state = ResolveRenderState(index)
            Dim radius = plan.RadiusPx
            Dim fillColor = ResolveStateColor(ctx, state)
            Dim strokeColor = ResolveStrokeColor(ctx, state)

            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = fillColor
            }
                canvas.DrawCircle(x, y, radius, fillPaint)
            End Using

            Using strokePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, plan.ConnectorStrokePx * 0.7F),
                .Color = strokeColor
            }
                canvas.DrawCircle(x, y, radius, strokePaint)
            End Using

            Dim nodeText = ResolveNodeText(index, state)
            Dim labelRect = New SKRect(x - radius, y - radius, x + radius, y + radius)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        nodeText,
                                                        labelRect,
                                                        dpi,
                                                        DRAVOLIOTextStyle.Small,
                                                        ResolveNodeTextColor(ctx, state),
                                                        TypographyTextPrimitives.TextAlign.Center,
                                                        False,
                                                        Nothing,
                                                        0.6F,
                                                        18,
                                                        0,
                                                        0.75F,
                                                        Nothing,
                                                        Nothing)
        End Sub

        ''' <summary>
        ''' The title takes a fixed 20 logical pixels scaled by DPI. A description line of 17 scaled
        ''' pixels follows only when the plan shows descriptions and the text is not blank.
        ''' </summary>
        Private Sub DrawStepText(canvas As SKCanvas,
                                 ctx As DRAVOLIOThemeContext,
                                 index As Integer,
                                 rect As SKRect,
                                 plan As DRAVOLIOStepperLayoutPlan,
                                 center As Boolean)
            If plan Is Nothing Then Return

            Dim dpi = plan.Dpi
            Dim title = _steps(index).Title
            Dim description = _steps(index).Description

            Dim align = If(center,
                           TypographyTextPrimitives.TextAlign.Center,
                           TypographyTextPrimitives.TextAlign.Left)
            Dim titleRect = New SKRect(rect.Left, rect.Top, rect.Right, rect.Top + (20.0F * dpi))
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        title,
                                                        titleRect,
                                                        dpi,
                                                        DRAVOLIOTextStyle.Small,
                                                        ResolveTitleColor(ctx, ResolveRenderState(index)),
                                                        align,
                                                        False,
                                                        Nothing,
                                                        0.6F,
                                                        18,
                                                        0,
                                                        0.75F,
                                                        Nothing,
                                                        Nothing)

            If plan.ShowDescriptions AndAlso
               Not String.IsNullOrWhiteSpace(description) Then
                Dim descriptionRect = New SKRect(rect.Left, titleRect.Bottom, rect.Right, titleRect.Bottom + (17.0F * dpi))
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx,
                                                            description,
                                                            descriptionRect,
                                                            dpi,
                                                            DRAVOLIOTextStyle.Small,
                                                            ResolveDescriptionColor(ctx, ResolveRenderState(index)),
                                                            align,
                                                            False,
                                                            Nothing,
                                                            0.6F,
                                                            18,
                                                            0,
                                                            0.75F,
                                                            Nothing,
                                                            Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Expects a valid index, because it reads the stored state from the list directly.
        ''' </summary>
        Private Function ResolveRenderState(index As Integer) As DRAVOLIOStepperStepState
            Return DRAVOLIOStepperFlowPolicy.ResolveRenderState(index, _currentIndex, _steps(index).State)
        End Function

        ''' <summary>
        ''' Completed shows a check mark, Error shows "!", and every other state shows the 1-based
        ''' position. The invariant culture keeps the digits the same in every locale.
        ''' </summary>
        Private Shared Function ResolveNodeText(index As Integer, state As DRAVOLIOStepperStepState) As String
            If state = DRAVOLIOStepperStepState.Completed Then Return "✓"
            If state = DRAVOLIOStepperStepState.Error Then Return "!"
            Return (index + 1).ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ResolveStateColor(ctx As DRAVOLIOThemeContext, state As DRAVOLIOStepperStepState) As SKColor
            Select Case state
                Case DRAVOLIOStepperStepState.Current,
                     DRAVOLIOStepperStepState.Completed
                    Dim accent = ResolveAccentColor(ctx)
                    ' Current and Completed share the accent fill. Current is slightly more opaque
                    ' (245 against 235).
                    Return accent.WithAlpha(If(state = DRAVOLIOStepperStepState.Current, CByte(245), CByte(235)))
                Case DRAVOLIOStepperStepState.Error
                    Dim danger = Color.Interaction.DangerTint
                    Return danger.WithAlpha(235)
                Case DRAVOLIOStepperStepState.Disabled
                    Dim muted = ResolveMutedColor(ctx)
                    Return muted.WithAlpha(70)
                ' Pending and any state not named above get the faintest fill, muted at alpha 34.
                Case Else
                    Dim muted = ResolveMutedColor(ctx)
                    Return muted.WithAlpha(34)
            End Select
        End Function

        ''' <summary>
        ''' Only Pending and Disabled get a muted outline. Every other state, Error included, is
        ''' outlined in the accent color.
        ''' </summary>
        Private Shared Function ResolveStrokeColor(ctx As DRAVOLIOThemeContext, state As DRAVOLIOStepperStepState) As SKColor
            If state = DRAVOLIOStepperStepState.Pending OrElse state = DRAVOLIOStepperStepState.Disabled Then
                Dim muted = ResolveMutedColor(ctx)
                Return muted.WithAlpha(92)
            End If

            Dim accent = ResolveAccentColor(ctx)
            Return accent.WithAlpha(245)
        End Function

        ''' <summary>
        ''' White glyphs are used on the solid accent and danger fills. Pending and Disabled use a
        ''' faded primary text color instead, because their fills are nearly transparent.
        ''' </summary>
        Private Shared Function ResolveNodeTextColor(ctx As DRAVOLIOThemeContext, state As DRAVOLIOStepperStepState) As SKColor
            If state = DRAVOLIOStepperStepState.Pending OrElse state = DRAVOLIOStepperStepState.Disabled Then
                Dim title = ResolveTitleFallbackColor(ctx)
                Return title.WithAlpha(120)
            End If

            Return SKColors.White
        End Function

        ''' <summary>
        ''' Disabled is muted, Current is accented, Pending uses primary text at alpha 120, and the
        ''' remaining states use primary text at alpha 235.
        ''' </summary>
        Private Shared Function ResolveTitleColor(ctx As DRAVOLIOThemeContext, state As DRAVOLIOStepperStepState) As SKColor
            If state = DRAVOLIOStepperStepState.Disabled Then
                Dim muted = ResolveMutedColor(ctx)
                Return muted.WithAlpha(70)
            End If

            If state = DRAVOLIOStepperStepState.Current Then
                Dim accent = ResolveAccentColor(ctx)
                Return accent.WithAlpha(245)
            End If

            Dim title = ResolveTitleFallbackColor(ctx)
            Return title.WithAlpha(If(state = DRAVOLIOStepperStepState.Pending, CByte(120), CByte(235)))
        End Function

        Private Shared Function ResolveDescriptionColor(ctx As DRAVOLIOThemeContext, state As DRAVOLIOStepperStepState) As SKColor
            If state = DRAVOLIOStepperStepState.Disabled Then
                Dim muted = ResolveMutedColor(ctx)
                Return muted.WithAlpha(70)
            End If

            Dim description = ResolveMutedColor(ctx)
            Return description.WithAlpha(If(state = DRAVOLIOStepperStepState.Pending, CByte(120), CByte(235)))
        End Function

        ''' <summary>
        ''' Falls back from the brand primary color to the semantic Info color and then to the
        ''' static accent, so a theme context with missing parts still yields a color.
        ''' </summary>
        Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If

            Return Color.Accent.Accent2
        End Function

        ''' <summary>
        ''' Uses the theme's secondary text color when available, otherwise the static secondary
        ''' text color.
        ''' </summary>
        Private Shared Function ResolveMutedColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText
            End If

            Return Color.Text.Secondary
        End Function

        ''' <summary>
        ''' Uses the theme's primary text color when available, otherwise the static primary text
        ''' color.
        ''' </summary>
        Private Shared Function ResolveTitleFallbackColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText
            End If

            Return Color.Text.Primary
        End Function

#End Region

#Region "Architecture Manifest"

        Friend Function CreateStepperReadinessManifest() As DRAVOLIOStepperReadinessManifest
            ' Builds a manifest from the shared current definition and reads no instance state.
            Return DRAVOLIOStepperReadinessManifest.CreateCurrent()
        End Function

#End Region

#Region "Validation & Events"

        ''' <summary>
        ''' Out-of-range indexes report False rather than throwing, so the flow policy can probe
        ''' past either end of the list.
        ''' </summary>
        Private Function IsStepEnabledForSelection(index As Integer) As Boolean
            If index < 0 OrElse index >= _steps.Count Then Return False
            Return _steps(index).State <> DRAVOLIOStepperStepState.Disabled
        End Function

        Private Sub ValidateIndex(index As Integer)
            If index < 0 OrElse index >= _steps.Count Then
                ' Public accessors and mutators all pass through here, so a bad index fails before
                ' any state changes.
                Throw New ArgumentOutOfRangeException(NameOf(index))
            End If
        End Sub

        ''' <summary>
        ''' By the time this runs, the selection change is already committed. An exception from a
        ''' handler is passed to the diagnostics silencer instead of reaching the caller, so the
        ''' caller's operation still completes.
        ''' </summary>
        Private Sub RaiseCurrentStepChangedSafe()
            Try
                RaiseEvent CurrentStepChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOStepper.CurrentStepChanged",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

#End Region

#Region "Input"

        ''' <summary>
        ''' Supports keyboard step navigation along the stepper's orientation.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            ' The flow policy maps the key to a target using orientation, reading direction and
            ' the enabled-step predicate. The key counts as handled only when the selection would
            ' actually move.
            If Not Enabled Then Return False

            Dim nextIndex = DRAVOLIOStepperFlowPolicy.ResolveKeyboardStepIndex(keyCode,
                                                                          _currentIndex,
                                                                          _steps.Count,
                                                                          _orientation,
                                                                          DRAVOLIOStepperFlowPolicy.ResolveRightToLeft(),
                                                                          AddressOf IsStepEnabledForSelection)
            If nextIndex >= 0 AndAlso nextIndex <> _currentIndex Then
                SetCurrentStep(nextIndex)
                Return True
            End If

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return True
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The local flag makes repeated Dispose calls do nothing. The animation runner is
            ' disposed and its state reset before the base class is torn down.
            If _disposedLocal Then Return
            _disposedLocal = True
            StopCurrentStepMotion(True)
            MyBase.Dispose(disposing)
        End Sub

#End Region

#Region "Current Step Motion"

        ''' <summary>
        ''' Any running animation is stopped without resetting its fields, because they are
        ''' overwritten just below. There is no animation when there was no previous selection, for
        ''' example after the first AddStep.
        ''' </summary>
        Private Sub StartCurrentStepMotion(previousIndex As Integer, nextIndex As Integer)
            StopCurrentStepMotion(False)

            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                _hasCurrentStepMotion = False
                _currentStepMotionProgress = 1.0F
                Return
            End If

            _currentStepMotionFromIndex = previousIndex
            _currentStepMotionToIndex = nextIndex
            _currentStepMotionProgress = 0.0F
            _hasCurrentStepMotion = True

            Dim plan = Motion.DRAVOLIOMotionSystem.CreateTransitionPlan(Motion.DRAVOLIOMotionTokenId.IndicatorMove, 0.0F, 1.0F)
            ' When the motion system chooses not to animate, the completion path runs at once,
            ' which leaves the fields in their idle values.
            If Not plan.ShouldAnimate Then
                CompleteCurrentStepMotionFrame(Nothing)
                Return
            End If

            ' The runner repaints through InvalidateVisual, reports progress through the frame
            ' callback and finishes through the completion callback, which disposes this runner.
            _currentStepRunner = Motion.DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOStepper.CurrentStep",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyCurrentStepMotionFrame,
                AddressOf CompleteCurrentStepMotionFrame,
                Nothing)
            _currentStepRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Progress is clamped so the overlay never moves outside the line between the two nodes.
        ''' </summary>
        Private Sub ApplyCurrentStepMotionFrame(frame As Motion.DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            _currentStepMotionProgress = Motion.DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasCurrentStepMotion = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Ignores the frame. Completion always resets to the idle state and repaints once so the
        ''' ring disappears.
        ''' </summary>
        Private Sub CompleteCurrentStepMotionFrame(frame As Motion.DRAVOLIOMotionFrame)
            StopCurrentStepMotion(True)
            InvalidateVisual()
        End Sub

        Private Sub StopCurrentStepMotion(resetState As Boolean)
            If _currentStepRunner IsNot Nothing Then
                _currentStepRunner.Dispose()
                _currentStepRunner = Nothing
            End If

            If resetState Then
                _currentStepMotionFromIndex = -1
                _currentStepMotionToIndex = -1
                _currentStepMotionProgress = 1.0F
                _hasCurrentStepMotion = False
            End If
        End Sub

        ''' <summary>
        ''' All three conditions must hold. After completion or disposal the runner is Nothing, so
        ''' the overlay stops drawing even if a flag were left set.
        ''' </summary>
        Private Function IsCurrentStepMotionActive() As Boolean
            Return _hasCurrentStepMotion AndAlso
                   _currentStepRunner IsNot Nothing AndAlso
                   _currentStepRunner.IsRunning
        End Function

        Private Sub DrawCurrentStepMotionOverlay(canvas As SKCanvas,
                                                 ctx As DRAVOLIOThemeContext,
                                                 bounds As SKRect,
                                                 plan As DRAVOLIOStepperLayoutPlan)
            ' Both recorded indexes are checked against the current count, because steps can be
            ' removed while an animation is still running.
            If canvas Is Nothing OrElse
               plan Is Nothing OrElse
               Not IsCurrentStepMotionActive() OrElse
               _currentStepMotionFromIndex < 0 OrElse
               _currentStepMotionFromIndex >= _steps.Count OrElse
               _currentStepMotionToIndex < 0 OrElse
               _currentStepMotionToIndex >= _steps.Count Then Return

            Dim fromPoint = ResolveStepNodePoint(bounds, plan, _currentStepMotionFromIndex)
            Dim toPoint = ResolveStepNodePoint(bounds, plan, _currentStepMotionToIndex)
            ' NaN is the sentinel from ResolveStepNodePoint for a position that cannot be
            ' resolved.
            If Single.IsNaN(fromPoint.X) OrElse
               Single.IsNaN(fromPoint.Y) OrElse
               Single.IsNaN(toPoint.X) OrElse
               Single.IsNaN(toPoint.Y) Then Return

            Dim progress = Motion.DRAVOLIOMotionSystem.ClampProgress(_currentStepMotionProgress)
            ' Linear interpolation between the two node centers. Example: from (20, 30) to (250,
            ' 30) at progress 0.5 gives (135, 30).
            Dim x = fromPoint.X + (toPoint.X - fromPoint.X) * progress
            Dim y = fromPoint.Y + (toPoint.Y - fromPoint.Y) * progress
            ' The ring is 2 logical pixels wider than a node, so it stays visible around the node
            ' it passes over.
            Dim radius = plan.RadiusPx + (2.0F * plan.Dpi)
            Using stepPaint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, plan.ConnectorStrokePx),
                .Color = ResolveAccentColor(ctx).WithAlpha(245),
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawCircle(x, y, radius, stepPaint)
            End Using
        End Sub

        ''' <summary>
        ''' Repeats the center calculations from DrawHorizontal and DrawVertical. A change to either
        ''' drawing layout must be made here as well, or the ring will drift off the nodes.
        ''' </summary>
        Private Function ResolveStepNodePoint(bounds As SKRect,
                                              plan As DRAVOLIOStepperLayoutPlan,
                                              index As Integer) As SKPoint
            If plan Is Nothing OrElse
               bounds.Width <= 1.0F OrElse
               bounds.Height <= 1.0F OrElse
               index < 0 OrElse
               index >= _steps.Count Then
                Return New SKPoint(Single.NaN, Single.NaN)
            End If

            If _orientation = DRAVOLIOStepperOrientation.Vertical Then
                Dim centerX = bounds.Left + plan.RadiusPx + plan.HorizontalEdgeInsetPx
                Dim top = bounds.Top + plan.RadiusPx + plan.VerticalEdgeInsetPx
                Return New SKPoint(centerX, top + plan.VerticalStepHeightPx * index)
            End If

            Dim count = _steps.Count
            Dim radius = plan.RadiusPx
            Dim centerY = bounds.Top + plan.VerticalEdgeInsetPx + radius
            Dim left = bounds.Left + radius + plan.HorizontalEdgeInsetPx
            Dim right = bounds.Right - radius - plan.HorizontalEdgeInsetPx
            Dim usable = Math.Max(1.0F, right - left)
            Dim gap = If(count = 1, 0.0F, usable / (count - 1))
            Dim isRtl = DRAVOLIOStepperFlowPolicy.ResolveRightToLeft()
            Dim visualIndex = If(isRtl, count - 1 - index, index)
            Return New SKPoint(left + gap * visualIndex, centerY)
        End Function

#End Region

#Region "Nested Types"

        ''' <summary>
        ''' Holds the mutable data for one step. The selected index is kept on the control, not
        ''' here.
        ''' </summary>
        Private NotInheritable Class StepInfo
            Friend Property Title As String
            Friend Property Description As String
            Friend Property State As DRAVOLIOStepperStepState

            Friend Sub New(title As String, description As String)
                Me.Title = DRAVOLIOStepperFlowPolicy.NormalizeStepTitle(title)
                Me.Description = DRAVOLIOStepperFlowPolicy.NormalizeStepDescription(description)
                ' Every new step starts as Pending, whatever its position in the list.
                Me.State = DRAVOLIOStepperStepState.Pending
            End Sub

        End Class

#End Region

    End Class

End Namespace
