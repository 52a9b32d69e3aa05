' Runs a scripted self-check of kanban drop rules and returns True only when every expected
' outcome holds. Passes first requires the policy to report a drop-rule contract path. It then
' builds a throwaway two-column board, probes drop snapshots, performs moves, and checks card
' placement and selection after each step. Each check relies on the state the previous steps left,
' and any exception is logged through the silencer and reported as False.
Imports Privarex.UI.Diagnostics

Namespace Components

    Friend NotInheritable Class DRAVOLIOKanbanBoardWipDropRulesGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOKanbanBoardPolicy.HasWipDropRuleContractPath() Then
                    Return False
                End If

                Dim board = DRAVOLIOKanbanBoard.Create("WIP/drop rules")
                board.AddColumn("todo", "Todo")
                board.AddColumn("doing", "Doing")

                board.AddCard("todo", "a", "A", Nothing, Nothing)
                board.AddCard("todo", "b", "B", Nothing, Nothing)

                If board.ColumnCount <> 2 OrElse board.CardCount <> 2 Then
                    Return False
                End If

                ' Elsewhere the argument order is card, column, index. Here the first key names no
                ' card, so the snapshot must be illegal and still carry rejection feedback.
                Dim missingColumn = board.CreateDropRuleSnapshot("missing", "doing", 0)
                If missingColumn Is Nothing _
                    OrElse missingColumn.IsLegalTarget _
                    OrElse Not missingColumn.HasRejectedDropFeedback Then
                    Return False
                End If

                ' Same expectation when the target column key is unknown.
                Dim missingCard = board.CreateDropRuleSnapshot("a", "missing", 0)
                If missingCard Is Nothing _
                    OrElse missingCard.IsLegalTarget _
                    OrElse Not missingCard.HasRejectedDropFeedback Then
                    Return False
                End If

                ' A real cross-column drop into the empty doing column at index 0 must be legal,
                ' resolve to 0, and not count as a no-op.
                Dim noOp = board.CreateDropRuleSnapshot("a", "doing", 0)
                If noOp Is Nothing OrElse Not noOp.IsLegalTarget Then
                    Return False
                End If
                If noOp.ResolvedTargetCardIndex <> 0 Then
                    Return False
                End If
                If noOp.IsNoOp Then
                    Return False
                End If

                ' Index -10 is out of range, yet the move must succeed. It must leave doing = [a],
                ' and the moved card must become the selection.
                If Not board.MoveCardToIndex("a", "doing", -10) Then
                    Return False
                End If
                If board.GetCardKeys("doing").Count <> 1 Then
                    Return False
                End If
                If board.GetCardKeys("doing")(0) <> "a" Then
                    Return False
                End If
                If board.SelectedCardKey <> "a" Then
                    Return False
                End If

                If Not board.SelectCard("b") Then Return False
                If Not board.MoveSelectedCardToColumn("doing") Then Return False
                If board.GetCardKeys("doing").Count <> 2 Then Return False
                If board.GetCardKeys("todo").Count <> 0 Then Return False

                ' After both moves doing = [a, b], so Count - 1 = 1 is b's own position. The
                ' snapshot must stay legal but report rejected-drop feedback.
                Dim selectedMove = board.CreateDropRuleSnapshot("b", "doing", board.GetCardKeys("doing").Count - 1)
                If selectedMove Is Nothing _
                    OrElse Not selectedMove.IsLegalTarget _
                    OrElse Not selectedMove.HasRejectedDropFeedback Then
                    Return False
                End If

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOKanbanBoardWipDropRulesGate), NameOf(Passes))
                Return False
            End Try
        End Function

    End Class

End Namespace
