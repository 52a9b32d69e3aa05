' Measure measures the wrapped content node once and stores the result in instance fields. Arrange
' reads those fields, so Measure is expected to run first; otherwise Arrange logs a warning and
' uses the viewport height as the content height. Arrange insets the bounds by the padding to form
' the viewport, narrows it for a scrollbar when the content is taller, centers the content
' horizontally and shifts it up by the context's scroll offset. It always reports a scroll
' request, and it clips every child placement to the viewport unless the scalability policy blocks
' the output.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Composition
    ''' <summary>
    ''' Internal vertical scroll node for Page/Form composition.
    ''' Measures content with an unbounded logical height, then arranges
    ''' the real logical size into a fixed viewport with scroll requests.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVerticalScrollLayoutNode
        Implements IMASLayoutNode

        ''' <summary>
        ''' This text is the message on the non-virtualized scroll warning produced in
        ''' AddScrollScalabilityDiagnosticIfNeeded.
        ''' </summary>
        Private Const CompositionScrollOwnerRouteGuidance As String = "Use a Privarex UI Data/Virtualization owner for large repeated item sets"
        Friend Shared ReadOnly NonVirtualizedScrollScalabilityWarningCode As String = "DRAVOLIOLayout.ScrollNonVirtualizedContent"
        Friend Shared ReadOnly NonVirtualizedScrollScalabilityBlockCode As String = "DRAVOLIOLayout.ScrollNonVirtualizedContentBlocked"

        Private ReadOnly _content As IMASLayoutNode
        Private ReadOnly _scrollKey As String
        Private ReadOnly _maxContentWidth As Single
        Private ReadOnly _padding As DRAVOLIOLayoutThickness

        ''' <summary>
        ''' This is the content size from the latest Measure, and Arrange uses it. Each Measure call
        ''' overwrites it.
        ''' </summary>
        Private _lastMeasuredContentSize As SKSize = SKSize.Empty
        ''' <summary>
        ''' This separates "never measured" from "measured at zero height". Arrange uses the
        ''' fallback in either case.
        ''' </summary>
        Private _hasMeasuredContent As Boolean

        Friend Sub New(content As IMASLayoutNode, scrollKey As String, Optional maxContentWidth As Single = 0, Optional padding As DRAVOLIOLayoutThickness = Nothing)
            If content Is Nothing Then
                Throw New ArgumentNullException(NameOf(content))
            End If

            _content = content
            _scrollKey = NormalizeKey(scrollKey)
            ' A maximum width that is NaN, infinite, zero or negative is stored as 0, which means
            ' no cap.
            _maxContentWidth = If(IsFinitePositive(maxContentWidth), maxContentWidth, 0)
            _padding = padding
        End Sub

        Public Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure
            If context Is Nothing Then Return SKSize.Empty

            Dim availableWidth = SafeSize(context.AvailableSize.Width)
            Dim availableHeight = SafeSize(context.AvailableSize.Height)
            Dim contentWidth = ResolveContentWidth(availableWidth)

            ' The content is measured with infinite height so it reports its full natural height,
            ' which becomes the scroll range.
            Dim contentAvailableSize As New SKSize(contentWidth, Single.PositiveInfinity)
            _lastMeasuredContentSize =
                _content.Measure(New DRAVOLIOLayoutMeasureContext(
                    contentAvailableSize,
                    context.IntegrationContext,
                    context.Diagnostics))
            _hasMeasuredContent = True

            ' The node always asks for the whole available area, whatever the content size,
            ' because scrolling absorbs any overflow.
            Return New SKSize(availableWidth, availableHeight)
        End Function

        Public Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange
            Dim result As New DRAVOLIOLayoutArrangeResult()
            If context Is Nothing Then Return result

            Dim bounds = context.BoundsLogical
            ' Very small bounds still produce a scroll request, with an empty viewport and zero
            ' heights, so the scroll key is reported without a usable range.
            If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                AddScrollRequest(result, SKRect.Empty, 0, 0)
                Return result
            End If

            Dim padLeft = DRAVOLIOLayoutThickness.SafeValue(_padding.Left)
            Dim padTop = DRAVOLIOLayoutThickness.SafeValue(_padding.Top)
            Dim padRight = DRAVOLIOLayoutThickness.SafeValue(_padding.Right)
            Dim padBottom = DRAVOLIOLayoutThickness.SafeValue(_padding.Bottom)

            ' The default insets apply only when all four sides are zero or less. Any single
            ' positive side turns the defaults off, so padding (0,10,0,0) leaves the other three
            ' sides at 0.
            If padLeft <= 0 AndAlso padRight <= 0 AndAlso padTop <= 0 AndAlso padBottom <= 0 Then
                padLeft = 24
                padTop = 24
                padRight = 24
                padBottom = 32
            End If

            Dim viewport As New SKRect(
                bounds.Left + padLeft,
                bounds.Top + padTop,
                bounds.Right - padRight,
                bounds.Bottom - padBottom)

            If viewport.IsEmpty OrElse viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then
                AddScrollRequest(result, SKRect.Empty, 0, 0)
                Return result
            End If

            Dim contentHeight = SafeSize(_lastMeasuredContentSize.Height)
            ' This fallback also covers content that measured at zero height, which makes the
            ' content exactly one viewport tall.
            If Not _hasMeasuredContent OrElse contentHeight <= 0 Then
                If context.Diagnostics IsNot Nothing Then
                    context.Diagnostics.AddWarning(
                        "DRAVOLIOLayout.ScrollArrangeWithoutMeasure",
                        "DRAVOLIOVerticalScrollLayoutNode.Arrange was called before a valid Measure result was available.",
                        "Arrange did not call Measure. It used the viewport height as a safe fallback content height.")
                End If

                contentHeight = viewport.Height
            End If

            ' A 0.5 tolerance ignores tiny overflow. Content 400.3 tall in a 400 viewport gets no
            ' scrollbar, while content 401 tall does.
            Dim hasScrollbar = contentHeight > viewport.Height + 0.5F
            Dim viewportForContent = viewport

            If hasScrollbar Then
                ' A 13-unit strip is reserved on the right for the scrollbar. Math.Max keeps Right
                ' from moving left of Left in a narrow viewport.
                viewportForContent.Right = Math.Max(viewportForContent.Left, viewportForContent.Right - 13.0F)
            End If

            Dim contentWidth = ResolveContentWidth(viewportForContent.Width)

            ' Short content is stretched to the viewport height. This happens after the scrollbar
            ' decision, so it never adds a scrollbar.
            If contentHeight < viewport.Height Then
                contentHeight = viewport.Height
            End If

            ' The request uses the full viewport, including the scrollbar strip, and not the
            ' narrowed content area.
            AddScrollRequest(result, viewport, contentHeight, viewport.Height)

            Dim offsetY = context.ResolveScrollOffset(_scrollKey)
            ' The content is centered in the area left after the scrollbar. For example, a
            ' 600-wide area with 480 content gives a 60 left offset. A larger offsetY moves the
            ' content further up.
            Dim contentBounds As New SKRect(
                viewportForContent.Left + Math.Max(0, (viewportForContent.Width - contentWidth) / 2.0F),
                viewport.Top - offsetY,
                viewportForContent.Left + Math.Max(0, (viewportForContent.Width - contentWidth) / 2.0F) + contentWidth,
                viewport.Top - offsetY + contentHeight)

            Dim contentResult = _content.Arrange(context.WithBoundsLogical(contentBounds))
            If contentResult IsNot Nothing Then
                Dim placements = contentResult.Placements
                Dim offscreenPlacementCount = CountOffscreenPlacements(placements, viewport)
                ' When the policy blocks, the result holds only the scroll request and no child
                ' placements.
                If AddScrollScalabilityDiagnosticIfNeeded(context, placements.Length, offscreenPlacementCount, viewport, contentHeight) Then
                    Return result
                End If

                For Each placement In placements
                    If placement Is Nothing OrElse placement.Control Is Nothing Then
                        Continue For
                    End If

                    ' Each placement keeps its own bounds but is clipped to the viewport, so
                    ' scrolled-out parts are not drawn.
                    Dim boundedPlacement = placement.WithClipLogical(viewport)
                    result.Add(boundedPlacement)
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' Returns True only when output is blocked, after logging an error. A warning still
        ''' returns False so placements go ahead. Nothing is logged or blocked when there is no
        ''' diagnostics sink, and blocking is checked before warning.
        ''' </summary>
        Private Shared Function AddScrollScalabilityDiagnosticIfNeeded(context As DRAVOLIOLayoutArrangeContext,
                                                                       placementCount As Integer,
                                                                       offscreenPlacementCount As Integer,
                                                                       viewport As SKRect,
                                                                       contentHeight As Single) As Boolean
            If context Is Nothing OrElse context.Diagnostics Is Nothing Then Return False

            Dim viewportHeight = SafeSize(viewport.Height)
            If DRAVOLIOCompositionScrollScalabilityPolicy.ShouldBlock(
                placementCount,
                offscreenPlacementCount,
                viewportHeight,
                contentHeight) Then
                context.Diagnostics.AddError(
                    NonVirtualizedScrollScalabilityBlockCode,
                    "Use a Privarex UI Data/Virtualization owner for large repeated item sets; block before ControlsLayer mutation.",
                    DRAVOLIOCompositionScrollScalabilityPolicy.BuildBlockDetail(
                        placementCount,
                        offscreenPlacementCount,
                        viewportHeight,
                        contentHeight))
                Return True
            End If

            If Not DRAVOLIOCompositionScrollScalabilityPolicy.ShouldWarn(
                placementCount,
                offscreenPlacementCount,
                viewportHeight,
                contentHeight) Then
                Return False
            End If

            context.Diagnostics.AddWarning(
                NonVirtualizedScrollScalabilityWarningCode,
                CompositionScrollOwnerRouteGuidance,
                DRAVOLIOCompositionScrollScalabilityPolicy.BuildWarningDetail(
                    placementCount,
                    offscreenPlacementCount,
                    viewportHeight,
                    contentHeight))

            Return False
        End Function

        ''' <summary>
        ''' Counts placements that have a control and whose bounds lie entirely outside the
        ''' viewport. Null placements and placements without a control are not counted.
        ''' </summary>
        Private Shared Function CountOffscreenPlacements(placements As DRAVOLIOLayoutPlacement(), viewport As SKRect) As Integer
            If placements Is Nothing OrElse placements.Length = 0 Then Return 0

            Dim count = 0
            For Each placement In placements
                If placement Is Nothing OrElse placement.Control Is Nothing Then Continue For
                If Not RectsIntersect(placement.BoundsLogical, viewport) Then count += 1
            Next
            Return count
        End Function

        ''' <summary>
        ''' A null result is ignored. The request is always tagged with this node's normalized
        ''' scroll key.
        ''' </summary>
        Private Sub AddScrollRequest(result As DRAVOLIOLayoutArrangeResult, viewport As SKRect, contentHeight As Single, viewportHeight As Single)
            If result Is Nothing Then Return
            result.AddScrollRequest(
                New DRAVOLIOLayoutScrollRequest(
                    _scrollKey,
                    viewport,
                    contentHeight,
                    viewportHeight))
        End Sub

        ''' <summary>
        ''' Example with a maximum of 720: available 900 gives 720, and available 500 gives 500.
        ''' With no maximum, the clean available width is returned unchanged, and invalid widths
        ''' give 0.
        ''' </summary>
        Private Function ResolveContentWidth(availableWidth As Single) As Single
            Dim safeWidth = SafeSize(availableWidth)
            If safeWidth <= 0 Then Return 0

            If IsFinitePositive(_maxContentWidth) Then
                Return Math.Min(safeWidth, _maxContentWidth)
            End If

            Return safeWidth
        End Function

        Private Shared Function NormalizeKey(value As String) As String
            ' A blank key falls back to a fixed default. Other keys are trimmed, so " a " and "a"
            ' resolve to the same scroll offset.
            If String.IsNullOrWhiteSpace(value) Then Return "DRAVOLIOPage.Form.Scroll"
            Return value.Trim()
        End Function

        Private Shared Function SafeSize(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then
                Return 0
            End If
            Return value
        End Function

        Private Shared Function IsFinitePositive(value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value) AndAlso value > 0
        End Function

        Private Shared Function RectsIntersect(a As SKRect, b As SKRect) As Boolean
            ' Edges that only touch do not count as intersecting. When a.Right equals b.Left the
            ' result is False, so a placement that ends exactly at the viewport edge counts as
            ' off-screen.
            If a.Right <= b.Left OrElse b.Right <= a.Left Then Return False
            If a.Bottom <= b.Top OrElse b.Bottom <= a.Top Then Return False
            Return True
        End Function
    End Class
End Namespace
