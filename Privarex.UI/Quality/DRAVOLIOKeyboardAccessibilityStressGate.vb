Option Strict On
Option Explicit On

Imports System
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.Globalization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Components
Imports Privarex.UI.Controls

Namespace Quality

    ''' <summary>
    ''' Runs keyboard and accessibility stress probes against eight UI controls and reduces the
    ''' results to one readiness flag. DRAVOLIOKeyboardAccessibilityStressGate.Passes calls
    ''' BuildReport, which runs each probe in turn. A probe creates its own control, fills it with
    ''' rows, cells, cards, events, widgets, items or layout slots, and drives selection, scrolling
    ''' or layout changes while it collects failure text. CreateRecord turns each probe's counts and
    ''' flags into a record, adding keyboard and focus flags read from the control's
    ''' ArchitectureContract. The report keeps the non-null records in a fixed read-only collection
    ''' and is ready only when it holds exactly the eight expected ids and every record passes.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOKeyboardAccessibilityStressReport

        ''' <summary>
        ''' Must agree with the eight probes that BuildReport adds and the eight ids that
        ''' ReadyForCommercialEvidence looks up. A ninth probe would need this raised to nine and a
        ''' ninth id lookup, or Count would never match.
        ''' </summary>
        Private Const ExpectedProductControlCount As Integer = 8
        ''' <summary>
        ''' Assigned once in the constructor and never replaced, so every property reads the same
        ''' fixed set of records.
        ''' </summary>
        Private ReadOnly _records As IReadOnlyList(Of DRAVOLIOKeyboardAccessibilityStressRecord)

        ''' <summary>
        ''' Null entries and a null sequence are dropped. An empty or null input gives an empty
        ''' report, which is never ready.
        ''' </summary>
        Friend Sub New(records As IEnumerable(Of DRAVOLIOKeyboardAccessibilityStressRecord))
            ' Collects the non-null entries before they are frozen into the read-only collection.
            Dim temp As New List(Of DRAVOLIOKeyboardAccessibilityStressRecord)()

            ' A null sequence skips the loop, which leaves temp empty and gives the report a Count
            ' of 0.
            If records IsNot Nothing Then
                For Each record As DRAVOLIOKeyboardAccessibilityStressRecord In records
                    ' Filtering here means every later member sees only real records.
                    If record IsNot Nothing Then
                        temp.Add(record)
                    End If
                Next
            End If

            ' The records are copied into an array. Later changes to the caller's list cannot
            ' change the report.
            _records = New ReadOnlyCollection(Of DRAVOLIOKeyboardAccessibilityStressRecord)(temp.ToArray())
        End Sub

        Friend ReadOnly Property Records As IReadOnlyList(Of DRAVOLIOKeyboardAccessibilityStressRecord)
            Get
                ' Each read returns the same wrapper built in the constructor; no new copy is
                ' made.
                Return _records
            End Get
        End Property

        Friend ReadOnly Property Count As Integer
            Get
                ' Counts only the records that were kept. Nine input entries, one of them Nothing,
                ' give 8.
                Return _records.Count
            End Get
        End Property

        Friend ReadOnly Property PassingCount As Integer
            Get
                ' Recomputed on every read by walking all records, so the result follows each
                ' record's current Passed value.
                Dim result As Integer = 0

                For Each record As DRAVOLIOKeyboardAccessibilityStressRecord In _records
                    ' Counts whatever each record's Passed reports. For example, seven passing
                    ' records out of eight give 7.
                    If record IsNot Nothing AndAlso record.Passed Then
                        result += 1
                    End If
                Next

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Passing needs exactly eight records, each of the eight ids present, and all eight
        ''' passing. A repeated id takes one of the eight slots, so some other id must then be
        ''' missing, and the result is False.
        ''' </summary>
        Friend ReadOnly Property ReadyForCommercialEvidence As Boolean
            Get
                ' This compares against the count of non-null records kept by the constructor. A
                ' null entry therefore never fills a slot.
                If Count <> ExpectedProductControlCount Then
                    Return False
                End If

                ' These ids must match the first argument each probe passes to CreateRecord.
                ' Because FindById ignores case, a stored "TreeGrid" would also satisfy this
                ' check.
                If FindById("treegrid") Is Nothing Then
                    Return False
                End If

                If FindById("pivottable") Is Nothing Then
                    Return False
                End If

                If FindById("kanban") Is Nothing Then
                    Return False
                End If

                If FindById("agenda") Is Nothing Then
                    Return False
                End If

                If FindById("dashboardgrid") Is Nothing Then
                    Return False
                End If

                If FindById("masterdetail") Is Nothing Then
                    Return False
                End If

                If FindById("applayout") Is Nothing Then
                    Return False
                End If

                If FindById("splitview") Is Nothing Then
                    Return False
                End If

                ' Count is already eight at this point, so this is True only when no record fails.
                ' Seven passing records give 7, not 8, and the result is False.
                Return PassingCount = ExpectedProductControlCount
            End Get
        End Property

        ''' <summary>
        ''' A null or blank id returns Nothing. Matching ignores case and trims the argument but not
        ''' the stored id. The first match wins.
        ''' </summary>
        Friend Function FindById(componentId As String) As DRAVOLIOKeyboardAccessibilityStressRecord
            ' If turns Nothing into an empty string, so Trim cannot throw. For example, "  Kanban
            ' " becomes "Kanban" and then matches a stored "kanban".
            Dim normalized As String = (If(componentId, String.Empty)).Trim()

            If normalized.Length = 0 Then
                Return Nothing
            End If

            ' A linear scan in stored order, which is the order in which BuildReport added the
            ' probes.
            For Each record As DRAVOLIOKeyboardAccessibilityStressRecord In _records
                If record IsNot Nothing AndAlso String.Equals(record.ComponentId, normalized, StringComparison.OrdinalIgnoreCase) Then
                    Return record
                End If
            Next

            ' Reached when no record matches, including when the report is empty.
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' Entry point for the whole check. It keeps no fields of its own, so every call reruns all
    ''' probes against newly created controls.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOKeyboardAccessibilityStressGate

        ''' <summary>
        ''' The private constructor prevents instances; only the Shared members are used.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The result is True only when the freshly built report holds all eight expected controls
        ''' and every one of them passed.
        ''' </summary>
        Friend Shared Function Passes() As Boolean
            ' Each call rebuilds the report from scratch rather than reusing an earlier one.
            Dim report As DRAVOLIOKeyboardAccessibilityStressReport = BuildReport()
            ' The Nothing test guards the property read. The result comes entirely from
            ' ReadyForCommercialEvidence.
            Return report IsNot Nothing AndAlso report.ReadyForCommercialEvidence
        End Function

        ''' <summary>
        ''' The probes run one after another, and each builds its own control. The order here does
        ''' not affect readiness, which looks records up by id.
        ''' </summary>
        Friend Shared Function BuildReport() As DRAVOLIOKeyboardAccessibilityStressReport
            Dim records As New List(Of DRAVOLIOKeyboardAccessibilityStressRecord)()

            records.Add(ProbeTreeGrid())
            records.Add(ProbePivotTable())
            records.Add(ProbeKanbanBoard())
            records.Add(ProbeAgendaView())
            records.Add(ProbeDashboardGrid())
            records.Add(ProbeMasterDetailView())
            records.Add(ProbeAppLayout())
            records.Add(ProbeSplitView())

            ' The report copies the non-null entries into its own array, so this list is not
            ' referenced after the return.
            Return New DRAVOLIOKeyboardAccessibilityStressReport(records)
        End Function

        ''' <summary>
        ''' Operations count each call that returns. Two columns, 96 rows and five selection or
        ''' scroll calls give 103, which clears the threshold of 100 used in the record below.
        ''' </summary>
        Private Shared Function ProbeTreeGrid() As DRAVOLIOKeyboardAccessibilityStressRecord
            Dim operations As Integer = 0
            Dim stressItemCount As Integer = 0
            Dim failureSummary As String = String.Empty
            ' Declared before Try with Nothing so the record built after the Catch can still test
            ' it.
            Dim treeGrid As DRAVOLIOTreeGrid = Nothing

            ' Each probe catches every exception and still returns a record. BuildReport therefore
            ' always yields eight records, and a crashing control shows up as a failing record
            ' instead of aborting the whole gate.
            Try
                treeGrid = DRAVOLIOTreeGrid.Create("Keyboard TreeGrid")
                treeGrid.AddColumn("state", "State", 1.0F)
                operations += 1
                treeGrid.AddColumn("owner", "Owner", 1.0F)
                operations += 1

                For index As Integer = 0 To 95
                    ' This builds the same "row-N" format as BuildRowKey. The literal keys
                    ' selected below depend on that format.
                    Dim key As String = "row-" & index.ToString(CultureInfo.InvariantCulture)
                    treeGrid.AddRootRow(
                        key,
                        "Row " & index.ToString(CultureInfo.InvariantCulture),
                        New String() {If(index Mod 2 = 0, "Ready", "Review"), "Team"},
                        True)
                    operations += 1
                Next

                ' Taken from the grid's own row count rather than the loop counter, so rows the
                ' grid did not keep lower it.
                stressItemCount = treeGrid.RowCount
                ' Each row index 0 to 95 adds one root row, so 96 is expected. The Ready/Review
                ' values alternate by even and odd index.
                If stressItemCount <> 96 Then
                    ' This check demands exactly 96, while the proof flag in the record accepts 96
                    ' or more.
                    failureSummary = AppendFailure(failureSummary, "TreeGrid row stress population failed.")
                End If

                If Not treeGrid.SelectRow("row-0") Then
                    failureSummary = AppendFailure(failureSummary, "TreeGrid could not select first row.")
                End If
                ' The counter rises even when SelectRow returns False. Operations track calls that
                ' returned, not calls that succeeded, and failures go into failureSummary instead.
                operations += 1

                ' A False result adds a message but does not stop the later steps, the same as for
                ' the selections.
                If Not treeGrid.ScrollRows(12) Then
                    failureSummary = AppendFailure(failureSummary, "TreeGrid could not scroll row window.")
                End If
                operations += 1

                If Not treeGrid.SelectRow("row-48") Then
                    failureSummary = AppendFailure(failureSummary, "TreeGrid could not select middle row.")
                End If
                operations += 1

                ' The last row is brought into view first and then selected. That exercises
                ' selection after a jump past the 12-row scroll.
                If Not treeGrid.EnsureRowVisible("row-95") Then
                    failureSummary = AppendFailure(failureSummary, "TreeGrid could not ensure final row visible.")
                End If
                operations += 1

                If Not treeGrid.SelectRow("row-95") Then
                    failureSummary = AppendFailure(failureSummary, "TreeGrid could not select final row.")
                End If
                operations += 1

                ' Reads the selection back instead of relying on SelectRow's return value. The
                ' comparison ignores case.
                If Not String.Equals(treeGrid.SelectedRowKey, "row-95", StringComparison.OrdinalIgnoreCase) Then
                    failureSummary = AppendFailure(failureSummary, "TreeGrid final selection was not retained.")
                End If

            Catch ex As Exception
                ' The exception goes to the silencer with a context name and the method name and
                ' is then turned into a failure message. The operations count stays at the last
                ' step that returned.
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.TreeGrid", "ProbeTreeGrid")
                failureSummary = AppendFailure(failureSummary, "TreeGrid stress probe threw an exception.")
            End Try

            ' The null guards keep record creation working when the control's factory threw and
            ' treeGrid is still Nothing.
            Return CreateRecord(
                "treegrid",
                "TreeGrid",
                True,
                treeGrid,
                HasText(If(treeGrid Is Nothing, String.Empty, treeGrid.SummaryText)),
                stressItemCount >= 96 AndAlso operations >= 100 AndAlso treeGrid IsNot Nothing AndAlso treeGrid.SelectedRowKey.Length > 0,
                stressItemCount,
                operations,
                failureSummary)
        End Function

        ''' <summary>
        ''' Twelve columns, 32 rows and 384 cell writes give 428 operations. The three selections
        ''' bring the total to 431, above the threshold of 400.
        ''' </summary>
        Private Shared Function ProbePivotTable() As DRAVOLIOKeyboardAccessibilityStressRecord
            Dim operations As Integer = 0
            Dim stressItemCount As Integer = 0
            Dim failureSummary As String = String.Empty
            Dim pivotTable As DRAVOLIOPivotTable = Nothing

            Try
                pivotTable = DRAVOLIOPivotTable.Create("Keyboard Pivot")

                For column As Integer = 0 To 11
                    ' Column keys run from "column-0" to "column-11"; BuildColumnKey is used again
                    ' for every lookup.
                    pivotTable.AddColumn(BuildColumnKey(column), "Column " & column.ToString(CultureInfo.InvariantCulture))
                    operations += 1
                Next

                For row As Integer = 0 To 31
                    pivotTable.AddRow(BuildRowKey(row), "Row " & row.ToString(CultureInfo.InvariantCulture))
                    operations += 1

                    For column As Integer = 0 To 11
                        ' Each cell holds row + column + 1, so values run from 1 to 43. For
                        ' example, row 16 and column 6 hold 23.
                        pivotTable.SetCellValue(BuildRowKey(row), BuildColumnKey(column), CDec(row + column + 1))
                        operations += 1
                    Next
                Next

                ' 32 rows times 12 columns gives the 384 cells expected here.
                stressItemCount = pivotTable.RowCount * pivotTable.ColumnCount
                ' Multiplying the control's own counts means a missing row or column lowers the
                ' product. For example, 31 rows would give 372 and fail.
                If stressItemCount <> 384 Then
                    failureSummary = AppendFailure(failureSummary, "PivotTable matrix stress population failed.")
                End If

                ' Selects by row and column key together. The first, middle (16, 6) and last cells
                ' are tried in turn.
                If Not pivotTable.SelectCell(BuildRowKey(0), BuildColumnKey(0)) Then
                    failureSummary = AppendFailure(failureSummary, "PivotTable could not select first cell.")
                End If
                operations += 1

                If Not pivotTable.SelectCell(BuildRowKey(16), BuildColumnKey(6)) Then
                    failureSummary = AppendFailure(failureSummary, "PivotTable could not select middle cell.")
                End If
                operations += 1

                ' These are the last indices of both loops. If either loop bound changes, these
                ' keys must change with it.
                If Not pivotTable.SelectCell(BuildRowKey(31), BuildColumnKey(11)) Then
                    failureSummary = AppendFailure(failureSummary, "PivotTable could not select final cell.")
                End If
                operations += 1

                ' Both keys must match, so a selection on the right row but the wrong column still
                ' fails.
                If Not String.Equals(pivotTable.SelectedRowKey, BuildRowKey(31), StringComparison.OrdinalIgnoreCase) OrElse
                   Not String.Equals(pivotTable.SelectedColumnKey, BuildColumnKey(11), StringComparison.OrdinalIgnoreCase) Then
                    failureSummary = AppendFailure(failureSummary, "PivotTable final selection was not retained.")
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.PivotTable", "ProbePivotTable")
                failureSummary = AppendFailure(failureSummary, "PivotTable stress probe threw an exception.")
            End Try

            ' The proof flag needs at least 384 cells, at least 400 operations and non-empty row
            ' and column selections.
            Return CreateRecord(
                "pivottable",
                "PivotTable",
                True,
                pivotTable,
                HasText(If(pivotTable Is Nothing, String.Empty, pivotTable.SummaryText)),
                stressItemCount >= 384 AndAlso operations >= 400 AndAlso pivotTable IsNot Nothing AndAlso
                pivotTable.SelectedRowKey.Length > 0 AndAlso pivotTable.SelectedColumnKey.Length > 0,
                stressItemCount,
                operations,
                failureSummary)
        End Function

        ''' <summary>
        ''' Four columns plus 80 cards give 84 operations, and the four selection and move steps
        ''' make exactly 88. Without an exception the count always reaches 88, so meeting the
        ''' threshold shows that every step up to the column move returned.
        ''' </summary>
        Private Shared Function ProbeKanbanBoard() As DRAVOLIOKeyboardAccessibilityStressRecord
            Dim operations As Integer = 0
            Dim stressItemCount As Integer = 0
            Dim failureSummary As String = String.Empty
            Dim board As DRAVOLIOKanbanBoard = Nothing

            Try
                board = DRAVOLIOKanbanBoard.Create("Keyboard Kanban")

                ' Column keys run from "column-0" to "column-3". The last one is the target of the
                ' column move below.
                For column As Integer = 0 To 3
                    board.AddColumn(BuildColumnKey(column), "Column " & column.ToString(CultureInfo.InvariantCulture))
                    operations += 1

                    ' Each column gets 20 cards keyed "card-{column}-{card}", so 4 × 20 = 80.
                    For card As Integer = 0 To 19
                        board.AddCard(
                            BuildColumnKey(column),
                            BuildCardKey(column, card),
                            "Card " & card.ToString(CultureInfo.InvariantCulture),
                            "Keyboard stress",
                            Nothing)
                        operations += 1
                    Next
                Next

                ' Read from the board, so cards it did not keep lower the count below 80.
                stressItemCount = board.CardCount
                ' This check demands exactly 80, while the proof flag in the record accepts 80 or
                ' more.
                If stressItemCount <> 80 Then
                    failureSummary = AppendFailure(failureSummary, "KanbanBoard card stress population failed.")
                End If

                ' BuildCardKey(0, 0) gives "card-0-0", the first card of the first column.
                If Not board.SelectCard(BuildCardKey(0, 0)) Then
                    failureSummary = AppendFailure(failureSummary, "KanbanBoard could not select first card.")
                End If
                operations += 1

                If Not board.SelectCard(BuildCardKey(2, 10)) Then
                    failureSummary = AppendFailure(failureSummary, "KanbanBoard could not select middle card.")
                End If
                operations += 1

                ' The reorder and the column move act on whatever card is selected. They depend on
                ' card-2-10 having just been selected.
                If Not board.MoveSelectedCardBy(1) Then
                    failureSummary = AppendFailure(failureSummary, "KanbanBoard could not perform keyboard-style reorder.")
                End If
                operations += 1

                ' The target is "column-3", the last column built above.
                If Not board.MoveSelectedCardToColumn(BuildColumnKey(3)) Then
                    failureSummary = AppendFailure(failureSummary, "KanbanBoard could not perform keyboard-style column move.")
                End If
                operations += 1

                ' After the moves, only a non-empty selection is required, not any particular key.
                If board.SelectedCardKey.Length = 0 Then
                    failureSummary = AppendFailure(failureSummary, "KanbanBoard selected card was not retained.")
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.KanbanBoard", "ProbeKanbanBoard")
                failureSummary = AppendFailure(failureSummary, "KanbanBoard stress probe threw an exception.")
            End Try

            ' The proof flag needs 80 cards, the full 88 operations this probe can reach, and any
            ' selected card.
            Return CreateRecord(
                "kanban",
                "KanbanBoard",
                True,
                board,
                HasText(If(board Is Nothing, String.Empty, board.SummaryText)),
                stressItemCount >= 80 AndAlso operations >= 88 AndAlso board IsNot Nothing AndAlso board.SelectedCardKey.Length > 0,
                stressItemCount,
                operations,
                failureSummary)
        End Function

        ''' <summary>
        ''' Twenty-four events, two selections, two range moves and the final selection give exactly
        ''' 29 operations, the threshold used in the record.
        ''' </summary>
        Private Shared Function ProbeAgendaView() As DRAVOLIOKeyboardAccessibilityStressRecord
            Dim operations As Integer = 0
            Dim stressItemCount As Integer = 0
            Dim failureSummary As String = String.Empty
            Dim agenda As DRAVOLIOAgendaView = Nothing

            Try
                ' Using a fixed date rather than the current clock makes every run build the same
                ' events.
                Dim rangeStart As DateTime = New DateTime(2026, 7, 3)
                ' agenda holds what the last chained call returns, so all later calls act on that
                ' object.
                agenda = DRAVOLIOAgendaView.Create("Keyboard Agenda", Nothing).
                    WithDate(rangeStart).
                    WithHours(6, 22)

                For index As Integer = 0 To 23
                    ' Events start at 06:00 and are 30 minutes apart, and each lasts 25 minutes,
                    ' so no two overlap. Event 23 starts at 17:30 and ends at 17:55, inside the
                    ' 6–22 hour window, and all fall on rangeStart's day.
                    Dim startDate As DateTime = rangeStart.AddHours(6.0R).AddMinutes(CDbl(index * 30))
                    ' For example, index 12 starts 360 minutes after 06:00, at 12:00, and ends at
                    ' 12:25.
                    Dim endDate As DateTime = startDate.AddMinutes(25.0R)

                    agenda.AddEvent(
                        BuildEventKey(index),
                        "Event " & index.ToString(CultureInfo.InvariantCulture),
                        startDate,
                        endDate,
                        "Keyboard stress")

                    operations += 1
                Next

                ' Read from the control, so events it did not keep lower the count below 24.
                stressItemCount = agenda.EventCount
                If stressItemCount <> 24 Then
                    failureSummary = AppendFailure(failureSummary, "AgendaView event stress population failed.")
                End If

                If Not agenda.SelectEvent(BuildEventKey(0)) Then
                    failureSummary = AppendFailure(failureSummary, "AgendaView could not select first event.")
                End If
                operations += 1

                If Not agenda.SelectEvent(BuildEventKey(12)) Then
                    failureSummary = AppendFailure(failureSummary, "AgendaView could not select middle event.")
                End If
                operations += 1

                ' Moving forward and then back should return to the starting range before event-23
                ' is selected. The return values of both moves are not checked.
                agenda.MoveNextRange()
                operations += 1
                agenda.MovePreviousRange()
                operations += 1

                If Not agenda.SelectEvent(BuildEventKey(23)) Then
                    failureSummary = AppendFailure(failureSummary, "AgendaView could not select final event.")
                End If
                operations += 1

                ' Confirms that event-23 is still the selection after the range moves and the
                ' SelectEvent call. The comparison ignores case.
                If Not String.Equals(agenda.SelectedEventKey, BuildEventKey(23), StringComparison.OrdinalIgnoreCase) Then
                    failureSummary = AppendFailure(failureSummary, "AgendaView final selection was not retained.")
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.AgendaView", "ProbeAgendaView")
                failureSummary = AppendFailure(failureSummary, "AgendaView stress probe threw an exception.")
            End Try

            ' The proof flag needs 24 events, all 29 operations and a non-empty selection.
            Return CreateRecord(
                "agenda",
                "AgendaView",
                True,
                agenda,
                HasText(If(agenda Is Nothing, String.Empty, agenda.SummaryText)),
                stressItemCount >= 24 AndAlso operations >= 29 AndAlso agenda IsNot Nothing AndAlso agenda.SelectedEventKey.Length > 0,
                stressItemCount,
                operations,
                failureSummary)
        End Function

        ''' <summary>
        ''' Forty-eight widgets, one first selection, three moves and the final selection give
        ''' exactly 53 operations.
        ''' </summary>
        Private Shared Function ProbeDashboardGrid() As DRAVOLIOKeyboardAccessibilityStressRecord
            Dim operations As Integer = 0
            Dim stressItemCount As Integer = 0
            Dim failureSummary As String = String.Empty
            Dim dashboard As DRAVOLIODashboardGrid = Nothing

            Try
                dashboard = DRAVOLIODashboardGrid.Create("Keyboard Dashboard")

                For index As Integer = 0 To 47
                    ' The fifth argument alternates 1 and 2 by even and odd index, for example 1
                    ' for widget-0 and 2 for widget-1, and the sixth is always 1. The third
                    ' argument is the index as text.
                    dashboard.AddWidget(
                        BuildWidgetKey(index),
                        "Widget " & index.ToString(CultureInfo.InvariantCulture),
                        index.ToString(CultureInfo.InvariantCulture),
                        "Keyboard stress",
                        1 + (index Mod 2),
                        1)
                    operations += 1
                Next

                ' ItemCount comes from the control, so widgets it did not keep lower the count
                ' below 48.
                stressItemCount = dashboard.ItemCount
                If stressItemCount <> 48 Then
                    failureSummary = AppendFailure(failureSummary, "DashboardGrid widget stress population failed.")
                End If

                If Not dashboard.SelectWidget(BuildWidgetKey(0)) Then
                    failureSummary = AppendFailure(failureSummary, "DashboardGrid could not select first widget.")
                End If
                operations += 1

                ' Two steps forward and one back leave a net move of one. The resulting selection
                ' is not checked before widget-47 is selected.
                dashboard.MoveNext()
                operations += 1
                dashboard.MoveNext()
                operations += 1
                dashboard.MovePrevious()
                operations += 1

                ' Selecting by key after the moves means the final check does not depend on where
                ' MoveNext and MovePrevious left the selection.
                If Not dashboard.SelectWidget(BuildWidgetKey(47)) Then
                    failureSummary = AppendFailure(failureSummary, "DashboardGrid could not select final widget.")
                End If
                operations += 1

                If Not String.Equals(dashboard.SelectedWidgetKey, BuildWidgetKey(47), StringComparison.OrdinalIgnoreCase) Then
                    failureSummary = AppendFailure(failureSummary, "DashboardGrid final selection was not retained.")
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.DashboardGrid", "ProbeDashboardGrid")
                failureSummary = AppendFailure(failureSummary, "DashboardGrid stress probe threw an exception.")
            End Try

            ' The proof flag needs 48 widgets, 53 operations and a non-empty selection.
            Return CreateRecord(
                "dashboardgrid",
                "DashboardGrid",
                True,
                dashboard,
                HasText(If(dashboard Is Nothing, String.Empty, dashboard.SummaryText)),
                stressItemCount >= 48 AndAlso operations >= 53 AndAlso dashboard IsNot Nothing AndAlso dashboard.SelectedWidgetKey.Length > 0,
                stressItemCount,
                operations,
                failureSummary)
        End Function

        ''' <summary>
        ''' Forty items, one first selection, two moves and the final selection give exactly 44
        ''' operations.
        ''' </summary>
        Private Shared Function ProbeMasterDetailView() As DRAVOLIOKeyboardAccessibilityStressRecord
            Dim operations As Integer = 0
            Dim stressItemCount As Integer = 0
            Dim failureSummary As String = String.Empty
            Dim masterDetail As DRAVOLIOMasterDetailView = Nothing

            Try
                masterDetail = DRAVOLIOMasterDetailView.Create("Keyboard Master Detail")

                For index As Integer = 0 To 39
                    ' The last argument alternates "A" for even and "B" for odd indexes. The other
                    ' texts are the same for every item.
                    masterDetail.AddItem(
                        BuildItemKey(index),
                        "Item " & index.ToString(CultureInfo.InvariantCulture),
                        "Subtitle",
                        "Detail",
                        "Keyboard stress",
                        If(index Mod 2 = 0, "A", "B"))
                    operations += 1
                Next

                ' Taken from the control, so items it did not keep lower the count below 40.
                stressItemCount = masterDetail.ItemCount
                If stressItemCount <> 40 Then
                    failureSummary = AppendFailure(failureSummary, "MasterDetailView item stress population failed.")
                End If

                If Not masterDetail.SelectItem(BuildItemKey(0)) Then
                    failureSummary = AppendFailure(failureSummary, "MasterDetailView could not select first item.")
                End If
                operations += 1

                ' One step forward and one back, unchecked. The final selection check below covers
                ' the outcome.
                masterDetail.MoveNext()
                operations += 1
                masterDetail.MovePrevious()
                operations += 1

                If Not masterDetail.SelectItem(BuildItemKey(39)) Then
                    failureSummary = AppendFailure(failureSummary, "MasterDetailView could not select final item.")
                End If
                operations += 1

                ' Compared ignoring case, like the final checks in the other probes.
                If Not String.Equals(masterDetail.SelectedItemKey, BuildItemKey(39), StringComparison.OrdinalIgnoreCase) Then
                    failureSummary = AppendFailure(failureSummary, "MasterDetailView final selection was not retained.")
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.MasterDetailView", "ProbeMasterDetailView")
                failureSummary = AppendFailure(failureSummary, "MasterDetailView stress probe threw an exception.")
            End Try

            ' The proof flag needs 40 items, 44 operations and a non-empty selection.
            Return CreateRecord(
                "masterdetail",
                "MasterDetailView",
                True,
                masterDetail,
                HasText(If(masterDetail Is Nothing, String.Empty, masterDetail.SummaryText)),
                stressItemCount >= 40 AndAlso operations >= 44 AndAlso masterDetail IsNot Nothing AndAlso masterDetail.SelectedItemKey.Length > 0,
                stressItemCount,
                operations,
                failureSummary)
        End Function

        ''' <summary>
        ''' This probe has no item collection. Three slot texts and six visibility toggles give
        ''' exactly 9 operations, and the record reports a fixed item count of 3.
        ''' </summary>
        Private Shared Function ProbeAppLayout() As DRAVOLIOKeyboardAccessibilityStressRecord
            Dim operations As Integer = 0
            Dim failureSummary As String = String.Empty
            Dim layout As DRAVOLIOAppLayout = Nothing

            Try
                layout = DRAVOLIOAppLayout.Create("Accessible AppLayout")
                layout.SetNavigation("Navigation", "Keyboard/accessibility stress navigation slot")
                operations += 1
                layout.SetContent("Content", "Keyboard/accessibility stress content slot")
                operations += 1
                layout.SetDetails("Details", "Keyboard/accessibility stress details slot")
                operations += 1
                ' Each flag is switched off and back on, so all three regions end up shown before
                ' the text checks.
                layout.ShowNavigation = False
                operations += 1
                layout.ShowNavigation = True
                operations += 1
                layout.ShowDetails = False
                operations += 1
                layout.ShowDetails = True
                operations += 1
                layout.ShowStatusBar = False
                operations += 1
                layout.ShowStatusBar = True
                operations += 1

                ' Both texts must be non-blank. If either is missing, one message is added.
                If Not HasText(layout.SummaryText) OrElse Not HasText(layout.LayoutModeText) Then
                    failureSummary = AppendFailure(failureSummary, "AppLayout accessible state text is missing.")
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.AppLayout", "ProbeAppLayout")
                failureSummary = AppendFailure(failureSummary, "AppLayout stress probe threw an exception.")
            End Try

            ' This is the only probe that passes False for expectsKeyboardNavigation. Its proof
            ' flag rests on the operation count alone, and its text flag needs both SummaryText
            ' and LayoutModeText.
            Return CreateRecord(
                "applayout",
                "AppLayout",
                False,
                layout,
                HasText(If(layout Is Nothing, String.Empty, layout.SummaryText)) AndAlso
                HasText(If(layout Is Nothing, String.Empty, layout.LayoutModeText)),
                operations >= 9,
                3,
                operations,
                failureSummary)
        End Function

        ''' <summary>
        ''' One text call, two ratio writes, four collapse calls and ExpandAll give exactly 8
        ''' operations. The item count of 3 reported in the record is fixed.
        ''' </summary>
        Private Shared Function ProbeSplitView() As DRAVOLIOKeyboardAccessibilityStressRecord
            Dim operations As Integer = 0
            Dim failureSummary As String = String.Empty
            Dim splitView As DRAVOLIOSplitView = Nothing

            Try
                splitView = DRAVOLIOSplitView.Create("Keyboard SplitView")
                ' The three texts are given in the order left, content, right.
                splitView.SetPaneTexts("Left pane keyboard stress", "Content pane keyboard stress", "Right pane keyboard stress")
                operations += 1
                ' Both side ratios are set to 0.25 before the collapse cycles. The later check
                ' only requires them to stay above zero.
                splitView.LeftPaneRatio = 0.25F
                operations += 1
                splitView.RightPaneRatio = 0.25F
                operations += 1
                splitView.CollapseLeft(True)
                operations += 1
                splitView.CollapseLeft(False)
                operations += 1
                splitView.CollapseRight(True)
                operations += 1
                splitView.CollapseRight(False)
                operations += 1
                ' ExpandAll runs last, so both panes should be open when the collapse flags are
                ' checked.
                splitView.ExpandAll()
                operations += 1

                ' If either pane is still collapsed, one message is added.
                If splitView.IsLeftPaneCollapsed OrElse splitView.IsRightPaneCollapsed Then
                    failureSummary = AppendFailure(failureSummary, "SplitView panes were not restored after stress operations.")
                End If

                ' Any ratio above zero passes, so the exact value 0.25 does not need to survive.
                If splitView.LeftPaneRatio <= 0.0F OrElse splitView.RightPaneRatio <= 0.0F Then
                    failureSummary = AppendFailure(failureSummary, "SplitView ratios were not retained after stress operations.")
                End If

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.SplitView", "ProbeSplitView")
                failureSummary = AppendFailure(failureSummary, "SplitView stress probe threw an exception.")
            End Try

            ' The proof flag repeats the collapse test and needs all 8 operations. The ratio check
            ' affects only failureSummary.
            Return CreateRecord(
                "splitview",
                "SplitView",
                True,
                splitView,
                HasText(If(splitView Is Nothing, String.Empty, splitView.SummaryText)),
                operations >= 8 AndAlso splitView IsNot Nothing AndAlso
                Not splitView.IsLeftPaneCollapsed AndAlso Not splitView.IsRightPaneCollapsed,
                3,
                operations,
                failureSummary)
        End Function

        ''' <summary>
        ''' Shared by all probes. The keyboard and focus flags are read from the control here and
        ''' every other value is passed straight through, so a probe whose control is Nothing gets
        ''' False for both flags.
        ''' </summary>
        Private Shared Function CreateRecord(
            componentId As String,
            displayName As String,
            expectsKeyboardNavigation As Boolean,
            control As DRAVOLIOControlBase,
            hasAccessibleStateText As Boolean,
            hasStateOrSelectionStressProof As Boolean,
            stressItemCount As Integer,
            stressOperationCount As Integer,
            failureSummary As String) As DRAVOLIOKeyboardAccessibilityStressRecord

            ' Argument order must match the record's constructor, with expectsKeyboardNavigation
            ' placed before the two derived contract flags.
            Return New DRAVOLIOKeyboardAccessibilityStressRecord(
                componentId,
                displayName,
                expectsKeyboardNavigation,
                HasKeyboardContract(control),
                HasFocusContract(control),
                hasAccessibleStateText,
                hasStateOrSelectionStressProof,
                stressItemCount,
                stressOperationCount,
                failureSummary)
        End Function

        ''' <summary>
        ''' A null control, a missing contract or any exception while reading it all count as no
        ''' keyboard contract.
        ''' </summary>
        Private Shared Function HasKeyboardContract(control As DRAVOLIOControlBase) As Boolean
            ' A probe whose factory threw passes Nothing here, which counts as no contract.
            If control Is Nothing Then
                Return False
            End If

            Try
                ' The property is read twice. AndAlso stops before the second read when the first
                ' read returns Nothing.
                Return control.ArchitectureContract IsNot Nothing AndAlso
                       control.ArchitectureContract.RequiresKeyboard
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.KeyboardContract", "HasKeyboardContract")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' This follows the same rules as HasKeyboardContract but reads RequiresFocusConsumption.
        ''' </summary>
        Private Shared Function HasFocusContract(control As DRAVOLIOControlBase) As Boolean
            If control Is Nothing Then
                Return False
            End If

            Try
                ' Reads a different flag from the same contract object, so a control can report
                ' keyboard without focus, or the reverse.
                Return control.ArchitectureContract IsNot Nothing AndAlso
                       control.ArchitectureContract.RequiresFocusConsumption
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOKeyboardAccessibilityStressGate.FocusContract", "HasFocusContract")
                Return False
            End Try
        End Function

        Private Shared Function HasText(value As String) As Boolean
            ' Text made only of whitespace counts as missing, so a summary of spaces fails the
            ' text checks.
            Return Not String.IsNullOrWhiteSpace(value)
        End Function

        ''' <summary>
        ''' A null or blank new message leaves the existing text unchanged, with null turned into
        ''' empty. Otherwise messages are joined by one space. For example, "A." and "B." give "A.
        ''' B.".
        ''' </summary>
        Private Shared Function AppendFailure(existing As String, value As String) As String
            ' Nothing becomes an empty string before Trim, so a null message is treated as blank.
            Dim normalized As String = (If(value, String.Empty)).Trim()

            If normalized.Length = 0 Then
                Return If(existing, String.Empty)
            End If

            ' The first message is returned trimmed, with no leading space.
            If String.IsNullOrWhiteSpace(existing) Then
                Return normalized
            End If

            ' Trimming the existing text keeps each join to a single space, however many messages
            ' are appended.
            Return existing.Trim() & " " & normalized
        End Function

        ''' <summary>
        ''' The invariant culture keeps keys the same under any thread culture. That way, keys built
        ''' for insertion and for lookup always agree.
        ''' </summary>
        Private Shared Function BuildRowKey(index As Integer) As String
            Return "row-" & index.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Gives "column-0" for index 0. The pivot table and the Kanban board both build their
        ''' column keys with it.
        ''' </summary>
        Private Shared Function BuildColumnKey(index As Integer) As String
            Return "column-" & index.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function BuildCardKey(columnIndex As Integer, cardIndex As Integer) As String
            ' For example, BuildCardKey(2, 10) gives "card-2-10", the middle card selected in the
            ' Kanban probe.
            Return "card-" & columnIndex.ToString(CultureInfo.InvariantCulture) & "-" & cardIndex.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function BuildEventKey(index As Integer) As String
            ' For example, BuildEventKey(23) gives "event-23", the last event the agenda probe
            ' adds and selects.
            Return "event-" & index.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function BuildWidgetKey(index As Integer) As String
            ' Gives "widget-0" through "widget-47" for the dashboard loop and its selections.
            Return "widget-" & index.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function BuildItemKey(index As Integer) As String
            ' Gives "item-0" through "item-39" for the master-detail loop and its selections.
            Return "item-" & index.ToString(CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
