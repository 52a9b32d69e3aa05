Imports System.ComponentModel
Imports SkiaSharp

Namespace Composition

    ''' <summary>
    ''' Docks children in order against the edges of the space that is left: Top and Bottom take
    ''' the full remaining width, Left and Right the full remaining height, and Center items take
    ''' whatever remains.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIODockLayoutNode
        Inherits DRAVOLIOLayoutNodeBase

        Friend Sub New(children As IEnumerable(Of DRAVOLIOLayoutItem), Optional padding As DRAVOLIOLayoutThickness = Nothing)
            MyBase.New(children, 0, padding, DRAVOLIOLayoutAlignment.Stretch)
        End Sub

        ''' <summary>
        ''' Edge items add up along their docking axis; the result also covers the widest and
        ''' tallest run of items, plus padding.
        ''' </summary>
        Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
            ' A Nothing context is replaced by one with an empty available size, so every child is
            ' then measured against zero remaining space instead of failing.
            If context Is Nothing Then
                context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty, CType(Nothing, Layout.DRAVOLIOSizeLayoutIntegrationContext), Nothing)
            End If
            ValidateCommon(context, NameOf(DRAVOLIODockLayoutNode))

            ' Available space is the content area: the context size minus padding on each axis,
            ' floored at 0.
            Dim available = New SKSize(Math.Max(0, FiniteOrZero(context.AvailableSize.Width) - Padding.Horizontal), Math.Max(0, FiniteOrZero(context.AvailableSize.Height) - Padding.Vertical))
            Dim usedWidth As Single = 0
            Dim usedHeight As Single = 0
            Dim maxWidth As Single = 0
            Dim maxHeight As Single = 0
            ' Worked example with no margins: Top 100×20, then Left 30×50, then Center 40×40. Top
            ' sets maxWidth 100 and usedHeight 20. Left sets maxHeight 20+50=70 and usedWidth 30.
            ' Center checks 30+40 against 100 and 20+40 against 70, so nothing changes. The result
            ' is 100×70 plus padding.
            For Each item In CollectVisibleItems(Items)
                ' Each child is measured against the space that earlier edge items have not used
                ' on both axes, which matches the order in which Arrange docks them.
                Dim remaining = New SKSize(Math.Max(0, available.Width - usedWidth), Math.Max(0, available.Height - usedHeight))
                Dim preferred = ChildPreferredSize(item, remaining, context)
                ' Margins count toward an item's footprint, so they are part of the used and max
                ' totals.
                Dim width = preferred.Width + item.Margin.Horizontal
                Dim height = preferred.Height + item.Margin.Vertical
                Select Case item.Dock
                    Case DRAVOLIOLayoutDock.Top, DRAVOLIOLayoutDock.Bottom
                        maxWidth = Math.Max(maxWidth, usedWidth + width)
                        usedHeight += height
                    Case DRAVOLIOLayoutDock.Left, DRAVOLIOLayoutDock.Right
                        maxHeight = Math.Max(maxHeight, usedHeight + height)
                        usedWidth += width
                    Case Else
                        maxWidth = Math.Max(maxWidth, usedWidth + width)
                        maxHeight = Math.Max(maxHeight, usedHeight + height)
                End Select
            Next
            ' Taking the larger of used and max covers runs of edge items on a single axis. For
            ' example, two Left items 30 wide leave maxWidth at 0 but usedWidth at 60.
            Return New SKSize(Math.Max(maxWidth, usedWidth) + Padding.Horizontal, Math.Max(maxHeight, usedHeight) + Padding.Vertical)
        End Function

        ''' <summary>
        ''' Edge items take their policy length along the docking axis (capped to what is left);
        ''' once the space is used up, later items get empty bounds and no placement.
        ''' </summary>
        Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
            Dim result = New DRAVOLIOLayoutArrangeResult()
            ' With no context or empty bounds, the result comes back empty and no child is
            ' arranged.
            If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then Return result

            ' The remaining rectangle starts as the padded content area and shrinks as each edge
            ' item claims a strip from its side.
            Dim remaining = ResolveContentRect(context.BoundsLogical, Padding)
            If remaining.IsEmpty Then Return result

            ' This measure context is built once from the full content size. Each child still gets
            ' the current remaining size through the available argument.
            Dim measureContext = New DRAVOLIOLayoutMeasureContext(New SKSize(remaining.Width, remaining.Height), context.IntegrationContext, context.Diagnostics)
            For Each item In CollectVisibleItems(Items)
                ' Once either axis is used up, the loop stops, so no later item is arranged,
                ' Center items included.
                If remaining.Width <= 0 OrElse remaining.Height <= 0 Then Exit For
                Dim available = New SKSize(remaining.Width, remaining.Height)
                Dim preferred = ChildPreferredSize(item, available, measureContext)
                Dim bounds As SKRect
                Select Case item.Dock
                    Case DRAVOLIOLayoutDock.Top
                        ' The policy length is capped at the remaining height minus the item's
                        ' margins, and the margins are then added back so the strip covers them.
                        ' The following items start below this strip.
                        Dim h = ResolveLayoutLength(item.HeightPolicy, preferred.Height, Math.Max(0, remaining.Height - item.Margin.Vertical)) + item.Margin.Vertical
                        bounds = New SKRect(remaining.Left, remaining.Top, remaining.Right, remaining.Top + h)
                        remaining = New SKRect(remaining.Left, remaining.Top + h, remaining.Right, remaining.Bottom)
                    Case DRAVOLIOLayoutDock.Bottom
                        Dim h = ResolveLayoutLength(item.HeightPolicy, preferred.Height, Math.Max(0, remaining.Height - item.Margin.Vertical)) + item.Margin.Vertical
                        ' The Bottom strip is cut from the bottom edge, and the remaining
                        ' rectangle's bottom moves up by the same amount.
                        bounds = New SKRect(remaining.Left, remaining.Bottom - h, remaining.Right, remaining.Bottom)
                        remaining = New SKRect(remaining.Left, remaining.Top, remaining.Right, remaining.Bottom - h)
                    Case DRAVOLIOLayoutDock.Left
                        Dim w = ResolveLayoutLength(item.WidthPolicy, preferred.Width, Math.Max(0, remaining.Width - item.Margin.Horizontal)) + item.Margin.Horizontal
                        bounds = New SKRect(remaining.Left, remaining.Top, remaining.Left + w, remaining.Bottom)
                        remaining = New SKRect(remaining.Left + w, remaining.Top, remaining.Right, remaining.Bottom)
                    Case DRAVOLIOLayoutDock.Right
                        Dim w = ResolveLayoutLength(item.WidthPolicy, preferred.Width, Math.Max(0, remaining.Width - item.Margin.Horizontal)) + item.Margin.Horizontal
                        bounds = New SKRect(remaining.Right - w, remaining.Top, remaining.Right, remaining.Bottom)
                        remaining = New SKRect(remaining.Left, remaining.Top, remaining.Right - w, remaining.Bottom)
                    Case Else
                        ' Center items take the whole remaining rectangle without shrinking it.
                        ' Several Center items therefore overlap, and an edge item that comes
                        ' after a Center item still docks into the same space.
                        bounds = remaining
                End Select

                ' The child's rectangle is the strip minus its margins. If the margins leave no
                ' positive width or height, the child is not arranged, but its strip stays
                ' consumed.
                Dim inner = New SKRect(bounds.Left + SafeLeft(item.Margin), bounds.Top + SafeTop(item.Margin), bounds.Right - SafeRight(item.Margin), bounds.Bottom - SafeBottom(item.Margin))
                If inner.Width > 0 AndAlso inner.Height > 0 Then ArrangeChild(item, inner, context, result)
            Next
            Return result
        End Function

    End Class

End Namespace
