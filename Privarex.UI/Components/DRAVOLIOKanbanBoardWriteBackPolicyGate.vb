' Verifies that dropping a card on a source-bound kanban board detaches the board instead of
' writing the move back to its data. Passes binds two field-mapped records through a list source
' keyed by ResolveProbeKey and checks that the drop snapshot predicts a detach. It then performs
' the move and confirms the binding, the source revision, the card order and the original record.
' Later source edits must not reach the detached board, and any exception yields False.
Imports System.Globalization
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components

    Friend NotInheritable Class DRAVOLIOKanbanBoardWriteBackPolicyGate

        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Try
                If Not DRAVOLIOKanbanBoardPolicy.HasIntentionalDetachWriteBackPolicyPath() Then
                    Return False
                End If

                Dim firstRecord = DRAVOLIOKanbanSourceRecord.Create(
                    "todo", "Spec", "Todo", "c-1", "Draft", "P1",
                    "column", "title", "columnTitle", "key", "detail", "badge")
                Dim secondRecord = DRAVOLIOKanbanSourceRecord.Create(
                    "doing", "Build", "Doing", "c-2", "Impl", "P2",
                    "column", "title", "columnTitle", "key", "detail", "badge")
                Dim source = DRAVOLIOListItemsSource.FromEnumerable(
                    New List(Of Object) From {firstRecord, secondRecord},
                    AddressOf ResolveProbeKey)
                Dim definition = DRAVOLIOKanbanSourceDefinition.Create(
                    "column", "title", "columnTitle", "key", "detail", "badge")

                Dim board = DRAVOLIOKanbanBoard.Create("Write-back policy")
                board.SetKanbanSource(source, definition, NameOf(DRAVOLIOKanbanBoardWriteBackPolicyGate))

                If Not board.HasKanbanSource Then
                    Return False
                End If

                ' Captured before the drop so the check can show the move left the source
                ' unmodified.
                Dim revisionBeforeDrop = source.Revision
                ' The snapshot must predict the detach before any move is made.
                Dim intentionalMove = board.CreateDropRuleSnapshot("c-1", "doing", 0)
                If intentionalMove Is Nothing _
                    OrElse Not intentionalMove.IsLegalTarget _
                    OrElse Not intentionalMove.WouldDetachSource Then
                    Return False
                End If

                If Not board.MoveCardToIndex("c-1", "doing", 0) Then
                    Return False
                End If

                ' A move on a bound board must drop the binding rather than update the record.
                If board.HasKanbanSource Then
                    Return False
                End If
                If source.Revision <> revisionBeforeDrop Then
                    Return False
                End If

                Dim doingCards = board.GetCardKeys("doing")
                ' The dropped card takes index 0 ahead of c-2, giving doing = [c-1, c-2].
                If doingCards.Count <> 2 OrElse doingCards(0) <> "c-1" Then
                    Return False
                End If

                Dim committedColumnValue As Object = Nothing
                If Not firstRecord.TryGetField("column", committedColumnValue) Then
                    Return False
                End If
                If Not String.Equals(
                    Convert.ToString(committedColumnValue, CultureInfo.InvariantCulture),
                    "todo",
                    StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If

                ' After detaching, the source record is replaced with one in column done, and the
                ' board's doing column must keep c-1 first.
                source.ReplaceAt(
                    0,
                    DRAVOLIOKanbanSourceRecord.Create(
                        "done", "Spec", "Done", "c-1", "Changed after detach", "P1",
                        "column", "title", "columnTitle", "key", "detail", "badge"))

                If board.GetCardKeys("doing")(0) <> "c-1" Then
                    Return False
                End If

                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, NameOf(DRAVOLIOKanbanBoardWriteBackPolicyGate), NameOf(Passes))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns the record's key field as invariant-culture text. Non-record items and records
        ''' without a key field yield an empty string.
        ''' </summary>
        Private Shared Function ResolveProbeKey(item As Object) As String
            Dim record = TryCast(item, DRAVOLIOKanbanSourceRecord)
            If record Is Nothing Then
                Return String.Empty
            End If

            Dim keyValue As Object = Nothing
            If record.TryGetField("key", keyValue) Then
                Return Convert.ToString(keyValue, CultureInfo.InvariantCulture)
            End If
            Return String.Empty
        End Function

    End Class

End Namespace
