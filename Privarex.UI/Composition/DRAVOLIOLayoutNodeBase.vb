' Abstract base for layout nodes. It stores the child entries, spacing, padding and default
' alignment, and gives subclasses shared helpers for their own Measure and Arrange. The
' constructor sanitises spacing and skips Nothing children, remembering where they were;
' ValidateCommon later reports those, together with bad padding, margins and size policies, to the
' context's diagnostics. Measuring helpers send nested nodes through their own Measure and
' controls through the control measurer, then limit each length by its size policy and the
' available space. Stack helpers turn visible items into primary-axis allocations and resolve
' cross-axis bounds through the stack geometry resolver. ArrangeChild either recurses into a
' nested node's Arrange or appends a placement for a control to the shared result.
Imports System.ComponentModel
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Composition
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend MustInherit Class DRAVOLIOLayoutNodeBase
        Implements IMASLayoutNode

        ''' <summary>
        ''' Holds only non-null children, in authored order.
        ''' </summary>
        Private ReadOnly _items As New List(Of DRAVOLIOLayoutItem)()
        ''' <summary>
        ''' Holds the authored positions of skipped Nothing children, which are reported later by
        ''' ValidateCommon.
        ''' </summary>
        Private ReadOnly _nullChildIndexes As New List(Of Integer)()
        ''' <summary>
        ''' Built lazily on the first read of Items. _items is only written in the constructor, so
        ''' the cached array stays in step with it.
        ''' </summary>
        Private _itemsSnapshot As DRAVOLIOLayoutItem()
        ''' <summary>
        ''' The raw value is kept only for the diagnostic text, while _Spacing carries the sanitised
        ''' value. For example, a spacing of -4 stores _Spacing = 0 and _hasInvalidSpacing = True,
        ''' and the diagnostic reports Value=-4.
        ''' </summary>
        Private ReadOnly _rawSpacing As Single
        Private ReadOnly _hasInvalidSpacing As Boolean
        Private ReadOnly _Padding As DRAVOLIOLayoutThickness
        Private ReadOnly _Spacing As Single
        Private ReadOnly _DefaultAlignment As DRAVOLIOLayoutAlignment

        Public MustOverride Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutNode.Measure

        Public MustOverride Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult Implements IMASLayoutNode.Arrange

        Friend ReadOnly Property Padding As DRAVOLIOLayoutThickness
            Get
                Return _Padding
            End Get
        End Property

        Friend ReadOnly Property Spacing As Single
            Get
                Return _Spacing
            End Get
        End Property

        Friend ReadOnly Property DefaultAlignment As DRAVOLIOLayoutAlignment
            Get
                Return _DefaultAlignment
            End Get
        End Property

        Protected Sub New(children As IEnumerable(Of DRAVOLIOLayoutItem), Optional spacing As Single = 0, Optional padding As DRAVOLIOLayoutThickness = Nothing, Optional defaultAlignment As DRAVOLIOLayoutAlignment = DRAVOLIOLayoutAlignment.Stretch)
            _rawSpacing = spacing
            _hasInvalidSpacing = Single.IsNaN(spacing) OrElse Single.IsInfinity(spacing) OrElse spacing < 0.0F
            _Spacing = SafeNonNegative(spacing)
            _Padding = padding
            _DefaultAlignment = defaultAlignment

            If children IsNot Nothing Then
                Dim index = 0
                ' index counts every authored entry, including Nothing ones, so null-child indexes
                ' refer to the original sequence. For example, children [a, Nothing, b] give
                ' _items = [a, b] and _nullChildIndexes = [1].
                For Each child In children
                    If child Is Nothing Then
                        _nullChildIndexes.Add(index)
                    Else
                        _items.Add(child)
                    End If
                    index += 1
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns the same cached array on every call rather than a fresh copy.
        ''' </summary>
        Protected ReadOnly Property Items As DRAVOLIOLayoutItem()
            Get
                If _itemsSnapshot Is Nothing Then
                    _itemsSnapshot = _items.ToArray()
                End If

                Return _itemsSnapshot
            End Get
        End Property

        ''' <summary>
        ''' Without a context or a diagnostics sink, nothing is reported. ItemIndex in margin and
        ''' policy errors counts only non-null items, while ChildIndex in null-child errors counts
        ''' authored positions. For example, in [a, Nothing, b], b is ItemIndex 1 but authored
        ''' position 2.
        ''' </summary>
        Protected Sub ValidateCommon(context As DRAVOLIOLayoutMeasureContext, nodeName As String)
            ' Shared layout node validation must inspect each authored slot once.
            ' That includes null child entries, invalid size policies, and invalid
            ' spacing, padding, or margin values.
            If context Is Nothing OrElse context.Diagnostics Is Nothing Then Return

            If _hasInvalidSpacing Then
                context.Diagnostics.AddError("DRAVOLIOLayout.InvalidSpacing", "Layout spacing must be a finite non-negative logical value.", "Node=" & nodeName & "; Value=" & _rawSpacing.ToString(Globalization.CultureInfo.InvariantCulture))
            End If

            For Each nullChildIndex In _nullChildIndexes
                context.Diagnostics.AddError("DRAVOLIOLayout.NullChild", "A layout child was Nothing and was ignored.", "Node=" & nodeName & "; ChildIndex=" & nullChildIndex.ToString(Globalization.CultureInfo.InvariantCulture))
            Next

            If Padding.HasInvalidValues Then context.Diagnostics.AddError("DRAVOLIOLayout.InvalidPadding", "Layout padding must use finite non-negative logical values.", "Node=" & nodeName)

            Dim itemIndex = 0
            For Each item In _items
                If item Is Nothing Then
                    itemIndex += 1
                    Continue For
                End If

                If item.Margin.HasInvalidValues Then
                    context.Diagnostics.AddError("DRAVOLIOLayout.InvalidMargin", "Layout item margin must use finite non-negative logical values.", "Node=" & nodeName & "; ItemIndex=" & itemIndex.ToString(Globalization.CultureInfo.InvariantCulture))
                End If

                ValidatePolicy(context, nodeName, itemIndex, "Width", item.WidthPolicy)
                ValidatePolicy(context, nodeName, itemIndex, "Height", item.HeightPolicy)
                itemIndex += 1
            Next
        End Sub

        ''' <summary>
        ''' A Nothing policy counts as valid, since the size helpers treat it as Auto. The error
        ''' text includes the axis and the policy Kind.
        ''' </summary>
        Private Shared Sub ValidatePolicy(context As DRAVOLIOLayoutMeasureContext, nodeName As String, itemIndex As Integer, axisName As String, policy As DRAVOLIOSizePolicy)
            If policy Is Nothing OrElse Not policy.HasInvalidValues Then Return
            context.Diagnostics.AddError("DRAVOLIOLayout.InvalidSizePolicy", "Layout size policy contains an invalid value.", "Node=" & nodeName & "; ItemIndex=" & itemIndex.ToString(Globalization.CultureInfo.InvariantCulture) & "; Axis=" & axisName & "; Kind=" & policy.Kind.ToString())
        End Sub

        ''' <summary>
        ''' Returns the value unchanged only when it is finite and non-negative; NaN, either
        ''' infinity and negatives all become 0. For example, -3 gives 0, and +infinity also gives 0
        ''' rather than a large value.
        ''' </summary>
        Protected Shared Function SafeNonNegative(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Uses the same mapping as SafeNonNegative: a finite non-negative value passes through,
        ''' and anything else, including a negative number, becomes 0.
        ''' </summary>
        Protected Shared Function FiniteOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Each edge is read through DRAVOLIOLayoutThickness.SafeValue, so edge sanitising is
        ''' defined in that type rather than here.
        ''' </summary>
        Protected Shared Function SafeLeft(thickness As DRAVOLIOLayoutThickness) As Single
            Return DRAVOLIOLayoutThickness.SafeValue(thickness.Left)
        End Function

        Protected Shared Function SafeTop(thickness As DRAVOLIOLayoutThickness) As Single
            Return DRAVOLIOLayoutThickness.SafeValue(thickness.Top)
        End Function

        Protected Shared Function SafeRight(thickness As DRAVOLIOLayoutThickness) As Single
            Return DRAVOLIOLayoutThickness.SafeValue(thickness.Right)
        End Function

        Protected Shared Function SafeBottom(thickness As DRAVOLIOLayoutThickness) As Single
            Return DRAVOLIOLayoutThickness.SafeValue(thickness.Bottom)
        End Function

        ''' <summary>
        ''' An item's Stretch alignment defers to the node default whenever that default is not
        ''' Stretch, while any other item alignment wins. For example, with default Center, a
        ''' Stretch item resolves to Center and an End item stays End. A Nothing item gets the
        ''' default.
        ''' </summary>
        Protected Function EffectiveAlignment(item As DRAVOLIOLayoutItem) As DRAVOLIOLayoutAlignment
            If item Is Nothing Then Return DefaultAlignment
            If item.Alignment = DRAVOLIOLayoutAlignment.Stretch AndAlso DefaultAlignment <> DRAVOLIOLayoutAlignment.Stretch Then Return DefaultAlignment
            Return item.Alignment
        End Function

        ''' <summary>
        ''' Stretch maps to Stretch only when stretchAllowed is True; otherwise it falls back to
        ''' Start. Start and any unlisted value also map to Start.
        ''' </summary>
        Private Shared Function ToNativeCrossAlignment(alignment As DRAVOLIOLayoutAlignment, stretchAllowed As Boolean) As DRAVOLIOLayoutCrossAlignment
            Select Case alignment
                Case DRAVOLIOLayoutAlignment.Center
                    Return DRAVOLIOLayoutCrossAlignment.Center
                Case DRAVOLIOLayoutAlignment.[End]
                    Return DRAVOLIOLayoutCrossAlignment.[End]
                Case DRAVOLIOLayoutAlignment.Stretch
                    Return If(stretchAllowed, DRAVOLIOLayoutCrossAlignment.Stretch, DRAVOLIOLayoutCrossAlignment.[Start])
                Case Else
                    Return DRAVOLIOLayoutCrossAlignment.[Start]
            End Select
        End Function

        ''' <summary>
        ''' A Stretch or Fill policy forces a cross-axis fill regardless of alignment. Otherwise
        ''' fill happens only when the alignment is Stretch and the child can grow. For example, an
        ''' Auto policy with Stretch alignment and canGrowCrossAxis = False does not fill.
        ''' </summary>
        Protected Shared Function ShouldFillCrossAxis(policy As DRAVOLIOSizePolicy, alignment As DRAVOLIOLayoutAlignment, canGrowCrossAxis As Boolean) As Boolean
            If policy IsNot Nothing Then
                If policy.Kind = DRAVOLIOSizePolicyKind.Stretch OrElse policy.Kind = DRAVOLIOSizePolicyKind.Fill Then
                    Return True
                End If
            End If

            Return alignment = DRAVOLIOLayoutAlignment.Stretch AndAlso canGrowCrossAxis
        End Function

        ''' <summary>
        ''' fillCrossAxis is passed as stretchAllowed, so a Stretch alignment that should not fill
        ''' is placed as Start instead of stretched.
        ''' </summary>
        Protected Shared Function ResolveCompositionStackCrossBounds(crossStart As Single, primaryStart As Single, crossAvailable As Single, primaryLength As Single, desiredCrossLength As Single, alignment As DRAVOLIOLayoutAlignment, fillCrossAxis As Boolean, verticalPrimaryAxis As Boolean) As SKRect
            Return DRAVOLIOLayoutStackGeometryResolver.ResolveCrossAxisBounds(crossStart, primaryStart, crossAvailable, primaryLength, desiredCrossLength, ToNativeCrossAlignment(alignment, fillCrossAxis), verticalPrimaryAxis)
        End Function

        ' Composition builder surfaces may still call the older two-mode alignment contract while full cross-axis fill
        ' policies are wired into those callers. Keep this overload on the legacy center/start/end/stretch semantics to
        ' preserve existing composition layout behavior during the builder runtime transition.
        Protected Shared Function ResolveCompositionStackCrossBounds(crossStart As Single, primaryStart As Single, crossAvailable As Single, primaryLength As Single, desiredCrossLength As Single, alignment As DRAVOLIOLayoutAlignment, verticalPrimaryAxis As Boolean) As SKRect
            ' stretchAllowed is derived from the alignment itself, so in this overload Stretch
            ' always stretches, whatever the size policy or growth ability.
            Return ResolveCompositionStackCrossBounds(crossStart, primaryStart, crossAvailable, primaryLength, desiredCrossLength, alignment, alignment = DRAVOLIOLayoutAlignment.Stretch, verticalPrimaryAxis)
        End Function

        ''' <summary>
        ''' When filling, the result is the whole sanitised available length and the policy and
        ''' preferred length are ignored; otherwise the normal policy rules apply.
        ''' </summary>
        Protected Shared Function ResolveCrossAxisLength(policy As DRAVOLIOSizePolicy, preferred As Single, available As Single, fillCrossAxis As Boolean) As Single
            If fillCrossAxis Then Return Math.Max(0.0F, FiniteOrZero(available))
            Return ResolveLayoutLength(policy, preferred, available)
        End Function

        Protected Shared Function ResolveAlignedCrossAxisLength(policy As DRAVOLIOSizePolicy, preferred As Single, available As Single, alignment As DRAVOLIOLayoutAlignment, canGrowCrossAxis As Boolean) As Single
            Dim fillCrossAxis = ShouldFillCrossAxis(policy, alignment, canGrowCrossAxis)
            Return ResolveCrossAxisLength(policy, preferred, available, fillCrossAxis)
        End Function

        ''' <summary>
        ''' Offsetting along the main axis is fully delegated to the stack geometry resolver.
        ''' </summary>
        Friend Shared Function ResolveCompositionStackMainOffset(extraPrimary As Single, alignment As DRAVOLIOLayoutMainAlignment) As Single
            Return DRAVOLIOLayoutStackGeometryResolver.ResolveMainOffset(extraPrimary, alignment)
        End Function

        ''' <summary>
        ''' Padding is taken from each edge. An empty input, or a result with zero or negative width
        ''' or height, gives SKRect.Empty instead of an inverted rectangle. For example, bounds
        ''' (0,0,20,10) with padding 6 on all edges give height -2, so the result is Empty.
        ''' </summary>
        Protected Shared Function ResolveContentRect(bounds As SKRect, padding As DRAVOLIOLayoutThickness) As SKRect
            If bounds.IsEmpty Then Return SKRect.Empty

            Dim content As New SKRect(bounds.Left + SafeLeft(padding), bounds.Top + SafeTop(padding), bounds.Right - SafeRight(padding), bounds.Bottom - SafeBottom(padding))
            If content.Width <= 0.0F OrElse content.Height <= 0.0F Then Return SKRect.Empty

            Return content
        End Function

        ''' <summary>
        ''' A Nothing sequence gives an empty list. Nothing entries and entries not visible for
        ''' layout are dropped, order is kept, and a new list is returned on each call.
        ''' </summary>
        Protected Shared Function CollectVisibleItems(items As IEnumerable(Of DRAVOLIOLayoutItem)) As List(Of DRAVOLIOLayoutItem)
            Dim visible As New List(Of DRAVOLIOLayoutItem)()
            If items Is Nothing Then Return visible

            For Each item In items
                If item Is Nothing OrElse Not item.IsVisibleForLayout Then Continue For
                visible.Add(item)
            Next

            Return visible
        End Function

        ''' <summary>
        ''' For each item, this measures the preferred and minimum sizes, takes the primary-axis
        ''' policy (height when vertical), and caps the preferred length by availablePrimary. The
        ''' minimum length is capped by the preferred length, and the allocation gets the
        ''' primary-axis margins, a Fill flag and the policy weight. For example, vertical with
        ''' Fixed 40 and availablePrimary 30 gives preferred 30 and minimum min(40, 30, 30) = 30.
        ''' </summary>
        Friend Function BuildStackAxisAllocations(visibleItems As IEnumerable(Of DRAVOLIOLayoutItem), availableForMeasure As SKSize, measureContext As DRAVOLIOLayoutMeasureContext, verticalPrimaryAxis As Boolean, availablePrimary As Single) As List(Of DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutItem))
            Dim allocations As New List(Of DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutItem))()
            If visibleItems Is Nothing Then Return allocations

            For Each item In visibleItems
                If item Is Nothing Then Continue For

                Dim preferred = ChildPreferredSize(item, availableForMeasure, measureContext)
                Dim minimum = ChildMinimumSize(item, availableForMeasure, measureContext)
                ' A missing policy falls back to Auto, so Kind and SafeWeight can be read below.
                Dim policy = If(If(verticalPrimaryAxis, item.HeightPolicy, item.WidthPolicy), DRAVOLIOSizePolicy.Auto())
                Dim preferredLength = ResolveLayoutLength(policy, If(verticalPrimaryAxis, preferred.Height, preferred.Width), availablePrimary)
                Dim minimumLength = ResolveMinimumLayoutLength(policy, If(verticalPrimaryAxis, minimum.Height, minimum.Width), preferredLength, availablePrimary)

                allocations.Add(New DRAVOLIOLayoutAxisAllocation(Of DRAVOLIOLayoutItem)(item, preferredLength, minimumLength, If(verticalPrimaryAxis, SafeTop(item.Margin), SafeLeft(item.Margin)), If(verticalPrimaryAxis, SafeBottom(item.Margin), SafeRight(item.Margin)), policy.Kind = DRAVOLIOSizePolicyKind.Fill, policy.SafeWeight()))
            Next

            Return allocations
        End Function

        ''' <summary>
        ''' A missing context is replaced by one with no integration context and no diagnostics. A
        ''' nested node is measured with a fresh context that carries this available size but the
        ''' caller's integration and diagnostics. A control's measured size passes each axis through
        ''' that axis's ResolvePreferred when a policy exists. An entry with neither a node nor a
        ''' control gives SKSize.Empty.
        ''' </summary>
        Protected Shared Function ChildPreferredSize(item As DRAVOLIOLayoutItem, available As SKSize, context As DRAVOLIOLayoutMeasureContext) As SKSize
            If item Is Nothing Then Return SKSize.Empty

            Dim measureContext As DRAVOLIOLayoutMeasureContext = If(context, New DRAVOLIOLayoutMeasureContext(available, CType(Nothing, DRAVOLIOSizeLayoutIntegrationContext), Nothing))
            If item.Node IsNot Nothing Then
                Return item.Node.Measure(New DRAVOLIOLayoutMeasureContext(available, measureContext.IntegrationContext, measureContext.Diagnostics))
            End If

            If item.Control IsNot Nothing Then
                Dim preferred = DRAVOLIOControlLayoutMeasurer.MeasurePreferred(item.Control, available, measureContext)
                Dim width = If(item.WidthPolicy Is Nothing, preferred.Width, item.WidthPolicy.ResolvePreferred(preferred.Width))
                Dim height = If(item.HeightPolicy Is Nothing, preferred.Height, item.HeightPolicy.ResolvePreferred(preferred.Height))
                Return New SKSize(width, height)
            End If

            Return SKSize.Empty
        End Function

        ''' <summary>
        ''' Only controls report a minimum; a nested node contributes zero, so stack minimums come
        ''' from leaf controls alone.
        ''' </summary>
        Protected Shared Function ChildMinimumSize(item As DRAVOLIOLayoutItem, available As SKSize, context As DRAVOLIOLayoutMeasureContext) As SKSize
            If item Is Nothing Then Return SKSize.Empty

            Dim measureContext As DRAVOLIOLayoutMeasureContext = If(context, New DRAVOLIOLayoutMeasureContext(available, CType(Nothing, DRAVOLIOSizeLayoutIntegrationContext), Nothing))
            If item.Node IsNot Nothing Then Return SKSize.Empty
            If item.Control IsNot Nothing Then Return DRAVOLIOControlLayoutMeasurer.MeasureMin(item.Control, available, measureContext)

            Return SKSize.Empty
        End Function

        ''' <summary>
        ''' Nested nodes, which get no size result, are treated as able to grow. Nothing items, or
        ''' items with neither a node nor a control, cannot grow, and controls use their resolved
        ''' CanGrowWidth.
        ''' </summary>
        Protected Shared Function ChildCanGrowWidth(item As DRAVOLIOLayoutItem, available As SKSize, context As DRAVOLIOLayoutMeasureContext) As Boolean
            Dim result = ResolveChildSizeResult(item, available, context)
            If result Is Nothing Then
                Return item IsNot Nothing AndAlso item.Node IsNot Nothing
            End If

            Return result.CanGrowWidth
        End Function

        Protected Shared Function ChildCanGrowHeight(item As DRAVOLIOLayoutItem, available As SKSize, context As DRAVOLIOLayoutMeasureContext) As Boolean
            Dim result = ResolveChildSizeResult(item, available, context)
            If result Is Nothing Then
                Return item IsNot Nothing AndAlso item.Node IsNot Nothing
            End If

            Return result.CanGrowHeight
        End Function

        ''' <summary>
        ''' Resolves only for control entries, using the intrinsic size registry with the control's
        ''' SizeIntent and a size context for the given available size.
        ''' </summary>
        Private Shared Function ResolveChildSizeResult(item As DRAVOLIOLayoutItem, available As SKSize, context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeResult
            If item Is Nothing Then Return Nothing
            If item.Node IsNot Nothing Then Return Nothing
            If item.Control Is Nothing Then Return Nothing

            Dim measureContext As DRAVOLIOLayoutMeasureContext = If(context, New DRAVOLIOLayoutMeasureContext(available, CType(Nothing, DRAVOLIOSizeLayoutIntegrationContext), Nothing))
            Return DRAVOLIOIntrinsicSizeRegistry.Resolve(item.Control, item.Control.SizeIntent, measureContext.ToSizeContext(available))
        End Function

        ''' <summary>
        ''' Fixed gives its value capped by available space. Range clamps the preferred length to
        ''' Min..Max and then caps it. Fill and Stretch take all available space, and other kinds
        ''' cap the preferred length. For example, Range 50..120 with preferred 200 and available
        ''' 100 gives min(120, 100) = 100. An infinite or NaN available length counts as 0, so
        ''' Fixed, Fill, Stretch and Auto then resolve to 0.
        ''' </summary>
        Protected Shared Function ResolveLayoutLength(policy As DRAVOLIOSizePolicy, preferred As Single, available As Single) As Single
            If policy Is Nothing Then policy = DRAVOLIOSizePolicy.Auto()

            Select Case policy.Kind
                Case DRAVOLIOSizePolicyKind.Fixed
                    Return Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(policy.Value), Math.Max(0.0F, FiniteOrZero(available)))
                Case DRAVOLIOSizePolicyKind.Range
                    Return Math.Min(DRAVOLIOSizePolicy.Clamp(preferred, policy.Min, policy.Max), Math.Max(0.0F, FiniteOrZero(available)))
                Case DRAVOLIOSizePolicyKind.Fill, DRAVOLIOSizePolicyKind.Stretch
                    Return Math.Max(0.0F, FiniteOrZero(available))
                Case Else
                    Return Math.Min(DRAVOLIOSizePolicy.SanitizeNonNegative(preferred), Math.Max(0.0F, FiniteOrZero(available)))
            End Select
        End Function

        ''' <summary>
        ''' The base minimum depends on the kind: Fixed uses its value, Range raises the measured
        ''' minimum to Min and then clamps it to Min..Max, and the other kinds use the measured
        ''' minimum. That base is then capped by both the available and the preferred length, so it
        ''' never exceeds the preferred length. For example, Range 20..80 with measured 10,
        ''' preferred 60 and available 100 gives 20.
        ''' </summary>
        Protected Shared Function ResolveMinimumLayoutLength(policy As DRAVOLIOSizePolicy, measuredMinimum As Single, preferred As Single, available As Single) As Single
            If policy Is Nothing Then policy = DRAVOLIOSizePolicy.Auto()

            Dim safeAvailable = Math.Max(0.0F, FiniteOrZero(available))
            Dim safePreferred = Math.Max(0.0F, FiniteOrZero(preferred))
            Dim safeMeasuredMin = Math.Max(0.0F, FiniteOrZero(measuredMinimum))

            Dim minimum As Single
            Select Case policy.Kind
                Case DRAVOLIOSizePolicyKind.Fixed
                    minimum = DRAVOLIOSizePolicy.SanitizeNonNegative(policy.Value)
                Case DRAVOLIOSizePolicyKind.Range
                    minimum = DRAVOLIOSizePolicy.Clamp(Math.Max(safeMeasuredMin, policy.Min), policy.Min, policy.Max)
                Case Else
                    minimum = safeMeasuredMin
            End Select

            minimum = Math.Min(minimum, safeAvailable)
            minimum = Math.Min(minimum, safePreferred)
            Return Math.Max(0.0F, minimum)
        End Function

        ''' <summary>
        ''' Does nothing for a Nothing item, a Nothing result or empty bounds. A missing arrange
        ''' context is built from the bounds. A nested node is arranged in a context rebased to
        ''' these bounds, and all of its placements are appended to the result.
        ''' </summary>
        Protected Shared Sub ArrangeChild(item As DRAVOLIOLayoutItem, bounds As SKRect, context As DRAVOLIOLayoutArrangeContext, result As DRAVOLIOLayoutArrangeResult)
            If item Is Nothing OrElse result Is Nothing OrElse bounds.IsEmpty Then Return

            Dim arrangeContext As DRAVOLIOLayoutArrangeContext = If(context, New DRAVOLIOLayoutArrangeContext(bounds, CType(Nothing, DRAVOLIOSizeLayoutIntegrationContext), Nothing, Nothing))

            If item.Node IsNot Nothing Then
                result.AddRange(item.Node.Arrange(arrangeContext.WithBoundsLogical(bounds)))
                Return
            End If

            If item.Control IsNot Nothing Then
                ' The size is resolved again for the final bounds, rather than reusing the measure
                ' pass, so the slot matches the space actually given.
                Dim sizeContext = arrangeContext.ToSizeContext(New SKSize(bounds.Width, bounds.Height))
                Dim resolved = DRAVOLIOIntrinsicSizeRegistry.Resolve(item.Control, item.Control.SizeIntent, sizeContext)
                Dim slot = DRAVOLIOLayoutSlotFactory.CreateForResolvedSize(item.Control, bounds, resolved, 0)

                ' No clip is set here. The item's ownership is passed on, and the placement
                ' constructor may still raise it from the control's own flag.
                result.Add(New DRAVOLIOLayoutPlacement(item.Control, bounds, Nothing, slot, item.ControlOwnership))
            End If
        End Sub
    End Class
End Namespace
