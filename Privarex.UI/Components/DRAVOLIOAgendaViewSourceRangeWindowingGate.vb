' Two self-check gates drive a real agenda view with synthetic data and report whether its
' behaviour matches fixed expectations. Run builds 1,260 records (42 days × 30), binds them
' through a list items source, then reuses one agenda instance through Day, Week and Month
' snapshots, keyed visibility requests and a source replacement, appending a message for each
' failed check to a result object. The agenda carries its date, mode, capacity and selection from
' one step to the next, so each snapshot's expectations depend on the calls made before it. The
' recurrence/time-zone gate checks the temporal policy, converts a fixed time window to minutes
' and selects a single event, returning False at the first check that fails. Both gates pass any
' exception to the silencer and report it as a failure.
Imports Privarex.UI.DataBinding
Imports Privarex.UI.Diagnostics

Namespace Components
Friend NotInheritable Class DRAVOLIOAgendaViewSourceRangeWindowingGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        ' Boolean shortcut over Run; the collected failure messages are discarded.
        Return Run().Passed
    End Function

    Friend Shared Function Run() As DRAVOLIOAgendaViewSourceRangeWindowingGateResult
        ' Every check appends here rather than returning early, so one run reports all mismatches
        ' at once.
        Dim failures As New List(Of String)()

        Try
            ' Records and the agenda date use only the date part, while the 09:00 time is what the
            ' injected now provider returns.
            Dim anchorDay As New DateTime(2026, 1, 1, 9, 0, 0)
            If Not DRAVOLIOAgendaViewPolicy.HasAgendaSourceProjectionPath() Then
                failures.Add("Agenda source projection path is missing.")
            End If

            If Not DRAVOLIOAgendaViewPolicy.HasVisibleRangeWindowingProofPath() Then
                failures.Add("Agenda visible range-window proof path is missing.")
            End If

            ' ResolveProbeKey gives the source each record's "key" field as its item key, which is
            ' what EnsureEventVisible and the selection checks below look up.
            Dim source As DRAVOLIOListItemsSource = DRAVOLIOListItemsSource.FromEnumerable(BuildRecords(anchorDay.Date), AddressOf ResolveProbeKey)
            ' These field names must match the names passed to DRAVOLIOAgendaSourceRecord.Create
            ' in BuildRecords, or the projection has nothing to read.
            Dim definition As DRAVOLIOAgendaSourceDefinition = DRAVOLIOAgendaSourceDefinition.Create("title", "start", "end", "key", "detail")

            Dim agenda As DRAVOLIOAgendaView = DRAVOLIOAgendaView.Create("Proof agenda", anchorDay.Date) _
                .WithHours(8, 18) _
                .WithViewMode(DRAVOLIOAgendaViewMode.Day)
            ' Pinning "now" keeps results independent of the machine clock.
            agenda.SetNowProviderForTests(Function() anchorDay)
            agenda.SetAgendaSource(source, definition, "DRAVOLIOAgendaViewSourceRangeWindowingGate.Initial")

            ' 42 generated days × 30 records per day = 1,260; every record starts between 08:00
            ' and 17:15, so all fall within WithHours(8, 18).
            Const expectedTotalVisibleSourceEvents As Integer = 42 * 30

            If Not agenda.HasAgendaSource Then
                failures.Add("Agenda did not retain its source link.")
            End If

            If agenda.AgendaSourceRevision <> source.Revision Then
                failures.Add("Agenda source revision was not retained.")
            End If

            If agenda.EventCount <> expectedTotalVisibleSourceEvents Then
                failures.Add("Projected event count mismatch: expected " & expectedTotalVisibleSourceEvents.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                             ", got " & agenda.EventCount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".")
            End If

            If agenda.GetProjectedAgendaEventKeys().Count <> expectedTotalVisibleSourceEvents Then
                failures.Add("Projected key count mismatch.")
            End If

            ' A capacity of 6 is below the 30 events of a single day, so the snapshot can only
            ' pass the bounded and partial-window checks by realizing a subset.
            agenda.SetDiagnosticVisibleEventCapacity(6)
            Dim firstWindow As DRAVOLIOAgendaVisibleRangeWindowSnapshot = agenda.CreateVisibleRangeWindowSnapshot(0)
            ' 30 visible = one day's records.
            AssertSnapshot(failures, firstWindow, DRAVOLIOAgendaViewMode.Day, 30, expectedTotalVisibleSourceEvents, 6, "Day")

            If Not firstWindow.ContainsEvent("event-000-00") Then
                failures.Add("Day snapshot does not include the first visible source event.")
            End If

            ' Day index 15, slot 29, a record dated 16 January, away from the anchor day currently
            ' shown.
            Dim middleKey As String = "event-015-29"
            If Not agenda.EnsureEventVisible(middleKey) Then
                failures.Add("EnsureEventVisible failed for a middle source event.")
            End If

            ' Requesting visibility is also expected to select the event; the comparison ignores
            ' case.
            If Not String.Equals(agenda.SelectedEventKey, middleKey, StringComparison.OrdinalIgnoreCase) Then
                failures.Add("Selected event key was not preserved after EnsureEventVisible.")
            End If

            Dim middleWindow As DRAVOLIOAgendaVisibleRangeWindowSnapshot = agenda.CreateVisibleRangeWindowSnapshot(0)
            If Not middleWindow.ContainsEvent(middleKey) Then
                failures.Add("Middle day snapshot does not contain the ensured middle event.")
            End If

            If Not middleWindow.IsBounded Then
                failures.Add("Middle day window is not bounded.")
            End If

            ' The returned values are discarded, so the snapshot below relies on these calls
            ' changing agenda itself.
            agenda.WithDate(anchorDay.Date.AddDays(14)).WithViewMode(DRAVOLIOAgendaViewMode.Week)
            agenda.SetDiagnosticVisibleEventCapacity(20)
            Dim weekWindow As DRAVOLIOAgendaVisibleRangeWindowSnapshot = agenda.CreateVisibleRangeWindowSnapshot(0)
            ' 210 visible = 7 days × 30; a week around 15 January lies wholly inside the 42
            ' generated days (1 January to 11 February).
            AssertSnapshot(failures, weekWindow, DRAVOLIOAgendaViewMode.Week, 210, expectedTotalVisibleSourceEvents, 20, "Week")

            agenda.WithDate(anchorDay.Date.AddDays(14)).WithViewMode(DRAVOLIOAgendaViewMode.Month)
            agenda.SetDiagnosticVisibleEventCapacity(24)
            Dim monthWindow As DRAVOLIOAgendaVisibleRangeWindowSnapshot = agenda.CreateVisibleRangeWindowSnapshot(0)
            ' 930 visible = 31 × 30, matching January's 31 days, all of which have records.
            AssertSnapshot(failures, monthWindow, DRAVOLIOAgendaViewMode.Month, 930, expectedTotalVisibleSourceEvents, 24, "Month")

            ' Day index 41, slot 29: the final generated record, dated 11 February and outside the
            ' January month shown just before.
            Dim lastKey As String = "event-041-29"
            If Not agenda.EnsureEventVisible(lastKey) Then
                failures.Add("EnsureEventVisible failed for the last source event.")
            End If

            If Not String.Equals(agenda.SelectedEventKey, lastKey, StringComparison.OrdinalIgnoreCase) Then
                failures.Add("Last event selection was not retained.")
            End If

            ' Passes 24 where the other snapshots pass 0; the window must still contain the
            ' selected last event.
            Dim lastWindow As DRAVOLIOAgendaVisibleRangeWindowSnapshot = agenda.CreateVisibleRangeWindowSnapshot(24)
            If Not lastWindow.ContainsEvent(lastKey) Then
                failures.Add("Last-event window does not contain the ensured source event.")
            End If

            If Not lastWindow.IsBounded Then
                failures.Add("Last-event window is not bounded.")
            End If

            ' Ties the snapshot to the current source revision, the same one the agenda was
            ' checked against earlier.
            If lastWindow.ProjectionRevision <> source.Revision Then
                failures.Add("Visible range snapshot revision does not match the source revision.")
            End If

            ' Same keys and count, every record shifted one day later, so the count must stay
            ' 1,260 and the previous selection key still exists.
            Dim replacementRecords As List(Of DRAVOLIOAgendaSourceRecord) = BuildRecords(anchorDay.Date.AddDays(1))
            ' The agenda is not called again after this, so the checks below expect it to follow
            ' the source change on its own.
            source.ReplaceItems(replacementRecords, "DRAVOLIOAgendaViewSourceRangeWindowingGate.Replace")
            If agenda.AgendaSourceRevision <> source.Revision Then
                failures.Add("Agenda did not track source revision after ReplaceItems.")
            End If

            If agenda.EventCount <> expectedTotalVisibleSourceEvents Then
                failures.Add("Projected event count changed unexpectedly after source reset.")
            End If

            ' An empty selection is accepted; only a selection pointing at a key no longer
            ' projected counts as a failure.
            If agenda.SelectedEventKey.Length <> 0 AndAlso Not ContainsKey(agenda.GetProjectedAgendaEventKeys(), agenda.SelectedEventKey) Then
                failures.Add("Selection points at an event that no longer exists after source reset.")
            End If
        Catch ex As Exception
            ' The exception is reported to the silencer and also recorded as a failure, so Run
            ' returns a failing result instead of throwing.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOAgendaViewSourceRangeWindowingGate", "Run")
            failures.Add(ex.GetType().Name & ": " & ex.Message)
        End Try

        ' Passed is decided from the raw list count before the result class trims and filters the
        ' messages.
        Return New DRAVOLIOAgendaViewSourceRangeWindowingGateResult(failures.Count = 0, failures)
    End Function

    ''' <summary>
    ''' Builds 42 × 30 records: hour = 8 + (slot mod 10) and minute = (slot mod 2) × 15, each record
    ''' lasting 30 minutes. Slot 0 → 08:00–08:30, slot 13 → 11:15–11:45, slot 29 → 17:15–17:45.
    ''' Slots 0, 10 and 20 share the same start time, so each day contains overlapping events that
    ''' differ only by key.
    ''' </summary>
    Private Shared Function BuildRecords(anchorDay As DateTime) As List(Of DRAVOLIOAgendaSourceRecord)
        Dim records As New List(Of DRAVOLIOAgendaSourceRecord)()

        For dayIndex As Integer = 0 To 41
            Dim currentDay As DateTime = anchorDay.AddDays(dayIndex)
            For slotIndex As Integer = 0 To 29
                Dim hour As Integer = 8 + (slotIndex Mod 10)
                Dim minute As Integer = (slotIndex Mod 2) * 15
                Dim startAt As DateTime = currentDay.AddHours(hour).AddMinutes(minute)
                Dim endAt As DateTime = startAt.AddMinutes(30)
                ' Zero-padded, culture-invariant keys such as "event-007-03" sort in generation
                ' order.
                Dim key As String = "event-" & dayIndex.ToString("000", System.Globalization.CultureInfo.InvariantCulture) &
                                    "-" & slotIndex.ToString("00", System.Globalization.CultureInfo.InvariantCulture)
                records.Add(DRAVOLIOAgendaSourceRecord.Create(key, "Agenda event " & key, startAt, endAt, "Source range proof", "key", "title", "start", "end", "detail"))
            Next
        Next

        Return records
    End Function

    ''' <summary>
    ''' Non-record items and records without a "key" field both resolve to an empty string instead
    ''' of throwing.
    ''' </summary>
    Private Shared Function ResolveProbeKey(item As Object) As String
        Dim sourceRecord As DRAVOLIOAgendaSourceRecord = TryCast(item, DRAVOLIOAgendaSourceRecord)
        If sourceRecord Is Nothing Then
            Return String.Empty
        End If

        Dim value As Object = Nothing
        If sourceRecord.TryGetField("key", value) Then
            Return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
        End If

        Return String.Empty
    End Function

    Private Shared Function ContainsKey(keys As IReadOnlyList(Of String), key As String) As Boolean
        ' Null becomes empty and surrounding spaces are ignored; a blank key never matches.
        Dim normalizedKey As String = If(key, String.Empty).Trim()
        If keys Is Nothing OrElse normalizedKey.Length = 0 Then
            Return False
        End If

        For Each item As String In keys
            ' Ordinal, case-insensitive, consistent with the selection comparisons in Run.
            If String.Equals(item, normalizedKey, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Shared Sub AssertSnapshot(failures As List(Of String),
                                      snapshot As DRAVOLIOAgendaVisibleRangeWindowSnapshot,
                                      mode As DRAVOLIOAgendaViewMode,
                                      expectedVisible As Integer,
                                      expectedTotal As Integer,
                                      expectedCapacity As Integer,
                                      label As String)
        ' Returns early, because every later check would dereference the missing snapshot.
        If snapshot Is Nothing Then
            failures.Add(label & " snapshot was not created.")
            Return
        End If

        If snapshot.Mode <> mode Then
            failures.Add(label & " snapshot mode mismatch.")
        End If

        If snapshot.TotalEvents <> expectedTotal Then
            failures.Add(label & " total event count mismatch.")
        End If

        If snapshot.VisibleEventCount <> expectedVisible Then
            failures.Add(label & " visible event count mismatch: expected " & expectedVisible.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                         ", got " & snapshot.VisibleEventCount.ToString(System.Globalization.CultureInfo.InvariantCulture) & ".")
        End If

        If snapshot.RequestedEventCapacity <> expectedCapacity Then
            failures.Add(label & " requested capacity mismatch.")
        End If

        ' A snapshot may realize fewer events than requested but never more.
        If snapshot.RealizedEventCount > expectedCapacity Then
            failures.Add(label & " realized too many events.")
        End If

        If Not snapshot.IsBounded Then
            failures.Add(label & " snapshot is not bounded.")
        End If

        ' All three callers use capacities (6, 20, 24) well below the visible count, so each
        ' window is expected to cover only part of the agenda.
        If Not snapshot.CoversPartialAgenda Then
            failures.Add(label & " snapshot does not prove a partial agenda window.")
        End If
    End Sub

End Class

''' <summary>
''' Immutable outcome of Run: a pass flag plus a read-only list of failure messages.
''' </summary>
Friend NotInheritable Class DRAVOLIOAgendaViewSourceRangeWindowingGateResult

    Private ReadOnly _failures As IReadOnlyList(Of String)

    ''' <summary>
    ''' Passed is taken as given and not derived from the failures; null input yields an empty list.
    ''' </summary>
    Friend Sub New(passed As Boolean, failures As IEnumerable(Of String))
        Me.Passed = passed
        Dim normalizedFailures As New List(Of String)()
        If failures IsNot Nothing Then
            For Each failure As String In failures
                ' Blank messages are dropped and the rest trimmed.
                If Not String.IsNullOrWhiteSpace(failure) Then
                    normalizedFailures.Add(failure.Trim())
                End If
            Next
        End If
        ' Copied into a new array, so later changes to the caller's list do not reach Failures.
        _failures = New ObjectModel.ReadOnlyCollection(Of String)(normalizedFailures.ToArray())
    End Sub

    Friend ReadOnly Property Passed As Boolean

    Friend ReadOnly Property Failures As IReadOnlyList(Of String)
        Get
            Return _failures
        End Get
    End Property

End Class

''' <summary>
''' Unlike Run, this gate records no messages; any failed check or exception yields only False.
''' </summary>
Friend NotInheritable Class DRAVOLIOAgendaViewRecurrenceTimeZoneGate

    Private Sub New()
    End Sub

    Friend Shared Function Passes() As Boolean
        Try
            ' 29 March with Unspecified kind, so no local or UTC conversion is implied by the
            ' DateTime values themselves.
            Dim anchorDay As New DateTime(2026, 3, 29, 9, 0, 0, DateTimeKind.Unspecified)
            If Not DRAVOLIOAgendaViewPolicy.HasRecurrenceTimeZonePolicyPath() Then
                Return False
            End If

            If Not DRAVOLIOAgendaViewPolicy.HasDeterministicNowProviderPath() Then
                Return False
            End If

            ' Arguments: timestamp, day, hours 1 to 23, and the fixed now provider.
            Dim policy As DRAVOLIOAgendaTemporalPolicySnapshot = DRAVOLIOAgendaTemporalPolicy.CreatePolicySnapshot(
                anchorDay,
                anchorDay.Date,
                1,
                23,
                Function() anchorDay)

            If policy Is Nothing OrElse Not policy.IsProductionPolicyClosed Then
                Return False
            End If

            ' Passing requires a closed policy that does not own recurrence expansion or a
            ' time-zone database yet accepts concrete timestamps.
            If policy.OwnsRecurrenceExpansion Then
                Return False
            End If

            If policy.OwnsTimeZoneDatabase Then
                Return False
            End If

            If Not policy.AcceptsConcreteTimestamps Then
                Return False
            End If

            If policy.SampleWindow Is Nothing OrElse policy.SampleWindow.DurationMinutes <= 0 Then
                Return False
            End If

            ' Wall-clock 01:30 to 03:30 on the anchor day, checked against the same 1–23 hour
            ' range.
            Dim dstWindow As DRAVOLIOAgendaVisualTimeWindow = DRAVOLIOAgendaTemporalPolicy.CreateWindow(
                New DateTime(2026, 3, 29, 1, 30, 0, DateTimeKind.Unspecified),
                New DateTime(2026, 3, 29, 3, 30, 0, DateTimeKind.Unspecified),
                anchorDay.Date,
                1,
                23)

            If dstWindow Is Nothing OrElse Not dstWindow.IsValid Then
                Return False
            End If

            If DateTime.Compare(dstWindow.EventDay, anchorDay.Date) <> 0 Then
                Return False
            End If

            ' Minutes from midnight: 1×60+30 = 90 and 3×60+30 = 210, so the window must stay 120
            ' minutes wide with no offset applied.
            If dstWindow.StartMinute <> 90 OrElse dstWindow.EndMinute <> 210 Then
                Return False
            End If

            Dim agenda As DRAVOLIOAgendaView = DRAVOLIOAgendaView.Create("Temporal gate", anchorDay.Date) _
                .WithHours(1, 23)
            agenda.SetNowProviderForTests(Function() anchorDay)
            ' 10:00 to 11:00 on the anchor day, inside the 1–23 hour range; the final argument is
            ' Nothing.
            agenda.AddEvent("concrete", "Concrete timestamp", anchorDay.AddHours(1), anchorDay.AddHours(2), Nothing)

            If agenda.EventCount <> 1 Then
                Return False
            End If

            ' The event must be both selectable and reported back as the selected key.
            If Not agenda.SelectEvent("concrete") Then
                Return False
            End If

            If Not String.Equals(agenda.SelectedEventKey, "concrete", StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Any exception is handed to the silencer and turns into a plain False result.
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOAgendaViewRecurrenceTimeZoneGate", "Passes")
            Return False
        End Try
    End Function

End Class

End Namespace
