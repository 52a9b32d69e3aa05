' Defines the value types and the measurement store that a virtualizing list uses to decide which
' item containers to realize and where to place them. Most pixel values pass through the numeric
' guard, which turns NaN, infinities and non-positive inputs into zero before any arithmetic. Each
' geometry type keeps an exact Double alongside a Single copy saturated from it. The measurement
' cache keeps measured extents by item index, a sorted index list, and a running sum of each
' measurement's difference from the fallback extent, so offsets and total content extent come from
' one binary search instead of a walk over every item. Writes to the cache only mark that sum
' dirty from the earliest affected position, and the next offset or total query rebuilds it using
' the fallback extent passed to that query.
Imports System.Collections.ObjectModel
Imports System.Globalization

Namespace Virtualization
    ''' <summary>
    ''' Protects DRAVOLIOVirtualizationHost arithmetic from invalid or saturating layout values.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationNumericGuard
        ''' <summary>
        ''' The private constructor means the guard is used only through its shared functions.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Rejects NaN and both infinities; zero and negatives pass, so callers that need a usable
        ''' size use IsFinitePositive instead.
        ''' </summary>
        Friend Shared Function IsFinite(ByVal value As Single) As Boolean
            Return Not Single.IsNaN(value) AndAlso Not Single.IsInfinity(value)
        End Function

        Friend Shared Function IsFinite(ByVal value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

        ''' <summary>
        ''' Zero counts as invalid here, so an empty extent fails every IsValid check built on this.
        ''' </summary>
        Friend Shared Function IsFinitePositive(ByVal value As Single) As Boolean
            Return IsFinite(value) AndAlso value > 0.0!
        End Function

        Friend Shared Function IsFinitePositive(ByVal value As Double) As Boolean
            Return IsFinite(value) AndAlso value > 0.0R
        End Function

        ''' <summary>
        ''' Collapses NaN, infinities, zero and negatives to 0; for example -3.5 and +Infinity both
        ''' become 0, while 12.25 is returned unchanged.
        ''' </summary>
        Friend Shared Function NormalizeNonNegative(ByVal value As Single) As Single
            If Not IsFinite(value) OrElse value <= 0.0! Then Return 0.0!
            Return value
        End Function

        Friend Shared Function NormalizeNonNegative(ByVal value As Double) As Double
            If Not IsFinite(value) OrElse value <= 0.0R Then Return 0.0R
            Return value
        End Function

        ''' <summary>
        ''' Picks the first usable positive value of the two: value 0 with fallback 24 gives 24,
        ''' value 18 gives 18 whatever the fallback is, and if both are invalid the result is 0
        ''' rather than an exception.
        ''' </summary>
        Friend Shared Function NormalizePositiveOrFallback(ByVal value As Single, ByVal fallback As Single) As Single
            If IsFinitePositive(value) Then Return value
            If IsFinitePositive(fallback) Then Return fallback
            Return 0.0!
        End Function

        Friend Shared Function NormalizePositiveOrFallback(ByVal value As Double, ByVal fallback As Double) As Double
            If IsFinitePositive(value) Then Return value
            If IsFinitePositive(fallback) Then Return fallback
            Return 0.0R
        End Function

        ''' <summary>
        ''' Narrows a Double to Single without producing Infinity: invalid or non-positive input
        ''' gives 0, anything at or above Single.MaxValue (for example 1E+39) is pinned to
        ''' Single.MaxValue, and everything else is rounded by CSng.
        ''' </summary>
        Friend Shared Function ToSingleSaturated(ByVal value As Double) As Single
            Dim normalized As Double = NormalizeNonNegative(value)
            If normalized <= 0.0R Then Return 0.0!
            If normalized >= Single.MaxValue Then Return Single.MaxValue
            Return CSng(normalized)
        End Function
    End Class

    ''' <summary>
    ''' Quantizes content pixel dimensions into the revision hashed by DRAVOLIOVirtualizationHost.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationSizeRevision
        ''' <summary>
        ''' Content sizes are rounded to steps of 0.015625 px (1/64 px), so jitter smaller than half
        ''' a step does not change the encoded revision.
        ''' </summary>
        Friend Const FractionalPixelQuantum As Double = 0.015625R
        ''' <summary>
        ''' Caps the step count at 1048575, so any size at or above about 16383.98 px encodes the
        ''' same as that limit.
        ''' </summary>
        Private Const MaxQuantizedDimension As Double = 1048575.0R

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Single inputs widen exactly to Double, so both overloads give the same revision for the
        ''' same size.
        ''' </summary>
        Friend Shared Function Encode(ByVal widthPx As Single, ByVal heightPx As Single) As Integer
            Return Encode(CDbl(widthPx), CDbl(heightPx))
        End Function

        ''' <summary>
        ''' Quantizes the width and then the height and folds both into one hash; the final mask
        ''' keeps the result a non-negative Integer. Because the result is only 31 bits wide, two
        ''' different sizes can still share a revision.
        ''' </summary>
        Friend Shared Function Encode(ByVal widthPx As Double, ByVal heightPx As Double) As Integer
            Dim widthQuantum As Integer = QuantizeDimension(widthPx)
            Dim heightQuantum As Integer = QuantizeDimension(heightPx)
            ' The seed is larger than the Integer range, which is why the hash is carried as a
            ' Long.
            Dim hash As Long = 2166136261L
            hash = Mix(hash, widthQuantum)
            hash = Mix(hash, heightQuantum)
            Return CInt(hash And &H7FFFFFFFL)
        End Function

        ''' <summary>
        ''' Example: 100.3 px / 0.015625 = 6419.2, which rounds to 6419 steps, while 100.31 px gives
        ''' 6419.84, which rounds to 6420. Invalid or negative sizes quantize to 0.
        ''' </summary>
        Friend Shared Function QuantizeDimension(ByVal valuePx As Double) As Integer
            Dim normalized As Double = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(valuePx)
            Dim quantized As Double = Math.Round(normalized / FractionalPixelQuantum, MidpointRounding.AwayFromZero)
            ' Clamping before CInt keeps the conversion within Integer range for arbitrarily large
            ' inputs.
            quantized = Math.Max(0.0R, Math.Min(MaxQuantizedDimension, quantized))
            Return CInt(quantized)
        End Function

        ''' <summary>
        ''' Applies XOR and then a multiply, masked to 31 bits after each step. The seed is below
        ''' 2^32 and later values are below 2^31, so the product stays inside the Long range.
        ''' </summary>
        Private Shared Function Mix(ByVal current As Long, ByVal value As Integer) As Long
            Return ((current Xor CLng(value)) * 16777619L) And &H7FFFFFFFL
        End Function
    End Class

    ''' <summary>
    ''' Inclusive range of container indexes that should be realized near the current viewport.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationRange
        ''' <summary>
        ''' A shared empty instance: FirstIndex 0 with LastIndex -1 makes IsEmpty true and Count 0.
        ''' </summary>
        Private Shared ReadOnly EmptyRange As New DRAVOLIOVirtualizationRange(0, -1)

        ''' <summary>
        ''' Bounds are stored as given, so passing a lastIndex below firstIndex yields an empty
        ''' range rather than an error.
        ''' </summary>
        Friend Sub New(ByVal firstIndex As Integer, ByVal lastIndex As Integer)
            _FirstIndex = firstIndex
            _LastIndex = lastIndex
        End Sub

        Friend Shared ReadOnly Property Empty() As DRAVOLIOVirtualizationRange
            Get
                Return EmptyRange
            End Get
        End Property

        Friend ReadOnly Property FirstIndex() As Integer

        Friend ReadOnly Property LastIndex() As Integer

        Friend ReadOnly Property IsEmpty() As Boolean
            Get
                Return LastIndex < FirstIndex
            End Get
        End Property

        ''' <summary>
        ''' Both bounds are inclusive, so 3..7 counts 5 indexes.
        ''' </summary>
        Friend ReadOnly Property Count() As Integer
            Get
                If IsEmpty Then Return 0
                Return LastIndex - FirstIndex + 1
            End Get
        End Property

        ''' <summary>
        ''' Always returns False for an empty range, whatever the bounds hold.
        ''' </summary>
        Friend Function Contains(ByVal index As Integer) As Boolean
            Return Not IsEmpty AndAlso index >= FirstIndex AndAlso index <= LastIndex
        End Function

        Public Overrides Function ToString() As String
            ' Invariant culture keeps the text stable across locales, for example "3..7".
            If IsEmpty Then Return "Empty"
            Return FirstIndex.ToString(CultureInfo.InvariantCulture) & ".." & LastIndex.ToString(CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Viewport facts passed to the engine-neutral virtualization planner.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationViewport
        ''' <summary>Compatibility offset retained for callers that only consume Single values.</summary>
        Private _OffsetPx As Single
        ''' <summary>Compatibility extent retained for callers that only consume Single values.</summary>
        Private _ExtentPx As Single
        ''' <summary>Exact internal source of truth for virtualization arithmetic.</summary>
        Private _OffsetPxDouble As Double
        ''' <summary>Exact internal extent source of truth for virtualization arithmetic.</summary>
        Private _ExtentPxDouble As Double

        ''' <summary>
        ''' Single arguments widen exactly, so both constructors store identical values.
        ''' </summary>
        Friend Sub New(ByVal offsetPx As Single, ByVal extentPx As Single)
            Me.New(CDbl(offsetPx), CDbl(extentPx))
        End Sub

        ''' <summary>
        ''' Negative, NaN or infinite offsets and extents are stored as 0. The Single copies are
        ''' derived from the normalized Doubles, so the two differ only by narrowing.
        ''' </summary>
        Friend Sub New(ByVal offsetPx As Double, ByVal extentPx As Double)
            _OffsetPxDouble = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(offsetPx)
            _ExtentPxDouble = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(extentPx)
            _OffsetPx = DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(OffsetPxDouble)
            _ExtentPx = DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(ExtentPxDouble)
        End Sub

        Friend ReadOnly Property OffsetPx() As Single
            Get
                Return _OffsetPx
            End Get
        End Property

        Friend ReadOnly Property ExtentPx() As Single
            Get
                Return _ExtentPx
            End Get
        End Property

        ''' <summary>Exact viewport offset source of truth for virtualization arithmetic.</summary>
        Friend ReadOnly Property OffsetPxDouble() As Double
            Get
                Return _OffsetPxDouble
            End Get
        End Property

        ''' <summary>Exact viewport extent source of truth for virtualization arithmetic.</summary>
        Friend ReadOnly Property ExtentPxDouble() As Double
            Get
                Return _ExtentPxDouble
            End Get
        End Property

        Friend ReadOnly Property EndPx() As Single
            Get
                Return DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(EndPxDouble)
            End Get
        End Property

        ''' <summary>
        ''' Computed from the exact Doubles, so the viewport end carries no Single rounding; EndPx
        ''' narrows this result afterwards.
        ''' </summary>
        Friend ReadOnly Property EndPxDouble() As Double
            Get
                Return OffsetPxDouble + ExtentPxDouble
            End Get
        End Property

        ''' <summary>
        ''' The constructor has already clamped bad extents to 0, so an extent that was NaN,
        ''' infinite, negative or zero leaves the viewport invalid.
        ''' </summary>
        Friend ReadOnly Property IsValid() As Boolean
            Get
                Return DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(ExtentPxDouble) AndAlso DRAVOLIOVirtualizationNumericGuard.IsFinite(OffsetPxDouble)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Immutable options used by the range calculator.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationOptions
        Private _ItemCount As Integer
        Private _EstimatedItemExtentPx As Single
        Private _OverscanItemCount As Integer
        Private _Axis As DRAVOLIOVirtualizationAxis
        Private _ExtentStrategy As DRAVOLIOVirtualizationExtentStrategy

        ''' <summary>
        ''' Values are stored raw, unlike in the geometry types, so a negative count or a NaN
        ''' estimate survives construction and shows up only through IsValid. The defaults are two
        ''' items of overscan, the vertical axis, and estimated extents overridden by measurements.
        ''' </summary>
        Friend Sub New(ByVal itemCount As Integer, ByVal estimatedItemExtentPx As Single, Optional ByVal overscanItemCount As Integer = 2, Optional ByVal axis As DRAVOLIOVirtualizationAxis = DRAVOLIOVirtualizationAxis.Vertical, Optional ByVal extentStrategy As DRAVOLIOVirtualizationExtentStrategy = DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
            _ItemCount = itemCount
            _EstimatedItemExtentPx = estimatedItemExtentPx
            _OverscanItemCount = overscanItemCount
            _Axis = axis
            _ExtentStrategy = extentStrategy
        End Sub

        Friend ReadOnly Property ItemCount() As Integer
            Get
                Return _ItemCount
            End Get
        End Property

        Friend ReadOnly Property EstimatedItemExtentPx() As Single
            Get
                Return _EstimatedItemExtentPx
            End Get
        End Property

        Friend ReadOnly Property OverscanItemCount() As Integer
            Get
                Return _OverscanItemCount
            End Get
        End Property

        Friend ReadOnly Property Axis() As DRAVOLIOVirtualizationAxis
            Get
                Return _Axis
            End Get
        End Property

        Friend ReadOnly Property ExtentStrategy() As DRAVOLIOVirtualizationExtentStrategy
            Get
                Return _ExtentStrategy
            End Get
        End Property

        ''' <summary>
        ''' Enum.IsDefined rejects integers cast into either enum that match no declared member. An
        ''' item count of 0 is valid, but an estimated extent of 0 is not.
        ''' </summary>
        Friend ReadOnly Property IsValid() As Boolean
            Get
                Return ItemCount >= 0 AndAlso _
                    DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(EstimatedItemExtentPx) AndAlso _
                    OverscanItemCount >= 0 AndAlso _
                    [Enum].IsDefined(GetType(DRAVOLIOVirtualizationAxis), Axis) AndAlso _
                    [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), ExtentStrategy)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Request describing one item container that should be materialized.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationItemRequest
        ''' <summary>Compatibility offset retained for callers that only consume Single values.</summary>
        Private _OffsetPx As Single
        ''' <summary>Compatibility extent retained for callers that only consume Single values.</summary>
        Private _ExtentPx As Single
        ''' <summary>Exact internal source of truth for virtualization arithmetic.</summary>
        Private _OffsetPxDouble As Double
        ''' <summary>Exact internal extent source of truth for virtualization arithmetic.</summary>
        Private _ExtentPxDouble As Double
        ''' <summary>
        ''' Identifies the container handed to this item; negative values are stored as 0.
        ''' </summary>
        Private _ContainerLeaseId As Integer
        ''' <summary>
        ''' Flags for whether the container was kept from the prior plan or taken from the recycle
        ''' pool. Both are stored as passed, with no check between them.
        ''' </summary>
        Private _RetainedFromPreviousPlan As Boolean
        Private _AcquiredFromRecyclePool As Boolean

        Friend Sub New(ByVal index As Integer, ByVal offsetPx As Single, ByVal extentPx As Single, ByVal containerLeaseId As Integer, ByVal retainedFromPreviousPlan As Boolean, ByVal acquiredFromRecyclePool As Boolean)
            Me.New(index, CDbl(offsetPx), CDbl(extentPx), containerLeaseId, retainedFromPreviousPlan, acquiredFromRecyclePool)
        End Sub

        ''' <summary>
        ''' A negative index is stored as 0 rather than rejected, and the offset and extent follow
        ''' the same normalization as the viewport.
        ''' </summary>
        Friend Sub New(ByVal index As Integer, ByVal offsetPx As Double, ByVal extentPx As Double, ByVal containerLeaseId As Integer, ByVal retainedFromPreviousPlan As Boolean, ByVal acquiredFromRecyclePool As Boolean)
            _Index = Math.Max(0, index)
            _OffsetPxDouble = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(offsetPx)
            _ExtentPxDouble = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(extentPx)
            _OffsetPx = DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(OffsetPxDouble)
            _ExtentPx = DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(ExtentPxDouble)
            _ContainerLeaseId = Math.Max(0, containerLeaseId)
            _RetainedFromPreviousPlan = retainedFromPreviousPlan
            _AcquiredFromRecyclePool = acquiredFromRecyclePool
        End Sub

        Friend ReadOnly Property Index() As Integer

        Friend ReadOnly Property OffsetPx() As Single
            Get
                Return _OffsetPx
            End Get
        End Property

        Friend ReadOnly Property ExtentPx() As Single
            Get
                Return _ExtentPx
            End Get
        End Property

        ''' <summary>Exact item offset source of truth for virtualization arithmetic.</summary>
        Friend ReadOnly Property OffsetPxDouble() As Double
            Get
                Return _OffsetPxDouble
            End Get
        End Property

        ''' <summary>Exact item extent source of truth for virtualization arithmetic.</summary>
        Friend ReadOnly Property ExtentPxDouble() As Double
            Get
                Return _ExtentPxDouble
            End Get
        End Property

        Friend ReadOnly Property ContainerLeaseId() As Integer
            Get
                Return _ContainerLeaseId
            End Get
        End Property

        Friend ReadOnly Property RetainedFromPreviousPlan() As Boolean
            Get
                Return _RetainedFromPreviousPlan
            End Get
        End Property

        Friend ReadOnly Property AcquiredFromRecyclePool() As Boolean
            Get
                Return _AcquiredFromRecyclePool
            End Get
        End Property

        Friend ReadOnly Property EndPx() As Single
            Get
                Return DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(EndPxDouble)
            End Get
        End Property

        ''' <summary>
        ''' The item end is offset plus extent in Double, so an item at 130 with extent 20 ends at
        ''' 150 with no Single rounding.
        ''' </summary>
        Friend ReadOnly Property EndPxDouble() As Double
            Get
                Return OffsetPxDouble + ExtentPxDouble
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Immutable diff-aware materialization plan produced before touching item controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationRealizationPlan
        ''' <summary>
        ''' Holds a private array copy of the requests, so the caller's sequence can change later
        ''' without affecting the plan.
        ''' </summary>
        Private ReadOnly _requests As ReadOnlyCollection(Of DRAVOLIOVirtualizationItemRequest)

        Friend Sub New(ByVal range As DRAVOLIOVirtualizationRange, ByVal requests As IEnumerable(Of DRAVOLIOVirtualizationItemRequest), ByVal totalExtentPx As Single, ByVal createdContainerCount As Integer, ByVal recycledContainerCount As Integer, ByVal retainedContainerCount As Integer)
            Me.New(range, requests, CDbl(totalExtentPx), createdContainerCount, recycledContainerCount, retainedContainerCount)
        End Sub

        ''' <summary>
        ''' A null range becomes the shared empty range, null requests become an empty list, and
        ''' null entries are dropped, so Requests never contains Nothing. The container counts are
        ''' clamped at 0.
        ''' </summary>
        Friend Sub New(ByVal range As DRAVOLIOVirtualizationRange, ByVal requests As IEnumerable(Of DRAVOLIOVirtualizationItemRequest), ByVal totalExtentPx As Double, ByVal createdContainerCount As Integer, ByVal recycledContainerCount As Integer, ByVal retainedContainerCount As Integer)
            _Range = If(range, DRAVOLIOVirtualizationRange.Empty)
            _requests = New ReadOnlyCollection(Of DRAVOLIOVirtualizationItemRequest)(
                (If(requests, Enumerable.Empty(Of DRAVOLIOVirtualizationItemRequest)())).
                Where(Function(item) item IsNot Nothing).ToArray())
            _TotalExtentPxDouble = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(totalExtentPx)
            _TotalExtentPx = DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(TotalExtentPxDouble)
            _CreatedContainerCount = Math.Max(0, createdContainerCount)
            _RecycledContainerCount = Math.Max(0, recycledContainerCount)
            _RetainedContainerCount = Math.Max(0, retainedContainerCount)
        End Sub

        Friend ReadOnly Property Range() As DRAVOLIOVirtualizationRange

        Friend ReadOnly Property Requests() As IReadOnlyList(Of DRAVOLIOVirtualizationItemRequest)
            Get
                Return _requests
            End Get
        End Property

        Friend ReadOnly Property TotalExtentPx() As Single

        ''' <summary>Exact content extent source of truth for DRAVOLIOSpace and viewport reconciliation.</summary>
        Friend ReadOnly Property TotalExtentPxDouble() As Double

        Friend ReadOnly Property CreatedContainerCount() As Integer

        Friend ReadOnly Property RecycledContainerCount() As Integer

        Friend ReadOnly Property RetainedContainerCount() As Integer

        ''' <summary>
        ''' Counts the non-null requests actually kept, which need not match Range.Count.
        ''' </summary>
        Friend ReadOnly Property RealizedCount() As Integer
            Get
                Return _requests.Count
            End Get
        End Property

        Friend ReadOnly Property IsEmpty() As Boolean
            Get
                Return _requests.Count = 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Scroll target requested by the owning control; the host owns actual scrolling.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationScrollRequest
        ''' <summary>Compatibility target offset retained for callers that only consume Single values.</summary>
        Private _TargetOffsetPx As Single
        ''' <summary>Exact internal target offset source of truth for scroll arithmetic.</summary>
        Private _TargetOffsetPxDouble As Double
        ''' <summary>Compatibility total extent retained for callers that only consume Single values.</summary>
        Private _TotalExtentPx As Single
        ''' <summary>Exact internal total extent source of truth for scroll arithmetic.</summary>
        Private _TotalExtentPxDouble As Double

        Friend Sub New(ByVal index As Integer, ByVal targetOffsetPx As Single, ByVal alignment As DRAVOLIOVirtualizationAlignment, ByVal totalExtentPx As Single)
            Me.New(index, CDbl(targetOffsetPx), alignment, CDbl(totalExtentPx))
        End Sub

        ''' <summary>
        ''' The index is clamped to 0 and both pixel values are normalized as in the viewport. The
        ''' alignment is stored without checking that it is a defined member.
        ''' </summary>
        Friend Sub New(ByVal index As Integer, ByVal targetOffsetPx As Double, ByVal alignment As DRAVOLIOVirtualizationAlignment, ByVal totalExtentPx As Double)
            _Index = Math.Max(0, index)
            _TargetOffsetPxDouble = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(targetOffsetPx)
            _TargetOffsetPx = DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(TargetOffsetPxDouble)
            _Alignment = alignment
            _TotalExtentPxDouble = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(totalExtentPx)
            _TotalExtentPx = DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(TotalExtentPxDouble)
        End Sub

        Friend ReadOnly Property Index() As Integer

        Friend ReadOnly Property TargetOffsetPx() As Single
            Get
                Return _TargetOffsetPx
            End Get
        End Property

        ''' <summary>Exact target offset source of truth for scroll orchestration.</summary>
        Friend ReadOnly Property TargetOffsetPxDouble() As Double
            Get
                Return _TargetOffsetPxDouble
            End Get
        End Property

        Friend ReadOnly Property Alignment() As DRAVOLIOVirtualizationAlignment

        Friend ReadOnly Property TotalExtentPx() As Single
            Get
                Return _TotalExtentPx
            End Get
        End Property

        ''' <summary>Exact total content extent source of truth for scroll orchestration.</summary>
        Friend ReadOnly Property TotalExtentPxDouble() As Double
            Get
                Return _TotalExtentPxDouble
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Materialized item extent measured from a real container and stored by the host.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationMeasurement
        ''' <summary>
        ''' Only the extent is normalized; the index is kept as passed, so a negative index survives
        ''' and shows up through IsValid.
        ''' </summary>
        Friend Sub New(ByVal index As Integer, ByVal extentPx As Single)
            _Index = index
            _ExtentPx = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(extentPx)
        End Sub

        Friend ReadOnly Property Index() As Integer

        Friend ReadOnly Property ExtentPx() As Single

        ''' <summary>
        ''' Fails for a negative index or a zero extent, which includes any NaN, infinite or
        ''' non-positive input clamped at construction.
        ''' </summary>
        Friend ReadOnly Property IsValid() As Boolean
            Get
                Return Index >= 0 AndAlso DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(ExtentPx)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Stable measured extent storage keyed by item index.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVirtualizationMeasurementCache
        ''' <summary>
        ''' Measured extent for each item index; these are the authoritative values.
        ''' </summary>
        Private ReadOnly _extentsByIndex As New Dictionary(Of Integer, Single)()
        ''' <summary>
        ''' Holds the same keys as _extentsByIndex, sorted ascending, so prefix positions line up
        ''' with item order and LowerBound can search them.
        ''' </summary>
        Private ReadOnly _orderedMeasuredIndexes As New List(Of Integer)()
        ''' <summary>
        ''' Entry i holds the running total of (measured minus fallback) over the first i+1 sorted
        ''' measured indexes. For example, fallback 20 with index 3 at 50 and index 7 at 10 gives
        ''' 30, 20.
        ''' </summary>
        Private ReadOnly _prefixMeasuredDeltas As New List(Of Double)()
        ''' <summary>
        ''' True while the deltas may be stale; it starts as True so the first query builds them.
        ''' </summary>
        Private _prefixDirty As Boolean = True
        ''' <summary>
        ''' The fallback extent the deltas were last built with; a different fallback at query time
        ''' forces a full rebuild.
        ''' </summary>
        Private _prefixDefaultExtentPx As Double = 0.0R

        ''' <summary>
        ''' A position in _orderedMeasuredIndexes, not an item index, from which the deltas are
        ''' stale.
        ''' </summary>
        Private _prefixDirtyStartIndex As Integer = 0

        ''' <summary>
        ''' The start position and item count of the last rebuild, exposed only for inspection.
        ''' </summary>
        Private _lastPrefixRebuildStartIndexForTests As Integer = -1

        Private _lastPrefixRebuildCountForTests As Integer = 0

        ''' <summary>
        ''' Incremented on each effective change; unchanged writes, trims that remove nothing, and
        ''' Clear on an empty cache leave it as it is.
        ''' </summary>
        Private _revision As Integer = 0

        Private _lastInvalidationReason As DRAVOLIOVirtualizationInvalidationReason = DRAVOLIOVirtualizationInvalidationReason.None

        Friend ReadOnly Property Count() As Integer
            Get
                Return _extentsByIndex.Count
            End Get
        End Property

        Friend ReadOnly Property Revision() As Integer
            Get
                Return _revision
            End Get
        End Property

        Friend ReadOnly Property LastInvalidationReason() As DRAVOLIOVirtualizationInvalidationReason
            Get
                Return _lastInvalidationReason
            End Get
        End Property

        Friend ReadOnly Property LastPrefixRebuildStartIndexForTests() As Integer
            Get
                Return _lastPrefixRebuildStartIndexForTests
            End Get
        End Property

        Friend ReadOnly Property LastPrefixRebuildCountForTests() As Integer
            Get
                Return _lastPrefixRebuildCountForTests
            End Get
        End Property

        ''' <summary>
        ''' Ignores negative indexes and non-positive or non-finite extents, and treats a change
        ''' under 0.0001 px as no change, so re-measuring a stable item neither bumps the revision
        ''' nor dirties the prefix. LowerBound returns the position of an existing index or the
        ''' insertion point of a new one, and deltas from that position onward become stale.
        ''' </summary>
        Friend Sub SetMeasuredExtent(ByVal index As Integer, ByVal extentPx As Single)
            If index < 0 OrElse Not DRAVOLIOVirtualizationNumericGuard.IsFinitePositive(extentPx) Then Return
            Dim existing As Single = 0.0!
            Dim hasExisting As Boolean = _extentsByIndex.TryGetValue(index, existing)
            If hasExisting AndAlso Math.Abs(existing - extentPx) < 0.0001! Then Return
            Dim insertionIndex As Integer = LowerBound(_orderedMeasuredIndexes, index)
            If Not hasExisting Then
                _orderedMeasuredIndexes.Insert(insertionIndex, index)
            End If
            _extentsByIndex(index) = extentPx
            MarkChanged(DRAVOLIOVirtualizationInvalidationReason.ItemExtentChanged, insertionIndex)
            Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordVirtualizationMeasurementWritten(_extentsByIndex.Count, _revision)
        End Sub

        Friend Function TryGetMeasuredExtent(ByVal index As Integer, ByRef extentPx As Single) As Boolean
            If index < 0 Then
                extentPx = 0.0!
                Return False
            End If
            ' Each lookup is counted as a cache hit or miss, so ResolveExtent calls show up in
            ' those counts too.
            Dim found As Boolean = _extentsByIndex.TryGetValue(index, extentPx)
            If found Then
                Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordCacheHit(Privarex.UI.Performance.DRAVOLIOPerformanceCacheKind.VirtualizationMeasurement)
            Else
                Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordCacheMiss(Privarex.UI.Performance.DRAVOLIOPerformanceCacheKind.VirtualizationMeasurement)
            End If
            Return found
        End Function

        Friend Function ResolveExtent(ByVal index As Integer, ByVal fallbackExtentPx As Single) As Single
            Return DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(ResolveExtentDouble(index, fallbackExtentPx))
        End Function

        ''' <summary>
        ''' A measured value wins; otherwise the fallback is normalized first, so a NaN or negative
        ''' fallback resolves to 0.
        ''' </summary>
        Friend Function ResolveExtentDouble(ByVal index As Integer, ByVal fallbackExtentPx As Single) As Double
            Dim measured As Single = 0.0!
            If TryGetMeasuredExtent(index, measured) Then Return measured
            Return DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(CDbl(fallbackExtentPx))
        End Function

        Friend Function ResolveOffset(ByVal index As Integer, ByVal itemCount As Integer, ByVal fallbackExtentPx As Single) As Single
            Return DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(ResolveOffsetDouble(index, itemCount, fallbackExtentPx))
        End Function

        ''' <summary>
        ''' The offset is index times fallback plus the summed differences of the measurements
        ''' before that index. With fallback 20 and measurements {3: 50, 7: 10}, index 5 gets 1 from
        ''' LowerBound and delta 30, giving 5×20+30 = 130, which matches 20+20+20+50+20. The index
        ''' is clamped into 0..itemCount, so asking past the end returns the total extent.
        ''' </summary>
        Friend Function ResolveOffsetDouble(ByVal index As Integer, ByVal itemCount As Integer, ByVal fallbackExtentPx As Single) As Double
            Dim clampedIndex As Integer = Math.Max(0, Math.Min(Math.Max(0, itemCount), index))
            If clampedIndex = 0 Then Return 0.0R
            Dim fallbackExtent As Double = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(CDbl(fallbackExtentPx))
            ' Rebuilds any stale deltas before reading them, so a query can trigger work
            ' proportional to the dirty tail.
            EnsurePrefixIndex(fallbackExtent)
            ' Counts measured indexes strictly below clampedIndex, so the item's own measurement
            ' does not shift its own offset.
            Dim measuredDeltaIndex As Integer = LowerBound(_orderedMeasuredIndexes, clampedIndex)
            Dim measuredDeltaBeforeIndex As Double = 0.0R
            If measuredDeltaIndex > 0 Then measuredDeltaBeforeIndex = _prefixMeasuredDeltas(measuredDeltaIndex - 1)
            Return (clampedIndex * fallbackExtent) + measuredDeltaBeforeIndex
        End Function

        Friend Function ResolveTotalExtent(ByVal itemCount As Integer, ByVal fallbackExtentPx As Single) As Single
            Return DRAVOLIOVirtualizationNumericGuard.ToSingleSaturated(ResolveTotalExtentDouble(itemCount, fallbackExtentPx))
        End Function

        ''' <summary>
        ''' Uses the same formula with itemCount as the index: with the example above and 10 items,
        ''' LowerBound gives 2 and delta 20, so the total is 200+20 = 220. Measurements at or beyond
        ''' itemCount are left out even if they have not been trimmed yet.
        ''' </summary>
        Friend Function ResolveTotalExtentDouble(ByVal itemCount As Integer, ByVal fallbackExtentPx As Single) As Double
            Dim normalizedItemCount As Integer = Math.Max(0, itemCount)
            If normalizedItemCount = 0 Then Return 0.0R
            Dim fallbackExtent As Double = DRAVOLIOVirtualizationNumericGuard.NormalizeNonNegative(CDbl(fallbackExtentPx))
            EnsurePrefixIndex(fallbackExtent)
            Dim measuredDeltaIndex As Integer = LowerBound(_orderedMeasuredIndexes, normalizedItemCount)
            Dim measuredDeltaBeforeIndex As Double = 0.0R
            If measuredDeltaIndex > 0 Then measuredDeltaBeforeIndex = _prefixMeasuredDeltas(measuredDeltaIndex - 1)
            Return (normalizedItemCount * fallbackExtent) + measuredDeltaBeforeIndex
        End Function

        ''' <summary>
        ''' Returns a snapshot array in ascending index order; later writes do not alter it.
        ''' </summary>
        Friend Function EnumerateMeasurements() As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOVirtualizationMeasurement)
            Dim result As New List(Of DRAVOLIOVirtualizationMeasurement)(_orderedMeasuredIndexes.Count)
            For Each itemIndex As Integer In _orderedMeasuredIndexes
                Dim value As Single = 0.0!
                If _extentsByIndex.TryGetValue(itemIndex, value) Then
                    result.Add(New DRAVOLIOVirtualizationMeasurement(itemIndex, value))
                End If
            Next
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' On an empty cache only the reason is recorded and the revision stays the same. Otherwise
        ''' all three collections are cleared and the prefix is marked dirty from position 0.
        ''' </summary>
        Friend Sub Clear(Optional ByVal reason As DRAVOLIOVirtualizationInvalidationReason = DRAVOLIOVirtualizationInvalidationReason.ManualReset)
            If _extentsByIndex.Count = 0 Then
                _lastInvalidationReason = reason
                Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordVirtualizationMeasurementInvalidated(_extentsByIndex.Count, _revision)
                Return
            End If
            _extentsByIndex.Clear()
            _orderedMeasuredIndexes.Clear()
            _prefixMeasuredDeltas.Clear()
            MarkChanged(reason, 0)
        End Sub

        ''' <summary>
        ''' Drops every measurement whose index is at or past itemCount. Because the indexes are
        ''' sorted, those form the tail from LowerBound onward, and removing them back to front
        ''' means each RemoveAt shifts nothing. The deltas list is left alone here; the dirty start
        ''' makes the next rebuild cut it down.
        ''' </summary>
        Friend Sub TrimToItemCount(ByVal itemCount As Integer, Optional ByVal reason As DRAVOLIOVirtualizationInvalidationReason = DRAVOLIOVirtualizationInvalidationReason.ItemCollectionChanged)
            Dim clampedItemCount As Integer = Math.Max(0, itemCount)
            Dim changed As Boolean = False
            Dim firstLosingMeasurementIndex As Integer = LowerBound(_orderedMeasuredIndexes, clampedItemCount)
            For lostPosition As Integer = _orderedMeasuredIndexes.Count - 1 To firstLosingMeasurementIndex Step -1
                _extentsByIndex.Remove(_orderedMeasuredIndexes(lostPosition))
                _orderedMeasuredIndexes.RemoveAt(lostPosition)
                changed = True
            Next
            If changed Then MarkChanged(reason, firstLosingMeasurementIndex)
        End Sub

        ''' <summary>
        ''' Clamps the dirty start into 0..Count of the sorted indexes before merging it with any
        ''' pending boundary.
        ''' </summary>
        Private Sub MarkChanged(ByVal reason As DRAVOLIOVirtualizationInvalidationReason, Optional ByVal dirtyStartIndex As Integer = 0)
            Dim normalizedDirtyStartIndex As Integer = Math.Max(0, Math.Min(dirtyStartIndex, _orderedMeasuredIndexes.Count))
            If _prefixDirty Then
                ' Several measurements may invalidate the cache before the next layout query.
                ' Keep the earliest dirty boundary so the rebuild covers all stale prefix data.
                _prefixDirtyStartIndex = Math.Min(_prefixDirtyStartIndex, normalizedDirtyStartIndex)
            Else
                _prefixDirtyStartIndex = normalizedDirtyStartIndex
            End If
            _prefixDirty = True
            _revision += 1
            _lastInvalidationReason = reason
            Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordVirtualizationMeasurementInvalidated(_extentsByIndex.Count, _revision)
        End Sub

        ''' <summary>
        ''' Rebuilds only from the earliest stale position, resuming from the stored running total
        ''' just before it. Example: deltas 30, 20 for indexes 3 and 7 at fallback 20; re-measuring
        ''' index 7 as 40 marks position 1, so 30 is kept, 20 is removed, and 30+(40−20) = 50 is
        ''' appended, rebuilding one entry.
        ''' </summary>
        Private Sub EnsurePrefixIndex(ByVal defaultExtentPx As Double)
            ' Fallbacks closer than 0.000001 px count as equal, so tiny differences do not force a
            ' full rebuild.
            Dim fallbackChanged As Boolean = Math.Abs(_prefixDefaultExtentPx - defaultExtentPx) >= 0.000001R
            If Not _prefixDirty AndAlso Not fallbackChanged Then Return
            ' A changed fallback extent makes every measurement delta portion stale.
            Dim rebuildStart As Integer = If(fallbackChanged, 0, Math.Max(0, Math.Min(_prefixDirtyStartIndex, _orderedMeasuredIndexes.Count)))
            ' If the stored deltas are too short to resume from that position, the rebuild starts
            ' over from scratch.
            If rebuildStart > _prefixMeasuredDeltas.Count Then rebuildStart = 0
            Dim currentDelta As Double = 0.0R
            If rebuildStart <= 0 Then
                _prefixMeasuredDeltas.Clear()
            Else
                currentDelta = _prefixMeasuredDeltas(rebuildStart - 1)
                If _prefixMeasuredDeltas.Count > rebuildStart Then
                    _prefixMeasuredDeltas.RemoveRange(rebuildStart, _prefixMeasuredDeltas.Count - rebuildStart)
                End If
            End If
            For measuredPosition As Integer = rebuildStart To _orderedMeasuredIndexes.Count - 1
                Dim extent As Single = 0.0!
                If _extentsByIndex.TryGetValue(_orderedMeasuredIndexes(measuredPosition), extent) Then
                    currentDelta += extent - defaultExtentPx
                    _prefixMeasuredDeltas.Add(currentDelta)
                End If
            Next
            _prefixDefaultExtentPx = defaultExtentPx
            _prefixDirtyStartIndex = _orderedMeasuredIndexes.Count
            _prefixDirty = False
            _lastPrefixRebuildStartIndexForTests = rebuildStart
            _lastPrefixRebuildCountForTests = Math.Max(0, _orderedMeasuredIndexes.Count - rebuildStart)

            Privarex.UI.Performance.DRAVOLIOPerformanceSystem.RecordVirtualizationPrefixRebuilt(_extentsByIndex.Count, _revision)
        End Sub

        ''' <summary>
        ''' Returns the first position whose value is greater than or equal to target, or Count if
        ''' there is none. For [3, 7], a target of 5 or 7 gives 1 and a target of 8 gives 2. The
        ''' list must be sorted ascending.
        ''' </summary>
        Private Shared Function LowerBound(ByVal values As IList(Of Integer), ByVal target As Integer) As Integer
            Dim low As Integer = 0
            Dim high As Integer = values.Count
            While low < high
                ' The midpoint is computed as low plus half the gap, so it cannot overflow.
                Dim middle As Integer = low + ((high - low) \ 2)
                If values(middle) < target Then
                    low = middle + 1
                Else
                    high = middle
                End If
            End While
            Return low
        End Function
    End Class
End Namespace
