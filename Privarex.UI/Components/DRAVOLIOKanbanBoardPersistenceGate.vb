' Round-trips a small board through CreateBoardSnapshot and RestoreBoardSnapshot. It builds two
' columns and three cards, reorders and selects a card, takes a snapshot, restores it into a fresh
' board, and compares counts, card order and selection. Any failed step returns False at once, and
' any exception is reported through the diagnostic silencer and also yields False.
Imports Privarex.UI.Diagnostics

Namespace Components
Friend NotInheritable Class DRAVOLIOKanbanBoardPersistenceGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Try
            If Not DRAVOLIOKanbanBoardPolicy.HasBoardSnapshotPersistencePath() Then
                Return False
            End If

            If Not DRAVOLIOKanbanBoardPolicy.HasCardReorderPath() Then
                Return False
            End If

            Dim sourceBoard = DRAVOLIOKanbanBoard.Create("Gate board")
            sourceBoard.AddColumn("todo", "Todo")
            sourceBoard.AddColumn("doing", "Doing")
            sourceBoard.AddCard("todo", "a", "A", "Alpha", "1")
            sourceBoard.AddCard("todo", "b", "B", "Beta", "2")
            sourceBoard.AddCard("doing", "c", "C", "Gamma", "3")
            If Not sourceBoard.MoveCardToIndex("b", "todo", 0) Then
                Return False
            End If

            If Not sourceBoard.SelectCard("b") Then
                Return False
            End If

            Dim snapshot = sourceBoard.CreateBoardSnapshot()
            If snapshot Is Nothing Then
                Return False
            End If

            If snapshot.Columns.Count <> 2 Then
                Return False
            End If

            If snapshot.SelectedCardKey <> "b" Then
                Return False
            End If

            If snapshot.Columns(0).Cards.Count <> 2 OrElse snapshot.Columns(0).Cards(0).Key <> "b" Then
                Return False
            End If

            ' A separate board titled "Empty" is the restore target, so the column count, card
            ' count and selection checked next can only have come from the snapshot.
            Dim restoredBoard = DRAVOLIOKanbanBoard.Create("Empty")
            If Not restoredBoard.RestoreBoardSnapshot(snapshot) Then
                Return False
            End If

            If restoredBoard.ColumnCount <> 2 Then
                Return False
            End If

            If restoredBoard.CardCount <> 3 Then
                Return False
            End If

            If restoredBoard.SelectedCardKey <> "b" OrElse restoredBoard.GetCardKeys("todo")(0) <> "b" Then
                Return False
            End If

            If Not restoredBoard.HasBoardSnapshotForTests() Then
                Return False
            End If

            ' Resetting the viewport must leave board content intact, so a new snapshot still has
            ' both columns.
            restoredBoard.ResetBoardViewport()
            If restoredBoard.CreateBoardSnapshot().Columns.Count <> 2 Then
                Return False
            End If

            Return True
        Catch ex As Exception
            ' NON-CRITICAL: controlled static persistence probe. This is diagnostic evidence and no product state is committed by the gate.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                NameOf(DRAVOLIOKanbanBoardPersistenceGate),
                NameOf(Passes),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\KanbanBoard\Governance\DRAVOLIOKanbanBoardPersistenceGate.vb",
                48
            )
            Return False
        End Try
    End Function

End Class
End Namespace
