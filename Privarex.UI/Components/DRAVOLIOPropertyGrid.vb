' Shows a scrollable, filterable list of named values grouped into collapsible categories and lets
' the user select entries and edit them. The list is filled either by inspecting an object through
' SetObject or by AddProperty calls. Render builds render rows from the properties, the filter,
' the collapsed set and the scroll offset, then caches those rows with the pixel bounds and DPI
' before handing everything to DRAVOLIOPropertyGridRenderer. Pointer hit-testing and wheel
' scrolling work against that cache, so input is resolved against the last drawn frame. Selection
' is an index into the property list; changing it scrolls the row into view and starts an animated
' transition, and any change that moves rows stops that transition first. Value edits go through
' the entry's TrySetValue methods and then ApplyEdit.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.PropertyGrid
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Component for a live property inspector and lightweight property grid.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOPropertyGrid
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by every instance; Render checks it with
        ''' AssertConsumable on each draw and passes it to the renderer.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPropertyGrid))

        ''' <summary>
        ''' Master list of entries in insertion or inspection order. _selectedIndex, _hoverIndex,
        ''' the motion indices and each render row's EntryIndex all index into this list, not into
        ''' the displayed rows.
        ''' </summary>
        Private ReadOnly _properties As List(Of DRAVOLIOPropertyGridPropertyState) =
        New List(Of DRAVOLIOPropertyGridPropertyState)()

        ''' <summary>
        ''' Collapsed category names, compared ignoring case, so collapsing "Layout" also hides
        ''' entries filed under "layout".
        ''' </summary>
        Private ReadOnly _collapsedCategories As HashSet(Of String) =
        New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly _renderer As New DRAVOLIOPropertyGridRenderer()

        ''' <summary>
        ''' Defaults to "Properties"; the setter normalizes with the same fallback, so the field is
        ''' kept at whatever Normalize returns for that input.
        ''' </summary>
        Private _title As String = "Properties"
        Private _filterText As String = String.Empty
        ''' <summary>
        ''' -1 means no selection. Any other value should be a valid index into _properties;
        ''' HasSelection and GetSelectedProperty re-check the range before using it.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Entry index under the pointer, or -1. It is set only by OnMouseMove from the cached rows
        ''' and reset to -1 when the pointer leaves, the grid is detached, or properties are
        ''' replaced or cleared.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        ''' <summary>
        ''' Distance in pixels that the grid content is scrolled up. Rows are laid out starting at
        ''' gridRect.Top minus this value.
        ''' </summary>
        Private _scrollOffsetPx As Single

        ''' <summary>
        ''' Pixel bounds from the last Render. Input handlers, ToggleCategory and
        ''' EnsureSelectionVisible reuse it because they run between frames; SKRect.Empty means
        ''' nothing has been drawn since creation or detach.
        ''' </summary>
        Private _lastRenderBoundsPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Rows produced by the last BuildRenderRows call from Render. Hit-testing reads only this
        ''' list, so clicks map to what was last drawn rather than to the current property state. It
        ''' starts as an empty list, never Nothing.
        ''' </summary>
        Private _lastRows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow) =
        New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(New List(Of DRAVOLIOPropertyGridRenderRow)())

        ''' <summary>
        ''' DPI from the last Render, already floored at 0.25 there; used to rebuild the same pixel
        ''' metrics outside of Render.
        ''' </summary>
        Private _lastDpi As Single = 1.0F
        ''' <summary>
        ''' Object last passed to SetObject. ClearProperties and AddProperty reset it, which is all
        ''' IsObjectBound reports on.
        ''' </summary>
        Private _sourceObject As Object

        ''' <summary>
        ''' Runner for the current selection transition. Only StartSelectionMotion creates it, and
        ''' StopSelectionMotion disposes it and sets it to Nothing.
        ''' </summary>
        Private _selectionMotionRunner As DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' From and to entry indices of the selection transition, or -1 when none is running; they
        ''' are passed straight to the renderer with _selectionMotionProgress.
        ''' </summary>
        Private _selectionMotionFromIndex As Integer = -1
        Private _selectionMotionToIndex As Integer = -1
        ''' <summary>
        ''' Transition progress from 0 to 1. It is held at 1 whenever no transition is running.
        ''' </summary>
        Private _selectionMotionProgress As Single = 1.0F
        Private _hasSelectionMotion As Boolean

        Public Event PropertyValueChanged As EventHandler
        Public Event SelectionChanged As EventHandler

        ''' <summary>
        ''' Passing Nothing returns an empty grid; passing an object fills it through SetObject.
        ''' </summary>
        Public Shared Function Create(Optional source As Object = Nothing) As DRAVOLIOPropertyGrid
            Dim grid As New DRAVOLIOPropertyGrid()
            If source IsNot Nothing Then
                grid.SetObject(source)
            End If

            Return grid
        End Function

        Public Property Title As String
            Get
                Return Me._title
            End Get
            Set(value As String)
                ' Normalized before comparing, so assigning an input that normalizes to the
                ' current title does not repaint.
                Dim normalized As String =
                DRAVOLIOPropertyGridText.Normalize(value, "Properties")

                If String.Equals(Me._title, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                Me._title = normalized
                Me.InvalidateVisual()
            End Set
        End Property

        ''' <summary>
        ''' Setting a different filter stops the selection transition and resets scrolling to the
        ''' top, because the visible row set and row positions change. OnTextInput repeats these
        ''' steps inline when it appends characters.
        ''' </summary>
        Public Property FilterText As String
            Get
                Return Me._filterText
            End Get
            Set(value As String)
                Dim normalized As String =
                DRAVOLIOPropertyGridText.Normalize(value, String.Empty)

                If String.Equals(Me._filterText, normalized, StringComparison.Ordinal) Then
                    Return
                End If

                Me._filterText = normalized
                Me.StopSelectionMotion()
                Me._scrollOffsetPx = 0.0F
                Me.InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property PropertyCount As Integer
            Get
                Return Me._properties.Count
            End Get
        End Property

        ''' <summary>
        ''' Counts distinct category names across all entries, ignoring case, regardless of the
        ''' filter or collapsed state. Entries in "Layout" and "layout" count as one category.
        ''' </summary>
        Public ReadOnly Property CategoryCount As Integer
            Get
                Return Me._properties _
                    .Select(Function(item) item.Category) _
                    .Distinct(StringComparer.OrdinalIgnoreCase) _
                    .Count()
            End Get
        End Property

        ''' <summary>
        ''' Range-checked against the current list, so it is False for -1 and for any index left
        ''' stale after the list shrank.
        ''' </summary>
        Public ReadOnly Property HasSelection As Boolean
            Get
                Return Me._selectedIndex >= 0 AndAlso Me._selectedIndex < Me._properties.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string, not Nothing, when there is no selection; SelectedValueText
        ''' follows the same rule.
        ''' </summary>
        Public ReadOnly Property SelectedPropertyName As String
            Get
                Dim selected As DRAVOLIOPropertyGridPropertyState = Me.GetSelectedProperty()
                If selected Is Nothing Then
                    Return String.Empty
                End If

                Return selected.Name
            End Get
        End Property

        Public ReadOnly Property SelectedValueText As String
            Get
                Dim selected As DRAVOLIOPropertyGridPropertyState = Me.GetSelectedProperty()
                If selected Is Nothing Then
                    Return String.Empty
                End If

                Return selected.ValueText
            End Get
        End Property

        Public ReadOnly Property IsObjectBound As Boolean
            Get
                Return Me._sourceObject IsNot Nothing
            End Get
        End Property

        Public Function WithTitle(title As String) As DRAVOLIOPropertyGrid
            Me.Title = title
            Return Me
        End Function

        Public Function WithObject(source As Object) As DRAVOLIOPropertyGrid
            Return Me.SetObject(source)
        End Function

        ''' <summary>
        ''' Replaces every entry with the inspection result, selects the first entry, and scrolls to
        ''' the top. Collapsed categories and the filter are kept, so a new object can appear
        ''' already filtered or collapsed.
        ''' </summary>
        Public Function SetObject(source As Object) As DRAVOLIOPropertyGrid
            If source Is Nothing Then
                Throw New ArgumentNullException(NameOf(source))
            End If

            Me._sourceObject = source
            Me.ReplaceProperties(DRAVOLIOPropertyGridObjectInspector.Inspect(source))
            Return Me
        End Function

        ''' <summary>
        ''' Resets all view state, including the filter and collapsed set, and raises
        ''' SelectionChanged even if nothing was selected before.
        ''' </summary>
        Public Function ClearProperties() As DRAVOLIOPropertyGrid
            Me.StopSelectionMotion()
            Me._sourceObject = Nothing
            Me._properties.Clear()
            Me._collapsedCategories.Clear()
            ' Assigned to the field directly rather than through FilterText, so no separate
            ' invalidation comes from the filter change; the single InvalidateVisual below covers
            ' it.
            Me._filterText = String.Empty
            Me._selectedIndex = -1
            Me._hoverIndex = -1
            Me._scrollOffsetPx = 0.0F
            Me._lastRows = New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(New List(Of DRAVOLIOPropertyGridRenderRow)())
            Me.InvalidateVisual()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)

            Return Me
        End Function

        ''' <summary>
        ''' Appends one manual entry without raising SelectionChanged. If the grid was bound to an
        ''' object, IsObjectBound turns False, but the inspected entries stay in the list alongside
        ''' the new one.
        ''' </summary>
        Public Function AddProperty(category As String,
                                    name As String,
                                    value As Object,
                                    Optional editable As Boolean = True) As DRAVOLIOPropertyGrid
            Me._sourceObject = Nothing
            Dim entry As DRAVOLIOPropertyGridPropertyState =
                DRAVOLIOPropertyGridPropertyState.CreateManual(category, name, value, editable)
            Me._properties.Add(entry)
            ' The first entry added to an empty selection becomes selected; later additions leave
            ' the selection alone.
            If Me._selectedIndex < 0 Then
                Me._selectedIndex = 0
            End If
            Me.InvalidateVisual()
            Return Me
        End Function

        Public Function WithFilterText(value As String) As DRAVOLIOPropertyGrid
            Me.FilterText = value
            Return Me
        End Function

        Public Function ClearFilter() As DRAVOLIOPropertyGrid
            Me.FilterText = String.Empty
            Return Me
        End Function

        ''' <summary>
        ''' Flips one category between collapsed and expanded. A name that normalizes to empty is
        ''' ignored.
        ''' </summary>
        Public Function ToggleCategory(category As String) As DRAVOLIOPropertyGrid
            Dim normalized As String =
                DRAVOLIOPropertyGridText.Normalize(category, String.Empty)

            If normalized.Length = 0 Then
                Return Me
            End If

            ' Collapsing or expanding shifts row positions, so any transition between old row
            ' positions is stopped first.
            Me.StopSelectionMotion()

            If Me._collapsedCategories.Contains(normalized) Then
                Me._collapsedCategories.Remove(normalized)
            Else
                Me._collapsedCategories.Add(normalized)
            End If

            ' Content height changes when rows appear or disappear, so the offset is re-normalized
            ' against the new total and the grid height derived from the last render bounds and
            ' DPI, with the DPI floored at 1.
            Me._scrollOffsetPx =
            DRAVOLIOPropertyGridTokens.NormalizeScrollOffset(
                Me._scrollOffsetPx,
                Me.CalculateTotalContentHeightPx(Math.Max(1.0F, Me._lastDpi)),
                DRAVOLIOPropertyGridTokens.ResolveGridRect(Me._lastRenderBoundsPx, Math.Max(1.0F, Me._lastDpi)).Height)

            Me.InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Returns early without stopping the transition or repainting when nothing is collapsed.
        ''' </summary>
        Public Function ExpandAllCategories() As DRAVOLIOPropertyGrid
            If Me._collapsedCategories.Count = 0 Then
                Return Me
            End If

            Me.StopSelectionMotion()
            Me._collapsedCategories.Clear()
            Me.InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Only categories with at least one entry that matches the filter are collapsed. Because
        ''' the set is cleared first, categories fully hidden by the filter end up expanded. The
        ''' scroll offset is not adjusted here; the next Render re-normalizes it.
        ''' </summary>
        Public Function CollapseAllCategories() As DRAVOLIOPropertyGrid
            Me.StopSelectionMotion()
            Me._collapsedCategories.Clear()

            For Each entry As DRAVOLIOPropertyGridPropertyState In Me._properties
                If entry Is Nothing Then
                    Continue For
                End If

                If MatchFilter(entry) Then
                    Me._collapsedCategories.Add(entry.Category)
                End If
            Next

            Me.InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Selects the first entry whose Name matches ignoring case; with duplicate names, later
        ''' entries cannot be reached this way. Returns True even when that entry was already
        ''' selected.
        ''' </summary>
        Public Function SelectProperty(propertyName As String) As Boolean
            Dim normalized As String =
            DRAVOLIOPropertyGridText.Normalize(propertyName, String.Empty)

            If normalized.Length = 0 Then
                Return False
            End If

            For i As Integer = 0 To Me._properties.Count - 1
                If String.Equals(Me._properties(i).Name, normalized, StringComparison.OrdinalIgnoreCase) Then
                    Me.SelectIndex(i)
                    Return True
                End If
            Next

            Return False
        End Function

        ''' <summary>
        ''' Looks the entry up by name, lets the entry convert and validate the value, then routes
        ''' the result through ApplyEdit. False means no such entry or a failed edit.
        ''' </summary>
        Public Function TrySetValue(propertyName As String, value As Object) As Boolean
            Dim entry As DRAVOLIOPropertyGridPropertyState = Me.FindProperty(propertyName)
            If entry Is Nothing Then
                Return False
            End If

            Dim result As DRAVOLIOPropertyGridEditResult = entry.TrySetValue(value)
            Return Me.ApplyEdit(entry, result)
        End Function

        ''' <summary>
        ''' Same flow as TrySetValue, but the entry parses the text itself.
        ''' </summary>
        Public Function TrySetValueText(propertyName As String, valueText As String) As Boolean
            Dim entry As DRAVOLIOPropertyGridPropertyState = Me.FindProperty(propertyName)
            If entry Is Nothing Then
                Return False
            End If

            Dim result As DRAVOLIOPropertyGridEditResult = entry.TrySetValueText(valueText)
            Return Me.ApplyEdit(entry, result)
        End Function

        Friend Function CreateSnapshot() As DRAVOLIOPropertyGridSnapshot
            Return New DRAVOLIOPropertyGridSnapshot(Me._properties)
        End Function

        ''' <summary>
        ''' Both layout queries measure with the control's own SizeIntent and return one field of
        ''' the same result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return Me.MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The result comes from fixed desired and minimum DIP sizes with no upper bound, so the
        ''' number of properties never changes the measured size.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return DRAVOLIOSizeResolver.FromMeasured(DRAVOLIOPropertyGridTokens.DesiredSizeDip,
                                                DRAVOLIOPropertyGridTokens.MinimumSizeDip,
                                                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                                intent,
                                                resolvedContext,
                                                True,
                                                True,
                                                DRAVOLIOLayoutInset.Empty,
                                                DRAVOLIOLayoutInset.Empty,
                                                DRAVOLIOLayoutInset.Empty,
                                                False)
        End Function

        ''' <summary>
        ''' Draws one frame and refreshes the cached bounds, DPI, scroll offset and rows that input
        ''' handlers depend on between frames.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Bounds of 1 pixel or less in either direction draw nothing and leave the cached
            ' state from the previous frame untouched.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            _contract.AssertConsumable()
            Me._lastRenderBoundsPx = pixelBounds

            Dim layoutPlan As DRAVOLIOPropertyGridLayoutPlan =
            DRAVOLIOPropertyGridLayoutPlan.Create(ctx, pixelBounds, Me.SizeIntent)

            ' Floored at 0.25 so later pixel conversions cannot collapse to zero or go negative.
            Dim metricDpi As Single =
            Math.Max(0.25F, layoutPlan.MetricDpi)

            Me._lastDpi = metricDpi

            ' When the layout leaves no room for the grid, the title is still drawn with an empty
            ' row list, and scrolling resets so hit-testing finds nothing.
            If layoutPlan.GridRectPx.IsEmpty Then
                Me._lastRows =
                New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(New List(Of DRAVOLIOPropertyGridRenderRow)())
                Me._scrollOffsetPx = 0.0F

                Me._renderer.Draw(
                canvas,
                ctx,
                pixelBounds,
                Me._title,
                Me._lastRows,
                Me._selectedIndex,
                Me._hoverIndex,
                _contract,
                metricDpi,
                Me.IsSelectionMotionActive(),
                Me._selectionMotionFromIndex,
                Me._selectionMotionToIndex,
                Me._selectionMotionProgress)

                Return
            End If


            Dim gridRect As SKRect = layoutPlan.GridRectPx
            Dim totalContentHeight As Single = Me.CalculateTotalContentHeightPx(metricDpi)
            ' The offset is re-normalized on every frame, so changes made between frames by
            ' collapsing, filtering or edits that alter content height are reconciled here before
            ' rows are built.
            Me._scrollOffsetPx =
            DRAVOLIOPropertyGridTokens.NormalizeScrollOffset(
                Me._scrollOffsetPx,
                totalContentHeight,
                gridRect.Height)

            ' The rows are stored before drawing so hit-testing uses the same rectangles that are
            ' about to be painted.
            Me._lastRows =
            Me.BuildRenderRows(
                pixelBounds,
                metricDpi,
                Me._scrollOffsetPx)

            Me._renderer.Draw(
            canvas,
            ctx,
            pixelBounds,
            Me._title,
            Me._lastRows,
            Me._selectedIndex,
            Me._hoverIndex,
            _contract,
            metricDpi,
            Me.IsSelectionMotionActive(),
            Me._selectionMotionFromIndex,
            Me._selectionMotionToIndex,
            Me._selectionMotionProgress)
        End Sub

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return Me.Enabled AndAlso Me.Visible
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return Me.Enabled AndAlso Me.Visible
        End Function

        ''' <summary>
        ''' Returns True only when the key changed something or was consumed. Back, Escape and
        ''' Delete with an empty filter fall through to False.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If Not Me.Enabled OrElse Not Me.Visible Then
                Return False
            End If

            Select Case keyCode
                Case Keys.Down
                    Me.MoveSelection(1)
                    Return True

                Case Keys.Up
                    Me.MoveSelection(-1)
                    Return True

                ' Enter and Space toggle the selected entry only when it is an editable Boolean;
                ' any other entry returns False.
                Case Keys.Enter, Keys.Space
                    Return Me.ToggleSelectedBoolean()

                Case Keys.Left
                    Return Me.SetSelectedCategoryCollapsed(True)

                Case Keys.Right
                    Return Me.SetSelectedCategoryCollapsed(False)

                ' Back removes the last filter character through FilterText, so scrolling and the
                ' transition reset as they do for any filter change.
                Case Keys.Back
                    If Me._filterText.Length > 0 Then
                        Me.FilterText = Me._filterText.Substring(0, Me._filterText.Length - 1)
                        Return True
                    End If

                Case Keys.Escape, Keys.Delete
                    If Me._filterText.Length > 0 Then
                        Me.FilterText = String.Empty
                        Return True
                    End If
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Category headers are tested before entry rows, so a click on a header toggles the
        ''' category and never changes the selection.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            If Not Me.Enabled OrElse Not Me.Visible Then
                Return False
            End If

            ' Focus is requested before hit-testing, so a left click anywhere on an enabled,
            ' visible grid takes focus even when it hits no row.
            Me.RequestFocus()

            Dim categoryName As String = Me.ResolveCategoryAt(ptPx)
            If categoryName.Length > 0 Then
                Me.ToggleCategory(categoryName)
                Return True
            End If

            Dim index As Integer = Me.ResolveEntryIndexAt(ptPx)
            If index >= 0 Then
                Me.SelectIndex(index)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Completes a click on an entry row. OnMouseDown has already selected the row, so a single
        ''' click on an editable Boolean row both selects it and toggles its value.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then
                Return False
            End If

            If Not Me.Enabled OrElse Not Me.Visible Then
                Return False
            End If

            Dim index As Integer = Me.ResolveEntryIndexAt(ptPx)
            If index >= 0 AndAlso index = Me._selectedIndex Then
                Dim entry As DRAVOLIOPropertyGridPropertyState = Me._properties(index)
                If entry.Kind = DRAVOLIOPropertyGridValueKind.BooleanValue AndAlso entry.IsEditable Then
                    Return Me.ApplyEdit(entry, entry.TrySetValue(Not CBool(entry.Value)))
                End If
            End If

            ' Reports the release as handled whenever it lands on an entry row, even if nothing
            ' was edited.
            Return (index >= 0)
        End Function

        ''' <summary>
        ''' Printable characters extend the filter; control characters are skipped. A string made
        ''' only of control characters returns False without changing anything.
        ''' </summary>
        Protected Overrides Function OnTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
            If String.IsNullOrEmpty(text) Then
                Return False
            End If

            Dim changed As Boolean = False
            For Each c As Char In text
                If Not Char.IsControl(c) Then
                    Me._filterText &= c
                    changed = True
                End If
            Next

            ' The normalized filter is assigned to the field directly, with the same side effects
            ' the FilterText setter applies.
            If changed Then
                Me._filterText = DRAVOLIOPropertyGridText.Normalize(Me._filterText, String.Empty)
                Me.StopSelectionMotion()
                Me._scrollOffsetPx = 0.0F
                Me.InvalidateVisual()
            End If

            Return changed
        End Function

        ''' <summary>
        ''' Repaints only when the hovered entry changes, not on every pointer move. Header rows and
        ''' empty space both yield -1.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim newIndex As Integer = Me.ResolveEntryIndexAt(ptPx)
            If newIndex = Me._hoverIndex Then
                Return
            End If

            Me._hoverIndex = newIndex
            Me.InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            If Me._hoverIndex = -1 Then
                Return
            End If

            Me._hoverIndex = -1
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Claims the wheel only while the pointer is inside the grid area computed from the last
        ''' bounds and DPI.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If Not Me.Enabled OrElse Not Me.Visible OrElse ctx Is Nothing Then
                Return False
            End If

            Dim bounds As SKRect = Me.ResolveLastBounds(ctx)
            Dim metricDpi As Single = Math.Max(0.25F, Me._lastDpi)
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(bounds, metricDpi)

            ' The grid rect is recomputed here rather than cached, so it depends on
            ' ResolveGridRect giving the same rect that Render's layout plan produced for those
            ' bounds.
            Return gridRect.Width > 1.0F AndAlso gridRect.Height > 1.0F AndAlso gridRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Runs the same offset calculation as OnMouseWheel without applying it, so the wheel is
        ''' declined when the resulting offset would not move.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If Not Me.WantsPointerWheel(ctx, ptPx) Then
                Return False
            End If

            If delta = 0 Then
                Return False
            End If

            Dim bounds As SKRect = Me.ResolveLastBounds(ctx)
            Dim metricDpi As Single = Math.Max(0.25F, Me._lastDpi)
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(bounds, metricDpi)

            If gridRect.Width <= 1.0F OrElse gridRect.Height <= 1.0F Then
                Return False
            End If

            Dim totalContentHeight As Single = Me.CalculateTotalContentHeightPx(metricDpi)
            ' One wheel event moves a fixed ToPx(87) step. Only the sign of delta is used, so a
            ' delta of 120 and a delta of 240 scroll the same distance.
            Dim wheelStepPx As Single = DRAVOLIOPropertyGridTokens.ToPx(87.0F, metricDpi)
            ' A positive delta lowers the offset, moving the content toward its top.
            Dim nextOffset As Single =
            DRAVOLIOPropertyGridTokens.NormalizeScrollOffset(
                Me._scrollOffsetPx - Math.Sign(delta) * wheelStepPx,
                totalContentHeight,
                gridRect.Height)

            ' A difference of 0.01 pixel or less counts as no movement, which keeps float rounding
            ' from claiming the wheel.
            Return Math.Abs(nextOffset - Me._scrollOffsetPx) > 0.01F
        End Function

        ''' <summary>
        ''' Applies one wheel step with the same arithmetic as CanHandlePointerWheel and repaints.
        ''' It does not test whether the pointer is inside the grid.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            If Not Me.Enabled OrElse Not Me.Visible Then
                Return
            End If

            Dim bounds As SKRect = Me.ResolveLastBounds(ctx)
            Dim metricDpi As Single = Math.Max(0.25F, Me._lastDpi)
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(bounds, metricDpi)

            If gridRect.Width <= 1.0F OrElse gridRect.Height <= 1.0F Then
                Return
            End If

            Dim totalContentHeight As Single = Me.CalculateTotalContentHeightPx(metricDpi)
            Dim wheelStepPx As Single = DRAVOLIOPropertyGridTokens.ToPx(87.0F, metricDpi)
            Me._scrollOffsetPx =
            DRAVOLIOPropertyGridTokens.NormalizeScrollOffset(
                Me._scrollOffsetPx - Math.Sign(delta) * wheelStepPx,
                totalContentHeight,
                gridRect.Height)

            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Clears cached render data so hit-testing finds no rows and wheel handling falls back to
        ''' GetPixelBounds until the next Render. The runner is disposed before the base class
        ''' detaches.
        ''' </summary>
        Protected Overrides Sub OnDetached()
            Me.StopSelectionMotion()
            Me._hoverIndex = -1
            Me._lastRenderBoundsPx = SKRect.Empty
            Me._lastRows = New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(New List(Of DRAVOLIOPropertyGridRenderRow)())
            MyBase.OnDetached()
        End Sub

        ''' <summary>
        ''' Installs a new entry list, skipping Nothing items. The selection moves to the first
        ''' entry, or to -1 when the list is empty, and SelectionChanged is raised even if the index
        ''' did not change.
        ''' </summary>
        Private Sub ReplaceProperties(properties As IEnumerable(Of DRAVOLIOPropertyGridPropertyState))
            Me.StopSelectionMotion()
            Me._properties.Clear()

            If properties IsNot Nothing Then
                For Each entry As DRAVOLIOPropertyGridPropertyState In properties
                    If entry IsNot Nothing Then
                        Me._properties.Add(entry)
                    End If
                Next
            End If

            Me._selectedIndex = If(Me._properties.Count > 0, 0, -1)
            Me._hoverIndex = -1
            Me._scrollOffsetPx = 0.0F
            Me.InvalidateVisual()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Lays out visible rows top to bottom in pixels. Entries are grouped by category in order
        ''' of each category's first appearance, and insertion order is kept within a group.
        ''' Collapsed categories contribute only a header, and categories with no filter match
        ''' contribute nothing.
        ''' </summary>
        Private Function BuildRenderRows(boundsPx As SKRect,
                                         dpi As Single,
                                         scrollOffsetPx As Single) _
            As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow)

            Dim rows As New List(Of DRAVOLIOPropertyGridRenderRow)()
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(boundsPx, dpi)
            If gridRect.Width <= 1.0F OrElse gridRect.Height <= 1.0F Then
                Return New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(rows)
            End If

            ' Starting above the grid top by the scroll offset places scrolled-off rows at
            ' negative positions relative to the grid, rather than leaving them out.
            Dim currentY As Single = gridRect.Top - scrollOffsetPx
            Dim lastCategoryName As String = Nothing
            Dim categoryHeight As Single = DRAVOLIOPropertyGridTokens.ToPx(25.0F, dpi)
            Dim rowHeight As Single = DRAVOLIOPropertyGridTokens.ToPx(29.0F, dpi)
            ' The label column is capped at 55% of the grid width. For example, if ToPx(145) is
            ' 145 and the grid is 200 pixels wide, the label gets 110 and the value column the
            ' remaining 90.
            Dim labelWidth As Single = System.Math.Min(
            DRAVOLIOPropertyGridTokens.ToPx(145.0F, dpi),
            gridRect.Width * 0.55F)

            ' Grouping by category ignores case, so entries in "Layout" and "layout" fall into one
            ' group and appear under a single header.
            Dim order As List(Of Integer) =
            Enumerable.Range(0, Me._properties.Count) _
                .Where(Function(k) Me._properties(k) IsNot Nothing) _
                .GroupBy(Function(k) Me._properties(k).Category, StringComparer.OrdinalIgnoreCase) _
                .SelectMany(Function(g) g) _
                .ToList()

            For Each i As Integer In order
                Dim entry As DRAVOLIOPropertyGridPropertyState = Me._properties(i)
                ' The filter is applied after grouping, so a category whose entries all fail the
                ' filter gets no header.
                If entry Is Nothing OrElse Not Me.MatchFilter(entry) Then
                    Continue For
                End If

                ' A header row is emitted whenever the category differs from the previous visible
                ' entry's category. Entries are visited grouped by category, in order of first
                ' appearance, so each category gets one header. The comparison ignores case, like
                ' _collapsedCategories.
                If Not String.Equals(lastCategoryName, entry.Category, StringComparison.OrdinalIgnoreCase) Then
                    Dim categoryRect As New SKRect(gridRect.Left, currentY, gridRect.Right, currentY + categoryHeight)
                    ' The header records the collapsed state and the visible count, so the
                    ' renderer can show both without reading grid state.
                    Dim isCollapsed As Boolean = Me._collapsedCategories.Contains(entry.Category)
                    ' The count ignores the collapsed state, so a collapsed header still reports
                    ' how many of its entries match the filter. For example, with three entries in
                    ' "Layout" and two matching, the header reads "▾ Layout  2".
                    Dim visibleCount As Integer = Me.CountVisiblePropertiesInCategory(entry.Category)
                    Dim categoryText As String = (If(isCollapsed, "▸ ", "▾ ")) & entry.Category & "  " & visibleCount.ToString(CultureInfo.CurrentCulture)
                    rows.Add(New DRAVOLIOPropertyGridRenderRow(True,
                                                      -1,
                                                      entry.Category,
                                                      categoryText,
                                                      String.Empty,
                                                      String.Empty,
                                                      False,
                                                      categoryRect,
                                                      categoryRect,
                                                      categoryRect,
                                                      visibleCount,
                                                      isCollapsed))
                    currentY += categoryHeight
                    lastCategoryName = entry.Category
                End If

                ' The header was emitted above; a collapsed category stops here, so its entries
                ' take no vertical space.
                If Me._collapsedCategories.Contains(entry.Category) Then
                    Continue For
                End If

                ' Each entry row is split at labelWidth into a label part and a value part. The
                ' full row rect is what hit-testing uses.
                Dim rowRect As New SKRect(gridRect.Left, currentY, gridRect.Right, currentY + rowHeight)
                Dim labelRect As New SKRect(gridRect.Left, currentY, gridRect.Left + labelWidth, currentY + rowHeight)
                Dim valueRect As New SKRect(labelRect.Right, currentY, gridRect.Right, currentY + rowHeight)

                rows.Add(New DRAVOLIOPropertyGridRenderRow(False,
                                                      i,
                                                      entry.Category,
                                                      entry.DisplayName,
                                                      entry.ValueText,
                                                      entry.KindName,
                                                      entry.IsEditable,
                                                      rowRect,
                                                      labelRect,
                                                      valueRect,
                                                      0,
                                                      False))
                currentY += rowHeight
            Next

            Return New ReadOnlyCollection(Of DRAVOLIOPropertyGridRenderRow)(rows)
        End Function

        ''' <summary>
        ''' Mirrors BuildRenderRows' vertical math without building rows: one header height per
        ''' category that has a filter match, plus one row height per matching entry in an expanded
        ''' category. For example, 2 such categories and 5 expanded entries give 2·ToPx(25) +
        ''' 5·ToPx(29).
        ''' </summary>
        Private Function CalculateTotalContentHeightPx(dpi As Single) As Single
            If Me._properties.Count = 0 Then
                Return 0.0F
            End If

            Dim visibleCategories As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim visibleEntryCount As Integer = 0
            For Each entry As DRAVOLIOPropertyGridPropertyState In Me._properties
                If entry Is Nothing OrElse Not Me.MatchFilter(entry) Then
                    Continue For
                End If

                ' The category is counted even when collapsed, since collapsed categories still
                ' show their header.
                visibleCategories.Add(entry.Category)
                If Not Me._collapsedCategories.Contains(entry.Category) Then
                    visibleEntryCount += 1
                End If
            Next

            Dim categoryCount As Integer = visibleCategories.Count
            Return (categoryCount * DRAVOLIOPropertyGridTokens.ToPx(25.0F, dpi)) +
                ((visibleEntryCount) * DRAVOLIOPropertyGridTokens.ToPx(29.0F, dpi))
        End Function

        ''' <summary>
        ''' Returns the entry index of the first cached non-header row containing the point, or -1.
        ''' Because it reads _lastRows, results reflect the last drawn frame.
        ''' </summary>
        Private Function ResolveEntryIndexAt(ptPx As SKPoint) As Integer
            If Me._lastRows Is Nothing Then
                Return -1
            End If

            For Each row As DRAVOLIOPropertyGridRenderRow In Me._lastRows
                If row Is Nothing OrElse row.IsCategory Then
                    Continue For
                End If

                If row.RowRectPx.Contains(ptPx) Then
                    Return row.EntryIndex
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Returns the category of the header row under the point, or an empty string, which
        ''' callers treat as no header hit.
        ''' </summary>
        Private Function ResolveCategoryAt(ptPx As SKPoint) As String
            If Me._lastRows Is Nothing Then
                Return String.Empty
            End If

            For Each row As DRAVOLIOPropertyGridRenderRow In Me._lastRows
                If row Is Nothing OrElse Not row.IsCategory Then
                    Continue For
                End If

                If row.RowRectPx.Contains(ptPx) Then
                    Return row.Category
                End If
            Next

            Return String.Empty
        End Function

        ''' <summary>
        ''' Accepts -1 to clear the selection and ignores out-of-range indices. Reselecting the
        ''' current index is a no-op, so no transition starts and no event is raised.
        ''' </summary>
        Private Sub SelectIndex(index As Integer)
            If index < -1 OrElse index >= Me._properties.Count Then
                Return
            End If

            If Me._selectedIndex = index Then
                Return
            End If

            Dim previousIndex As Integer = Me._selectedIndex
            Me._selectedIndex = index
            ' Scrolling into view happens before the transition starts, so the first animated
            ' frame already uses the adjusted offset.
            Me.EnsureSelectionVisible()
            Me.StartSelectionMotion(previousIndex, Me._selectedIndex)
            Me.InvalidateVisual()
            RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Steps through _properties order, which is not necessarily the grouped display order.
        ''' Entries hidden by the filter or a collapsed category can still be selected this way.
        ''' </summary>
        Private Sub MoveSelection(delta As Integer)
            If Me._properties.Count = 0 Then
                Return
            End If

            Dim nextIndex As Integer = Me._selectedIndex
            ' With no selection, either direction selects the first entry instead of stepping.
            If nextIndex < 0 Then
                nextIndex = 0
            Else
                nextIndex += delta
            End If

            ' The result is clamped to the list ends, so Up on the first entry and Down on the
            ' last resolve to the current index and SelectIndex ignores them.
            If nextIndex < 0 Then
                nextIndex = 0
            End If

            If nextIndex >= Me._properties.Count Then
                nextIndex = Me._properties.Count - 1
            End If

            Me.SelectIndex(nextIndex)
        End Sub

        ''' <summary>
        ''' Adjusts the scroll offset just enough that the selected row's rectangle lies inside the
        ''' grid area. It does nothing before the first render or when the selected entry produces
        ''' no row because it is filtered out or collapsed.
        ''' </summary>
        Private Sub EnsureSelectionVisible()
            If Me._selectedIndex < 0 Then
                Return
            End If

            Dim bounds As SKRect = Me._lastRenderBoundsPx
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then
                Return
            End If

            Dim dpi As Single = Math.Max(1.0F, Me._lastDpi)
            Dim gridRect As SKRect = DRAVOLIOPropertyGridTokens.ResolveGridRect(bounds, dpi)

            If gridRect.Height <= 1.0F Then
                Return
            End If

            ' Rows are rebuilt at the current offset rather than read from _lastRows, since the
            ' selection or content may have changed since the last frame.
            Dim rows As IReadOnlyList(Of DRAVOLIOPropertyGridRenderRow) =
            BuildRenderRows(
                bounds,
                dpi,
                Me._scrollOffsetPx)

            For Each row As DRAVOLIOPropertyGridRenderRow In rows
                If row Is Nothing OrElse row.IsCategory OrElse row.EntryIndex <> Me._selectedIndex Then
                    Continue For
                End If

                ' A row above the viewport is pulled down by the overshoot, with the offset
                ' floored at 0. For example, a grid top of 100, a row top of 80 and an offset of
                ' 50 give a new offset of 30.
                If row.RowRectPx.Top < gridRect.Top Then
                    Me._scrollOffsetPx =
                    System.Math.Max(
                        0.0F,
                        Me._scrollOffsetPx - (gridRect.Top - row.RowRectPx.Top))
                    Return
                End If

                ' A row below the viewport is pushed up by the overshoot. For example, a row
                ' bottom of 420, a grid bottom of 400 and an offset of 50 give 70. No upper bound
                ' is applied here; the next Render re-normalizes the offset.
                If row.RowRectPx.Bottom > gridRect.Bottom Then
                    Me._scrollOffsetPx +=
                    row.RowRectPx.Bottom - gridRect.Bottom
                    Return
                End If

                ' Only the selected row matters, so the loop ends as soon as that row is found,
                ' whether or not it needed scrolling.
                Return
            Next
        End Sub

        ''' <summary>
        ''' Backs the Left and Right keys by collapsing or expanding the selected entry's category.
        ''' It reports True only when the collapsed set actually changed.
        ''' </summary>
        Private Function SetSelectedCategoryCollapsed(collapsed As Boolean) As Boolean
            Dim selected As DRAVOLIOPropertyGridPropertyState = Me.GetSelectedProperty()
            If selected Is Nothing Then
                Return False
            End If

            ' Whether anything will change is computed before calling Add or Remove, since the set
            ' operations themselves are unconditional.
            Dim changed As Boolean
            If collapsed Then
                changed = Not Me._collapsedCategories.Contains(selected.Category)
                Me._collapsedCategories.Add(selected.Category)
            Else
                changed = Me._collapsedCategories.Contains(selected.Category)
                Me._collapsedCategories.Remove(selected.Category)
            End If

            If Not changed Then
                Return False
            End If

            Me.StopSelectionMotion()
            Me.InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Any running transition is replaced. A change from or to -1, or to the same index, gets
        ''' no animation and leaves motion stopped with progress at 1.
        ''' </summary>
        Private Sub StartSelectionMotion(previousIndex As Integer, nextIndex As Integer)
            Me.StopSelectionMotion()

            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                Return
            End If

            Me._selectionMotionFromIndex = previousIndex
            Me._selectionMotionToIndex = nextIndex
            Me._selectionMotionProgress = 0.0F
            Me._hasSelectionMotion = True

            Dim transitionPlan As DRAVOLIOMotionTransitionPlan =
            DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)

            ' When the plan says not to animate, the completion path runs at once, so the state
            ' matches a finished transition.
            If Not transitionPlan.ShouldAnimate Then
                Me.CompleteSelectionMotionFrame(Nothing)
                Return
            End If

            ' The runner calls back into this grid to repaint, to report frame progress, and to
            ' signal completion. The completion callback clears the runner reference itself.
            Me._selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
            Me,
            "DRAVOLIOPropertyGrid.Selection",
            transitionPlan,
            AddressOf Me.InvalidateVisual,
            AddressOf Me.ApplySelectionMotionFrame,
            AddressOf Me.CompleteSelectionMotionFrame,
            Nothing)

            Me._selectionMotionRunner.Start()
        End Sub

        ''' <summary>
        ''' Progress is clamped before storage, so the renderer never receives a value outside the
        ''' motion system's range.
        ''' </summary>
        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            Me._selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Ends a transition normally. It leaves the from and to indices in place, but
        ''' IsSelectionMotionActive is False afterwards because the runner is gone.
        ''' </summary>
        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            Me._selectionMotionProgress = 1.0F
            Me._hasSelectionMotion = False
            Me._selectionMotionRunner = Nothing
            Me.InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Cancels any transition and restores the idle state: progress 1, both indices -1 and no
        ''' runner. This must run before changes that move rows, so the renderer is never given
        ''' indices for rows that have shifted.
        ''' </summary>
        Private Sub StopSelectionMotion()
            If Me._selectionMotionRunner IsNot Nothing Then
                Me._selectionMotionRunner.Dispose()
                Me._selectionMotionRunner = Nothing
            End If

            Me._hasSelectionMotion = False
            Me._selectionMotionProgress = 1.0F
            Me._selectionMotionFromIndex = -1
            Me._selectionMotionToIndex = -1
        End Sub

        ''' <summary>
        ''' All three conditions must hold, so a completed, disposed or not-yet-started runner is
        ''' reported as inactive to the renderer.
        ''' </summary>
        Private Function IsSelectionMotionActive() As Boolean
            Return Me._hasSelectionMotion AndAlso Me._selectionMotionRunner IsNot Nothing AndAlso Me._selectionMotionRunner.IsRunning
        End Function

        ''' <summary>
        ''' A trimmed empty filter matches every non-null entry. Otherwise an entry matches when the
        ''' query occurs, ignoring case, in its category, display name, name, value text or kind
        ''' name; for example, "wid" matches an entry named "Width".
        ''' </summary>
        Private Function MatchFilter(entry As DRAVOLIOPropertyGridPropertyState) As Boolean
            If entry Is Nothing Then
                Return False
            End If

            ' Leading and trailing spaces in the filter are ignored here, even though the stored
            ' filter text keeps whatever Normalize returned.
            Dim query As String = (If(Me._filterText, String.Empty)).Trim()
            If query.Length = 0 Then
                Return True
            End If

            Return ContainsIgnoreCase(entry.Category, query) OrElse
               ContainsIgnoreCase(entry.DisplayName, query) OrElse
               ContainsIgnoreCase(entry.Name, query) OrElse
               ContainsIgnoreCase(entry.ValueText, query) OrElse
               ContainsIgnoreCase(entry.KindName, query)
        End Function

        ''' <summary>
        ''' Counts entries in one category, comparing names ignoring case, that pass the filter,
        ''' whether or not the category is collapsed.
        ''' </summary>
        Private Function CountVisiblePropertiesInCategory(category As String) As Integer
            Dim count As Integer = 0
            For Each entry As DRAVOLIOPropertyGridPropertyState In Me._properties
                If entry Is Nothing Then
                    Continue For
                End If

                If Not String.Equals(entry.Category, category, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                If Not Me.MatchFilter(entry) Then
                    Continue For
                End If

                count += 1
            Next

            Return count
        End Function

        ''' <summary>
        ''' A Nothing value behaves as empty, and a Nothing query matches any value, since every
        ''' string contains the empty string.
        ''' </summary>
        Private Shared Function ContainsIgnoreCase(value As String, query As String) As Boolean
            Return (If(value, String.Empty)).IndexOf(If(query, String.Empty), StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        ''' <summary>
        ''' Flips only editable Boolean entries, going through the entry's own TrySetValue so any
        ''' conversion or rejection rules it applies still hold.
        ''' </summary>
        Private Function ToggleSelectedBoolean() As Boolean
            Dim selected As DRAVOLIOPropertyGridPropertyState = Me.GetSelectedProperty()
            If selected Is Nothing OrElse Not selected.IsEditable OrElse selected.Kind <> DRAVOLIOPropertyGridValueKind.BooleanValue Then
                Return False
            End If

            Return Me.ApplyEdit(selected, selected.TrySetValue(Not CBool(selected.Value)))
        End Function

        ''' <summary>
        ''' Returns True for any successful edit, including one that sets the same value.
        ''' PropertyValueChanged is raised only when Object.Equals reports the old and new values as
        ''' different.
        ''' </summary>
        Private Function ApplyEdit(entry As DRAVOLIOPropertyGridPropertyState, result As DRAVOLIOPropertyGridEditResult) As Boolean
            If entry Is Nothing OrElse result Is Nothing OrElse Not result.Success Then
                Return False
            End If

            Me.InvalidateVisual()
            If Not Object.Equals(result.OldValue, result.NewValue) Then
                RaiseEvent PropertyValueChanged(Me, EventArgs.Empty)
            End If

            Return True
        End Function

        ''' <summary>
        ''' Returns the first entry whose Name matches the normalized name ignoring case, or Nothing
        ''' when the name is empty or nothing matches.
        ''' </summary>
        Private Function FindProperty(propertyName As String) As DRAVOLIOPropertyGridPropertyState
            Dim normalized As String =
            DRAVOLIOPropertyGridText.Normalize(propertyName, String.Empty)

            If normalized.Length = 0 Then
                Return Nothing
            End If

            Return Me._properties.FirstOrDefault(
            Function(item) String.Equals(item.Name, normalized, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Returns Nothing for -1 or for an index past the end of the current list.
        ''' </summary>
        Private Function GetSelectedProperty() As DRAVOLIOPropertyGridPropertyState
            If Me._selectedIndex < 0 OrElse Me._selectedIndex >= Me._properties.Count Then
                Return Nothing
            End If

            Return Me._properties(Me._selectedIndex)
        End Function

        ''' <summary>
        ''' Prefers the bounds from the last render and falls back to the control's current pixel
        ''' bounds only before the first render or after detach.
        ''' </summary>
        Private Function ResolveLastBounds(ctx As DRAVOLIOThemeContext) As SKRect
            If Me._lastRenderBoundsPx.Width > 0.0F AndAlso Me._lastRenderBoundsPx.Height > 0.0F Then
                Return Me._lastRenderBoundsPx
            End If

            Return Me.GetPixelBounds(ctx)
        End Function

        ''' <summary>
        ''' A missing layout context gives unbounded space, default density and a scale of 1.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If

            Return context.ToSizeContext()
        End Function
    End Class
End Namespace
