' Stacks its visible children in a single top-to-bottom column. Measure adds up each child's
' preferred height, vertical margin and the spacing between children, and takes the widest child's
' width plus horizontal margin. Arrange shrinks the bounds by the padding, then passes height-axis
' allocations from BuildStackAxisAllocations to DRAVOLIOLayoutAxisAllocator, which divides the
' content height. It then moves a cursor downward from the content's top edge. At each child it
' sizes the width from the child's policy and alignment and hands the final rectangle to
' ArrangeChild.
Imports System.ComponentModel
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Composition
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOVerticalLayoutNode
        Inherits DRAVOLIOLayoutNodeBase

        Friend Sub New(children As IEnumerable(Of DRAVOLIOLayoutItem), Optional spacing As Single = 0,
                       Optional padding As DRAVOLIOLayoutThickness = Nothing,
                       Optional defaultAlignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch)
            MyBase.New(children, spacing, padding, defaultAlignment)
        End Sub

        Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
            If context Is Nothing Then
                ' A missing context is replaced with an empty available size, so measuring still
                ' runs and children are measured against zero content space.
                context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty, CType(Nothing, DRAVOLIOSizeLayoutIntegrationContext), Nothing)
            End If

            ValidateCommon(context, NameOf(DRAVOLIOVerticalLayoutNode))

            ' The padding is removed from the available size, and the result is clamped at zero.
            ' For example, height 400 with vertical padding 30 leaves 370, while height 20 with
            ' padding 30 leaves 0.
            Dim contentAvailable = New SKSize(Math.Max(0, FiniteOrZero(context.AvailableSize.Width) - Padding.Horizontal), Math.Max(0, FiniteOrZero(context.AvailableSize.Height) - Padding.Vertical))
            Dim width As Single = 0
            Dim height As Single = 0
            Dim visibleCount = 0

            For Each item In Items
                ' Null or hidden items add no size, and they are not counted toward spacing.
                If item Is Nothing OrElse Not item.IsVisibleForLayout Then Continue For

                Dim preferred = ChildPreferredSize(item, contentAvailable, context)
                width = Math.Max(width, preferred.Width + item.Margin.Horizontal)
                height += preferred.Height + item.Margin.Vertical
                visibleCount += 1
            Next

            ' Spacing goes only between visible children. Four children with spacing 6 add 18.
            If visibleCount > 1 Then height += Spacing * (visibleCount - 1)
            ' Example: visible children 40 and 30 tall with no margins, spacing 10 and vertical
            ' padding 20 give a height of 40+30+10+20 = 100.
            Return New SKSize(width + Padding.Horizontal, height + Padding.Vertical)
        End Function

        Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
            Dim result = New DRAVOLIOLayoutArrangeResult()
            ' Empty bounds produce a result with no placements.
            If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then Return result

            Dim content = ResolveContentRect(context.BoundsLogical, Padding)
            If content.IsEmpty Then Return result

            Dim visibleItems = CollectVisibleItems(Items)
            If visibleItems.Count = 0 Then Return result

            Dim contentAvailableSize = New SKSize(content.Width, content.Height)
            Dim measureContext = New DRAVOLIOLayoutMeasureContext(contentAvailableSize, context.IntegrationContext, context.Diagnostics)
            ' The True flag and content.Height select the vertical axis. The allocator shares the
            ' content height among the items, taking spacing into account.
            Dim allocations = DRAVOLIOLayoutAxisAllocator.Allocate(
                BuildStackAxisAllocations(visibleItems, contentAvailableSize, measureContext, True, content.Height),
                content.Height,
                Spacing)
            Dim cursorY = content.Top

            For Each allocation In allocations
                Dim item = allocation.Item
                cursorY += allocation.MarginBefore
                ' The assigned height is capped so the child plus its bottom margin cannot run
                ' past content.Bottom. For example, with Bottom 300, cursor 270, MarginAfter 10
                ' and 50 assigned, the child gets min(50, 20) = 20.
                Dim allocatedHeight = Math.Max(0, Math.Min(allocation.AssignedPrimary, Math.Max(0, (content.Bottom - cursorY) - allocation.MarginAfter)))
                Dim preferred = ChildPreferredSize(item, contentAvailableSize, measureContext)
                Dim availableWidth = Math.Max(0, content.Width - item.Margin.Horizontal)
                Dim itemAlignment = EffectiveAlignment(item)
                ' Whether the child stretches to the full column width depends on its width
                ' policy, its alignment and whether it can grow in width.
                Dim fill = ShouldFillCrossAxis(item.WidthPolicy, itemAlignment, ChildCanGrowWidth(item, contentAvailableSize, measureContext))
                Dim widthValue = ResolveCrossAxisLength(item.WidthPolicy, preferred.Width, availableWidth, fill)
                Dim childBounds = ResolveCompositionStackCrossBounds(
                    content.Left + item.Margin.Left,
                    cursorY,
                    availableWidth,
                    allocatedHeight,
                    widthValue,
                    itemAlignment,
                    fill,
                    True)

                ArrangeChild(item, childBounds, context, result)
                ' The cursor moves past the child, its bottom margin and one spacing gap. The gap
                ' after the last child has no effect.
                cursorY += allocatedHeight + allocation.MarginAfter + Spacing
            Next

            Return result
        End Function
    End Class
End Namespace
