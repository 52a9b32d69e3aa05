' Stress-checks board windowing with 10,000 generated records (10 columns of 1,000 cards) fed
' through a list source. It then asserts that snapshots stay inside a 4-column by 5-card viewport
' while EnsureCardVisible scrolls to a middle card and to the final card. Evaluate runs every
' check and collects one message per failure instead of stopping early, and Passes reduces that
' list to True only when it is empty. BuildColumnKey and BuildCardKey produce the keys used both
' to generate records and to query the board, and ResolveProbeKey hands the source each record's
' stable key.
Imports Privarex.UI.DataBinding
Imports System
Imports System.Collections.Generic
Imports System.Globalization

Namespace Components
Friend NotInheritable Class DRAVOLIOKanbanBoardLargeBoardWindowingGate

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True only when Evaluate returns no findings; Evaluate has no exception handling, so a throw
    ''' from the board reaches the caller instead of becoming False.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Return Evaluate().Count = 0
    End Function

    Friend Shared Function Evaluate() As IReadOnlyList(Of String)
        Dim findings As New List(Of String)()

        ' The probe still runs when this flag is False, so the findings can hold this message
        ' alongside the board's own failures.
        If Not DRAVOLIOKanbanBoardPolicy.HasLargeBoardWindowingProofPath() Then
            findings.Add("Kanban large-board windowing proof path is missing.")
        End If

        Dim columnCount As Integer = 10
        Dim cardCountPerColumn As Integer = 1000
        ' Must equal columnCount * cardCountPerColumn (10 * 1000), because the list capacity and
        ' both card-count assertions compare against this literal; change it together with the two
        ' factors.
        Dim totalCardCount As Integer = 10000

        Dim records As New List(Of Object)(totalCardCount)
        For columnIndex = 0 To columnCount - 1
            For cardIndex = 0 To cardCountPerColumn - 1
                Dim columnKey = BuildColumnKey(columnIndex)
                Dim cardKey = BuildCardKey(columnIndex, cardIndex)
                ' Positional values are column key, card title, column title, card key, detail and
                ' badge, followed by the field names the definition below reads; card (3, 17) gets
                ' key "card-3-17" in column "column-3", and the badge alternates A and B by card
                ' parity.
                records.Add(DRAVOLIOKanbanSourceRecord.Create(
                    columnKey,
                    "Card " & columnIndex.ToString(CultureInfo.InvariantCulture) & ":" & cardIndex.ToString(CultureInfo.InvariantCulture),
                    "Column " & columnIndex.ToString(CultureInfo.InvariantCulture),
                    cardKey,
                    "Large board proof",
                    If(cardIndex Mod 2 = 0, "A", "B"),
                    "column", "title", "columnTitle", "key", "detail", "badge"
                ))
            Next
        Next

        Dim source = DRAVOLIOListItemsSource.FromEnumerable(records, AddressOf ResolveProbeKey)
        Dim definition = DRAVOLIOKanbanSourceDefinition.Create("column", "title", "columnTitle", "key", "detail", "badge")
        Dim board = DRAVOLIOKanbanBoard.Create("Large Kanban")
        ' 4 visible columns times 5 visible cards gives the 20-card ceiling used by the
        ' RealizedCardCount checks, and the same 4 and 5 are passed to HasBoundedBoardWindow at
        ' the end.
        board.SetDiagnosticColumnViewportCapacity(4)
        board.SetDiagnosticCardViewportCapacity(5)
        board.SetKanbanSource(source, definition, NameOf(DRAVOLIOKanbanBoardLargeBoardWindowingGate))

        If Not board.HasKanbanSource Then
            findings.Add("Kanban did not retain the large source link.")
        End If

        If board.KanbanSourceRevision < 0 Then
            findings.Add("Kanban source revision was not captured.")
        End If

        If board.ColumnCount <> columnCount Then
            findings.Add("Kanban did not retain the full large-board column count.")
        End If

        If board.CardCount <> totalCardCount Then
            findings.Add("Kanban did not retain the full large-board card count.")
        End If

        If board.GetProjectedCardKeys().Count <> totalCardCount Then
            findings.Add("Kanban projected-card key count does not match the large board.")
        End If

        ' Card (0, 0) is the first card of the first column, so the window at the initial scroll
        ' position has to contain it.
        Dim firstCardKey = BuildCardKey(0, 0)
        Dim initialSnapshot = board.CreateBoardWindowSnapshot(0, 0)
        If initialSnapshot.TotalColumns <> columnCount Then
            findings.Add("Initial board-window column total does not match the large board.")
        End If

        If initialSnapshot.TotalCards <> totalCardCount Then
            findings.Add("Initial board-window card total does not match the large board.")
        End If

        If Not initialSnapshot.IsBounded Then
            findings.Add("Initial board-window realizes more cards than requested capacity.")
        End If

        If initialSnapshot.RealizedColumnCount > 4 Then
            findings.Add("Initial board-window exceeds MaxVisibleColumns.")
        End If

        If initialSnapshot.RealizedCardCount > 20 Then
            findings.Add("Initial board-window exceeds the bounded card capacity.")
        End If

        ' With 10 columns and only 4 column slots, a window covering the whole board would mean
        ' the viewport limits were ignored.
        If Not initialSnapshot.CoversPartialBoard Then
            findings.Add("Initial board-window should cover only a partial board for large sources.")
        End If

        If Not initialSnapshot.ContainsCardKey(firstCardKey) Then
            findings.Add("Initial board-window does not contain the first stable card key.")
        End If

        ' Integer division picks column 5 and card 500, key "card-5-500", which lies well outside
        ' the initial 4-by-5 window.
        Dim middleColumnIndex = columnCount \ 2
        Dim middleCardIndex = cardCountPerColumn \ 2
        Dim middleCardKey = BuildCardKey(middleColumnIndex, middleCardIndex)

        If Not board.EnsureCardVisible(middleCardKey) Then
            findings.Add("Kanban could not ensure a middle large-board card visible.")
        End If

        ' A fresh snapshot is taken after each EnsureCardVisible so it reflects the scroll that
        ' call produced; the call is also expected to select the card, which the SelectedCardKey
        ' check confirms.
        Dim middleSnapshot = board.CreateBoardWindowSnapshot(0, 0)
        If Not middleSnapshot.ContainsCardKey(middleCardKey) Then
            findings.Add("Middle card was not realized after EnsureCardVisible.")
        End If

        If Not middleSnapshot.IsBounded Then
            findings.Add("Middle board-window realizes more cards than requested capacity.")
        End If

        If board.SelectedCardKey <> middleCardKey Then
            findings.Add("Middle-card selection was not retained.")
        End If

        ' This is the last card of the last column, "card-9-999". A four-column window starting at
        ' column 0 spans only columns 0 to 3, so reaching column 9 requires FirstColumnIndex above
        ' 0.
        Dim finalCardKey = BuildCardKey(columnCount - 1, cardCountPerColumn - 1)
        If Not board.EnsureCardVisible(finalCardKey) Then
            findings.Add("Kanban could not ensure the final large-board card visible.")
        End If

        Dim finalSnapshot = board.CreateBoardWindowSnapshot(0, 0)
        If Not finalSnapshot.ContainsCardKey(finalCardKey) Then
            findings.Add("Final card was not realized in the bounded window.")
        End If

        If finalSnapshot.RealizedColumnCount > 4 Then
            findings.Add("Final board-window exceeds MaxVisibleColumns.")
        End If

        If finalSnapshot.RealizedCardCount > 20 Then
            findings.Add("Final board-window exceeds the bounded card capacity.")
        End If

        If finalSnapshot.FirstColumnIndex <= 0 Then
            findings.Add("Final board-window did not scroll away from the first column.")
        End If

        If board.SelectedCardKey <> finalCardKey Then
            findings.Add("Final-card selection was not retained.")
        End If

        ' The snapshot has to carry the same revision the board recorded for its source, which
        ' ties the window to the current projection.
        If board.KanbanSourceRevision <> finalSnapshot.ProjectionRevision Then
            findings.Add("Window snapshot projection revision does not match the board source revision.")
        End If

        If Not board.HasBoundedBoardWindow(totalCardCount, 4, 5) Then
            findings.Add("Bounded board-window helper did not recognize the large-board proof.")
        End If

        Return findings
    End Function

    ''' <summary>
    ''' Invariant culture keeps keys identical on every machine, so 3 becomes "column-3"; generation
    ''' and lookup both depend on these exact strings.
    ''' </summary>
    Private Shared Function BuildColumnKey(ByVal columnIndex As Integer) As String
        Return "column-" & columnIndex.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Shared Function BuildCardKey(ByVal columnIndex As Integer, ByVal cardIndex As Integer) As String
        Return "card-" & columnIndex.ToString(CultureInfo.InvariantCulture) &
            "-" & cardIndex.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns the record's "key" field as a string, or an empty string when the item is not a
    ''' kanban source record or lacks that field.
    ''' </summary>
    Private Shared Function ResolveProbeKey(ByVal item As Object) As String
        Dim record = TryCast(item, DRAVOLIOKanbanSourceRecord)
        If record Is Nothing Then
            Return String.Empty
        End If

        Dim value As Object = Nothing
        If record.TryGetField("key", value) Then
            Return Convert.ToString(value, CultureInfo.InvariantCulture)
        End If

        Return String.Empty
    End Function

End Class
End Namespace
