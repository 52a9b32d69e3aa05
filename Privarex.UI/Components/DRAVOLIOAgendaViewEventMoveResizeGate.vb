Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components
''' <summary>
''' Self-check for move and resize edits on directly added events. It also checks that editing a
''' source-bound event detaches the source.
''' </summary>
Friend NotInheritable Class DRAVOLIOAgendaViewEventMoveResizeGate

    ''' <summary>
    ''' The private constructor blocks instances, so the gate is used only through its shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns True only when every check passes, in order: first direct events are edited on one
    ''' agenda, then a source-bound event on a second. An exception from any step is handled by the
    ''' Catch and turns into False.
    ''' </summary>
    Friend Shared Function Passes() As Boolean
        Try
            ' This precondition is checked before any agenda is built, so a missing contract path
            ' fails at once.
            If Not DRAVOLIOAgendaViewPolicy.HasEventMoveResizeContractPath() Then
                Return False
            End If

            ' The anchor is 08:00, so AddHours(n) means hour 8 + n.
            Dim anchorDay As New DateTime(2026, 5, 4, 8, 0, 0)
            Dim agenda As DRAVOLIOAgendaView = DRAVOLIOAgendaView.Create("Move resize gate", anchorDay.Date) _
                .WithHours(8, 18)
            agenda.AddEvent("alpha", "Alpha", anchorDay.AddHours(1), anchorDay.AddHours(2), Nothing)
            agenda.AddEvent("beta", "Beta", anchorDay.AddHours(3), anchorDay.AddHours(4), Nothing)

            ' Confirms that both adds took effect before any edit runs, so later failures point at
            ' the edits.
            If agenda.EventCount <> 2 Then
                Return False
            End If

            If Not agenda.SelectEvent("alpha") Then
                Return False
            End If

            ' Alpha moves from 09:00–10:00 to 13:00–14:00. The result reports minutes from
            ' midnight: 780 and 840.
            Dim moveResult As DRAVOLIOAgendaEventEditResult = agenda.MoveEventForProductionProof(
                "alpha",
                anchorDay.AddHours(5),
                anchorDay.AddHours(6),
                "Move proof")
            If moveResult Is Nothing OrElse Not moveResult.Accepted Then
                Return False
            End If

            If moveResult.StartMinute <> 13 * 60 OrElse moveResult.EndMinute <> 14 * 60 Then
                Return False
            End If

            ' The key compare ignores case, so only a changed or cleared selection fails here.
            If Not String.Equals(agenda.SelectedEventKey, "alpha", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            ' The resize changes the start as well, to 13:15–15:00 = 105 minutes.
            Dim resizeResult As DRAVOLIOAgendaEventEditResult = agenda.ResizeEventForProductionProof(
                "alpha",
                anchorDay.AddHours(5).AddMinutes(15),
                anchorDay.AddHours(7),
                "Resize proof")
            If resizeResult Is Nothing OrElse Not resizeResult.Accepted Then
                Return False
            End If

            If resizeResult.DurationMinutes <> 105 Then
                Return False
            End If

            ' The end (16:00) is before the start (17:00), so this must be rejected.
            Dim invalidResult As DRAVOLIOAgendaEventEditResult = agenda.ResizeEventForProductionProof(
                "alpha",
                anchorDay.AddHours(9),
                anchorDay.AddHours(8),
                "Rejected proof")
            ' A Nothing result fails as well as an accepted one, because the rejection must be
            ' reported through a result.
            If invalidResult Is Nothing OrElse invalidResult.Accepted Then
                Return False
            End If

            ' A Nothing reason throws here and lands in the Catch, which also fails.
            If invalidResult.Reason.Length = 0 Then
                Return False
            End If

            ' A separate agenda keeps the source-bound events apart from alpha and beta, so the
            ' detach checks see only source state.
            Dim sourceAgenda As DRAVOLIOAgendaView = DRAVOLIOAgendaView.Create("Source edit gate", anchorDay.Date) _
                .WithHours(8, 18)
            ' The records sit at 09:00–10:00 and 10:00–11:00, and ResolveProbeKey supplies each
            ' item's key.
            Dim source As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(New List(Of DRAVOLIOAgendaSourceRecord) From {
                DRAVOLIOAgendaSourceRecord.Create("source-1", "Source 1", anchorDay.AddHours(1), anchorDay.AddHours(2), Nothing, "key", "title", "start", "end", "detail"),
                DRAVOLIOAgendaSourceRecord.Create("source-2", "Source 2", anchorDay.AddHours(2), anchorDay.AddHours(3), Nothing, "key", "title", "start", "end", "detail")
            }, AddressOf ResolveProbeKey)
            ' The field names given to the definition match the names passed to each record, which
            ' lets the source read its fields.
            sourceAgenda.SetAgendaSource(source, DRAVOLIOAgendaSourceDefinition.Create("title", "start", "end", "key", "detail"), "Source edit proof")

            If Not sourceAgenda.HasAgendaSource Then
                Return False
            End If

            ' Moving source-1 to 12:00–13:00 must be accepted and must break the source link.
            ' Afterwards HasAgendaSource is False and the revision reads -1.
            Dim sourceMoveResult As DRAVOLIOAgendaEventEditResult = sourceAgenda.MoveEventForProductionProof(
                "source-1",
                anchorDay.AddHours(4),
                anchorDay.AddHours(5),
                "Source detach proof")
            If sourceMoveResult Is Nothing OrElse Not sourceMoveResult.Accepted Then
                Return False
            End If

            If Not sourceMoveResult.DetachedSource Then
                Return False
            End If

            If sourceAgenda.HasAgendaSource Then
                Return False
            End If

            If sourceAgenda.AgendaSourceRevision <> -1 Then
                Return False
            End If

            Return True
        Catch ex As Exception
            ' The failure is passed to the silencer with the class and method names before the
            ' gate returns False.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOAgendaViewEventMoveResizeGate", "Passes")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty key for anything that is not a source record, or for a record without a
    ''' "key" field.
    ''' </summary>
    Private Shared Function ResolveProbeKey(item As Object) As String
        Dim sourceRecord As DRAVOLIOAgendaSourceRecord = TryCast(item, DRAVOLIOAgendaSourceRecord)
        If sourceRecord Is Nothing Then
            Return String.Empty
        End If

        Dim value As Object = Nothing
        If sourceRecord.TryGetField("key", value) Then
            ' The invariant culture means a key that is not a string gives the same text in every
            ' culture.
            Return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
        End If

        Return String.Empty
    End Function

End Class

End Namespace
