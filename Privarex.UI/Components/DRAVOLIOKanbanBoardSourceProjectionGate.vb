' Proves the board can project cards from a live list source. Three records become two columns and
' three cards. A record added to the source afterwards appears on the board with the selection
' kept. Moving a card by hand then detaches the board from the source while the move and the
' selection stay. Each check returns False on the first mismatch, and any exception is reported
' through the diagnostic silencer and also yields False.
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics
Imports System.Collections.Generic
Imports System.Globalization

Namespace Components
Friend NotInheritable Class DRAVOLIOKanbanBoardSourceProjectionGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Try
            If Not DRAVOLIOKanbanBoardPolicy.HasDataSourceProjectionPath() Then
                Return False
            End If

            Dim source = DRAVOLIOListItemsSource.FromEnumerable(
                New List(Of Object) From {
                    DRAVOLIOKanbanSourceRecord.Create("todo", "Write spec", "Todo", "c-1", "Initial draft", "P1", "column", "title", "columnTitle", "key", "detail", "badge"),
                    DRAVOLIOKanbanSourceRecord.Create("doing", "Build feature", "Doing", "c-2", "Implementation", "P2", "column", "title", "columnTitle", "key", "detail", "badge"),
                    DRAVOLIOKanbanSourceRecord.Create("todo", "Review notes", "Todo", "c-3", "Checklist", "P3", "column", "title", "columnTitle", "key", "detail", "badge")
                },
                AddressOf ResolveProbeKey
            )

            Dim definition = DRAVOLIOKanbanSourceDefinition.Create("column", "title", "columnTitle", "key", "detail", "badge")

            Dim board = DRAVOLIOKanbanBoard.Create("Source board")
            board.SetKanbanSource(source, definition, NameOf(DRAVOLIOKanbanBoardSourceProjectionGate))

            If Not board.HasKanbanSource Then
                Return False
            End If

            If board.KanbanSourceRevision < 0 Then
                Return False
            End If

            If board.ColumnCount <> 2 Then
                Return False
            End If

            If board.CardCount <> 3 Then
                Return False
            End If

            If board.GetCardKeys("todo").Count <> 2 Then
                Return False
            End If

            If Not board.SelectCard("c-2") Then
                Return False
            End If

            ' The record goes into the source, not the board, and SetKanbanSource is not called
            ' again. The board must still show the new "done" column and card and keep "c-2"
            ' selected by key.
            source.Add(DRAVOLIOKanbanSourceRecord.Create("done", "Ship", "Done", "c-4", "Released", "OK", "column", "title", "columnTitle", "key", "detail", "badge"))

            If board.ColumnCount <> 3 Then
                Return False
            End If

            If board.CardCount <> 4 Then
                Return False
            End If

            If board.SelectedCardKey <> "c-2" Then
                Return False
            End If

            If Not board.SelectCard("c-4") Then
                Return False
            End If

            If Not board.MoveCardToIndex("c-4", "todo", 1) Then
                Return False
            End If

            If board.HasKanbanSource Then
                Return False
            End If

            If board.GetCardKeys("todo").Count <> 3 Then
                Return False
            End If

            If board.SelectedCardKey <> "c-4" Then
                Return False
            End If

            Return True
        Catch ex As Exception
            ' NON-CRITICAL: controlled static projection probe. This is diagnostic evidence and no product state is committed by the gate.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                ex,
                NameOf(DRAVOLIOKanbanBoardSourceProjectionGate),
                NameOf(Passes),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\KanbanBoard\Governance\DRAVOLIOKanbanBoardSourceProjectionGate.vb",
                60
            )
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gives the source each record's "key" field as its item key, or an empty string for any other
    ''' item or a record without that field.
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
