Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Runs one layout pass over a DRAVOLIOLayout tree: Measure gives its desired logical size,
    ''' Arrange places it in the context bounds and returns the plan the host applies.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutEngine

        ''' <summary>
        ''' Desired size for the width and height of the context bounds (either may be infinite).
        ''' </summary>
        Friend Function Measure(node As DRAVOLIOLayoutNode, context As DRAVOLIOLayoutContext) As SKSize
            If node Is Nothing OrElse context Is Nothing Then Return SKSize.Empty
            Dim bounds As SKRect = context.BoundsLogical
            Return New DRAVOLIOLayoutMeasureEngine(context).Measure(node, New SKSize(bounds.Width, bounds.Height))
        End Function

        ''' <summary>
        ''' Nothing when there is no node or context, which the host treats as a missing plan.
        ''' </summary>
        Friend Function Arrange(node As DRAVOLIOLayoutNode, context As DRAVOLIOLayoutContext) As DRAVOLIOLayoutPlan
            If node Is Nothing OrElse context Is Nothing Then Return Nothing
            Dim arrangeEngine As New DRAVOLIOLayoutArrangeEngine(New DRAVOLIOLayoutMeasureEngine(context))
            arrangeEngine.Arrange(node, context.BoundsLogical)
            Return New DRAVOLIOLayoutPlan(New SKSize(context.BoundsLogical.Width, context.BoundsLogical.Height), arrangeEngine.Slots)
        End Function

    End Class

End Namespace
