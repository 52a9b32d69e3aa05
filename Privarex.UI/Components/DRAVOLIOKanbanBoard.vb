' Paints and edits a Kanban board of at most 12 columns as a SkiaSharp control. Columns and cards
' live in ordered lists, and case-insensitive key maps shadow those lists, so every structural
' edit must update both. Content comes from manual calls (AddColumn, AddCard, card moves,
' ClearBoard, RestoreBoardSnapshot) or from a projection of an IMASItemsSource, and those manual
' edits detach the source. Render rebuilds a layout plan and the visible column and card
' rectangles, which the mouse, wheel and motion-overlay code read until the next paint. Selection,
' hover, press and drag are column/card index pairs where -1 means none, and SetSelection with
' NormalizeSelection keeps them clamped and scrolled into view. Three motion runners animate
' selection slides, drag-target rings and drop highlights, painted over the board.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' Agnostic Kanban board with explicit layout, hit-test, and selection state.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOKanbanBoard
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant,
                   IMASIntrinsicSizeContract

        ''' <summary>
        ''' Paints only the outer card surface behind the board; columns, cards and pills are drawn
        ''' directly with SKPaint in this class.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Columns in display order. A column's position in this list is the index stored in the
        ''' selection, hover, press, drag and card-location state. Columns are only appended or
        ''' cleared all at once, so positions stay stable between rebuilds.
        ''' </summary>
        Private ReadOnly _columns As New List(Of KanbanColumnState)()
        Private ReadOnly _columnLookup As New Dictionary(Of String, KanbanColumnState)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Column key to its position in _columns, written just before each append so the stored
        ''' value equals the new position; ResolveColumnIndex depends on it staying in step with the
        ''' list.
        ''' </summary>
        Private ReadOnly _columnIndexByKey As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Card key to (column position, card position). Inserting or removing a card shifts the
        ''' cards after it, so every column whose Cards list changes must be rescanned with
        ''' ReindexCardLocationsForColumn or this map points at the wrong card.
        ''' </summary>
        Private ReadOnly _cardLocationByKey As New Dictionary(Of String, Tuple(Of Integer, Integer))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Rectangles of the columns painted last frame, in column order: slot 0 is
        ''' _leftColumnIndex. In right-to-left mode the drawn positions are mirrored, but the list
        ''' order is not, so slot plus _leftColumnIndex always gives the column index.
        ''' </summary>
        Private ReadOnly _columnRects As New List(Of SKRect)()
        ''' <summary>
        ''' Rectangles of the cards actually painted last frame. Only these cards can be hit by the
        ''' pointer or get an animated overlay, and cards scrolled out of view have no entry.
        ''' </summary>
        Private ReadOnly _cardHitRects As New List(Of KanbanCardHit)()
        Private _title As String = "Kanban board"
        ''' <summary>
        ''' -1 means no column is selected; this happens only while the board has no columns once
        ''' NormalizeSelection has run.
        ''' </summary>
        Private _selectedColumnIndex As Integer = -1
        ''' <summary>
        ''' -1 means the selected column has no selected card, which is normal for an empty column.
        ''' </summary>
        Private _selectedCardIndex As Integer = -1
        Private _hoverColumnIndex As Integer = -1
        Private _hoverCardIndex As Integer = -1
        ''' <summary>
        ''' Set on mouse down and cleared on mouse up; a pressed column with _pressedCardIndex -1
        ''' means the press landed on column space outside any card.
        ''' </summary>
        Private _pressedColumnIndex As Integer = -1
        Private _pressedCardIndex As Integer = -1
        ''' <summary>
        ''' Column under the pointer during a drag. It only changes while the pointer is over a
        ''' column, so releasing outside every column drops onto the last column crossed.
        ''' </summary>
        Private _dragTargetColumnIndex As Integer = -1
        ''' <summary>
        ''' Becomes True in OnMouseMove once the pointer moves past the drag threshold from
        ''' _pressedPointPx.
        ''' </summary>
        Private _draggingCard As Boolean
        Private _hasPressedPoint As Boolean
        Private _pressedPointPx As SKPoint
        ''' <summary>
        ''' Index of the first visible column; columns before it are scrolled off the leading edge.
        ''' </summary>
        Private _leftColumnIndex As Integer
        ''' <summary>
        ''' Running total of cards across all columns, kept by AddCard, projection, restore and
        ''' clear; moves leave it unchanged.
        ''' </summary>
        Private _cardCount As Integer
        ''' <summary>
        ''' Board area inside the control padding from the last paint; OnMouseDown consumes presses
        ''' inside it even when no column is hit.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Area between header and footer from the last paint; stays empty when too small so
        ''' WantsPointerWheel rejects every point.
        ''' </summary>
        Private _boardRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' DPI scale from the last paint, used by the drag threshold and the auto-scroll edge,
        ''' which run outside Render.
        ''' </summary>
        Private _lastDpi As Single = 1.0F
        ''' <summary>
        ''' Nothing until the first Render. Until then the input and scroll code falls back to 4
        ''' visible columns and 5 visible cards per column.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOKanbanBoardLayoutPlan

        ''' <summary>
        ''' Runner for the selection slide. The From and To fields hold the previous and new
        ''' selected card, and a progress of 1 means the slide is at rest.
        ''' </summary>
        Private _kanbanSelectionRunner As DRAVOLIOMotionTimelineRunner
        Private _kanbanSelectionFromColumnIndex As Integer = -1
        Private _kanbanSelectionFromCardIndex As Integer = -1
        Private _kanbanSelectionToColumnIndex As Integer = -1
        Private _kanbanSelectionToCardIndex As Integer = -1
        Private _kanbanSelectionProgress As Single = 1.0F
        Private _hasKanbanSelectionMotion As Boolean
        ''' <summary>
        ''' Runner for the ring around the column currently targeted by a drag.
        ''' </summary>
        Private _kanbanDragRunner As DRAVOLIOMotionTimelineRunner
        Private _kanbanDragTargetColumnIndex As Integer = -1
        Private _kanbanDragProgress As Single = 1.0F
        Private _hasKanbanDragMotion As Boolean
        ''' <summary>
        ''' Runner for the highlight on the card that a move has just placed.
        ''' </summary>
        Private _kanbanDropRunner As DRAVOLIOMotionTimelineRunner
        Private _kanbanDropColumnIndex As Integer = -1
        Private _kanbanDropCardIndex As Integer = -1
        Private _kanbanDropProgress As Single = 1.0F
        Private _hasKanbanDropMotion As Boolean

        ''' <summary>
        ''' Items source the board is projected from. It stays subscribed through its Changed event
        ''' until it is detached.
        ''' </summary>
        Private _kanbanItemsSource As IMASItemsSource
        ''' <summary>
        ''' Field mapping for the source. HasKanbanSource requires it to be present and valid.
        ''' </summary>
        Private _kanbanSourceDefinition As DRAVOLIOKanbanSourceDefinition
        ''' <summary>
        ''' Revision of the source snapshot behind the current columns; -1 when no source projection
        ''' is in effect.
        ''' </summary>
        Private _kanbanSourceRevision As Integer = -1
        ''' <summary>
        ''' True while ReplaceKanbanProjection runs. It blocks nested projections, and it stops
        ''' event handlers run during a projection from detaching the source.
        ''' </summary>
        Private _isProjectingKanbanSource As Boolean
        ''' <summary>
        ''' Window sizes for the diagnostic snapshot and EnsureCardVisible helpers, which do not use
        ''' the painted layout plan; defaults are 4 columns and 5 cards per column.
        ''' </summary>
        Private _diagnosticColumnViewportCapacity As Integer = 4
        Private _diagnosticCardViewportCapacityPerColumn As Integer = 5

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Writes the normalized title straight to the field, so no layout refresh or repaint is
        ''' requested for a control that has not been laid out yet.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOKanbanBoard
            Return New DRAVOLIOKanbanBoard() With {._title = DRAVOLIOKanbanBoardPolicy.NormalizeTitle(title)}
        End Function

        ''' <summary>
        ''' All three events pass EventArgs.Empty; subscribers read the new state from the board's
        ''' properties.
        ''' </summary>
        Public Event BoardChanged As EventHandler
        Public Event SelectedCardChanged As EventHandler
        Public Event CardMoved As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' The comparison runs after normalization, so assigning text that normalizes to
                ' the current title causes no layout refresh.
                Dim normalized = DRAVOLIOKanbanBoardPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' The title sits in the header, so a change asks the layout system to measure
                ' again before the repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOKanbanBoard) & ".Title")
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property ColumnCount As Integer
            Get
                Return _columns.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns the cached total rather than summing columns; AddCard's 256 limit is checked
        ''' against this value.
        ''' </summary>
        Public ReadOnly Property CardCount As Integer
            Get
                Return _cardCount
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string, never Nothing, when nothing is selected, so callers can test
        ''' Length directly as MoveSelectedCardBy does.
        ''' </summary>
        Public ReadOnly Property SelectedColumnKey As String
            Get
                Dim column = GetSelectedColumn()
                Return If(column Is Nothing, String.Empty, column.Key)
            End Get
        End Property

        Public ReadOnly Property SelectedCardKey As String
            Get
                Dim card = GetSelectedCard()
                Return If(card Is Nothing, String.Empty, card.Key)
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' The summary text is built by the policy from the column and card counts, and
                ' both the header and the footer show it.
                Return DRAVOLIOKanbanBoardPolicy.BuildSummary(ColumnCount, CardCount)
            End Get
        End Property

        ''' <summary>
        ''' Returns a copy wrapped read-only, so callers cannot reorder or add columns through it.
        ''' </summary>
        Public Function GetColumnKeys() As IReadOnlyList(Of String)
            Dim list As New List(Of String)()
            For Each column In _columns
                list.Add(column.Key)
            Next
            Return New ReadOnlyCollection(Of String)(list)
        End Function

        ''' <summary>
        ''' An unknown or blank column key yields an empty list rather than Nothing.
        ''' </summary>
        Public Function GetCardKeys(columnKey As String) As IReadOnlyList(Of String)
            Dim column = FindColumn(columnKey)
            Dim list As New List(Of String)()
            If column IsNot Nothing Then
                For Each card In column.Cards
                    list.Add(card.Key)
                Next
            End If
            Return New ReadOnlyCollection(Of String)(list)
        End Function

        ''' <summary>
        ''' Appends a column and returns the board for chaining. The source link is dropped first,
        ''' even when the cap or a duplicate key then rejects the column.
        ''' </summary>
        Public Function AddColumn(columnKey As String, title As String) As DRAVOLIOKanbanBoard
            ClearKanbanSourceLinkForManualMutation()
            ' Hard cap of 12 columns. Further calls are ignored silently, which matches the
            ' 12-column limits in projection and snapshot restore.
            If _columns.Count >= 12 Then Return Me

            ' A blank or unusable key is replaced by the policy using the "column" prefix and the
            ' one-based position; the third column gets ordinal 3.
            Dim normalizedKey = DRAVOLIOKanbanBoardPolicy.NormalizeKey(columnKey, "column", _columns.Count + 1)
            ' Duplicate keys are ignored without error, comparing case-insensitively through
            ' _columnLookup.
            If FindColumn(normalizedKey) IsNot Nothing Then Return Me

            Dim column = New KanbanColumnState(normalizedKey, DRAVOLIOKanbanBoardPolicy.NormalizeColumnTitle(title))
            ' The index is recorded before the Add, so with two existing columns the new column
            ' gets 2, its final position.
            _columnIndexByKey.Add(column.Key, _columns.Count)
            _columns.Add(column)
            _columnLookup.Add(column.Key, column)
            ' The first column added becomes the selected column, with no card, so keyboard
            ' navigation has a starting point.
            If _selectedColumnIndex < 0 Then
                _selectedColumnIndex = 0
                _selectedCardIndex = -1
            End If

            ' Re-clamps the selection and scroll positions against the new column count before the
            ' repaint.
            NormalizeSelection()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOKanbanBoard) & ".AddColumn")
            InvalidateVisual()
            RaiseBoardChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Appends a card to the end of an existing column and returns the board for chaining; each
        ''' rejection returns silently.
        ''' </summary>
        Public Function AddCard(columnKey As String, cardKey As String, title As String, Optional detail As String = Nothing, Optional badgeText As String = Nothing) As DRAVOLIOKanbanBoard
            ClearKanbanSourceLinkForManualMutation()
            ' Hard cap of 256 cards across the whole board, checked before the target column is
            ' looked up.
            If CardCount >= 256 Then Return Me

            ' Cards cannot create columns; an unknown column key leaves the board unchanged.
            Dim column = FindColumn(columnKey)
            If column Is Nothing Then Return Me

            ' Blank keys get a policy fallback built from "card" and the next ordinal, CardCount +
            ' 1.
            Dim normalizedKey = DRAVOLIOKanbanBoardPolicy.NormalizeKey(cardKey, "card", CardCount + 1)
            ' Card keys are unique across the board, not per column, because _cardLocationByKey
            ' maps each key to one place.
            If FindCard(normalizedKey) IsNot Nothing Then Return Me

            Dim columnIndex = ResolveColumnIndex(column)
            If columnIndex < 0 Then Return Me

            column.Cards.Add(New KanbanCardState(normalizedKey,
                                                 DRAVOLIOKanbanBoardPolicy.NormalizeCardTitle(title),
                                                 DRAVOLIOKanbanBoardPolicy.NormalizeCardDetail(detail),
                                                 DRAVOLIOKanbanBoardPolicy.NormalizeBadgeText(badgeText)))
            _cardCount += 1
            ' The new card is last in its column, so its location is (columnIndex, Count - 1) and
            ' no other entries need reindexing.
            _cardLocationByKey(normalizedKey) = Tuple.Create(columnIndex, column.Cards.Count - 1)

            ' If nothing is selected yet, the receiving column becomes selected; when that column
            ' had no selected card, its first card is selected.
            If _selectedColumnIndex < 0 Then _selectedColumnIndex = columnIndex
            If _selectedColumnIndex = columnIndex AndAlso _selectedCardIndex < 0 Then _selectedCardIndex = 0

            NormalizeSelection()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOKanbanBoard) & ".AddCard")
            InvalidateVisual()
            RaiseBoardChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Selects a card by key and raises SelectedCardChanged only if the selection actually
        ''' changed. Returns False for an unknown key.
        ''' </summary>
        Public Function SelectCard(cardKey As String) As Boolean
            Dim location = FindCardLocation(cardKey)
            If location Is Nothing Then Return False

            SetSelection(location.Item1, location.Item2, True)
            Return True
        End Function

        ''' <summary>
        ''' Moves a card to the end of another column. Naming the card's current column returns True
        ''' without moving anything and without raising events.
        ''' </summary>
        Public Function MoveCard(cardKey As String, targetColumnKey As String) As Boolean
            Dim targetColumn = FindColumn(targetColumnKey)
            If targetColumn Is Nothing Then Return False

            Dim location = FindCardLocation(cardKey)
            If location Is Nothing OrElse location.Item1 < 0 OrElse location.Item1 >= _columns.Count Then Return False

            ' Guards against a location map entry that no longer matches the column's card list.
            If location.Item2 < 0 OrElse location.Item2 >= _columns(location.Item1).Cards.Count Then Return False
            If ReferenceEquals(_columns(location.Item1), targetColumn) Then Return True

            ' Passing the target's current count as the index appends the card after the last one.
            Return MoveCardToIndex(cardKey, targetColumnKey, targetColumn.Cards.Count)
        End Function

        ''' <summary>
        ''' Moves a card to a position in any column, including its own. The rules come from
        ''' CreateDropRuleSnapshot, so CanDropCard and this method always agree. A no-op returns
        ''' True without detaching the source or raising events.
        ''' </summary>
        Public Function MoveCardToIndex(cardKey As String, targetColumnKey As String, targetCardIndex As Integer) As Boolean
            Dim snapshot = CreateDropRuleSnapshot(cardKey, targetColumnKey, targetCardIndex)
            If snapshot Is Nothing OrElse Not snapshot.IsLegalTarget Then Return False
            If snapshot.IsNoOp Then Return True

            ' The source is detached only once the move is known to change the board.
            ClearKanbanSourceLinkForManualMutation()

            Dim targetColumn = FindColumn(snapshot.TargetColumnKey)
            If targetColumn Is Nothing Then Return False

            Dim location = FindCardLocation(snapshot.CardKey)
            If location Is Nothing OrElse location.Item1 < 0 OrElse location.Item1 >= _columns.Count Then Return False

            Dim sourceColumn = _columns(location.Item1)
            If sourceColumn Is Nothing OrElse location.Item2 < 0 OrElse location.Item2 >= sourceColumn.Cards.Count Then Return False

            Dim targetColumnIndex = ResolveColumnIndex(targetColumn)
            If targetColumnIndex < 0 Then Return False

            Dim card = sourceColumn.Cards(location.Item2)
            ' The target index was resolved against the counts before removal. In a same-column
            ' move of [A,B,C] with A to index 2, removal gives [B,C], and inserting at clamp(2)
            ' gives [B,C,A].
            sourceColumn.Cards.RemoveAt(location.Item2)
            targetColumn.Cards.Insert(ResolveInsertCardIndex(targetColumn, snapshot.ResolvedTargetCardIndex), card)
            ' Both the source and the target column shifted positions, so both are rescanned; a
            ' same-column move needs only one pass.
            ReindexCardLocationsForColumn(location.Item1)
            If targetColumnIndex <> location.Item1 Then ReindexCardLocationsForColumn(targetColumnIndex)

            ' The selection follows the moved card. SetSelection is told not to raise its event
            ' because SelectedCardChanged is raised below once.
            Dim selectedCardIndex = ResolveCardIndex(targetColumn, card.Key)
            SetSelection(targetColumnIndex, selectedCardIndex, False)
            NormalizeSelection()
            ' Highlights the card at its new position while it settles.
            StartKanbanDropFeedbackMotion(targetColumnIndex, selectedCardIndex)
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOKanbanBoard) & ".MoveCardToIndex")
            InvalidateVisual()
            ' Subscribers see BoardChanged, then CardMoved, then SelectedCardChanged, after all
            ' state is final.
            RaiseBoardChangedSafe()
            RaiseCardMovedSafe()
            RaiseSelectedCardChangedSafe()
            Return True
        End Function

        ''' <summary>
        ''' Returns False when no card is selected; otherwise this behaves like MoveCard for the
        ''' selected card.
        ''' </summary>
        Public Function MoveSelectedCardToColumn(targetColumnKey As String) As Boolean
            Dim cardKey = SelectedCardKey
            If cardKey.Length = 0 Then Return False

            Return MoveCard(cardKey, targetColumnKey)
        End Function

        ''' <summary>
        ''' Reorders the selected card within its column by delta places. At the top, delta -1 gives
        ''' target -1, which the drop rules clamp to 0. That equals the current index, so the no-op
        ''' returns True and nothing moves.
        ''' </summary>
        Public Function MoveSelectedCardBy(delta As Integer) As Boolean
            Dim cardKey = SelectedCardKey
            Dim columnKey = SelectedColumnKey
            If cardKey.Length = 0 OrElse columnKey.Length = 0 OrElse delta = 0 Then Return False

            Return MoveCardToIndex(cardKey, columnKey, _selectedCardIndex + delta)
        End Function

        ''' <summary>
        ''' Removes every column and card. The source link is dropped even when the board is already
        ''' empty, and per-column scroll positions disappear with the columns.
        ''' </summary>
        Public Function ClearBoard() As DRAVOLIOKanbanBoard
            ClearKanbanSourceLinkForManualMutation()
            If _columns.Count = 0 Then Return Me

            _columns.Clear()
            _columnLookup.Clear()
            _columnIndexByKey.Clear()
            _cardLocationByKey.Clear()
            _cardCount = 0
            _selectedColumnIndex = -1
            _selectedCardIndex = -1
            ' The left scroll position is reset because no column remains to keep in view.
            _leftColumnIndex = 0
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOKanbanBoard) & ".ClearBoard")
            InvalidateVisual()
            RaiseBoardChangedSafe()
            RaiseSelectedCardChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Chaining wrapper over the Title setter, so normalization and refresh rules are the same.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOKanbanBoard
            Title = value
            Return Me
        End Function

        ''' <summary>
        ''' Chaining wrapper that stores the size intent, which MeasureIntrinsicSize and the layout
        ''' plan later read.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOKanbanBoard
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Trims the key and looks it up case-insensitively; a blank or Nothing key returns Nothing
        ''' without touching the dictionary.
        ''' </summary>
        Private Function FindColumn(columnKey As String) As KanbanColumnState
            Dim normalizedKey = (If(columnKey, String.Empty)).Trim()
            If normalizedKey.Length = 0 Then Return Nothing

            Dim column As KanbanColumnState = Nothing
            If _columnLookup.TryGetValue(normalizedKey, column) Then Return column
            Return Nothing
        End Function

        ''' <summary>
        ''' Goes through the location map, then bounds-checks both indices, so a stale map entry
        ''' yields Nothing instead of an index exception.
        ''' </summary>
        Private Function FindCard(cardKey As String) As KanbanCardState
            Dim location = FindCardLocation(cardKey)
            If location Is Nothing Then Return Nothing
            If location.Item1 < 0 OrElse location.Item1 >= _columns.Count Then Return Nothing

            Dim column = _columns(location.Item1)
            If location.Item2 < 0 OrElse location.Item2 >= column.Cards.Count Then Return Nothing

            Return column.Cards(location.Item2)
        End Function

        ''' <summary>
        ''' Returns the live tuple from the map; it is a Tuple, so callers cannot change it.
        ''' </summary>
        Private Function FindCardLocation(cardKey As String) As Tuple(Of Integer, Integer)
            Dim normalizedKey = (If(cardKey, String.Empty)).Trim()
            If normalizedKey.Length = 0 Then Return Nothing

            Dim location As Tuple(Of Integer, Integer) = Nothing
            If _cardLocationByKey.TryGetValue(normalizedKey, location) Then Return location
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the column's position from the key index, or -1 for Nothing or for a column that
        ''' is not registered.
        ''' </summary>
        Private Function ResolveColumnIndex(column As KanbanColumnState) As Integer
            If column Is Nothing Then Return -1

            Dim index = -1
            If _columnIndexByKey.TryGetValue(column.Key, index) Then Return index
            Return -1
        End Function

        ''' <summary>
        ''' Rewrites the location of every card in one column from its current list position.
        ''' Entries for cards that left this column are overwritten when their new column is
        ''' reindexed.
        ''' </summary>
        Private Sub ReindexCardLocationsForColumn(columnIndex As Integer)
            If columnIndex < 0 OrElse columnIndex >= _columns.Count Then Return

            Dim column = _columns(columnIndex)
            For cardIndex = 0 To column.Cards.Count - 1
                Dim card = column.Cards(cardIndex)
                ' Nothing entries are skipped, leaving a gap in numbering for the rest of the
                ' column's cards.
                If card Is Nothing Then Continue For
                _cardLocationByKey(card.Key) = Tuple.Create(columnIndex, cardIndex)
            Next
        End Sub

        ''' <summary>
        ''' Clamps an insert position to 0 through Count, where Count means append; with 3 cards a
        ''' request of 7 gives 3, and -2 gives 0.
        ''' </summary>
        Private Shared Function ResolveInsertCardIndex(column As KanbanColumnState, requestedIndex As Integer) As Integer
            If column Is Nothing OrElse column.Cards Is Nothing Then Return 0
            If requestedIndex < 0 Then Return 0
            If requestedIndex > column.Cards.Count Then Return column.Cards.Count
            Return requestedIndex
        End Function

        ''' <summary>
        ''' Linear scan for a key within one column, used after a move to find where the card
        ''' landed; returns -1 if it is absent.
        ''' </summary>
        Private Shared Function ResolveCardIndex(column As KanbanColumnState, cardKey As String) As Integer
            If column Is Nothing OrElse column.Cards Is Nothing Then Return -1

            Dim normalizedKey = (If(cardKey, String.Empty)).Trim()
            If normalizedKey.Length = 0 Then Return -1

            For index = 0 To column.Cards.Count - 1
                Dim card = column.Cards(index)
                If card IsNot Nothing AndAlso String.Equals(card.Key, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                    Return index
                End If
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Last valid TopCardIndex assuming five visible cards: 8 cards give 3, so cards 3 to 7
        ''' fill the view, and 4 cards give 0. Restore, projection and drag auto-scroll use this
        ''' fixed capacity even when the plan shows a different number.
        ''' </summary>
        Private Shared Function ResolveColumnMaxTop(column As KanbanColumnState) As Integer
            If column Is Nothing Then Return 0
            Return Math.Max(0, column.Cards.Count - 5)
        End Function

        ''' <summary>
        ''' Preferred and minimum sizes each run the full intrinsic measure and keep one half of the
        ''' result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' With no layout context, metrics come from EnsureContext(Nothing) instead of failing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' The measured sizes are fixed rather than taken from the content: 860 by 460 desired, 560
        ''' by 320 minimum, at most 1280 wide with unbounded height, and 16 units of padding on
        ''' every side.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim metrics = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredSize As New SKSize(860.0F, 460.0F)
            Dim minSize As New SKSize(560.0F, 320.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(
                desiredSize,
                minSize,
                New SKSize(1280.0F, Single.PositiveInfinity),
                intent,
                metrics,
                True,
                True,
                New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Each paint snaps the bounds, builds a layout plan, and then draws header, columns,
        ''' overlays and footer. It also rebuilds every hit rectangle the input handlers use, so
        ''' pointer logic always reflects the last painted frame.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Paints nothing into a degenerate area, leaving the previous hit rectangles in place.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' The DPI is stored before the plan exists and then replaced by the plan's DPI, so
            ' later code uses the same scale the layout used.
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            _lastDpi = dpi
            Dim outerBounds = PixelSnap.SnapRect(pixelBounds, dpi)
            If outerBounds.Width <= 1.0F OrElse outerBounds.Height <= 1.0F Then Return

            ' The plan is built from the theme, the snapped bounds, the size intent and the
            ' board's thresholds. It is kept in _lastLayoutPlan so selection normalization, wheel
            ' scrolling and hit testing use the same capacities as this paint.
            Dim plan = DRAVOLIOKanbanBoardLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, outerBounds, SizeIntent, DRAVOLIOKanbanBoardLayoutPlan.Thresholds))
            _lastLayoutPlan = plan
            dpi = plan.Dpi
            _lastDpi = dpi
            _primitives.DrawCardSurface(canvas, ctx, outerBounds, dpi, ArchitectureContract, DRAVOLIOCardVisualStyle.Secondary)

            _contentRect = PixelSnap.SnapRect(Inset(outerBounds, plan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Both lists are emptied before drawing, so only the columns and cards painted in this
            ' pass can be hit or decorated.
            _columnRects.Clear()
            _cardHitRects.Clear()

            ' Right-to-left comes from the board policy rather than from a property of this
            ' control, and the keyboard handler reads the same setting.
            Dim rightToLeft = DRAVOLIOKanbanBoardPolicy.ResolveRightToLeft()
            Dim accent = DRAVOLIOKanbanBoardPolicy.ResolveAccentColor(ctx)

            If plan.ShowHeader Then DrawHeader(canvas, ctx, _contentRect, plan, accent, rightToLeft)
            DrawBoard(canvas, ctx, _contentRect, plan, accent, rightToLeft)
            ' Overlays are drawn after the columns so the sliding selection and feedback shapes
            ' sit on top of card fills; they look up rectangles just added to the hit lists.
            DrawKanbanMotionOverlays(canvas, ctx, plan, accent, rightToLeft)
            If plan.ShowFooter Then DrawFooter(canvas, ctx, _contentRect, plan, rightToLeft)
        End Sub

        ''' <summary>
        ''' Draws the title and, when the plan allows, the card summary on the opposite side of the
        ''' header row; both swap sides in right-to-left mode.
        ''' </summary>
        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               content As SKRect,
                               plan As DRAVOLIOKanbanBoardLayoutPlan,
                               accent As SKColor,
                               isRtl As Boolean)
            If plan.HeaderHeightPx <= 1.0F Then Return

            Dim dpi = plan.Dpi
            Dim headerRect = New SKRect(content.Left,
                                        content.Top,
                                        content.Right,
                                        Math.Min(content.Bottom, content.Top + plan.HeaderHeightPx))
            If headerRect.Width <= 1.0F OrElse headerRect.Height <= 1.0F Then Return

            Dim titleAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            Dim titleRect = headerRect

            If plan.ShowHeaderSummary Then
                ' The summary takes at most 45% of the header: with a 600 px header and
                ' SummaryWidthPx of 320, it gets min(320, 270) = 270.
                Dim summaryWidth = Math.Min(plan.SummaryWidthPx, headerRect.Width * 0.45F)
                Dim summaryRect As SKRect
                ' In right-to-left mode the summary sits at the left and the title takes the rest
                ' of the row after a BadgeGapPx gap.
                If isRtl Then
                    summaryRect = New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + summaryWidth, headerRect.Bottom)
                    titleRect = New SKRect(summaryRect.Right + plan.BadgeGapPx, headerRect.Top, headerRect.Right, headerRect.Bottom)
                Else
                    summaryRect = New SKRect(headerRect.Right - summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom)
                    titleRect = New SKRect(headerRect.Left, headerRect.Top, summaryRect.Left - plan.BadgeGapPx, headerRect.Bottom)
                End If

                ' Text is skipped in slots 12 px wide or less rather than drawn as an unreadable
                ' sliver; the title check below uses the same limit.
                If summaryRect.Width > 12.0F AndAlso summaryRect.Height > 1.0F Then
                    TypographyTextPrimitives.DrawSingleLineText(
                        canvas,
                        ctx,
                        SummaryText,
                        summaryRect,
                        dpi,
                        DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                        DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx),
                        If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                        False,
                        Nothing,
                        0.6F,
                        18,
                        0,
                        0.75F,
                        Nothing,
                        Nothing)
                End If
            End If

            If titleRect.Width > 12.0F Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    _title,
                    titleRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                    DRAVOLIOKanbanBoardPolicy.ResolvePrimaryTextColor(ctx),
                    titleAlign,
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
        ''' Lays out the visible window of columns between header and footer and draws each one.
        ''' _leftColumnIndex is adjusted here so the selected column stays inside the window.
        ''' </summary>
        Private Sub DrawBoard(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              content As SKRect,
                              plan As DRAVOLIOKanbanBoardLayoutPlan,
                              accent As SKColor,
                              isRtl As Boolean)
            Dim dpi = plan.Dpi
            ' The header and footer heights and gaps come straight from the plan, so the plan
            ' decides how much space those bands take.
            Dim boardTop = content.Top + plan.HeaderHeightPx + plan.HeaderGapPx
            Dim boardBottom = content.Bottom - plan.FooterHeightPx - plan.FooterGapPx

            _boardRect = PixelSnap.SnapRect(
                New SKRect(content.Left, boardTop, content.Right, boardBottom),
                dpi)
            ' An empty board rectangle also turns off wheel handling, because WantsPointerWheel
            ' tests points against it.
            If _boardRect.Width <= 1.0F OrElse _boardRect.Height <= 1.0F Then
                _boardRect = SKRect.Empty
                Return
            End If

            ' With no columns only a placeholder is drawn; no hit rectangles exist, so clicks and
            ' the wheel find nothing.
            If _columns.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    "No columns yet",
                    _boardRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx).WithAlpha(132),
                    TypographyTextPrimitives.TextAlign.Center,
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
                Return
            End If

            NormalizeSelection()
            ' The plan moves the window start so the selected column is visible, keeping keyboard
            ' selection on screen.
            _leftColumnIndex = plan.EnsureVisibleColumnIndex(_selectedColumnIndex, _leftColumnIndex, _columns.Count)

            ' At least one and at most MaxVisibleColumns columns are shown, limited by how many
            ' remain after the left index: 7 columns, left index 5 and a maximum of 4 give 2.
            Dim visibleCount = Math.Max(1, Math.Min(plan.MaxVisibleColumns, _columns.Count - _leftColumnIndex))
            Dim columnGapPx = plan.ColumnGapPx
            ' Width is split evenly after the gaps: a 900 px board, 3 columns and 12 px gaps give
            ' (900 - 24) / 3 = 292 px each.
            Dim columnWidth = (_boardRect.Width - columnGapPx * CSng(visibleCount - 1)) / CSng(visibleCount)
            If columnWidth <= 1.0F Then Return

            For visibleIndex = 0 To visibleCount - 1
                Dim columnIndex = _leftColumnIndex + visibleIndex
                ' Right-to-left reverses the draw slot only; with 3 visible columns, visibleIndex
                ' 0 is drawn in slot 2, the rightmost.
                Dim drawSlotIndex = If(isRtl, visibleCount - 1 - visibleIndex, visibleIndex)
                Dim left = _boardRect.Left + drawSlotIndex * (columnWidth + columnGapPx)
                Dim rect = PixelSnap.SnapRect(
                    New SKRect(left, _boardRect.Top, left + columnWidth, _boardRect.Bottom),
                    dpi)

                ' Added in column order rather than draw-slot order, which HitTestColumn and
                ' ResolveKanbanVisibleColumnRect rely on.
                _columnRects.Add(rect)
                DrawColumn(canvas, ctx, rect, plan, accent, isRtl, columnIndex)
            Next
        End Sub

        ''' <summary>
        ''' Draws one column: a tinted rounded background and border, a header with an optional
        ''' card-count pill, and then the visible cards. Each visible card's rectangle is recorded
        ''' for hit testing.
        ''' </summary>
        Private Sub DrawColumn(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               rect As SKRect,
                               plan As DRAVOLIOKanbanBoardLayoutPlan,
                               accent As SKColor,
                               isRtl As Boolean,
                               columnIndex As Integer)
            If columnIndex < 0 OrElse columnIndex >= _columns.Count Then Return

            Dim dpi = plan.Dpi
            Dim column = _columns(columnIndex)
            Dim isSelected = (columnIndex = _selectedColumnIndex)
            Dim radius = plan.ColumnRadiusPx
            ' A column is highlighted as a drop target only during an actual drag and only when it
            ' differs from the column the press started in.
            Dim isDropTarget = _draggingCard AndAlso columnIndex = _dragTargetColumnIndex AndAlso columnIndex <> _pressedColumnIndex

            ' Fill alpha is 20 normally and 48 when the column is selected; a drop target
            ' overrides both with 82.
            Dim columnFillAlpha As Byte = If(isSelected, CByte(48), CByte(20))
            If isDropTarget Then columnFillAlpha = CByte(Math.Min(255, 82))
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(columnFillAlpha)
            }
                canvas.DrawRoundRect(rect, radius, radius, fillPaint)
            End Using

            Using strokePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = accent.WithAlpha(48)
            }
                ' The stroke rectangle is inset by half a device pixel so a one-pixel border stays
                ' inside the fill edge; the radius shrinks by the same amount but not below 1.
                canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), strokePaint)
            End Using

            Dim inner = Inset(rect, plan.ColumnPaddingPx)
            If inner.Width <= 1.0F OrElse inner.Height <= 1.0F Then Return

            Dim headerRect As New SKRect(inner.Left,
                                         inner.Top,
                                         inner.Right,
                                         Math.Min(inner.Bottom, inner.Top + plan.ColumnHeaderHeightPx))

            If headerRect.Height > 1.0F Then
                Dim titleRect = headerRect
                If plan.ShowColumnCountPill Then
                    Dim countText = column.Cards.Count.ToString(CultureInfo.CurrentCulture)
                    ' Pill width is the larger of 74% of the badge width and 24 px, capped by the
                    ' larger of 18 px and a third of the header. A 60 px badge and a 200 px header
                    ' give min(44.4, 68) = 44.4 px at DPI 1.
                    Dim countWidth = Math.Min(Math.Max(plan.BadgeWidthPx * 0.74F, 24.0F * dpi), Math.Max(18.0F * dpi, headerRect.Width * 0.34F))
                    Dim countRect As SKRect
                    If isRtl Then
                        ' The pill is inset 5 px top and bottom and placed at the trailing edge,
                        ' the left edge in right-to-left mode; the title takes the remaining
                        ' width.
                        countRect = New SKRect(headerRect.Left, headerRect.Top + 5.0F * dpi, headerRect.Left + countWidth, headerRect.Bottom - 5.0F * dpi)
                        titleRect = New SKRect(countRect.Right + plan.BadgeGapPx, headerRect.Top, headerRect.Right, headerRect.Bottom)
                    Else
                        countRect = New SKRect(headerRect.Right - countWidth, headerRect.Top + 5.0F * dpi, headerRect.Right, headerRect.Bottom - 5.0F * dpi)
                        titleRect = New SKRect(headerRect.Left, headerRect.Top, countRect.Left - plan.BadgeGapPx, headerRect.Bottom)
                    End If
                    If countRect.Width > 6.0F AndAlso countRect.Height > 4.0F Then
                        DrawPill(canvas, ctx, countRect, plan, countText, accent)
                    End If
                End If

                If titleRect.Width > 8.0F Then
                    TypographyTextPrimitives.DrawSingleLineText(
                        canvas,
                        ctx,
                        column.Title,
                        titleRect,
                        dpi,
                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                        DRAVOLIOKanbanBoardPolicy.ResolvePrimaryTextColor(ctx),
                        If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                        False,
                        Nothing,
                        0.6F,
                        18,
                        0,
                        0.75F,
                        Nothing,
                        Nothing)
                End If
            End If

            ' Cards start one CardGapPx below the column header, or at the top of the inner area
            ' when the header has no height.
            Dim cardsTop = If(headerRect.Height > 1.0F, headerRect.Bottom + plan.CardGapPx, inner.Top)
            Dim cardsRect As New SKRect(inner.Left, cardsTop, inner.Right, inner.Bottom)
            If cardsRect.Width <= 1.0F OrElse cardsRect.Height <= 1.0F Then Return

            ' An empty column shows a placeholder and records no card hit rectangles, so a press
            ' there registers only as a column press.
            If column.Cards.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    "No cards",
                    cardsRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx).WithAlpha(132),
                    TypographyTextPrimitives.TextAlign.Center,
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
                Return
            End If

            ' Only the selected column passes its selected card to keep in view; other columns
            ' pass -1 and keep whatever TopCardIndex the plan allows.
            column.TopCardIndex = plan.EnsureVisibleCardIndex(If(columnIndex = _selectedColumnIndex, _selectedCardIndex, -1), column.TopCardIndex, column.Cards.Count)
            Dim cardHeight = plan.CardHeightPx
            Dim cardGap = plan.CardGapPx
            ' Rows that fit: floor((height + gap) / (card + gap)). A 400 px area with 64 px cards
            ' and 8 px gaps fits floor(408 / 72) = 5.
            Dim maxByHeight = Math.Max(1, CInt(Math.Floor((cardsRect.Height + cardGap) / (cardHeight + cardGap))))
            ' Rows drawn are the smallest of the plan's maximum, the rows that fit and the cards
            ' left below TopCardIndex, but at least one.
            Dim visibleRows = Math.Max(1, Math.Min(plan.MaxVisibleCardsPerColumn, Math.Min(maxByHeight, column.Cards.Count - column.TopCardIndex)))

            For row = 0 To visibleRows - 1
                Dim cardIndex = column.TopCardIndex + row
                Dim top = cardsRect.Top + row * (cardHeight + cardGap)
                Dim cardRect = PixelSnap.SnapRect(
                    New SKRect(cardsRect.Left, top, cardsRect.Right, Math.Min(cardsRect.Bottom, top + cardHeight)),
                    dpi)
                ' A card squeezed to a degenerate rectangle is neither drawn nor made hittable.
                If cardRect.Width <= 1.0F OrElse cardRect.Height <= 1.0F Then Continue For

                _cardHitRects.Add(New KanbanCardHit(columnIndex, cardIndex, cardRect))
                DrawCard(canvas, ctx, cardRect, plan, accent, isRtl, columnIndex, cardIndex)
            Next
        End Sub

        ''' <summary>
        ''' Draws one card: its fill and border by state, a selection marker on the leading edge, an
        ''' optional badge on the trailing edge, a title line and, if the plan allows, a detail
        ''' line.
        ''' </summary>
        Private Sub DrawCard(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              rect As SKRect,
                              plan As DRAVOLIOKanbanBoardLayoutPlan,
                              accent As SKColor,
                              isRtl As Boolean,
                              columnIndex As Integer,
                              cardIndex As Integer)
            Dim dpi = plan.Dpi
            Dim card = _columns(columnIndex).Cards(cardIndex)
            ' While the selection slide is moving toward this card, its own selected fill is
            ' suppressed, so the moving overlay is the only highlight until the runner stops.
            Dim isSelected = (columnIndex = _selectedColumnIndex AndAlso cardIndex = _selectedCardIndex AndAlso Not ShouldSuppressKanbanCardSelectionFill(columnIndex, cardIndex))
            Dim isHovered = (columnIndex = _hoverColumnIndex AndAlso cardIndex = _hoverCardIndex)
            Dim isPressed = (columnIndex = _pressedColumnIndex AndAlso cardIndex = _pressedCardIndex)

            ' Later lines win, so the priority is pressed 76, then hovered 52, then selected 88,
            ' then resting 30.
            Dim fillAlpha As Byte = 30
            If isSelected Then fillAlpha = 88
            If isHovered Then fillAlpha = 52
            If isPressed Then fillAlpha = 76

            Dim radius = plan.CardRadiusPx
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(fillAlpha)
            }
                canvas.DrawRoundRect(rect, radius, radius, fillPaint)
            End Using

            Using strokePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, dpi),
                .Color = accent.WithAlpha(54)
            }
                canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), Math.Max(1.0F, radius - 0.5F * dpi), strokePaint)
            End Using

            If isSelected Then
                ' The marker is MarkerWidthPx wide, 2 px in from the leading edge, and inset
                ' MarkerInsetPx from the top and bottom.
                Dim accentRect = If(isRtl,
                    New SKRect(rect.Right - plan.MarkerWidthPx - 2.0F * dpi, rect.Top + plan.MarkerInsetPx, rect.Right - 2.0F * dpi, rect.Bottom - plan.MarkerInsetPx),
                    New SKRect(rect.Left + 2.0F * dpi, rect.Top + plan.MarkerInsetPx, rect.Left + 2.0F * dpi + plan.MarkerWidthPx, rect.Bottom - plan.MarkerInsetPx))

                If accentRect.Width > 0.0F AndAlso accentRect.Height > 0.0F Then
                    Using accentPaint As New SKPaint() With {
                        .IsAntialias = True,
                        .Style = SKPaintStyle.Fill,
                        .Color = accent.WithAlpha(220)
                    }
                        canvas.DrawRoundRect(accentRect, 2.0F * dpi, 2.0F * dpi, accentPaint)
                    End Using
                End If
            End If

            Dim inner = Inset(rect, plan.CardInnerPaddingPx)
            If inner.Width <= 1.0F OrElse inner.Height <= 1.0F Then Return

            Dim badgeRect = SKRect.Empty
            ' A badge is drawn only when the card has badge text and the inner width exceeds badge
            ' width + gap + 40 px, which keeps room for the title. With an 80 px badge and 8 px
            ' gap, the inner width must be over 128 px at DPI 1.
            Dim showBadge = plan.ShowCardBadge AndAlso card.BadgeText.Length > 0 AndAlso inner.Width > plan.BadgeWidthPx + plan.BadgeGapPx + 40.0F * dpi
            If showBadge Then
                If isRtl Then
                    badgeRect = New SKRect(inner.Left, inner.Top, inner.Left + plan.BadgeWidthPx, inner.Top + plan.BadgeHeightPx)
                    ' Placing a badge narrows the text area from the badge side, so title and
                    ' detail never run under it.
                    inner.Left = badgeRect.Right + plan.BadgeGapPx
                Else
                    badgeRect = New SKRect(inner.Right - plan.BadgeWidthPx, inner.Top, inner.Right, inner.Top + plan.BadgeHeightPx)
                    inner.Right = badgeRect.Left - plan.BadgeGapPx
                End If
            End If

            ' With details on, the title line is 24 px scaled by DPI and the profile's content
            ' scale; otherwise the title may use the whole inner height.
            Dim titleHeight = Math.Min(inner.Height, If(plan.ShowCardDetail, 24.0F * dpi * plan.ResponsiveProfile.ContentScale, inner.Height))
            Dim titleRect As New SKRect(inner.Left, inner.Top, inner.Right, inner.Top + titleHeight)
            ' Detail starts 2 px below the title and takes the rest of the card; it is drawn only
            ' if the card has detail text.
            Dim detailRect As New SKRect(inner.Left, titleRect.Bottom + 2.0F * dpi, inner.Right, inner.Bottom)

            If titleRect.Width > 1.0F AndAlso titleRect.Height > 1.0F Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    card.Title,
                    titleRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                    DRAVOLIOKanbanBoardPolicy.ResolvePrimaryTextColor(ctx),
                    If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
            End If

            If plan.ShowCardDetail AndAlso card.Detail.Length > 0 AndAlso detailRect.Width > 1.0F AndAlso detailRect.Height > 1.0F Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    card.Detail,
                    detailRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                    DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx),
                    If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                    False,
                    Nothing,
                    0.6F,
                    18,
                    0,
                    0.75F,
                    Nothing,
                    Nothing)
            End If

            If showBadge Then
                DrawPill(canvas, ctx, badgeRect, plan, card.BadgeText, accent)
            End If
        End Sub

        ''' <summary>
        ''' Draws a rounded tinted box with centred micro text inside a 3 px inset; the radius is
        ''' capped at half the height so short pills become capsules.
        ''' </summary>
        Private Sub DrawPill(canvas As SKCanvas,
                             ctx As DRAVOLIOThemeContext,
                             rect As SKRect,
                             plan As DRAVOLIOKanbanBoardLayoutPlan,
                             text As String,
                             accent As SKColor)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            Dim dpi = plan.Dpi
            Dim radius = Math.Min(plan.BadgeRadiusPx, rect.Height * 0.5F)

            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(38)
            }
                canvas.DrawRoundRect(rect, radius, radius, fillPaint)
            End Using

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                Inset(rect, 3.0F * dpi),
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOKanbanBoardPolicy.ResolvePrimaryTextColor(ctx),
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
        ''' Draws the summary line at the bottom of the content area. The selected card key is
        ''' appended except in Compact mode, where space is tight.
        ''' </summary>
        Private Sub DrawFooter(canvas As SKCanvas,
                                ctx As DRAVOLIOThemeContext,
                                content As SKRect,
                                plan As DRAVOLIOKanbanBoardLayoutPlan,
                                isRtl As Boolean)
            If plan.FooterHeightPx <= 1.0F Then Return

            Dim dpi = plan.Dpi
            Dim footerRect As New SKRect(content.Left,
                                         Math.Max(content.Top, content.Bottom - plan.FooterHeightPx),
                                         content.Right,
                                         content.Bottom)
            If footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return

            Dim selectedText = SelectedCardKey
            Dim footerText As String
            If selectedText.Length = 0 OrElse plan.Mode = DRAVOLIOResponsiveLayoutMode.Compact Then
                footerText = SummaryText
            Else
                footerText = SummaryText & " • selected " & selectedText
            End If

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                footerText,
                footerRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOKanbanBoardPolicy.ResolveMutedTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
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
        ''' Starts the animated slide of the selection highlight from the previous card to the new
        ''' one. Without a valid previous and next card, or when they are the same, no slide runs
        ''' and progress stays at 1.
        ''' </summary>
        Private Sub StartKanbanCardSelectionMotion(previousColumnIndex As Integer,
                                                   previousCardIndex As Integer,
                                                   nextColumnIndex As Integer,
                                                   nextCardIndex As Integer)
            ' Only the runner is stopped here, not the state, because the fields are overwritten
            ' below or reset in the early returns.
            StopKanbanCardSelectionMotion(False)

            If previousColumnIndex < 0 OrElse previousCardIndex < 0 OrElse nextColumnIndex < 0 OrElse nextCardIndex < 0 Then
                _hasKanbanSelectionMotion = False
                _kanbanSelectionProgress = 1.0F
                Return
            End If

            If previousColumnIndex = nextColumnIndex AndAlso previousCardIndex = nextCardIndex Then
                _hasKanbanSelectionMotion = False
                _kanbanSelectionProgress = 1.0F
                Return
            End If

            _kanbanSelectionFromColumnIndex = previousColumnIndex
            _kanbanSelectionFromCardIndex = previousCardIndex
            _kanbanSelectionToColumnIndex = nextColumnIndex
            _kanbanSelectionToCardIndex = nextCardIndex
            _kanbanSelectionProgress = 0.0F
            _hasKanbanSelectionMotion = True

            ' When the motion system decides not to animate, the completion handler runs at once
            ' and resets the state, so no overlay is drawn and the card's fill is not suppressed.
            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                CompleteKanbanCardSelectionMotionFrame(Nothing)
                Return
            End If

            ' The runner repaints through InvalidateVisual, pushes each frame's value into
            ' progress, and calls the completion handler when it finishes.
            _kanbanSelectionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                NameOf(DRAVOLIOKanbanBoard) & ".CardSelection",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyKanbanCardSelectionMotionFrame,
                AddressOf CompleteKanbanCardSelectionMotionFrame,
                Nothing)
            _kanbanSelectionRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Progress is clamped before use, so LerpRect and the overlay never see values outside 0
        ''' to 1.
        ''' </summary>
        Private Sub ApplyKanbanCardSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            _kanbanSelectionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasKanbanSelectionMotion = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' On completion the runner is disposed and the state is reset, which ends fill suppression
        ''' in DrawCard.
        ''' </summary>
        Private Sub CompleteKanbanCardSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            StopKanbanCardSelectionMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Disposes the current runner. resetState also clears the from/to indices and sets
        ''' progress back to 1; pass False when new values are about to be written.
        ''' </summary>
        Private Sub StopKanbanCardSelectionMotion(resetState As Boolean)
            If _kanbanSelectionRunner IsNot Nothing Then
                _kanbanSelectionRunner.Dispose()
                _kanbanSelectionRunner = Nothing
            End If

            If resetState Then
                _kanbanSelectionFromColumnIndex = -1
                _kanbanSelectionFromCardIndex = -1
                _kanbanSelectionToColumnIndex = -1
                _kanbanSelectionToCardIndex = -1
                _kanbanSelectionProgress = 1.0F
                _hasKanbanSelectionMotion = False
            End If
        End Sub

        ''' <summary>
        ''' All three conditions must hold, so once the runner stops or is disposed the overlay
        ''' disappears even if the flag is still set.
        ''' </summary>
        Private Function IsKanbanCardSelectionMotionActive() As Boolean
            Return _hasKanbanSelectionMotion AndAlso _kanbanSelectionRunner IsNot Nothing AndAlso _kanbanSelectionRunner.IsRunning
        End Function

        Private Function ShouldSuppressKanbanCardSelectionFill(columnIndex As Integer, cardIndex As Integer) As Boolean
            Return IsKanbanCardSelectionMotionActive() AndAlso
                   columnIndex = _kanbanSelectionToColumnIndex AndAlso
                   cardIndex = _kanbanSelectionToCardIndex
        End Function

        ''' <summary>
        ''' Starts the ring that settles around a newly targeted drag column. A negative target just
        ''' marks the motion inactive.
        ''' </summary>
        Private Sub StartKanbanDragFeedbackMotion(targetColumnIndex As Integer)
            StopKanbanDragFeedbackMotion(False)

            If targetColumnIndex < 0 Then
                _hasKanbanDragMotion = False
                _kanbanDragProgress = 1.0F
                Return
            End If

            _kanbanDragTargetColumnIndex = targetColumnIndex
            _kanbanDragProgress = 0.0F
            _hasKanbanDragMotion = True

            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.DragFeedback, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                CompleteKanbanDragFeedbackMotionFrame(Nothing)
                Return
            End If

            _kanbanDragRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                NameOf(DRAVOLIOKanbanBoard) & ".DragFeedback",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyKanbanDragFeedbackMotionFrame,
                AddressOf CompleteKanbanDragFeedbackMotionFrame,
                Nothing)
            _kanbanDragRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplyKanbanDragFeedbackMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            _kanbanDragProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasKanbanDragMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteKanbanDragFeedbackMotionFrame(frame As DRAVOLIOMotionFrame)
            StopKanbanDragFeedbackMotion(True)
            InvalidateVisual()
        End Sub

        Private Sub StopKanbanDragFeedbackMotion(resetState As Boolean)
            If _kanbanDragRunner IsNot Nothing Then
                _kanbanDragRunner.Dispose()
                _kanbanDragRunner = Nothing
            End If

            If resetState Then
                _kanbanDragTargetColumnIndex = -1
                _kanbanDragProgress = 1.0F
                _hasKanbanDragMotion = False
            End If
        End Sub

        Private Function IsKanbanDragFeedbackMotionActive() As Boolean
            Return _hasKanbanDragMotion AndAlso _kanbanDragRunner IsNot Nothing AndAlso _kanbanDragRunner.IsRunning
        End Function

        ''' <summary>
        ''' Starts the highlight on the card that a move has just placed. Negative indices leave the
        ''' motion inactive.
        ''' </summary>
        Private Sub StartKanbanDropFeedbackMotion(columnIndex As Integer, cardIndex As Integer)
            StopKanbanDropFeedbackMotion(False)

            If columnIndex < 0 OrElse cardIndex < 0 Then
                _hasKanbanDropMotion = False
                _kanbanDropProgress = 1.0F
                Return
            End If

            _kanbanDropColumnIndex = columnIndex
            _kanbanDropCardIndex = cardIndex
            _kanbanDropProgress = 0.0F
            _hasKanbanDropMotion = True

            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.DropFeedback, 0.0F, 1.0F)
            If Not plan.ShouldAnimate Then
                CompleteKanbanDropFeedbackMotionFrame(Nothing)
                Return
            End If

            _kanbanDropRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                NameOf(DRAVOLIOKanbanBoard) & ".DropFeedback",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyKanbanDropFeedbackMotionFrame,
                AddressOf CompleteKanbanDropFeedbackMotionFrame,
                Nothing)
            _kanbanDropRunner.Start()
            InvalidateVisual()
        End Sub

        Private Sub ApplyKanbanDropFeedbackMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            _kanbanDropProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasKanbanDropMotion = True
            InvalidateVisual()
        End Sub

        Private Sub CompleteKanbanDropFeedbackMotionFrame(frame As DRAVOLIOMotionFrame)
            StopKanbanDropFeedbackMotion(True)
            InvalidateVisual()
        End Sub

        Private Sub StopKanbanDropFeedbackMotion(resetState As Boolean)
            If _kanbanDropRunner IsNot Nothing Then
                _kanbanDropRunner.Dispose()
                _kanbanDropRunner = Nothing
            End If

            If resetState Then
                _kanbanDropColumnIndex = -1
                _kanbanDropCardIndex = -1
                _kanbanDropProgress = 1.0F
                _hasKanbanDropMotion = False
            End If
        End Sub

        Private Function IsKanbanDropFeedbackMotionActive() As Boolean
            Return _hasKanbanDropMotion AndAlso _kanbanDropRunner IsNot Nothing AndAlso _kanbanDropRunner.IsRunning
        End Function

        Private Sub DrawKanbanMotionOverlays(canvas As SKCanvas,
                                             ctx As DRAVOLIOThemeContext,
                                             plan As DRAVOLIOKanbanBoardLayoutPlan,
                                             accent As SKColor,
                                             isRtl As Boolean)
            ' Drawn in this order, so the drop highlight paints over the drag ring, which paints
            ' over the selection slide.
            DrawKanbanCardSelectionMotionOverlay(canvas, plan, accent)
            DrawKanbanDragFeedbackOverlay(canvas, plan, accent)
            DrawKanbanDropFeedbackOverlay(canvas, plan, accent)
        End Sub

        Private Sub DrawKanbanCardSelectionMotionOverlay(canvas As SKCanvas,
                                                         plan As DRAVOLIOKanbanBoardLayoutPlan,
                                                         accent As SKColor)
            ' Skipped unless the selection runner is running; a plan that disabled animation never
            ' reaches this drawing.
            If canvas Is Nothing OrElse plan Is Nothing OrElse Not IsKanbanCardSelectionMotionActive() Then Return

            Dim fromRect = ResolveKanbanVisibleCardRect(_kanbanSelectionFromColumnIndex, _kanbanSelectionFromCardIndex)
            Dim toRect = ResolveKanbanVisibleCardRect(_kanbanSelectionToColumnIndex, _kanbanSelectionToCardIndex)
            ' Both the previous and the new card must have been painted this frame; if either is
            ' scrolled out of view, nothing is drawn although the runner keeps ticking.
            If fromRect.Width <= 1.0F OrElse fromRect.Height <= 1.0F OrElse toRect.Width <= 1.0F OrElse toRect.Height <= 1.0F Then Return

            ' The DPI is floored at 0.64 so the rounded shapes keep a visible radius on very low
            ' scale factors.
            Dim dpi = Math.Max(0.64F, plan.Dpi)
            ' The overlay rectangle moves from the old card to the new one: at progress 0.5, a
            ' card at top 100 and one at top 300 give an overlay at top 200.
            Dim bounds = PixelSnap.SnapRect(LerpRect(fromRect, toRect, DRAVOLIOMotionSystem.ClampProgress(_kanbanSelectionProgress)), dpi)
            Dim radius = Math.Max(6.0F * dpi, plan.CardRadiusPx)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(88),
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(bounds, radius, radius, paint)
            End Using
        End Sub

        Private Sub DrawKanbanDragFeedbackOverlay(canvas As SKCanvas,
                                                  plan As DRAVOLIOKanbanBoardLayoutPlan,
                                                  accent As SKColor)
            If canvas Is Nothing OrElse plan Is Nothing OrElse Not IsKanbanDragFeedbackMotionActive() Then Return

            ' Uses the target column's slot from the last paint, so a target scrolled out of the
            ' window shows no ring.
            Dim visibleRect = ResolveKanbanVisibleColumnRect(_kanbanDragTargetColumnIndex)
            If visibleRect.Width <= 1.0F OrElse visibleRect.Height <= 1.0F Then Return

            Dim dpi = Math.Max(0.64F, plan.Dpi)
            Dim progress = DRAVOLIOMotionSystem.ClampProgress(_kanbanDragProgress)
            ' The ring starts 2 px outside the column and shrinks onto its edge: at DPI 1 and
            ' progress 0.5 it sits 1 px outside.
            Dim inset = (1.0F - progress) * 2.0F * dpi
            Dim bounds = PixelSnap.SnapRect(
                New SKRect(visibleRect.Left - inset, visibleRect.Top - inset, visibleRect.Right + inset, visibleRect.Bottom + inset),
                dpi)
            ' The ring fades from alpha 48 to 0 as progress goes to 1, and drawing stops once the
            ' alpha rounds to 0.
            Dim alpha = ResolveFadingAlpha(48, progress)
            If alpha = 0 Then Return

            Dim radius = Math.Max(8.0F * dpi, plan.ColumnRadiusPx)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.5F * dpi),
                .Color = accent.WithAlpha(alpha),
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(bounds, radius, radius, paint)
            End Using
        End Sub

        Private Sub DrawKanbanDropFeedbackOverlay(canvas As SKCanvas,
                                                  plan As DRAVOLIOKanbanBoardLayoutPlan,
                                                  accent As SKColor)
            If canvas Is Nothing OrElse plan Is Nothing OrElse Not IsKanbanDropFeedbackMotionActive() Then Return

            Dim visibleRect = ResolveKanbanVisibleCardRect(_kanbanDropColumnIndex, _kanbanDropCardIndex)
            If visibleRect.Width <= 1.0F OrElse visibleRect.Height <= 1.0F Then Return

            Dim dpi = Math.Max(0.64F, plan.Dpi)
            Dim progress = DRAVOLIOMotionSystem.ClampProgress(_kanbanDropProgress)
            ' The drop highlight starts 3 px larger than the card and contracts onto it while
            ' fading from alpha 88.
            Dim inset = (1.0F - progress) * 3.0F * dpi
            Dim bounds = PixelSnap.SnapRect(
                New SKRect(visibleRect.Left - inset, visibleRect.Top - inset, visibleRect.Right + inset, visibleRect.Bottom + inset),
                dpi)
            Dim alpha = ResolveFadingAlpha(88, progress)
            If alpha = 0 Then Return

            Dim radius = Math.Max(6.0F * dpi, plan.CardRadiusPx)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(alpha),
                .BlendMode = SKBlendMode.SrcOver
            }
                canvas.DrawRoundRect(bounds, radius, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Finds a card's rectangle from the last paint by linear search; Empty means the card was
        ''' not painted, and callers treat that as nothing to draw.
        ''' </summary>
        Private Function ResolveKanbanVisibleCardRect(columnIndex As Integer, cardIndex As Integer) As SKRect
            If columnIndex < 0 OrElse cardIndex < 0 Then Return SKRect.Empty
            For Each hit In _cardHitRects
                If hit IsNot Nothing AndAlso hit.ColumnIndex = columnIndex AndAlso hit.CardIndex = cardIndex Then
                    Return hit.Rect
                End If
            Next
            Return SKRect.Empty
        End Function

        Private Function ResolveKanbanVisibleColumnRect(columnIndex As Integer) As SKRect
            If columnIndex < 0 Then Return SKRect.Empty
            ' Maps a column index to its slot relative to _leftColumnIndex, returning Empty for
            ' columns outside the painted window.
            Dim visibleSlot = columnIndex - _leftColumnIndex
            If visibleSlot < 0 OrElse visibleSlot >= _columnRects.Count Then Return SKRect.Empty
            Return _columnRects(visibleSlot)
        End Function

        ''' <summary>
        ''' Scales the base alpha by the remaining progress: base 88 at progress 0.25 gives CInt(66)
        ''' = 66, and at progress 1 gives 0.
        ''' </summary>
        Private Shared Function ResolveFadingAlpha(baseAlpha As Byte, progress As Single) As Byte
            Dim clampedProgress = DRAVOLIOMotionSystem.ClampProgress(progress)
            Dim alpha = CInt(baseAlpha * (1.0F - clampedProgress))
            If alpha <= 0 Then Return 0
            If alpha >= 255 Then Return 255
            Return CByte(alpha)
        End Function

        ''' <summary>
        ''' Interpolates each edge separately: from (0,0,100,50) to (100,0,200,50) at t 0.25 gives
        ''' (25,0,125,50).
        ''' </summary>
        Private Shared Function LerpRect(fromRect As SKRect, toRect As SKRect, progress As Single) As SKRect
            Dim t = DRAVOLIOMotionSystem.ClampProgress(progress)
            Return New SKRect(
                fromRect.Left + (toRect.Left - fromRect.Left) * t,
                fromRect.Top + (toRect.Top - fromRect.Top) * t,
                fromRect.Right + (toRect.Right - fromRect.Right) * t,
                fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * t)
        End Function

        ''' <summary>
        ''' Stops all three runners and unsubscribes from the items source, so no callback reaches a
        ''' disposed control.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                StopKanbanCardSelectionMotion(True)
                StopKanbanDragFeedbackMotion(True)
                StopKanbanDropFeedbackMotion(True)
                DetachKanbanSource()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Updates hover, and once a card is pressed it turns far enough movement into a drag,
        ''' tracks the target column and scrolls the hovered column near its edges.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim hit = HitTestCard(ptPx)
            ' A card hit supplies its column; otherwise the column is tested directly, and -1
            ' means the pointer is over neither.
            Dim columnIndex = If(hit IsNot Nothing, hit.ColumnIndex, HitTestColumn(ptPx))
            Dim cardIndex = If(hit IsNot Nothing, hit.CardIndex, -1)
            Dim needsRepaint = False

            ' Only a press that started on a card can become a drag; a press on empty column space
            ' never does.
            If _pressedCardIndex >= 0 AndAlso _pressedColumnIndex >= 0 AndAlso _hasPressedPoint Then
                If Not _draggingCard Then
                    Dim dx = ptPx.X - _pressedPointPx.X
                    Dim dy = ptPx.Y - _pressedPointPx.Y
                    ' The threshold is 6 px scaled by DPI, at least 3 px. At DPI 1.5 it is 9 px,
                    ' so a move of (6,6) gives 72 < 81 and no drag, while (7,6) gives 85 and
                    ' starts one.
                    Dim threshold = 6.0F * Math.Max(0.5F, _lastDpi)
                    _draggingCard = dx * dx + dy * dy >= threshold * threshold
                    needsRepaint = _draggingCard
                End If

                If _draggingCard Then
                    Dim previousTarget = _dragTargetColumnIndex
                    ' The target is updated only over a column, so moving across the gap between
                    ' columns keeps the previous target.
                    If columnIndex >= 0 Then _dragTargetColumnIndex = columnIndex
                    ' The feedback ring restarts only when the target column changes, not on every
                    ' move within it.
                    If _dragTargetColumnIndex >= 0 AndAlso _dragTargetColumnIndex <> previousTarget Then
                        StartKanbanDragFeedbackMotion(_dragTargetColumnIndex)
                        needsRepaint = True
                    End If
                    ' Each mouse-move event near a column's top or bottom edge scrolls it by one
                    ' card, so continued movement keeps scrolling.
                    If TryAutoScrollDragColumn(columnIndex, ptPx) Then needsRepaint = True
                End If
            End If

            ' Hover changes and drag updates share one repaint request.
            If columnIndex <> _hoverColumnIndex OrElse cardIndex <> _hoverCardIndex OrElse needsRepaint Then
                _hoverColumnIndex = columnIndex
                _hoverCardIndex = cardIndex
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Records the press for the left button only. A card press wins over a column press, and
        ''' both store the point for the drag threshold. The return value says whether the board
        ''' consumes the press.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim hit = HitTestCard(ptPx)
            If hit IsNot Nothing Then
                _pressedColumnIndex = hit.ColumnIndex
                _pressedCardIndex = hit.CardIndex
                _pressedPointPx = ptPx
                _hasPressedPoint = True
                InvalidateVisual()
                Return True
            End If

            Dim columnIndex = HitTestColumn(ptPx)
            If columnIndex >= 0 Then
                _pressedColumnIndex = columnIndex
                _pressedCardIndex = -1
                _pressedPointPx = ptPx
                _hasPressedPoint = True
                InvalidateVisual()
                Return True
            End If

            ' Presses inside the board padding that hit no column are consumed without changing
            ' state; presses outside the content area are passed on.
            Return _contentRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Finishes a press: a drag moves the card to the target column, a release on the pressed
        ''' card selects it, and a release on the pressed column's empty space selects that column's
        ''' first card.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            ' The press is captured and cleared first, so every return path below leaves no
            ' pressed state behind.
            Dim pressedColumn = _pressedColumnIndex
            Dim pressedCard = _pressedCardIndex
            _pressedColumnIndex = -1
            _pressedCardIndex = -1
            _hasPressedPoint = False
            _pressedPointPx = SKPoint.Empty

            Dim hit = HitTestCard(ptPx)
            Dim hitColumn = HitTestColumn(ptPx)
            ' A drag target recorded during the move beats whatever column lies under the release
            ' point.
            Dim targetColumn = If(_dragTargetColumnIndex >= 0, _dragTargetColumnIndex, hitColumn)
            Dim wasDragging = _draggingCard
            _draggingCard = False
            _dragTargetColumnIndex = -1
            If wasDragging Then StopKanbanDragFeedbackMotion(True)

            If wasDragging AndAlso pressedCard >= 0 AndAlso pressedColumn >= 0 AndAlso targetColumn >= 0 AndAlso targetColumn < _columns.Count Then
                Dim sourceColumn = If(pressedColumn >= 0 AndAlso pressedColumn < _columns.Count, _columns(pressedColumn), Nothing)
                If sourceColumn IsNot Nothing AndAlso pressedCard >= 0 AndAlso pressedCard < sourceColumn.Cards.Count Then
                    ' Dropping on a card inserts at that card's index; anywhere else in the column
                    ' appends. In the same column, [A,B,C] with A dropped on B gives [B,A,C],
                    ' because the insert happens after A is removed.
                    Dim targetIndex = If(hit IsNot Nothing AndAlso hit.ColumnIndex = targetColumn, hit.CardIndex, _columns(targetColumn).Cards.Count)
                    MoveCardToIndex(sourceColumn.Cards(pressedCard).Key, _columns(targetColumn).Key, targetIndex)
                    ' The release is consumed even when MoveCardToIndex rejects the move, so it
                    ' does not also count as a click.
                    Return True
                End If
            End If

            ' A click needs press and release on the same card, based on the hit rectangles from
            ' the last paint.
            If hit IsNot Nothing AndAlso hit.ColumnIndex = pressedColumn AndAlso hit.CardIndex = pressedCard Then
                SetSelection(hit.ColumnIndex, hit.CardIndex, True)
                Return True
            End If

            ' A click on a column's empty space selects its first card, or the column alone when
            ' it has no cards.
            If pressedCard < 0 AndAlso hitColumn >= 0 AndAlso hitColumn = pressedColumn Then
                SetSelection(hitColumn, If(_columns(hitColumn).Cards.Count > 0, 0, -1), True)
                Return True
            End If

            ' Any other release after a press in a column is consumed and only repaints to clear
            ' the pressed look.
            If pressedColumn >= 0 Then
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Leaving the control drops hover, press and any drag without moving a card.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
        End Sub

        ''' <summary>
        ''' Losing focus cancels press and drag like ResetPointerState, but keeps the hover indices.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            _pressedColumnIndex = -1
            _pressedCardIndex = -1
            _dragTargetColumnIndex = -1
            _draggingCard = False
            _hasPressedPoint = False
            _pressedPointPx = SKPoint.Empty
            StopKanbanDragFeedbackMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Wheel input is claimed only over a painted column inside the board rectangle of a
        ''' visible, enabled control.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            Return Visible AndAlso Enabled AndAlso _boardRect.Contains(ptPx.X, ptPx.Y) AndAlso Not (ResolveWheelColumnIndex(ptPx) < 0)
        End Function

        ''' <summary>
        ''' Returns False when the column cannot scroll further in that direction, so the wheel can
        ''' go to an enclosing scroller instead.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False

            Dim columnIndex = ResolveWheelColumnIndex(ptPx)
            Return CanScrollColumnByWheel(columnIndex, delta)
        End Function

        ''' <summary>
        ''' Scrolls the column under the pointer by one card per wheel event: a negative delta moves
        ''' down and a positive delta moves up.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            Dim columnIndex = ResolveWheelColumnIndex(ptPx)
            If Not CanScrollColumnByWheel(columnIndex, delta) Then Return

            Dim column = _columns(columnIndex)
            Dim previousTop = column.TopCardIndex
            If delta < 0 Then
                ' The lower limit follows the plan's visible capacity, or 5 before the first
                ' paint: 8 cards with capacity 5 stop at TopCardIndex 3.
                column.TopCardIndex = Math.Min(ResolveColumnMaxTopForCapacity(column, If(_lastLayoutPlan Is Nothing, 5, _lastLayoutPlan.MaxVisibleCardsPerColumn)), column.TopCardIndex + 1)
            ElseIf delta > 0 Then
                column.TopCardIndex = Math.Max(0, column.TopCardIndex - 1)
            End If

            If previousTop <> column.TopCardIndex Then InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Handles arrow keys, Home and End. Every handled key returns True even when the selection
        ''' cannot move, so focus navigation does not take those keys.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If Not Enabled OrElse _columns.Count = 0 Then Return False

            NormalizeSelection()
            Select Case keyCode
                Case Keys.Left
                    ' In right-to-left mode Left moves to the next column and Right to the
                    ' previous, matching the mirrored columns.
                    MoveSelectionToColumn(If(DRAVOLIOKanbanBoardPolicy.ResolveRightToLeft(), 1, -1))
                    Return True
                Case Keys.Right
                    MoveSelectionToColumn(If(DRAVOLIOKanbanBoardPolicy.ResolveRightToLeft(), -1, 1))
                    Return True
                Case Keys.Up
                    ' Ctrl+Up and Ctrl+Down reorder the selected card. If MoveSelectedCardBy
                    ' returns False, the key moves the selection instead.
                    If (Control.ModifierKeys And Keys.Control) = Keys.Control AndAlso MoveSelectedCardBy(-1) Then Return True
                    MoveSelectionWithinColumn(-1)
                    Return True
                Case Keys.Down
                    If (Control.ModifierKeys And Keys.Control) = Keys.Control AndAlso MoveSelectedCardBy(1) Then Return True
                    MoveSelectionWithinColumn(1)
                    Return True
                Case Keys.Home
                    ' Home selects the first column and its first card; End selects the last
                    ' column and its last card.
                    SetSelection(0, If(_columns(0).Cards.Count > 0, 0, -1), True)
                    Return True
                Case Keys.End
                    Dim lastColumn = _columns.Count - 1
                    SetSelection(lastColumn, If(_columns(lastColumn).Cards.Count > 0, _columns(lastColumn).Cards.Count - 1, -1), True)
                    Return True
            End Select

            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(ArchitectureContract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(ArchitectureContract, Visible, Enabled, False)
        End Function

        ''' <summary>
        ''' Validates a proposed move and describes it without changing the board. The result is
        ''' never Nothing: invalid input yields a snapshot marked not legal with a message. A legal
        ''' one carries the source and target column keys and the clamped insert index.
        ''' </summary>
        Friend Function CreateDropRuleSnapshot(cardKey As String, targetColumnKey As String, targetCardIndex As Integer) As DRAVOLIOKanbanBoardDropRuleSnapshot
            Dim normalizedCardKey = (If(cardKey, String.Empty)).Trim()
            Dim normalizedColumnKey = (If(targetColumnKey, String.Empty)).Trim()

            If normalizedCardKey.Length = 0 Then
                Return New DRAVOLIOKanbanBoardDropRuleSnapshot(normalizedCardKey, String.Empty, normalizedColumnKey, targetCardIndex, 0, False, False, HasKanbanSource, "Card key is required.")
            End If

            If normalizedColumnKey.Length = 0 Then
                Return New DRAVOLIOKanbanBoardDropRuleSnapshot(normalizedCardKey, String.Empty, normalizedColumnKey, targetCardIndex, 0, False, False, HasKanbanSource, "Target column key is required.")
            End If

            Dim location = FindCardLocation(normalizedCardKey)
            If location Is Nothing OrElse location.Item1 < 0 OrElse location.Item1 >= _columns.Count Then
                Return New DRAVOLIOKanbanBoardDropRuleSnapshot(normalizedCardKey, String.Empty, normalizedColumnKey, targetCardIndex, 0, False, False, HasKanbanSource, "Card was not found in the board projection.")
            End If

            Dim sourceColumn = _columns(location.Item1)
            If sourceColumn Is Nothing OrElse location.Item2 < 0 OrElse location.Item2 >= sourceColumn.Cards.Count Then
                Return New DRAVOLIOKanbanBoardDropRuleSnapshot(normalizedCardKey, String.Empty, normalizedColumnKey, targetCardIndex, 0, False, False, HasKanbanSource, "Card location is not valid for the current board projection.")
            End If

            Dim targetColumn = FindColumn(normalizedColumnKey)
            If targetColumn Is Nothing Then
                Return New DRAVOLIOKanbanBoardDropRuleSnapshot(normalizedCardKey, sourceColumn.Key, normalizedColumnKey, targetCardIndex, 0, False, False, HasKanbanSource, "Target column was not found in the board projection.")
            End If

            ' Negative requests become 0 and requests beyond the end become Count, so any legal
            ' column accepts any index.
            Dim resolvedIndex = ResolveInsertCardIndex(targetColumn, Math.Max(0, targetCardIndex))
            ' A move is a no-op when the card would land where it already is: card 1 in column 0,
            ' targeting column 0 at index 1.
            Dim isNoOp = ResolveColumnIndex(targetColumn) = location.Item1 AndAlso resolvedIndex = location.Item2
            ' The flag passed after isNoOp is HasKanbanSource, forced to False for a no-op move.
            Return New DRAVOLIOKanbanBoardDropRuleSnapshot(normalizedCardKey, sourceColumn.Key, targetColumn.Key, targetCardIndex, resolvedIndex, True, isNoOp, HasKanbanSource AndAlso Not isNoOp, String.Empty)
        End Function

        ''' <summary>
        ''' Same rules as MoveCardToIndex without performing the move.
        ''' </summary>
        Friend Function CanDropCard(cardKey As String, targetColumnKey As String, targetCardIndex As Integer) As Boolean
            Dim snapshot = CreateDropRuleSnapshot(cardKey, targetColumnKey, targetCardIndex)
            Return snapshot IsNot Nothing AndAlso snapshot.IsLegalTarget
        End Function

        ''' <summary>
        ''' Moves to a neighbouring column and keeps the card row where possible: row 4 with a
        ''' target of 2 cards selects row 1, and an empty target selects no card.
        ''' </summary>
        Private Sub MoveSelectionToColumn(delta As Integer)
            Dim targetColumnIndex = DRAVOLIOKanbanBoardPolicy.ClampIndex(_selectedColumnIndex + delta, _columns.Count)
            If targetColumnIndex < 0 Then Return

            Dim targetCardIndex = -1
            If _columns(targetColumnIndex).Cards.Count > 0 Then
                targetCardIndex = Math.Min(Math.Max(0, _selectedCardIndex), _columns(targetColumnIndex).Cards.Count - 1)
            End If
            SetSelection(targetColumnIndex, targetCardIndex, True)
        End Sub

        ''' <summary>
        ''' Moves within the selected column; with no card selected the move starts from row 0, so
        ''' Down selects row 1 when it exists.
        ''' </summary>
        Private Sub MoveSelectionWithinColumn(delta As Integer)
            If _selectedColumnIndex < 0 OrElse _selectedColumnIndex >= _columns.Count Then Return

            Dim column = _columns(_selectedColumnIndex)
            If column.Cards.Count = 0 Then Return

            Dim currentIndex = If(_selectedCardIndex < 0, 0, _selectedCardIndex)
            SetSelection(_selectedColumnIndex, DRAVOLIOKanbanBoardPolicy.ClampIndex(currentIndex + delta, column.Cards.Count), True)
        End Sub

        ''' <summary>
        ''' Applies a selection after clamping both indices to the board, starts the slide animation
        ''' if anything changed, and raises SelectedCardChanged only when asked and only on a
        ''' change.
        ''' </summary>
        Private Sub SetSelection(columnIndex As Integer, cardIndex As Integer, shouldRaiseEvent As Boolean)
            Dim previousColumnIndex = _selectedColumnIndex
            Dim previousCardIndex = _selectedCardIndex
            Dim nextColumnIndex = DRAVOLIOKanbanBoardPolicy.ClampIndex(columnIndex, _columns.Count)
            Dim nextCardIndex = -1
            If nextColumnIndex >= 0 Then
                nextCardIndex = DRAVOLIOKanbanBoardPolicy.ClampIndex(cardIndex, _columns(nextColumnIndex).Cards.Count)
            End If

            ' The change test uses the clamped values, so requesting an out-of-range card that
            ' clamps to the current one raises nothing.
            Dim changed = _selectedColumnIndex <> nextColumnIndex OrElse _selectedCardIndex <> nextCardIndex
            _selectedColumnIndex = nextColumnIndex
            _selectedCardIndex = nextCardIndex
            NormalizeSelection()
            If changed Then
                StartKanbanCardSelectionMotion(previousColumnIndex, previousCardIndex, _selectedColumnIndex, _selectedCardIndex)
            End If
            InvalidateVisual()
            If changed AndAlso shouldRaiseEvent Then
                RaiseSelectedCardChangedSafe()
            End If
        End Sub

        ''' <summary>
        ''' Clamps the selection to the current columns and cards, then adjusts the selected
        ''' column's TopCardIndex and the window start so the selection is in view. It uses the last
        ''' layout plan when there is one and the policy defaults before the first paint.
        ''' </summary>
        Private Sub NormalizeSelection()
            _selectedColumnIndex = DRAVOLIOKanbanBoardPolicy.ClampIndex(_selectedColumnIndex, _columns.Count)
            If _selectedColumnIndex >= 0 Then
                Dim column = _columns(_selectedColumnIndex)
                _selectedCardIndex = DRAVOLIOKanbanBoardPolicy.ClampIndex(_selectedCardIndex, column.Cards.Count)
                If _lastLayoutPlan IsNot Nothing Then
                    column.TopCardIndex = _lastLayoutPlan.EnsureVisibleCardIndex(_selectedCardIndex, column.TopCardIndex, column.Cards.Count)
                Else
                    column.TopCardIndex = DRAVOLIOKanbanBoardPolicy.EnsureVisibleCardIndex(_selectedCardIndex, column.TopCardIndex, column.Cards.Count)
                End If
            Else
                ' With no columns there can be no selected card.
                _selectedCardIndex = -1
            End If

            If _lastLayoutPlan IsNot Nothing Then
                _leftColumnIndex = _lastLayoutPlan.EnsureVisibleColumnIndex(_selectedColumnIndex, _leftColumnIndex, _columns.Count)
                Return
            End If
            _leftColumnIndex = DRAVOLIOKanbanBoardPolicy.EnsureVisibleColumnIndex(_selectedColumnIndex, _leftColumnIndex, _columns.Count)
        End Sub

        Private Function GetSelectedColumn() As KanbanColumnState
            If _selectedColumnIndex < 0 OrElse _selectedColumnIndex >= _columns.Count Then Return Nothing
            Return _columns(_selectedColumnIndex)
        End Function

        Private Function GetSelectedCard() As KanbanCardState
            Dim column = GetSelectedColumn()
            If column Is Nothing Then Return Nothing
            If _selectedCardIndex < 0 OrElse _selectedCardIndex >= column.Cards.Count Then Return Nothing
            Return column.Cards(_selectedCardIndex)
        End Function

        ''' <summary>
        ''' A column scrolls by wheel only when it has more cards than fit. The maximum top follows
        ''' the painted plan, or the fixed 5-card rule before any paint, so 6 cards with capacity 5
        ''' allow TopCardIndex 0 to 1.
        ''' </summary>
        Private Function CanScrollColumnByWheel(columnIndex As Integer, delta As Integer) As Boolean
            If columnIndex < 0 OrElse columnIndex >= _columns.Count OrElse delta = 0 Then Return False

            Dim column = _columns(columnIndex)
            Dim visibleCapacity = If(_lastLayoutPlan Is Nothing, 5, _lastLayoutPlan.MaxVisibleCardsPerColumn)
            If column Is Nothing OrElse column.Cards.Count <= visibleCapacity Then Return False

            Dim maxTop = If(_lastLayoutPlan Is Nothing, ResolveColumnMaxTop(column), Math.Max(0, column.Cards.Count - _lastLayoutPlan.MaxVisibleCardsPerColumn))
            If delta < 0 Then Return column.TopCardIndex < maxTop
            If delta > 0 Then Return column.TopCardIndex > 0
            Return False
        End Function

        Private Function ResolveWheelColumnIndex(ptPx As SKPoint) As Integer
            Dim columnIndex = HitTestColumn(ptPx)
            If columnIndex >= 0 Then Return columnIndex
            Return -1
        End Function

        Private Function HitTestColumn(pt As SKPoint) As Integer
            If _columns.Count = 0 Then Return -1
            ' Rejects at once when no column would be visible from _leftColumnIndex; the check
            ' uses 4 as the capacity before the first paint.
            If Math.Min(If(_lastLayoutPlan Is Nothing, 4, _lastLayoutPlan.MaxVisibleColumns), _columns.Count - _leftColumnIndex) <= 0 Then Return -1

            For slot = 0 To _columnRects.Count - 1
                ' Slots map back to columns by offset from _leftColumnIndex, which holds in
                ' right-to-left mode because _columnRects keeps column order.
                If _columnRects(slot).Contains(pt.X, pt.Y) Then Return _leftColumnIndex + slot
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Returns the first painted card containing the point; card rectangles in one column do
        ''' not overlap, so order does not matter in practice.
        ''' </summary>
        Private Function HitTestCard(pt As SKPoint) As KanbanCardHit
            For Each hit In _cardHitRects
                If hit.Rect.Contains(pt.X, pt.Y) Then Return hit
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns early when nothing is set, so repeated leave or cancel events cause no repaint.
        ''' </summary>
        Private Sub ResetPointerState()
            If _hoverColumnIndex < 0 AndAlso _hoverCardIndex < 0 AndAlso _pressedColumnIndex < 0 AndAlso _pressedCardIndex < 0 AndAlso _dragTargetColumnIndex < 0 AndAlso Not _draggingCard AndAlso Not _hasPressedPoint Then Return

            _hoverColumnIndex = -1
            _hoverCardIndex = -1
            _pressedColumnIndex = -1
            _pressedCardIndex = -1
            _dragTargetColumnIndex = -1
            _draggingCard = False
            _hasPressedPoint = False
            _pressedPointPx = SKPoint.Empty
            StopKanbanDragFeedbackMotion(True)
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Scrolls a column by one card when the dragged pointer is within 22 px scaled by DPI of
        ''' its top or bottom edge, 44 px at DPI 2. Returns True only if TopCardIndex changed, so
        ''' OnMouseMove repaints only then.
        ''' </summary>
        Private Function TryAutoScrollDragColumn(columnIndex As Integer, ptPx As SKPoint) As Boolean
            If columnIndex < 0 OrElse columnIndex >= _columns.Count Then Return False

            Dim visibleSlot = columnIndex - _leftColumnIndex
            If visibleSlot < 0 OrElse visibleSlot >= _columnRects.Count Then Return False

            Dim column = _columns(columnIndex)
            If column Is Nothing Then Return False

            Dim columnRect = _columnRects(visibleSlot)
            Dim edge = 22.0F * Math.Max(0.5F, _lastDpi)
            Dim previousTop = column.TopCardIndex
            If ptPx.Y <= columnRect.Top + edge Then
                column.TopCardIndex = Math.Max(0, column.TopCardIndex - 1)
            ElseIf ptPx.Y >= columnRect.Bottom - edge Then
                ' The lower limit uses the fixed 5-card capacity, not the painted plan's
                ' MaxVisibleCardsPerColumn.
                column.TopCardIndex = Math.Min(ResolveColumnMaxTop(column), column.TopCardIndex + 1)
            End If

            Return previousTop <> column.TopCardIndex
        End Function

        ''' <summary>
        ''' Shrinks a rectangle by the same amount on all four sides; a large inset can produce a
        ''' negative size, which callers check before drawing.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
            Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
        End Function

        ''' <summary>
        ''' A failing subscriber is reported through the silencer and swallowed, so the board change
        ''' that already happened is not interrupted. The other two raise helpers work the same way.
        ''' </summary>
        Private Sub RaiseBoardChangedSafe()
            Try
                RaiseEvent BoardChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOKanbanBoard) & ".BoardChanged", NameOf(RaiseBoardChangedSafe))
            End Try
        End Sub

        Private Sub RaiseSelectedCardChangedSafe()
            Try
                RaiseEvent SelectedCardChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOKanbanBoard) & ".SelectedCardChanged", NameOf(RaiseSelectedCardChangedSafe))
            End Try
        End Sub

        Private Sub RaiseCardMovedSafe()
            Try
                RaiseEvent CardMoved(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOKanbanBoard) & ".CardMoved", NameOf(RaiseCardMovedSafe))
            End Try
        End Sub

        ''' <summary>
        ''' A source counts only when the items source and a valid definition are both present;
        ''' ClearKanbanSourceLinkForManualMutation clears both together.
        ''' </summary>
        Friend ReadOnly Property HasKanbanSource As Boolean
            Get
                Return _kanbanItemsSource IsNot Nothing AndAlso _kanbanSourceDefinition IsNot Nothing AndAlso _kanbanSourceDefinition.IsValid
            End Get
        End Property

        Friend ReadOnly Property KanbanSourceRevision As Integer
            Get
                Return _kanbanSourceRevision
            End Get
        End Property

        ''' <summary>
        ''' Binds the board to an items source and projects it at once. Invalid arguments clear any
        ''' existing link instead of binding.
        ''' </summary>
        Friend Function SetKanbanSource(source As IMASItemsSource, definition As DRAVOLIOKanbanSourceDefinition, Optional reason As String = "") As DRAVOLIOKanbanBoard
            If source Is Nothing OrElse definition Is Nothing OrElse Not definition.IsValid Then Return ClearKanbanSource(reason)

            ' The old source's Changed handler is removed before the new one is added, so only one
            ' source can rebuild the board.
            DetachKanbanSource()
            _kanbanItemsSource = source
            _kanbanSourceDefinition = definition
            AddHandler _kanbanItemsSource.Changed, AddressOf OnKanbanSourceChanged
            ' The fallback name is used only when reason is Nothing; the default empty string is
            ' passed through as is.
            RebuildKanbanFromSource(If(reason, NameOf(DRAVOLIOKanbanBoard) & ".SetKanbanSource"))
            Return Me
        End Function

        ''' <summary>
        ''' Drops the source link and revision but keeps the projected columns and cards, which then
        ''' behave as manual content.
        ''' </summary>
        Friend Function ClearKanbanSource(Optional reason As String = "") As DRAVOLIOKanbanBoard
            If _kanbanItemsSource Is Nothing AndAlso _kanbanSourceDefinition Is Nothing Then Return Me

            DetachKanbanSource()
            _kanbanSourceDefinition = Nothing
            _kanbanSourceRevision = -1
            InvalidateVisual()
            RaiseBoardChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Lists every card key, column by column, top to bottom, ignoring the painted window.
        ''' </summary>
        Friend Function GetProjectedCardKeys() As IReadOnlyList(Of String)
            Dim list As New List(Of String)()
            For Each column In _columns
                If column Is Nothing Then Continue For
                For Each card In column.Cards
                    If card IsNot Nothing Then list.Add(card.Key)
                Next
            Next
            Return New ReadOnlyCollection(Of String)(list)
        End Function

        Private Sub OnKanbanSourceChanged(sender As Object, e As DRAVOLIOItemsSourceChangedEventArgs)
            ' Changes from any object other than the current source are ignored, guarding against
            ' a previously bound source.
            If Not ReferenceEquals(sender, _kanbanItemsSource) Then Return

            Dim reason = NameOf(DRAVOLIOKanbanBoard) & ".KanbanSourceChanged"
            If e IsNot Nothing AndAlso e.Change IsNot Nothing AndAlso e.Change.Reason.Length > 0 Then
                reason = e.Change.Reason
            End If
            RebuildKanbanFromSource(reason)
        End Sub

        ''' <summary>
        ''' Rebuilds the columns and cards from a fresh source snapshot using the definition's field
        ''' names, then swaps them in through ReplaceKanbanProjection. Without a usable source the
        ''' board becomes empty.
        ''' </summary>
        Private Sub RebuildKanbanFromSource(reason As String)
            If _kanbanItemsSource Is Nothing OrElse _kanbanSourceDefinition Is Nothing OrElse Not _kanbanSourceDefinition.IsValid Then
                ReplaceKanbanProjection(New List(Of KanbanColumnState)(), -1, reason)
                Return
            End If

            Dim snapshot As DRAVOLIOItemsSourceSnapshot = Nothing
            ' A failing Snapshot call is swallowed for diagnostics only; the board is then emptied
            ' but still records the source's current revision.
            Try
                snapshot = _kanbanItemsSource.Snapshot()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOKanbanBoard) & ".KanbanSourceSnapshot", NameOf(RebuildKanbanFromSource))
            End Try

            If snapshot Is Nothing Then
                ReplaceKanbanProjection(New List(Of KanbanColumnState)(), _kanbanItemsSource.Revision, reason)
                Return
            End If

            Dim columns As New List(Of KanbanColumnState)()
            Dim columnsByKey As New Dictionary(Of String, KanbanColumnState)(StringComparer.OrdinalIgnoreCase)
            Dim usedCardKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim projectedCardCount = 0

            For itemIndex = 0 To snapshot.Items.Count - 1
                ' At most 10,000 cards are projected, far above the 256 limit of AddCard and
                ' RestoreBoardSnapshot.
                If projectedCardCount >= 10000 Then Exit For

                Dim sourceItem = snapshot.Items(itemIndex)
                If sourceItem Is Nothing Then Continue For

                Dim columnValue As Object = Nothing
                Dim titleValue As Object = Nothing
                ' Items lacking either a column key or a card title field are skipped rather than
                ' placed in a default column.
                If Not TryResolveKanbanField(sourceItem.Item, _kanbanSourceDefinition.ColumnKeyField, columnValue) OrElse
                   Not TryResolveKanbanField(sourceItem.Item, _kanbanSourceDefinition.CardTitleField, titleValue) Then Continue For

                ' Columns are created in the order their keys first appear among the items, and
                ' blank keys get a fallback numbered by columns.Count + 1.
                Dim columnKey = DRAVOLIOKanbanBoardPolicy.NormalizeKey(Convert.ToString(columnValue, CultureInfo.CurrentCulture), "column", columns.Count + 1)
                If columnKey.Length = 0 Then Continue For

                Dim column As KanbanColumnState = Nothing
                If Not columnsByKey.TryGetValue(columnKey, column) Then
                    ' Once 12 columns exist, items for any new column key are dropped; items for
                    ' existing columns are still added.
                    If columns.Count >= 12 Then Continue For

                    Dim columnTitleValue As Object = Nothing
                    Dim columnTitle = String.Empty
                    If _kanbanSourceDefinition.ColumnTitleField.Length > 0 AndAlso TryResolveKanbanField(sourceItem.Item, _kanbanSourceDefinition.ColumnTitleField, columnTitleValue) Then
                        columnTitle = Convert.ToString(columnTitleValue, CultureInfo.CurrentCulture)
                    End If
                    ' Without a usable column title field, the column key is used as the title.
                    If columnTitle Is Nothing OrElse columnTitle.Trim().Length = 0 Then columnTitle = columnKey

                    column = New KanbanColumnState(columnKey, DRAVOLIOKanbanBoardPolicy.NormalizeColumnTitle(columnTitle))
                    columns.Add(column)
                    columnsByKey.Add(column.Key, column)
                End If

                Dim cardKeyValue As Object = Nothing
                Dim rawCardKey = String.Empty
                If _kanbanSourceDefinition.CardKeyField.Length > 0 AndAlso TryResolveKanbanField(sourceItem.Item, _kanbanSourceDefinition.CardKeyField, cardKeyValue) Then
                    rawCardKey = Convert.ToString(cardKeyValue, CultureInfo.CurrentCulture)
                End If
                ' A blank card key falls back to the item's stable key from the snapshot.
                If rawCardKey Is Nothing OrElse rawCardKey.Trim().Length = 0 Then rawCardKey = sourceItem.StableKey

                ' Duplicate card keys get numeric suffixes through the shared used-key set, so two
                ' items keyed "task" become "task" and "task-2".
                Dim cardKey = ResolveUniqueKanbanKey(rawCardKey, "card", projectedCardCount + 1, usedCardKeys)
                Dim detailValue As Object = Nothing
                Dim badgeValue As Object = Nothing
                Dim detail = String.Empty
                Dim badgeText = String.Empty
                If _kanbanSourceDefinition.CardDetailField.Length > 0 AndAlso TryResolveKanbanField(sourceItem.Item, _kanbanSourceDefinition.CardDetailField, detailValue) Then
                    detail = Convert.ToString(detailValue, CultureInfo.CurrentCulture)
                End If
                If _kanbanSourceDefinition.BadgeTextField.Length > 0 AndAlso TryResolveKanbanField(sourceItem.Item, _kanbanSourceDefinition.BadgeTextField, badgeValue) Then
                    badgeText = Convert.ToString(badgeValue, CultureInfo.CurrentCulture)
                End If

                column.Cards.Add(New KanbanCardState(cardKey,
                                                     DRAVOLIOKanbanBoardPolicy.NormalizeCardTitle(Convert.ToString(titleValue, CultureInfo.CurrentCulture)),
                                                     DRAVOLIOKanbanBoardPolicy.NormalizeCardDetail(detail),
                                                     DRAVOLIOKanbanBoardPolicy.NormalizeBadgeText(badgeText)))
                projectedCardCount += 1
            Next

            ReplaceKanbanProjection(columns, snapshot.Revision, reason)
        End Sub

        ''' <summary>
        ''' Swaps in new columns in one step. The per-column scroll, the left index and the
        ''' selection are carried over by key, then all maps are rebuilt and BoardChanged and
        ''' SelectedCardChanged are raised.
        ''' </summary>
        Private Sub ReplaceKanbanProjection(columns As List(Of KanbanColumnState), revision As Integer, reason As String)
            ' A nested call, such as one started from a BoardChanged subscriber during this
            ' projection, is ignored.
            If _isProjectingKanbanSource Then Return

            _isProjectingKanbanSource = True
            Try
                ' Selection and scroll are captured by key before the lists are cleared, since
                ' indices from the old board mean nothing afterwards.
                Dim previousCardKey = SelectedCardKey
                Dim previousColumnKey = SelectedColumnKey
                Dim previousLeftColumnIndex = _leftColumnIndex
                Dim previousTopByKey As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
                For Each existing In _columns
                    If existing IsNot Nothing AndAlso Not previousTopByKey.ContainsKey(existing.Key) Then
                        previousTopByKey.Add(existing.Key, existing.TopCardIndex)
                    End If
                Next

                _columns.Clear()
                _columnLookup.Clear()
                _columnIndexByKey.Clear()
                _cardLocationByKey.Clear()
                _cardCount = 0
                _selectedColumnIndex = -1
                _selectedCardIndex = -1

                If columns IsNot Nothing Then
                    For Each column In columns
                        ' Duplicate keys and columns past the twelfth are dropped here too,
                        ' because callers other than RebuildKanbanFromSource could pass such
                        ' lists.
                        If column Is Nothing OrElse _columnLookup.ContainsKey(column.Key) Then Continue For
                        If _columns.Count >= 12 Then Exit For

                        Dim previousTop = 0
                        If previousTopByKey.TryGetValue(column.Key, previousTop) Then
                            ' A column that existed before keeps its scroll position, clamped to
                            ' the fixed 5-card limit: a previous top of 6 with 8 cards becomes 3.
                            column.TopCardIndex = Math.Max(0, Math.Min(previousTop, ResolveColumnMaxTop(column)))
                        End If
                        _columnIndexByKey(column.Key) = _columns.Count
                        _columns.Add(column)
                        _columnLookup.Add(column.Key, column)
                        _cardCount += column.Cards.Count
                    Next
                End If

                ' Card locations are rebuilt in one pass after all columns are registered.
                For columnIndex = 0 To _columns.Count - 1
                    ReindexCardLocationsForColumn(columnIndex)
                Next

                _kanbanSourceRevision = revision
                ' The left index is kept but clamped so it names an existing column.
                _leftColumnIndex = Math.Max(0, Math.Min(previousLeftColumnIndex, Math.Max(0, _columns.Count - 1)))

                ' Reselection tries three levels: the same card key wherever it now lives, then
                ' the same column at its first card, then the first column.
                If previousCardKey.Length > 0 Then
                    Dim location = FindCardLocation(previousCardKey)
                    If location IsNot Nothing Then
                        _selectedColumnIndex = location.Item1
                        _selectedCardIndex = location.Item2
                    End If
                End If

                If _selectedColumnIndex < 0 AndAlso previousColumnKey.Length > 0 Then
                    Dim previousColumn = FindColumn(previousColumnKey)
                    Dim previousColumnIndex = ResolveColumnIndex(previousColumn)
                    If previousColumnIndex >= 0 Then
                        _selectedColumnIndex = previousColumnIndex
                        _selectedCardIndex = If(_columns(previousColumnIndex).Cards.Count > 0, 0, -1)
                    End If
                End If

                If _selectedColumnIndex < 0 AndAlso _columns.Count > 0 Then
                    _selectedColumnIndex = 0
                    _selectedCardIndex = If(_columns(0).Cards.Count > 0, 0, -1)
                End If

                NormalizeSelection()
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOKanbanBoard) & ".ReplaceKanbanProjection")
                InvalidateVisual()
                RaiseBoardChangedSafe()
                RaiseSelectedCardChangedSafe()
            Finally
                ' The guard is cleared in Finally, so an exception from a subscriber cannot leave
                ' projection blocked.
                _isProjectingKanbanSource = False
            End Try
        End Sub

        ''' <summary>
        ''' Unsubscribes and forgets the source but keeps the definition; callers decide whether to
        ''' clear it.
        ''' </summary>
        Private Sub DetachKanbanSource()
            If _kanbanItemsSource IsNot Nothing Then
                RemoveHandler _kanbanItemsSource.Changed, AddressOf OnKanbanSourceChanged
            End If
            _kanbanItemsSource = Nothing
        End Sub

        ''' <summary>
        ''' Turns the board into manual content before a structural edit. It does nothing while a
        ''' projection is running, so edits made by the projection itself keep the source.
        ''' </summary>
        Private Sub ClearKanbanSourceLinkForManualMutation()
            If _isProjectingKanbanSource OrElse _kanbanItemsSource Is Nothing Then Return

            DetachKanbanSource()
            _kanbanSourceDefinition = Nothing
            _kanbanSourceRevision = -1
        End Sub

        ''' <summary>
        ''' Normalizes a key and makes it unique within usedKeys by appending -2, -3 and so on.
        ''' Every returned key except the final fallback is added to the set.
        ''' </summary>
        Private Shared Function ResolveUniqueKanbanKey(rawKey As String, fallbackPrefix As String, index As Integer, usedKeys As HashSet(Of String)) As String
            Dim normalizedKey = DRAVOLIOKanbanBoardPolicy.NormalizeKey(rawKey, fallbackPrefix, index)
            If usedKeys Is Nothing Then Return normalizedKey

            If Not usedKeys.Contains(normalizedKey) Then
                usedKeys.Add(normalizedKey)
                Return normalizedKey
            End If

            Dim suffix = 2
            Dim stem = normalizedKey
            ' The stem is cut to 56 characters before the suffix is added, so a long key plus
            ' "-12345" stays short.
            If stem.Length > 56 Then stem = stem.Substring(0, 56)

            Do
                Dim candidate = stem & "-" & suffix.ToString(CultureInfo.InvariantCulture)
                If Not usedKeys.Contains(candidate) Then
                    usedKeys.Add(candidate)
                    Return candidate
                End If
                suffix += 1
            Loop While suffix < 100000

            ' After 99,999 taken suffixes, the prefix-based fallback is returned without being
            ' recorded in usedKeys.
            Return DRAVOLIOKanbanBoardPolicy.NormalizeKey(fallbackPrefix, fallbackPrefix, index)
        End Function

        Private Shared Function TryResolveKanbanField(item As Object, fieldName As String, ByRef value As Object) As Boolean
            ' value is reset first, so a False result always comes with Nothing.
            value = Nothing
            Dim normalizedName = (If(fieldName, String.Empty)).Trim()
            If item Is Nothing OrElse normalizedName.Length = 0 Then Return False

            ' Fields are looked up in this order: a DRAVOLIOKanbanSourceRecord, a generic string
            ' dictionary, a non-generic dictionary, a public instance property, then a public
            ' field. The first match wins, even when its value is null.
            Dim record = TryCast(item, DRAVOLIOKanbanSourceRecord)
            If record IsNot Nothing AndAlso record.TryGetField(normalizedName, value) Then Return True

            Dim genericDictionary = TryCast(item, IDictionary(Of String, Object))
            If genericDictionary IsNot Nothing AndAlso genericDictionary.TryGetValue(normalizedName, value) Then Return True

            Dim nonGenericDictionary = TryCast(item, IDictionary)
            If nonGenericDictionary IsNot Nothing AndAlso nonGenericDictionary.Contains(normalizedName) Then
                value = nonGenericDictionary(normalizedName)
                Return True
            End If

            Dim flags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public
            Dim itemType = item.GetType()
            Dim propertyMember = itemType.GetProperty(normalizedName, flags)
            ' Indexed properties are skipped, because they cannot be read without arguments.
            If propertyMember IsNot Nothing AndAlso propertyMember.GetIndexParameters().Length = 0 Then
                value = propertyMember.GetValue(item, Nothing)
                Return True
            End If

            Dim fieldMember = itemType.GetField(normalizedName, flags)
            If fieldMember IsNot Nothing Then
                value = fieldMember.GetValue(item)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Reports the same revision as KanbanSourceRevision.
        ''' </summary>
        Friend ReadOnly Property BoardProjectionRevision As Integer
            Get
                Return _kanbanSourceRevision
            End Get
        End Property

        ''' <summary>
        ''' Describes the window of columns and cards that the diagnostic capacities would realize,
        ''' starting from _leftColumnIndex and each column's TopCardIndex. It reads the stored
        ''' scroll state and does not change it.
        ''' </summary>
        Friend Function CreateBoardWindowSnapshot(Optional requestedColumnCapacity As Integer = 0, Optional requestedCardCapacityPerColumn As Integer = 0) As DRAVOLIOKanbanBoardWindowSnapshot
            Dim columnCapacity = ResolveDiagnosticColumnCapacity(requestedColumnCapacity)
            Dim cardCapacity = ResolveDiagnosticCardCapacity(requestedCardCapacityPerColumn)
            If _columns.Count <= 0 Then
                ' An empty board reports last column -1 and no realized keys.
                Return New DRAVOLIOKanbanBoardWindowSnapshot(0, -1, 0, 0, columnCapacity, cardCapacity, _kanbanSourceRevision, Array.Empty(Of String)())
            End If

            Dim firstColumn = Math.Max(0, Math.Min(_leftColumnIndex, _columns.Count - 1))
            Dim lastColumn = Math.Min(_columns.Count - 1, firstColumn + columnCapacity - 1)
            Dim realizedKeys As New List(Of String)()
            For columnIndex = firstColumn To lastColumn
                Dim column = _columns(columnIndex)
                If column Is Nothing Then Continue For

                ' The first realized card is clamped into range and capacity cards follow: 7
                ' cards, top 2 and capacity 5 realize cards 2 to 6.
                Dim firstCard = Math.Max(0, Math.Min(column.TopCardIndex, Math.Max(0, column.Cards.Count - 1)))
                Dim lastCard = Math.Min(column.Cards.Count - 1, firstCard + cardCapacity - 1)
                If lastCard >= firstCard Then
                    For cardIndex = firstCard To lastCard
                        Dim card = column.Cards(cardIndex)
                        If card IsNot Nothing Then realizedKeys.Add(card.Key)
                    Next
                End If
            Next

            Return New DRAVOLIOKanbanBoardWindowSnapshot(firstColumn, lastColumn, _columns.Count, _cardCount, columnCapacity, cardCapacity, _kanbanSourceRevision, realizedKeys)
        End Function

        Friend Function GetRealizedCardKeys(Optional requestedColumnCapacity As Integer = 0, Optional requestedCardCapacityPerColumn As Integer = 0) As IReadOnlyList(Of String)
            Return CreateBoardWindowSnapshot(requestedColumnCapacity, requestedCardCapacityPerColumn).RealizedCardKeys
        End Function

        ''' <summary>
        ''' True only when the board has at least the threshold of cards and the window stays within
        ''' the given column and per-column card limits. CoversPartialBoard must also hold.
        ''' </summary>
        Friend Function HasBoundedBoardWindow(totalCardThreshold As Integer, maxRealizedColumns As Integer, maxRealizedCardsPerColumn As Integer) As Boolean
            Dim snapshot = CreateBoardWindowSnapshot(maxRealizedColumns, maxRealizedCardsPerColumn)
            Return snapshot.TotalCards >= Math.Max(1, totalCardThreshold) AndAlso
                   snapshot.RealizedColumnCount <= Math.Max(1, maxRealizedColumns) AndAlso
                   snapshot.RealizedCardCount <= Math.Max(1, maxRealizedColumns) * Math.Max(1, maxRealizedCardsPerColumn) AndAlso
                   snapshot.CoversPartialBoard
        End Function

        Friend Function SetDiagnosticColumnViewportCapacity(capacity As Integer) As Boolean
            ' Capacity is clamped to 1 through 12, matching the column limit.
            Dim normalizedCapacity = Math.Max(1, Math.Min(Math.Max(1, capacity), 12))
            If _diagnosticColumnViewportCapacity = normalizedCapacity Then Return True

            _diagnosticColumnViewportCapacity = normalizedCapacity
            _leftColumnIndex = Math.Max(0, Math.Min(_leftColumnIndex, Math.Max(0, _columns.Count - 1)))
            InvalidateVisual()
            Return True
        End Function

        Friend Function SetDiagnosticCardViewportCapacity(capacity As Integer) As Boolean
            ' Capacity is clamped to 1 through 1000, and every column's scroll is clamped to the
            ' new limit.
            Dim normalizedCapacity = Math.Max(1, Math.Min(Math.Max(1, capacity), 1000))
            If _diagnosticCardViewportCapacityPerColumn = normalizedCapacity Then Return True

            _diagnosticCardViewportCapacityPerColumn = normalizedCapacity
            For Each column In _columns
                If column IsNot Nothing Then
                    column.TopCardIndex = Math.Max(0, Math.Min(column.TopCardIndex, ResolveColumnMaxTopForCapacity(column, normalizedCapacity)))
                End If
            Next
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Selects a card and scrolls the diagnostic window to it using the diagnostic capacities
        ''' rather than the painted plan. No selection animation runs, and SelectedCardChanged is
        ''' raised even if the card was already selected.
        ''' </summary>
        Friend Function EnsureCardVisible(cardKey As String) As Boolean
            Dim location = FindCardLocation(cardKey)
            If location Is Nothing Then Return False
            If location.Item1 < 0 OrElse location.Item1 >= _columns.Count Then Return False

            _selectedColumnIndex = location.Item1
            _selectedCardIndex = location.Item2

            Dim columnCapacity = ResolveDiagnosticColumnCapacity(0)
            Dim maxLeft = Math.Max(0, _columns.Count - columnCapacity)
            If _selectedColumnIndex < _leftColumnIndex Then
                _leftColumnIndex = Math.Max(0, _selectedColumnIndex)
            ElseIf _selectedColumnIndex >= _leftColumnIndex + columnCapacity Then
                _leftColumnIndex = Math.Max(0, Math.Min(maxLeft, _selectedColumnIndex - columnCapacity + 1))
            Else
                _leftColumnIndex = Math.Max(0, Math.Min(_leftColumnIndex, maxLeft))
            End If

            Dim column = _columns(_selectedColumnIndex)
            Dim cardCapacity = ResolveDiagnosticCardCapacity(0)
            Dim maxTop = ResolveColumnMaxTopForCapacity(column, cardCapacity)
            If _selectedCardIndex < column.TopCardIndex Then
                column.TopCardIndex = Math.Max(0, _selectedCardIndex)
            ElseIf _selectedCardIndex >= column.TopCardIndex + cardCapacity Then
                column.TopCardIndex = Math.Max(0, Math.Min(maxTop, _selectedCardIndex - cardCapacity + 1))
            Else
                column.TopCardIndex = Math.Max(0, Math.Min(column.TopCardIndex, maxTop))
            End If

            InvalidateVisual()
            RaiseSelectedCardChangedSafe()
            Return True
        End Function

        Private Function ResolveDiagnosticColumnCapacity(requestedCapacity As Integer) As Integer
            If requestedCapacity > 0 Then
                ' A requested capacity is limited to the column count, so asking for 10 on a
                ' 3-column board gives 3.
                Return Math.Max(1, Math.Min(requestedCapacity, Math.Max(1, _columns.Count)))
            End If
            Return Math.Max(1, Math.Min(_diagnosticColumnViewportCapacity, Math.Max(1, _columns.Count)))
        End Function

        Private Function ResolveDiagnosticCardCapacity(requestedCapacity As Integer) As Integer
            ' Card capacity is not limited to any column's size; ResolveColumnMaxTopForCapacity
            ' absorbs the excess.
            If requestedCapacity > 0 Then Return Math.Max(1, requestedCapacity)
            Return Math.Max(1, _diagnosticCardViewportCapacityPerColumn)
        End Function

        ''' <summary>
        ''' Last valid top for a given capacity, with capacity at least 1: 12 cards and capacity 4
        ''' give 8.
        ''' </summary>
        Private Shared Function ResolveColumnMaxTopForCapacity(column As KanbanColumnState, capacity As Integer) As Integer
            If column Is Nothing Then Return 0
            Return Math.Max(0, column.Cards.Count - Math.Max(1, capacity))
        End Function

        ''' <summary>
        ''' Copies keys, titles, per-column scroll, the selection keys and the left index into a
        ''' snapshot that RestoreBoardSnapshot accepts.
        ''' </summary>
        Public Function CreateBoardSnapshot() As DRAVOLIOKanbanBoardSnapshot
            Dim columns As New List(Of DRAVOLIOKanbanColumnSnapshot)()
            For Each column In _columns
                If column Is Nothing Then Continue For

                Dim cards As New List(Of DRAVOLIOKanbanCardSnapshot)()
                For Each card In column.Cards
                    If card IsNot Nothing Then
                        cards.Add(New DRAVOLIOKanbanCardSnapshot(card.Key, card.Title, card.Detail, card.BadgeText))
                    End If
                Next
                columns.Add(New DRAVOLIOKanbanColumnSnapshot(column.Key, column.Title, column.TopCardIndex, cards))
            Next
            Return New DRAVOLIOKanbanBoardSnapshot(1, _title, SelectedColumnKey, SelectedCardKey, _leftColumnIndex, columns)
        End Function

        ''' <summary>
        ''' Replaces the whole board with a snapshot's content and returns False only for Nothing.
        ''' Keys are made unique again, the column and card limits apply, and selection falls back
        ''' from card key to column key to the first column.
        ''' </summary>
        Public Function RestoreBoardSnapshot(snapshot As DRAVOLIOKanbanBoardSnapshot) As Boolean
            If snapshot Is Nothing Then Return False

            ' The source link is dropped because the restored content is manual.
            ClearKanbanSourceLinkForManualMutation()
            _columns.Clear()
            _columnLookup.Clear()
            _columnIndexByKey.Clear()
            _cardLocationByKey.Clear()
            ' Painted rectangles and all pointer state are cleared at once, so no hit refers to
            ' the old board before the next paint.
            _columnRects.Clear()
            _cardHitRects.Clear()
            _cardCount = 0
            _selectedColumnIndex = -1
            _selectedCardIndex = -1
            _hoverColumnIndex = -1
            _hoverCardIndex = -1
            _pressedColumnIndex = -1
            _pressedCardIndex = -1
            _dragTargetColumnIndex = -1
            _draggingCard = False
            _hasPressedPoint = False

            Dim usedColumnKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            Dim usedCardKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each columnSnapshot In snapshot.Columns
                If columnSnapshot Is Nothing Then Continue For
                If _columns.Count >= 12 Then Exit For

                ' Column keys are made unique across the snapshot, so two columns both keyed
                ' "done" restore as "done" and "done-2".
                Dim columnKey = ResolveUniqueKanbanKey(columnSnapshot.Key, "column", _columns.Count + 1, usedColumnKeys)
                ' Column titles, like the card fields below, are used as given, without the policy
                ' normalizers that AddColumn and AddCard apply.
                Dim column As New KanbanColumnState(columnKey, columnSnapshot.Title)
                For Each cardSnapshot In columnSnapshot.Cards
                    If cardSnapshot Is Nothing Then Continue For
                    ' The 256-card limit counts the whole board. When it is reached, the current
                    ' column stops taking cards, and later columns are still created but empty.
                    If _cardCount >= 256 Then Exit For

                    Dim cardKey = ResolveUniqueKanbanKey(cardSnapshot.Key, "card", _cardCount + 1, usedCardKeys)
                    column.Cards.Add(New KanbanCardState(cardKey, cardSnapshot.Title, cardSnapshot.Detail, cardSnapshot.BadgeText))
                    _cardCount += 1
                Next

                ' Restored scroll is clamped with the fixed 5-card rule.
                column.TopCardIndex = Math.Max(0, Math.Min(columnSnapshot.TopCardIndex, ResolveColumnMaxTop(column)))
                _columnIndexByKey(column.Key) = _columns.Count
                _columns.Add(column)
                _columnLookup.Add(column.Key, column)
            Next

            For columnIndex = 0 To _columns.Count - 1
                ReindexCardLocationsForColumn(columnIndex)
            Next

            _title = DRAVOLIOKanbanBoardPolicy.NormalizeTitle(snapshot.Title)
            _leftColumnIndex = Math.Max(0, Math.Min(snapshot.LeftColumnIndex, Math.Max(0, _columns.Count - 1)))

            If snapshot.SelectedCardKey.Length > 0 Then
                Dim location = FindCardLocation(snapshot.SelectedCardKey)
                If location IsNot Nothing Then
                    _selectedColumnIndex = location.Item1
                    _selectedCardIndex = location.Item2
                End If
            End If

            If _selectedColumnIndex < 0 AndAlso snapshot.SelectedColumnKey.Length > 0 Then
                Dim selectedColumn = FindColumn(snapshot.SelectedColumnKey)
                Dim selectedColumnIndex = ResolveColumnIndex(selectedColumn)
                If selectedColumnIndex >= 0 Then
                    _selectedColumnIndex = selectedColumnIndex
                    _selectedCardIndex = If(_columns(selectedColumnIndex).Cards.Count > 0, 0, -1)
                End If
            End If

            If _selectedColumnIndex < 0 AndAlso _columns.Count > 0 Then
                _selectedColumnIndex = 0
                _selectedCardIndex = If(_columns(0).Cards.Count > 0, 0, -1)
            End If

            NormalizeSelection()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOKanbanBoard) & ".RestoreBoardSnapshot")
            InvalidateVisual()
            RaiseBoardChangedSafe()
            RaiseSelectedCardChangedSafe()
            Return True
        End Function

        ''' <summary>
        ''' Scrolls every column to its first card and the window to the first column without
        ''' changing the selection. The next paint passes the selected column through
        ''' EnsureVisibleColumnIndex again, which can move the window.
        ''' </summary>
        Public Function ResetBoardViewport() As DRAVOLIOKanbanBoard
            _leftColumnIndex = 0
            For Each column In _columns
                If column IsNot Nothing Then column.TopCardIndex = 0
            Next
            InvalidateVisual()
            Return Me
        End Function

        Friend Function HasBoardSnapshotForTests() As Boolean
            Dim snapshot = CreateBoardSnapshot()
            ' True when every column produced a snapshot entry, which fails only if _columns holds
            ' Nothing entries.
            Return snapshot IsNot Nothing AndAlso snapshot.Columns.Count = _columns.Count
        End Function

        Friend Function CreateKanbanBoardReadinessManifest() As DRAVOLIOKanbanBoardReadinessManifest
            Return DRAVOLIOKanbanBoardReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' Card data. Its key is fixed at creation because _cardLocationByKey is keyed on it; the
        ''' title, detail and badge can change.
        ''' </summary>
        Private NotInheritable Class KanbanCardState

            Friend Sub New(key As String, title As String, detail As String, badgeText As String)
                Me.Key = key
                Me.Title = title
                Me.Detail = detail
                Me.BadgeText = badgeText
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Title As String
            Friend Property Detail As String
            Friend Property BadgeText As String

        End Class

        ''' <summary>
        ''' Column data. TopCardIndex is the first visible card and the scroll position used by
        ''' drawing, the wheel and the diagnostic window; Cards is the ordered list that
        ''' _cardLocationByKey mirrors.
        ''' </summary>
        Private NotInheritable Class KanbanColumnState

            Friend Sub New(key As String, title As String)
                Me.Key = key
                Me.Title = title
                Cards = New List(Of KanbanCardState)()
            End Sub

            Friend ReadOnly Property Key As String
            Friend Property Title As String
            Friend ReadOnly Property Cards As List(Of KanbanCardState)
            Friend Property TopCardIndex As Integer

        End Class

        ''' <summary>
        ''' A card's painted rectangle and its column and card indices, valid only until the next
        ''' Render rebuilds _cardHitRects.
        ''' </summary>
        Private NotInheritable Class KanbanCardHit

            Friend Sub New(columnIndex As Integer, cardIndex As Integer, rect As SKRect)
                Me.ColumnIndex = columnIndex
                Me.CardIndex = cardIndex
                Me.Rect = rect
            End Sub

            Friend ReadOnly Property ColumnIndex As Integer
            Friend ReadOnly Property CardIndex As Integer
            Friend ReadOnly Property Rect As SKRect

        End Class

    End Class

End Namespace
