' A single-select segmented control that keeps its own list of id-and-label entries and hands the
' labels, pointer input, drawing and enabled state to one inner SegmentedControlBox. Every list
' replacement goes through SetSegmentsCore. It validates the entries, pushes the labels into the
' box while inner events are muted, clamps the previous selection, and raises SelectionChanged
' only when the index or the selected id actually moved. Clicks reach the box through OnMouseDown
' and OnMouseUp. The box reports back through SelectedChanged, which InnerSelectedChanged turns
' into the public event, using _lastRaisedIndex as the old index. Sizing sums the label widths and
' leaves the final numbers to the shared layout metrics.
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls

    ''' <summary>
    ''' Stateful single-select segmented control dock for app-level switching states.
    ''' One instance owns one rendered segmented row and one SegmentedControlBox helper.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSegmentedControl
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Authoritative entry list whose positions match the labels given to _box one for one. It
        ''' is cleared and refilled only inside SetSegmentsCore, so after construction it always
        ''' holds at least two non-null entries.
        ''' </summary>
        Private ReadOnly _segments As New List(Of Components.DRAVOLIOSegmentEntry)()
        ''' <summary>
        ''' Built once in the constructor as a read-only wrapper over the live list, so Segments
        ''' reflects later replacements without being rebuilt.
        ''' </summary>
        Private ReadOnly _segmentsView As IReadOnlyList(Of Components.DRAVOLIOSegmentEntry)
        Private ReadOnly _box As Components.SegmentedControlBox

        ''' <summary>
        ''' Index most recently reported to subscribers. The box's SelectedChanged callback supplies
        ''' only the new index, so this field provides OldIndex for the event.
        ''' </summary>
        Private _lastRaisedIndex As Integer = 0
        ''' <summary>
        ''' Raised while SetSegmentsCore reconfigures the box, so any SelectedChanged the box fires
        ''' then is ignored instead of producing a second, premature event.
        ''' </summary>
        Private _suppressInnerEvents As Boolean
        Private _disposed As Boolean

        Public Event SelectionChanged As EventHandler(Of DRAVOLIOSegmentedControlSelectionChangedEventArgs)

        Public Sub New()
            Name = "DRAVOLIOSegmentedControl"
            _segmentsView = _segments.AsReadOnly()
            ' The box gets InvalidateVisual as its callback, so it can request repaints of this
            ' control on its own.
            _box = New Components.SegmentedControlBox(AddressOf InvalidateVisual)
            AddHandler _box.SelectedChanged, AddressOf InnerSelectedChanged

            ' Seeds the two default entries because SetSegmentsCore rejects fewer than two.
            ' raiseChanged is False, so no event fires while the handler set is still empty.
            SetSegmentsCore(
                New Components.DRAVOLIOSegmentEntry() {
                    New Components.DRAVOLIOSegmentEntry("built-in", "Built-in"),
                    New Components.DRAVOLIOSegmentEntry("library", "My Library")
                },
                raiseChanged:=False)
        End Sub

        Public Shared Function Create() As DRAVOLIOSegmentedControl
            Return New DRAVOLIOSegmentedControl()
        End Function

        Public ReadOnly Property Segments As IReadOnlyList(Of Components.DRAVOLIOSegmentEntry)
            Get
                Return _segmentsView
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _box.SelectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedId As String
            Get
                ' The local shares the property's name, so Me. is needed to reach the property
                ' rather than the variable.
                Dim SelectedSegment = Me.SelectedSegment
                If SelectedSegment Is Nothing Then
                    Return String.Empty
                End If

                Return SelectedSegment.Id
            End Get
        End Property

        Public ReadOnly Property SelectedSegment As Components.DRAVOLIOSegmentEntry
            Get
                Dim Index As Integer = _box.SelectedIndex
                ' The box's index is range-checked against the list, so an index that does not
                ' match the current entries yields Nothing rather than an exception.
                If Index < 0 OrElse Index >= _segments.Count Then
                    Return Nothing
                End If

                Return _segments(Index)
            End Get
        End Property

        Friend Function SetBounds(bounds As SKRect) As DRAVOLIOSegmentedControl
            SetLocalLayoutBoundsInternal(bounds)
            Return Me
        End Function

        Friend Function SetBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSegmentedControl
            ' Converts width and height into right and bottom edges: x=10, width=100 gives left 10
            ' and right 110.
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
            Return Me
        End Function

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOSegmentedControl
            Return SetBounds(bounds)
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSegmentedControl
            Return SetBounds(x, y, width, height)
        End Function

        ''' <summary>
        ''' May raise SelectionChanged. For example, if index 3 was selected and the new list has
        ''' two entries, the selection clamps to 1 and the event reports 3 to 1.
        ''' </summary>
        Public Function WithSegments(items As IEnumerable(Of Components.DRAVOLIOSegmentEntry)) As DRAVOLIOSegmentedControl
            SetSegmentsCore(items, raiseChanged:=True)
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Derives ids from the labels. Blank labels are skipped, and if fewer than two remain
        ''' SetSegmentsCore throws. For example, "My Library" and "my library!" become "my-library"
        ''' and "my-library-2".
        ''' </summary>
        Public Function WithSegments(ParamArray labels() As String) As DRAVOLIOSegmentedControl
            Dim Items As New List(Of Components.DRAVOLIOSegmentEntry)()
            Dim UsedIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            If labels IsNot Nothing Then
                For Each Raw As String In labels
                    Dim Label As String = If(Raw, String.Empty).Trim()
                    If Label.Length = 0 Then Continue For

                    Dim BaseId As String = NormalizeId(Label)
                    Dim Id As String = MakeUniqueId(BaseId, UsedIds)
                    Items.Add(New Components.DRAVOLIOSegmentEntry(Id, Label))
                Next
            End If

            ' The explicit cast selects the IEnumerable overload, so the entries built here go
            ' through SetSegmentsCore.
            Return WithSegments(CType(Items, IEnumerable(Of Components.DRAVOLIOSegmentEntry)))
        End Function

        ''' <summary>
        ''' Out-of-range input throws instead of clamping. Any SelectionChanged here depends on the
        ''' box calling back through SelectedChanged.
        ''' </summary>
        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOSegmentedControl
            If index < 0 OrElse index >= _segments.Count Then
                Throw New ArgumentOutOfRangeException(NameOf(index), "Selected index is outside the segmented-control range.")
            End If

            _box.SelectedIndex = index
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithSelectedId(id As String) As DRAVOLIOSegmentedControl
            ' Null or whitespace-only input is rejected. Matching is case-insensitive and stops at
            ' the first hit, which is the only hit given the uniqueness rule enforced in
            ' ValidateUniqueSegmentIds.
            Dim SearchId As String = If(id, String.Empty).Trim()
            If SearchId.Length = 0 Then
                Throw New ArgumentException("Segment id cannot be empty.", NameOf(id))
            End If

            For Index As Integer = 0 To _segments.Count - 1
                If String.Equals(_segments(Index).Id, SearchId, StringComparison.OrdinalIgnoreCase) Then
                    _box.SelectedIndex = Index
                    InvalidateVisual()
                    Return Me
                End If
            Next

            Throw New ArgumentException("Segment id was not found.", NameOf(id))
        End Function

        Friend Function OnSelectionChanged(handler As EventHandler(Of DRAVOLIOSegmentedControlSelectionChangedEventArgs)) As DRAVOLIOSegmentedControl
            If handler Is Nothing Then
                Throw New ArgumentNullException(NameOf(handler))
            End If

            AddHandler Me.SelectionChanged, handler
            Return Me
        End Function

        Friend Function OnSelectedIdChanged(handler As Action(Of String)) As DRAVOLIOSegmentedControl
            If handler Is Nothing Then
                Throw New ArgumentNullException(NameOf(handler))
            End If

            ' Wraps the string handler in an adapter lambda that passes the new segment's id, or
            ' an empty string when the event carries no segment.
            AddHandler Me.SelectionChanged, Sub(sender, e)
                                                Dim SelectedSegment = e.SelectedSegment
                                                handler(If(SelectedSegment Is Nothing, String.Empty, SelectedSegment.Id))
                                            End Sub
            Return Me
        End Function

        Public Function Show() As DRAVOLIOSegmentedControl
            Visible = True
            Return Me
        End Function

        Public Function Hide() As DRAVOLIOSegmentedControl
            Visible = False
            Return Me
        End Function

        ''' <summary>
        ''' Sets both the base flag and the box. Render also copies Enabled into the box each frame,
        ''' so the two stay aligned even when only the base flag is changed.
        ''' </summary>
        Public Function Enable() As DRAVOLIOSegmentedControl
            Enabled = True
            _box.Enabled = True
            Return Me
        End Function

        Public Function Disable() As DRAVOLIOSegmentedControl
            Enabled = False
            _box.Enabled = False
            Return Me
        End Function

        Public Function WithVisible(value As Boolean) As DRAVOLIOSegmentedControl
            Visible = value
            Return Me
        End Function

        Public Function WithEnabled(value As Boolean) As DRAVOLIOSegmentedControl
            Enabled = value
            _box.Enabled = value
            Return Me
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Skips drawing after disposal, on missing arguments, or when the area is 1 pixel or
            ' less on either side.
            If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.IsEmpty OrElse
               pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            _box.Enabled = Enabled
            _box.SetDpi(ctx.Dpi)

            ' Prefers the layout's content slot. If that slot is empty or degenerate, it falls
            ' back to the full pixel bounds, so the box always receives a usable host rectangle.
            Dim ResolvedContentSlot As SKRect = DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(Me, DRAVOLIOLayoutSlotBoundsRole.Content, ctx.Dpi)
            If ResolvedContentSlot.IsEmpty OrElse
               ResolvedContentSlot.Width <= 1.0F OrElse
               ResolvedContentSlot.Height <= 1.0F Then
                ResolvedContentSlot = pixelBounds
            End If

            ' The host rectangle and DPI are pushed to the box before Draw, so its hit testing in
            ' later pointer calls matches what was just painted.
            _box.SetHostRect(ResolvedContentSlot)
            _box.Draw(canvas, ctx)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            If _disposed OrElse Not Enabled Then
                Return
            End If

            _box.PointerMove(ptPx.X, ptPx.Y)
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only a button that NormalizeButton maps to 0 reaches the box. Any other value
            ' returns False, leaving the event unhandled.
            If _disposed OrElse Not Enabled OrElse NormalizeButton(button) <> 0 Then
                Return False
            End If

            Return _box.PointerDown(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not Enabled OrElse NormalizeButton(button) <> 0 Then
                Return False
            End If

            Return _box.PointerUp(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Not gated on Enabled, so the box can still clear its hover state after the control has
        ''' been disabled.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            If _disposed Then
                Return
            End If

            _box.PointerLeave()
        End Sub

        ''' <summary>
        ''' Order matters here. Validate first, capture the old selection, swap the list, update the
        ''' box with events muted, then compare and optionally raise. A throw during validation
        ''' leaves the old list and the box untouched.
        ''' </summary>
        Private Sub SetSegmentsCore(items As IEnumerable(Of Components.DRAVOLIOSegmentEntry), raiseChanged As Boolean)
            If items Is Nothing Then
                Throw New ArgumentNullException(NameOf(items))
            End If

            Dim Normalized As New List(Of Components.DRAVOLIOSegmentEntry)()
            For Each Item As Components.DRAVOLIOSegmentEntry In items
                ' Nulls are dropped before the count check, so {entry, Nothing} counts as one
                ' entry and throws.
                If Item Is Nothing Then Continue For
                Normalized.Add(Item)
            Next

            If Normalized.Count < 2 Then
                Throw New ArgumentException("DRAVOLIOSegmentedControl requires at least two segments.", NameOf(items))
            End If

            ValidateUniqueSegmentIds(Normalized)

            ' Read before the list is replaced, so BeforeId is looked up in the old entries.
            Dim BeforeIndex As Integer = _box.SelectedIndex
            Dim BeforeId As String = SelectedId

            _segments.Clear()
            _segments.AddRange(Normalized)

            ' VB array bounds are inclusive, so an upper bound of Count - 1 gives exactly Count
            ' slots.
            Dim Labels(_segments.Count - 1) As String
            For Index As Integer = 0 To _segments.Count - 1
                Labels(Index) = _segments(Index).Label
            Next

            ' Finally guarantees the mute is lifted even if SetItems throws, so later user clicks
            ' still raise events.
            _suppressInnerEvents = True
            Try
                _box.SetItems(Labels)
                ' The previous index carries over when it still fits. For example, index 2 with a
                ' new two-entry list becomes 1.
                _box.SelectedIndex = ClampIndex(BeforeIndex)
            Finally
                _suppressInnerEvents = False
            End Try

            Dim AfterIndex As Integer = _box.SelectedIndex
            Dim AfterId As String = SelectedId
            ' Reset even when no event is raised, so the next user-driven change reports its old
            ' index from the current state.
            _lastRaisedIndex = AfterIndex

            ' Both tests are needed. If the index stays 0 but the entry there changes from
            ' "built-in" to "alpha", only the id comparison detects the change.
            If raiseChanged AndAlso
               (BeforeIndex <> AfterIndex OrElse Not String.Equals(BeforeId, AfterId, StringComparison.OrdinalIgnoreCase)) Then
                RaiseSelectionChanged(BeforeIndex, AfterIndex)
            End If
        End Sub

        ''' <summary>
        ''' Callback from the box's SelectedChanged. It is ignored after disposal and during
        ''' SetSegmentsCore.
        ''' </summary>
        Private Sub InnerSelectedChanged(newIndex As Integer)
            If _disposed OrElse _suppressInnerEvents Then
                Return
            End If

            Dim OldIndex As Integer = _lastRaisedIndex
            ' Clamped, so subscribers never receive an index past the end of the current list.
            _lastRaisedIndex = ClampIndex(newIndex)

            RaiseSelectionChanged(OldIndex, _lastRaisedIndex)
            InvalidateVisual()
        End Sub

        Private Sub RaiseSelectionChanged(oldIndex As Integer, newIndex As Integer)
            Dim SelectedSegment As Components.DRAVOLIOSegmentEntry = Nothing
            ' An index outside the list produces event args with a Nothing segment rather than an
            ' exception.
            If newIndex >= 0 AndAlso newIndex < _segments.Count Then
                SelectedSegment = _segments(newIndex)
            End If

            RaiseEvent SelectionChanged(Me, New DRAVOLIOSegmentedControlSelectionChangedEventArgs(oldIndex, newIndex, SelectedSegment))
        End Sub

        ''' <summary>
        ''' Pins a value into 0 through Count - 1. For example, with 2 entries, -5 becomes 0 and 7
        ''' becomes 1. An empty list yields 0, which cannot happen after SetSegmentsCore.
        ''' </summary>
        Private Function ClampIndex(value As Integer) As Integer
            If _segments.Count <= 0 Then
                Return 0
            End If

            If value < 0 Then
                Return 0
            End If

            If value >= _segments.Count Then
                Return _segments.Count - 1
            End If

            Return value
        End Function

        ''' <summary>
        ''' Both the preferred and minimum queries run the full intrinsic measurement and keep one
        ''' field from it, using the control's current SizeIntent.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Explicit interface implementations stay private and forward to the Friend methods, so
        ''' both entry points share one measuring path.
        ''' </summary>
        Private Function GetPreferredLayoutSizeParticipant(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function GetMinLayoutSizeParticipant(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult
            ' EnsureContext is applied first, so the profile, density and integration context read
            ' below come from a resolved context.
            Dim resolvedContext As DRAVOLIOSizeContext = Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim ProfileNeutralHeight As Single = Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveSegmentedControlProfileNeutralHeight(resolvedContext.SizeProfile)
            Dim DesiredSize As SKSize = ResolveIntrinsicDesiredSize(resolvedContext, ProfileNeutralHeight)
            Dim MinimumSize As SKSize = Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveSegmentedControlMinimumSize(DesiredSize)
            Dim ContentInset As DRAVOLIOLayoutInset = Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateSegmentedControlContentInset()

            ' Maximum size is infinite on both axes, so the control has no upper bound. The
            ' touch-hit inset is derived from the desired size and the density.
            Return Layout.DRAVOLIOSizeResolver.FromMeasured(
                DesiredSize,
                MinimumSize,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                False,
                ContentInset,
                Layout.DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
                Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreateVerticalTouchHitOverflowInset(DesiredSize, resolvedContext.Density))
        End Function

        Private Function MeasureIntrinsicSizeContract(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Return MeasureIntrinsicSize(context, intent)
        End Function

        ''' <summary>
        ''' Widths add up and heights take the maximum. For example, labels measuring 40x14 and
        ''' 60x16 give a total width of 100 and a height of 16, which are passed on with the entry
        ''' count.
        ''' </summary>
        Private Function ResolveIntrinsicDesiredSize(context As DRAVOLIOSizeContext, profileNeutralHeight As Single) As SKSize
            Dim TotalSegmentTextWidth As Single = 0.0F
            Dim MaximumSegmentTextHeight As Single = 0.0F

            For Each SegmentItem As Components.DRAVOLIOSegmentEntry In _segments
                If SegmentItem Is Nothing Then Continue For

                Dim TextMeasure As Layout.DRAVOLIOTextMeasureResult = Layout.DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context.IntegrationContext,
                    SegmentItem.Label,
                    Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Button,
                    Single.PositiveInfinity,
                    False)

                ' Negative measurements are floored at zero, so they cannot shrink the total.
                TotalSegmentTextWidth += Math.Max(0.0F, TextMeasure.Size.Width)
                MaximumSegmentTextHeight = Math.Max(MaximumSegmentTextHeight, Math.Max(0.0F, TextMeasure.Size.Height))
            Next

            Return Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveSegmentedControlDesiredSize(
                TotalSegmentTextWidth,
                MaximumSegmentTextHeight,
                _segments.Count,
                profileNeutralHeight)
        End Function

        ''' <summary>
        ''' A Nothing layout context falls back to the default context from EnsureContext instead of
        ''' failing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Lowercases the text and turns every non-letter, non-digit character into a hyphen, then
        ''' trims hyphens at the ends. Runs of hyphens are not collapsed. For example, " Built in "
        ''' gives "built-in", "a  b" gives "a--b", and "!!!" gives "segment".
        ''' </summary>
        Private Shared Function NormalizeId(label As String) As String
            Dim Id As String = If(label, String.Empty).Trim().ToLowerInvariant()
            If Id.Length = 0 Then
                Return "segment"
            End If

            Dim Chars() As Char = Id.ToCharArray()
            For Index As Integer = 0 To Chars.Length - 1
                If Not Char.IsLetterOrDigit(Chars(Index)) Then
                    Chars(Index) = "-"c
                End If
            Next

            Dim Normalized As String = New String(Chars).Trim("-"c)
            Return If(Normalized.Length = 0, "segment", Normalized)
        End Function

        ''' <summary>
        ''' Appends -2, -3 and so on until the candidate is free, then records it. With "tab"
        ''' already used, the result is "tab-2". The set's comparer decides case, and the caller's
        ''' set ignores case.
        ''' </summary>
        Private Shared Function MakeUniqueId(baseId As String, usedIds As HashSet(Of String)) As String
            If usedIds Is Nothing Then
                Throw New ArgumentNullException(NameOf(usedIds))
            End If

            Dim SafeBase As String = If(baseId, String.Empty).Trim()
            If SafeBase.Length = 0 Then
                SafeBase = "segment"
            End If

            Dim Candidate As String = SafeBase
            Dim Suffix As Integer = 2
            While usedIds.Contains(Candidate)
                Candidate = SafeBase & "-" & Suffix.ToString(Globalization.CultureInfo.InvariantCulture)
                Suffix += 1
            End While

            usedIds.Add(Candidate)
            Return Candidate
        End Function

        ''' <summary>
        ''' Ids are trimmed and compared ignoring case. Whitespace-only ids, and pairs such as "A"
        ''' and "a", are rejected with an ArgumentException.
        ''' </summary>
        Private Shared Sub ValidateUniqueSegmentIds(items As IEnumerable(Of Components.DRAVOLIOSegmentEntry))
            Dim Ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each Item As Components.DRAVOLIOSegmentEntry In items
                If Item Is Nothing Then Continue For

                Dim Id As String = If(Item.Id, String.Empty).Trim()
                If Id.Length = 0 Then
                    Throw New ArgumentException("Segment id cannot be empty.", NameOf(items))
                End If

                If Not Ids.Add(Id) Then
                    Throw New ArgumentException("Duplicate segment id: " & Id, NameOf(items))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Maps raw button codes to 0 (accepted) or -1 (rejected). Negatives give -1, and 0, 1 and
        ''' 1048576 give 0. Other values are tested bitwise, with bit 2097152 winning: 2 gives -1,
        ''' 1048580 gives 0, and 3145728 gives -1.
        ''' </summary>
        Private Shared Function NormalizeButton(button As Integer) As Integer
            Select Case button
                Case Is < 0
                    Return -1

                Case 0, 1
                    Return 0

                Case 1048576
                    Return 0

                Case Else
                    If (button And 2097152) <> 0 Then
                        Return -1
                    ElseIf (button And 1048576) <> 0 Then
                        Return 0
                    Else
                        Return -1
                    End If
            End Select
        End Function

        ''' <summary>
        ''' _disposed is set first, so input and render handlers stop at once. Each cleanup step is
        ''' caught separately, so a failed unhook still lets the box be disposed. The base Dispose
        ''' runs on every call.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not _disposed Then
                _disposed = True
                If disposing Then
                    Try
                        RemoveHandler _box.SelectedChanged, AddressOf InnerSelectedChanged
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                    End Try

                    Try
                        _box.Dispose()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
                    End Try
                End If
            End If

            MyBase.Dispose(disposing)
        End Sub

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSegmentedControl
            SetSize(sizeIntent)
            Return Me
        End Function
    End Class

    ''' <summary>
    ''' Event payload. OldIndex comes from the previous state and may not fit the current list after
    ''' segments are replaced. SelectedSegment is Nothing when NewIndex has no entry.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSegmentedControlSelectionChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property OldIndex As Integer
        Public ReadOnly Property NewIndex As Integer
        Public ReadOnly Property SelectedSegment As Components.DRAVOLIOSegmentEntry

        Friend Sub New(oldIndex As Integer, newIndex As Integer, selectedSegment As Components.DRAVOLIOSegmentEntry)
            Me.OldIndex = oldIndex
            Me.NewIndex = newIndex
            Me.SelectedSegment = selectedSegment
        End Sub
    End Class

End Namespace
