' Implements a Skia-drawn agenda control that keeps a sorted list of timed events and shows them
' as a single-day timeline or as a week or month grid of day cells. Events arrive either through
' AddEvent or by projecting an items source into the same list, and a manual edit drops the source
' binding. Every paint rebuilds the header button rects, the events rect and the per-event hit
' rects, and the mouse handlers test pointer positions against whatever the last paint stored.
' Selection is an index into the sorted list that is re-resolved by key after each re-sort. In Day
' mode a selection change runs a timeline that slides a highlight from the old slot to the new
' one.
Option Strict On
Option Explicit On

Imports Privarex.UI.Controls
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Core
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Timing
Imports Privarex.UI.Values
Imports Privarex.UI.DataBinding
Imports SkiaSharp
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms

Namespace Components
''' <summary>
''' DRAVOLIOAgendaView provides a calendar-agenda event composite surface by
''' delegating header/body/footer behavior to focused partial modules.
''' </summary>
Partial Public NotInheritable Class DRAVOLIOAgendaView
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    #Region "State"

    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
    ''' <summary>
    ''' All events, kept sorted by day, start minute and then title (ignoring case) by
    ''' NormalizeEventOrderAndSelection. Every index field below points into this order, so any
    ''' insertion or re-sort has to be followed by re-resolving the selection.
    ''' </summary>
    Private ReadOnly _events As New List(Of AgendaEventState)()
    ''' <summary>
    ''' Hit rectangles rebuilt on each body paint, in drawing order. The pointer handlers read them,
    ''' so before the first paint, or right after _events changes, they still describe the previous
    ''' frame.
    ''' </summary>
    Private ReadOnly _eventHitRects As New List(Of AgendaEventHit)()
    Private _title As String = "Agenda"
    Private _day As Date = Date.Today.Date
    Private _viewMode As DRAVOLIOAgendaViewMode = DRAVOLIOAgendaViewMode.Day
    ''' <summary>
    ''' Clock used for the now marker, the today highlight in the grid and MoveToday; tests swap it
    ''' through SetNowProviderForTests.
    ''' </summary>
    Private _nowProvider As Func(Of Date) = Function() DRAVOLIOTimeProvider.LocalNow()
    ''' <summary>
    ''' Visible hour range of the timeline. The setters and WithHours pass the pair through
    ''' NormalizeHourRange together, and event minutes are clamped into this range when events are
    ''' added or projected, not when the range changes later.
    ''' </summary>
    Private _startHour As Integer = 8
    Private _endHour As Integer = 18

    ''' <summary>
    ''' Index into _events, or -1 for no selection; after normalization it must also name an event
    ''' visible in the current view.
    ''' </summary>
    Private _selectedEventIndex As Integer = -1
    Private _hoverEventIndex As Integer = -1
    Private _pressedEventIndex As Integer = -1
    ''' <summary>
    ''' Position of the first shown event within the visible-event list, not an index into _events;
    ''' kept in range by EnsureVisibleEventIndex and EnsureVisibleEventPosition and used as the
    ''' start of the diagnostic window.
    ''' </summary>
    Private _topEventIndex As Integer

    ''' <summary>
    ''' Hover and pressed flags for the two navigation buttons; the pressed pair lets a click fire
    ''' only when press and release land on the same button.
    ''' </summary>
    Private _hoverPrevious As Boolean
    Private _hoverNext As Boolean
    Private _pressedPrevious As Boolean
    Private _pressedNext As Boolean

    ''' <summary>
    ''' Rectangles stored by the last Render and used for hit-testing. SKRect.Empty has no area, so
    ''' Contains is false for them until something is drawn.
    ''' </summary>
    Private _previousRect As SKRect = SKRect.Empty
    Private _nextRect As SKRect = SKRect.Empty
    Private _contentRect As SKRect = SKRect.Empty
    Private _eventsRect As SKRect = SKRect.Empty

    Public Event AgendaChanged As EventHandler
    Public Event SelectedEventChanged As EventHandler

    ''' <summary>
    ''' Items-source binding. _agendaSourceRevision stays -1 while unbound and otherwise holds the
    ''' revision of the last projected snapshot.
    ''' </summary>
    Private _agendaItemsSource As IMASItemsSource
    Private _agendaSourceDefinition As DRAVOLIOAgendaSourceDefinition
    Private _agendaSourceRevision As Integer = -1
    ''' <summary>
    ''' Re-entrancy guard set while ReplaceAgendaProjection rewrites _events; it also keeps
    ''' ClearAgendaSourceLinkForManualMutation from treating the projection itself as a manual edit.
    ''' </summary>
    Private _isProjectingAgendaSource As Boolean
    ''' <summary>
    ''' Number of events reported by the visible-range window snapshots when no capacity is
    ''' requested; stored values are kept within 1..1260.
    ''' </summary>
    Private _diagnosticVisibleEventCapacity As Integer = 6
    ''' <summary>
    ''' Selection-motion state: the runner drives _agendaSelectionProgress from 0 to 1 while a
    ''' highlight moves from the From event's slot to the To event's slot. When idle, progress rests
    ''' at 1 and both indices at -1.
    ''' </summary>
    Private _agendaSelectionRunner As DRAVOLIOMotionTimelineRunner
    Private _agendaSelectionFromIndex As Integer = -1
    Private _agendaSelectionToIndex As Integer = -1
    Private _agendaSelectionProgress As Single = 1.0F
    Private _hasAgendaSelectionMotion As Boolean

    #End Region


    #Region "Public Factory"

    ''' <summary>
    ''' Sets fields directly rather than through the properties, so no events are raised and no
    ''' layout refresh is requested. The title is normalized even when Nothing is passed, while the
    ''' day keeps its default of today unless one is supplied.
    ''' </summary>
    Public Shared Function Create(Optional title As String = Nothing, Optional day As Date? = Nothing) As DRAVOLIOAgendaView
        Dim view As New DRAVOLIOAgendaView()
        view._title = DRAVOLIOAgendaViewPolicy.NormalizeTitle(title)

        If day.HasValue Then
            view._day = DRAVOLIOAgendaViewPolicy.NormalizeDay(day.Value)
        End If

        Return view
    End Function

    #End Region


    #Region "Public Properties"

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            Dim normalized As String = DRAVOLIOAgendaViewPolicy.NormalizeTitle(value)
            ' Ordinal comparison, so a case-only change still counts as a change. No AgendaChanged
            ' is raised for a title change, only a layout refresh and repaint.
            If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                _title = normalized
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAgendaView.Title")
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property Day As Date
        Get
            Return _day
        End Get
        Set(value As Date)
            Dim normalized As Date = DRAVOLIOAgendaViewPolicy.NormalizeDay(value)
            ' Motion is stopped before the day changes because its indices refer to slots of the
            ' old day. Pointer state is reset because the stored hit rects belong to the previous
            ' frame, and normalization then drops a selection that falls outside the new day's
            ' view.
            If Date.Compare(_day, normalized) <> 0 Then
                StopAgendaEventSelectionMotion(True)
                _day = normalized
                ResetPointerState()
                NormalizeEventOrderAndSelection()
                InvalidateVisual()
                RaiseAgendaChangedSafe()
            End If
        End Set
    End Property

    Public Property ViewMode As DRAVOLIOAgendaViewMode
        Get
            Return _viewMode
        End Get
        Set(value As DRAVOLIOAgendaViewMode)
            Dim normalized As DRAVOLIOAgendaViewMode = DRAVOLIOAgendaViewPolicy.NormalizeViewMode(value)
            ' Same sequence as the Day setter, plus a layout refresh because a view-mode change is
            ' reported as size-affecting.
            If _viewMode <> normalized Then
                StopAgendaEventSelectionMotion(True)
                _viewMode = normalized
                ResetPointerState()
                NormalizeEventOrderAndSelection()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAgendaView.ViewMode")
                InvalidateVisual()
                RaiseAgendaChangedSafe()
            End If
        End Set
    End Property

    Public Property StartHour As Integer
        Get
            Return _startHour
        End Get
        Set(value As Integer)
            ' NormalizeHourRange works on both ends by reference, so setting the start can also
            ' move the end; that is why the change check covers both fields. Hour changes raise no
            ' event.
            Dim startValue As Integer = value
            Dim endValue As Integer = _endHour
            DRAVOLIOAgendaViewPolicy.NormalizeHourRange(startValue, endValue)
            If _startHour <> startValue OrElse _endHour <> endValue Then
                _startHour = startValue
                _endHour = endValue
                NormalizeEventOrderAndSelection()
                InvalidateVisual()
            End If
        End Set
    End Property

    Public Property EndHour As Integer
        Get
            Return _endHour
        End Get
        Set(value As Integer)
            ' Mirror of StartHour: the normalized start may end up different from the stored one
            ' as well.
            Dim startValue As Integer = _startHour
            Dim endValue As Integer = value
            DRAVOLIOAgendaViewPolicy.NormalizeHourRange(startValue, endValue)
            If _startHour <> startValue OrElse _endHour <> endValue Then
                _startHour = startValue
                _endHour = endValue
                NormalizeEventOrderAndSelection()
                InvalidateVisual()
            End If
        End Set
    End Property

    Public ReadOnly Property EventCount As Integer
        Get
            Return _events.Count
        End Get
    End Property

    Public ReadOnly Property SelectedEventKey As String
        Get
            ' Empty string when nothing is selected. ReplaceAgendaProjection compares this value
            ' before and after a rebuild to decide whether to raise SelectedEventChanged.
            Dim selected As AgendaEventState = GetSelectedEvent()
            If selected Is Nothing Then
                Return String.Empty
            End If
            Return selected.Key
        End Get
    End Property

    Public ReadOnly Property SummaryText As String
        Get
            ' Counts events in the whole current view (day, week or month), not only those that
            ' fit on screen.
            Return DRAVOLIOAgendaViewPolicy.BuildSummary(GetVisibleEventCountForCurrentView(), _day, _viewMode)
        End Get
    End Property

    #End Region


    #Region "Public API"

    Public Function GetEventKeys() As IReadOnlyList(Of String)
        ' Returns a copy in the current sorted order, so later edits do not show through the
        ' returned list.
        Dim keys As New List(Of String)()
        For Each item As AgendaEventState In _events
            keys.Add(item.Key)
        Next
        Return New ReadOnlyCollection(Of String)(keys)
    End Function

    Public Function AddEvent(eventKey As String, title As String, startTime As Date, endTime As Date, Optional detail As String = Nothing) As DRAVOLIOAgendaView
        ' At 128 events further adds are ignored and the view is returned unchanged, with no error
        ' result.
        If _events.Count >= 128 Then
            Return Me
        End If

        ' The key is normalized with a fallback built from the prefix and the next one-based
        ' position, and a key already present (ordinal, after trimming) makes the call a no-op.
        ' Both checks come before the source link is dropped, so a rejected add leaves any binding
        ' in place.
        Dim normalizedKey As String = DRAVOLIOAgendaViewPolicy.NormalizeKey(eventKey, "event", _events.Count + 1)
        If FindEventIndex(normalizedKey) >= 0 Then
            Return Me
        End If
        ' Adding by hand detaches an items source, so later source changes can no longer overwrite
        ' this event.
        ClearAgendaSourceLinkForManualMutation()

        Dim eventDay As Date = DRAVOLIOAgendaViewPolicy.NormalizeEventDay(startTime, _day)
        Dim startMinute As Integer = DRAVOLIOAgendaViewPolicy.ClampMinuteToRange(DRAVOLIOAgendaViewPolicy.MinutesOfDay(startTime), _startHour, _endHour)
        Dim endMinute As Integer = DRAVOLIOAgendaViewPolicy.ClampMinuteToRange(DRAVOLIOAgendaViewPolicy.MinutesOfDay(endTime), _startHour, _endHour)
        ' If clamping leaves the end at or before the start, the event gets a 30-minute length
        ' capped at the range end: with an end hour of 18, start 600 and end 590 become 600–630,
        ' while start 1070 becomes 1070–1080.
        If endMinute <= startMinute Then
            endMinute = Math.Min(_endHour * 60, startMinute + 30)
        End If

        _events.Add(New AgendaEventState(normalizedKey, DRAVOLIOAgendaViewPolicy.NormalizeEventTitle(title), DRAVOLIOAgendaViewPolicy.NormalizeEventDetail(detail), eventDay, startMinute, endMinute))
        ' Re-sorting after the append keeps the list order and re-resolves the selected index by
        ' key.
        NormalizeEventOrderAndSelection()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAgendaView.AddEvent")
        InvalidateVisual()
        RaiseAgendaChangedSafe()
        Return Me
    End Function

    Public Function ClearEvents() As DRAVOLIOAgendaView
        ' Clearing an empty list does nothing at all: no source detach and no events.
        If _events.Count = 0 Then
            Return Me
        End If

        ClearAgendaSourceLinkForManualMutation()
        StopAgendaEventSelectionMotion(True)
        _events.Clear()
        _selectedEventIndex = -1
        _topEventIndex = 0
        ResetPointerState()
        RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAgendaView.ClearEvents")
        InvalidateVisual()
        RaiseAgendaChangedSafe()
        ' SelectedEventChanged is raised here even when nothing was selected before.
        RaiseSelectedEventChangedSafe()
        Return Me
    End Function

    Public Function SelectEvent(eventKey As String) As Boolean
        ' Returns True for any known key, including one already selected, in which case
        ' SetSelection does nothing. The event does not have to be in the current view.
        Dim index As Integer = FindEventIndex(eventKey)
        If index < 0 Then
            Return False
        End If

        SetSelection(index, True)
        Return True
    End Function

    Public Function MovePreviousDay() As DRAVOLIOAgendaView
        ' Both day moves go through the Day property, so they stop motion, normalize the selection
        ' and raise AgendaChanged.
        Day = _day.AddDays(-1)
        Return Me
    End Function

    Public Function MoveNextDay() As DRAVOLIOAgendaView
        Day = _day.AddDays(1)
        Return Me
    End Function

    Public Function MovePreviousRange() As DRAVOLIOAgendaView
        ' The step for each view mode comes from DRAVOLIOAgendaViewPolicy.MoveRange; the header
        ' buttons, arrow keys and page keys all go through this pair.
        Day = DRAVOLIOAgendaViewPolicy.MoveRange(_day, _viewMode, -1)
        Return Me
    End Function

    Public Function MoveNextRange() As DRAVOLIOAgendaView
        Day = DRAVOLIOAgendaViewPolicy.MoveRange(_day, _viewMode, 1)
        Return Me
    End Function

    Public Function MoveToday() As DRAVOLIOAgendaView
        ' Uses the injectable clock, so with a test provider this moves to the provider's day.
        Day = ResolveNow().Date
        Return Me
    End Function

    Friend Sub SetNowProviderForTests(provider As Func(Of Date))
        ' Nothing restores the default local clock instead of leaving the field empty.
        If provider Is Nothing Then
            _nowProvider = Function() DRAVOLIOTimeProvider.LocalNow()
        Else
            _nowProvider = provider
        End If
    End Sub

    Private Function ResolveNow() As Date
        ' A provider that throws is reported diagnostically and the local clock is used instead,
        ' so painting the now marker does not fail on a bad provider.
        Try
            If _nowProvider Is Nothing Then
                Return DRAVOLIOTimeProvider.LocalNow()
            End If
            Return _nowProvider.Invoke()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOAgendaView.ResolveNow", "ResolveNow")
            Return DRAVOLIOTimeProvider.LocalNow()
        End Try
    End Function

    Public Function WithTitle(value As String) As DRAVOLIOAgendaView
        Title = value
        Return Me
    End Function

    Public Function WithDate(value As Date) As DRAVOLIOAgendaView
        Day = value
        Return Me
    End Function

    Public Function WithViewMode(value As DRAVOLIOAgendaViewMode) As DRAVOLIOAgendaView
        ViewMode = value
        Return Me
    End Function

    Public Function WithHours(startHour As Integer, endHour As Integer) As DRAVOLIOAgendaView
        ' Unlike the StartHour and EndHour setters, both ends are normalized together and applied
        ' without a change check, so normalization and a repaint run on every call.
        Dim startValue As Integer = startHour
        Dim endValue As Integer = endHour
        DRAVOLIOAgendaViewPolicy.NormalizeHourRange(startValue, endValue)
        _startHour = startValue
        _endHour = endValue
        NormalizeEventOrderAndSelection()
        InvalidateVisual()
        Return Me
    End Function

    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOAgendaView
        SetSize(sizeIntent)
        Return Me
    End Function

    #End Region


    #Region "Data Source"

    Friend ReadOnly Property HasAgendaSource As Boolean
        Get
            ' A binding counts only when the source, the definition and its validity check are all
            ' present.
            Return _agendaItemsSource IsNot Nothing AndAlso _agendaSourceDefinition IsNot Nothing AndAlso _agendaSourceDefinition.IsValid
        End Get
    End Property

    Friend ReadOnly Property AgendaSourceRevision As Integer
        Get
            Return _agendaSourceRevision
        End Get
    End Property

    Friend Function SetAgendaSource(source As IMASItemsSource, definition As DRAVOLIOAgendaSourceDefinition, Optional reason As String = "") As DRAVOLIOAgendaView
        ' Invalid input clears an existing binding rather than keeping it.
        If source Is Nothing OrElse definition Is Nothing OrElse Not definition.IsValid Then
            Return ClearAgendaSource(reason)
        End If

        ' The old subscription is removed before the new one is added, so through this method the
        ' handler is attached to at most one source. The rebuild then replaces _events with the
        ' projection immediately.
        DetachAgendaSource()
        _agendaItemsSource = source
        _agendaSourceDefinition = definition
        AddHandler _agendaItemsSource.Changed, AddressOf OnAgendaSourceChanged
        RebuildAgendaFromSource(If(reason, "DRAVOLIOAgendaView.SetAgendaSource"))
        Return Me
    End Function

    Friend Function ClearAgendaSource(Optional reason As String = "") As DRAVOLIOAgendaView
        ' Unlinking keeps the events already projected; only the source, the definition and the
        ' revision are reset before AgendaChanged is raised.
        If _agendaItemsSource Is Nothing AndAlso _agendaSourceDefinition Is Nothing Then
            Return Me
        End If

        DetachAgendaSource()
        _agendaSourceDefinition = Nothing
        _agendaSourceRevision = -1
        InvalidateVisual()
        RaiseAgendaChangedSafe()
        Return Me
    End Function

    Friend Function GetProjectedAgendaEventKeys() As IReadOnlyList(Of String)
        Dim keys As New List(Of String)()
        For Each item As AgendaEventState In _events
            If item IsNot Nothing Then
                keys.Add(item.Key)
            End If
        Next
        Return New ReadOnlyCollection(Of String)(keys)
    End Function

    Private Sub OnAgendaSourceChanged(sender As Object, e As DRAVOLIOItemsSourceChangedEventArgs)
        ' Notifications from any object other than the current source are ignored, which covers a
        ' replaced source that still raises Changed.
        If Not Object.ReferenceEquals(sender, _agendaItemsSource) Then
            Return
        End If

        Dim reason As String = "DRAVOLIOAgendaView.AgendaSourceChanged"
        ' The change's own reason is used when it has text; otherwise a fixed tag is passed to the
        ' rebuild.
        If e IsNot Nothing AndAlso e.Change IsNot Nothing AndAlso e.Change.Reason.Length > 0 Then
            reason = e.Change.Reason
        End If
        RebuildAgendaFromSource(reason)
    End Sub

    Private Sub RebuildAgendaFromSource(reason As String)
        ' Without a usable binding the projection is emptied and the revision set to -1.
        If _agendaItemsSource Is Nothing OrElse _agendaSourceDefinition Is Nothing OrElse Not _agendaSourceDefinition.IsValid Then
            ReplaceAgendaProjection(New List(Of AgendaEventState)(), -1, reason)
            Return
        End If

        Dim snapshot As DRAVOLIOItemsSourceSnapshot = Nothing
        ' A failing snapshot is reported diagnostically and treated like a missing one: the events
        ' are cleared and the source's current revision is recorded.
        Try
            snapshot = _agendaItemsSource.Snapshot()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOAgendaView.AgendaSourceSnapshot", "RebuildAgendaFromSource")
        End Try

        If snapshot Is Nothing Then
            ReplaceAgendaProjection(New List(Of AgendaEventState)(), _agendaItemsSource.Revision, reason)
            Return
        End If

        Dim projected As New List(Of AgendaEventState)()
        ' Keys already handed out in this projection, compared ignoring case, so two items whose
        ' keys differ only in case still get distinct keys.
        Dim usedKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For itemIndex As Integer = 0 To snapshot.Items.Count - 1
            ' At most 5000 items are projected; the remaining snapshot items are skipped.
            If projected.Count >= 5000 Then
                Exit For
            End If

            Dim sourceItem As DRAVOLIOItemsSourceItem = snapshot.Items(itemIndex)
            If sourceItem Is Nothing Then
                Continue For
            End If

            Dim titleValue As Object = Nothing
            Dim startValue As Object = Nothing
            Dim endValue As Object = Nothing
            Dim startTime As Date
            Dim endTime As Date

            ' An item is dropped unless title, start and end all resolve, both times convert to
            ' dates and the end is strictly after the start. A title field that exists but holds
            ' Nothing still passes the lookup.
            If Not (TryResolveAgendaField(sourceItem.Item, _agendaSourceDefinition.TitleField, titleValue) AndAlso
                    TryResolveAgendaField(sourceItem.Item, _agendaSourceDefinition.StartField, startValue) AndAlso
                    TryResolveAgendaField(sourceItem.Item, _agendaSourceDefinition.EndField, endValue) AndAlso
                    TryCoerceAgendaDateTime(startValue, startTime) AndAlso
                    TryCoerceAgendaDateTime(endValue, endTime) AndAlso
                    Date.Compare(endTime, startTime) > 0) Then
                Continue For
            End If

            Dim keyValue As Object = Nothing
            Dim rawKey As String = String.Empty
            ' The key comes from the optional key field, then from the item's StableKey when that
            ' is empty or whitespace, and is then made unique within this projection.
            If _agendaSourceDefinition.KeyField.Length > 0 AndAlso TryResolveAgendaField(sourceItem.Item, _agendaSourceDefinition.KeyField, keyValue) Then
                rawKey = Convert.ToString(keyValue, CultureInfo.CurrentCulture)
            End If
            If rawKey Is Nothing OrElse rawKey.Trim().Length = 0 Then
                rawKey = sourceItem.StableKey
            End If
            Dim uniqueKey As String = ResolveUniqueAgendaKey(rawKey, "event", projected.Count + 1, usedKeys)

            Dim detailValue As Object = Nothing
            Dim detailText As String = String.Empty
            If _agendaSourceDefinition.DetailField.Length > 0 AndAlso TryResolveAgendaField(sourceItem.Item, _agendaSourceDefinition.DetailField, detailValue) Then
                detailText = Convert.ToString(detailValue, CultureInfo.CurrentCulture)
            End If

            ' Times are reduced to a day plus minutes clamped into the hour range, with the same
            ' 30-minute fallback as AddEvent.
            Dim eventDay As Date = DRAVOLIOAgendaViewPolicy.NormalizeEventDay(startTime, _day)
            Dim startMinute As Integer = DRAVOLIOAgendaViewPolicy.ClampMinuteToRange(DRAVOLIOAgendaViewPolicy.MinutesOfDay(startTime), _startHour, _endHour)
            Dim endMinute As Integer = DRAVOLIOAgendaViewPolicy.ClampMinuteToRange(DRAVOLIOAgendaViewPolicy.MinutesOfDay(endTime), _startHour, _endHour)
            If endMinute <= startMinute Then
                endMinute = Math.Min(_endHour * 60, startMinute + 30)
            End If

            ' This extra check drops an item whose clamped start already sits at the range end,
            ' where the fallback cannot move the end past it: with an end hour of 18, start 1080
            ' gives Math.Min(1080, 1110) = 1080.
            If endMinute > startMinute Then
                projected.Add(New AgendaEventState(uniqueKey, DRAVOLIOAgendaViewPolicy.NormalizeEventTitle(Convert.ToString(titleValue, CultureInfo.CurrentCulture)), DRAVOLIOAgendaViewPolicy.NormalizeEventDetail(detailText), eventDay, startMinute, endMinute))
            End If
        Next

        ' The revision of the snapshot actually read is recorded, not the source's current one.
        ReplaceAgendaProjection(projected, snapshot.Revision, reason)
    End Sub

    Private Sub ReplaceAgendaProjection(events As List(Of AgendaEventState), revision As Integer, reason As String)
        ' A nested call made while a projection is in progress, for example from a handler of the
        ' events raised below, is ignored.
        If _isProjectingAgendaSource Then
            Return
        End If

        _isProjectingAgendaSource = True
        Try
            ' The selected key is captured before the list is cleared so the same event can be
            ' reselected by key in the new list; if it is gone, the selection ends up cleared.
            Dim previousSelectedKey As String = SelectedEventKey
            StopAgendaEventSelectionMotion(True)
            _events.Clear()
            _selectedEventIndex = -1
            _hoverEventIndex = -1
            _pressedEventIndex = -1
            ' Hover and pressed indices are cleared here because they refer to the old list.
            _topEventIndex = 0

            If events IsNot Nothing Then
                For Each item As AgendaEventState In events
                    If item IsNot Nothing Then
                        _events.Add(item)
                    End If
                Next
            End If

            _agendaSourceRevision = revision
            If previousSelectedKey.Length > 0 Then
                _selectedEventIndex = FindEventIndex(previousSelectedKey)
            End If

            ' Sorting also re-resolves the selection and drops it if the event is not in the
            ' current view.
            NormalizeEventOrderAndSelection()
            ResetPointerState()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAgendaView.AgendaSource")
            InvalidateVisual()
            RaiseAgendaChangedSafe()

            ' SelectedEventChanged is raised only when the selected key actually differs, so a
            ' rebuild that keeps the same event selected is silent about selection.
            If Not String.Equals(previousSelectedKey, SelectedEventKey, StringComparison.Ordinal) Then
                RaiseSelectedEventChangedSafe()
            End If
        Finally
            _isProjectingAgendaSource = False
        End Try
    End Sub

    Private Sub DetachAgendaSource()
        ' A failure while unsubscribing is reported and the field is cleared either way, so the
        ' view drops its reference to the source it tried to leave. The definition is left alone;
        ' callers reset it when needed.
        If _agendaItemsSource IsNot Nothing Then
            Try
                RemoveHandler _agendaItemsSource.Changed, AddressOf OnAgendaSourceChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOAgendaView.DetachAgendaSource", "DetachAgendaSource")
            End Try
        End If
        _agendaItemsSource = Nothing
    End Sub

    Private Sub ClearAgendaSourceLinkForManualMutation()
        ' Runs only for edits made outside a projection and only while a source is attached.
        If Not _isProjectingAgendaSource AndAlso _agendaItemsSource IsNot Nothing Then
            DetachAgendaSource()
            _agendaSourceDefinition = Nothing
            _agendaSourceRevision = -1
        End If
    End Sub

    Private Shared Function ResolveUniqueAgendaKey(rawKey As String, fallbackPrefix As String, index As Integer, usedKeys As HashSet(Of String)) As String
        ' Without a set the normalized key is returned unchecked.
        Dim normalized As String = DRAVOLIOAgendaViewPolicy.NormalizeKey(rawKey, fallbackPrefix, index)
        If usedKeys Is Nothing Then
            Return normalized
        End If

        If Not usedKeys.Contains(normalized) Then
            usedKeys.Add(normalized)
            Return normalized
        End If

        ' Collisions get a numeric suffix on a base cut to 56 characters: if "standup" is taken
        ' the result is "standup-2", and a third such item gets "standup-3".
        Dim suffix As Integer = 2
        Dim baseKey As String = normalized
        If baseKey.Length > 56 Then
            baseKey = baseKey.Substring(0, 56)
        End If

        Do
            Dim candidate As String = baseKey & "-" & suffix.ToString(CultureInfo.InvariantCulture)
            If Not usedKeys.Contains(candidate) Then
                usedKeys.Add(candidate)
                Return candidate
            End If
            suffix += 1
        Loop While suffix < 100000

        ' After suffixes 2 through 99999 are all taken, the key falls back to one built only from
        ' the prefix and position, and that key is not added to the set.
        Return DRAVOLIOAgendaViewPolicy.NormalizeKey(fallbackPrefix, fallbackPrefix, index)
    End Function

    ''' <summary>
    ''' Looks up a named value on a source item. It tries, in order: DRAVOLIOAgendaSourceRecord, a
    ''' string-keyed generic dictionary, a non-generic dictionary, then a public instance property
    ''' or field matched by case-insensitive name. Dictionary lookups use that dictionary's own key
    ''' comparison. A found Nothing value still returns True.
    ''' </summary>
    Private Shared Function TryResolveAgendaField(item As Object, fieldName As String, ByRef value As Object) As Boolean
        value = Nothing
        Dim name As String = If(fieldName, String.Empty).Trim()
        If item Is Nothing OrElse name.Length = 0 Then
            Return False
        End If

        Dim record As DRAVOLIOAgendaSourceRecord = TryCast(item, DRAVOLIOAgendaSourceRecord)
        If record IsNot Nothing AndAlso record.TryGetField(name, value) Then
            Return True
        End If

        Dim genericDictionary As IDictionary(Of String, Object) = TryCast(item, IDictionary(Of String, Object))
        If genericDictionary IsNot Nothing AndAlso genericDictionary.TryGetValue(name, value) Then
            Return True
        End If

        Dim dictionary As IDictionary = TryCast(item, IDictionary)
        If dictionary IsNot Nothing AndAlso dictionary.Contains(name) Then
            value = dictionary(name)
            Return True
        End If

        Dim flags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.Public
        Dim itemType As Type = item.GetType()
        Dim propertyInfo As PropertyInfo = itemType.GetProperty(name, flags)
        ' Indexed properties are skipped because they cannot be read without index arguments.
        If propertyInfo IsNot Nothing AndAlso propertyInfo.GetIndexParameters().Length = 0 Then
            value = propertyInfo.GetValue(item, Nothing)
            Return True
        End If

        Dim fieldInfo As FieldInfo = itemType.GetField(name, flags)
        If fieldInfo IsNot Nothing Then
            value = fieldInfo.GetValue(item)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Date values pass through unchanged. Anything else is formatted with the current culture and
    ''' parsed first with the current culture, then with the invariant culture; Nothing or text
    ''' neither accepts fails and leaves MinValue.
    ''' </summary>
    Private Shared Function TryCoerceAgendaDateTime(value As Object, ByRef result As Date) As Boolean
        result = Date.MinValue
        If value Is Nothing Then
            Return False
        End If

        If TypeOf value Is Date Then
            result = CDate(value)
            Return True
        End If

        Dim text As String = Convert.ToString(value, CultureInfo.CurrentCulture)
        If Date.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, result) Then
            Return True
        End If
        If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then
            Return True
        End If
        Return False
    End Function

    #End Region


    #Region "Event Editing"

    ''' <summary>
    ''' Move and resize share one implementation: both replace the event's whole time window with
    ''' the new start and end.
    ''' </summary>
    Friend Function MoveEventForProductionProof(eventKey As String, newStartTime As Date, newEndTime As Date, Optional reason As String = "DRAVOLIOAgendaView.MoveEvent") As DRAVOLIOAgendaEventEditResult
        Return ApplyEventWindowForProductionProof(eventKey, newStartTime, newEndTime, reason)
    End Function

    Friend Function ResizeEventForProductionProof(eventKey As String, newStartTime As Date, newEndTime As Date, Optional reason As String = "DRAVOLIOAgendaView.ResizeEvent") As DRAVOLIOAgendaEventEditResult
        Return ApplyEventWindowForProductionProof(eventKey, newStartTime, newEndTime, reason)
    End Function

    Private Function ApplyEventWindowForProductionProof(eventKey As String, newStartTime As Date, newEndTime As Date, reason As String) As DRAVOLIOAgendaEventEditResult
        ' Failures come back as a result object with a message instead of an exception, and leave
        ' the event, the selection and any binding untouched.
        Dim key As String = If(eventKey, String.Empty).Trim()
        If key.Length = 0 Then
            Return New DRAVOLIOAgendaEventEditResult(False, String.Empty, _day, 0, 0, False, "Missing event key.")
        End If

        Dim index As Integer = FindEventIndex(key)
        If index < 0 Then
            Return New DRAVOLIOAgendaEventEditResult(False, key, _day, 0, 0, False, "Event key was not found.")
        End If

        ' DRAVOLIOAgendaTemporalPolicy.CreateWindow turns the requested times into a day and
        ' minutes for the hour range; an invalid window is reported with its BoundarySummary.
        Dim window As DRAVOLIOAgendaVisualTimeWindow = DRAVOLIOAgendaTemporalPolicy.CreateWindow(newStartTime, newEndTime, _day, _startHour, _endHour)
        If window Is Nothing OrElse Not window.IsValid Then
            Return New DRAVOLIOAgendaEventEditResult(False, key, _day, 0, 0, False, If(window Is Nothing, "Window was not created.", window.BoundarySummary))
        End If

        ' Binding state is read before the edit so the result can report whether this edit is what
        ' detached a live source.
        Dim wasSourceBound As Boolean = HasAgendaSource
        ClearAgendaSourceLinkForManualMutation()
        ' The event object is edited in place; its key cannot change, so the re-sort below finds
        ' it again by key.
        Dim item As AgendaEventState = _events(index)
        item.EventDay = window.EventDay
        item.StartMinute = window.StartMinute
        item.EndMinute = window.EndMinute
        NormalizeEventOrderAndSelection()
        ' The edited event becomes selected even if it was not before, and the top position moves
        ' so it is in view.
        _selectedEventIndex = FindEventIndex(key)
        Dim visibleIndices As List(Of Integer) = GetVisibleEventIndicesForCurrentView()
        _topEventIndex = DRAVOLIOAgendaViewPolicy.EnsureVisibleEventIndex(visibleIndices.IndexOf(_selectedEventIndex), _topEventIndex, visibleIndices.Count)
        RequestSizeLayoutRefreshForSizeAffectingChange(If(reason, "DRAVOLIOAgendaView.EventEdit"))
        InvalidateVisual()
        RaiseAgendaChangedSafe()
        ' On an accepted edit both events are raised unconditionally.
        RaiseSelectedEventChangedSafe()
        Return New DRAVOLIOAgendaEventEditResult(True, key, window.EventDay, window.StartMinute, window.EndMinute, wasSourceBound AndAlso Not HasAgendaSource, "Accepted bounded visual event edit.")
    End Function

    ''' <summary>
    ''' Same value as AgendaSourceRevision.
    ''' </summary>
    Friend ReadOnly Property AgendaProjectionRevision As Integer
        Get
            Return _agendaSourceRevision
        End Get
    End Property

    #End Region


    #Region "Visible Range Window"

    ''' <summary>
    ''' Reports which visible events fall in a window of capacity positions starting at
    ''' _topEventIndex. With 10 visible events, top position 7 and capacity 6, the window runs from
    ''' 7 to Math.Min(9, 12) = 9, giving three entries; with no visible events the last position is
    ''' -1 and the entry list is empty.
    ''' </summary>
    Friend Function CreateVisibleRangeWindowSnapshot(Optional requestedEventCapacity As Integer = 0) As DRAVOLIOAgendaVisibleRangeWindowSnapshot
        Dim capacity As Integer = ResolveDiagnosticVisibleEventCapacity(requestedEventCapacity)
        Dim visibleIndices As List(Of Integer) = GetVisibleEventIndicesForCurrentView()
        Dim rangeStart As Date = DRAVOLIOAgendaViewPolicy.ResolveRangeStart(_day, _viewMode)
        Dim rangeEnd As Date = DRAVOLIOAgendaViewPolicy.ResolveRangeEndInclusive(_day, _viewMode)

        If visibleIndices.Count <= 0 Then
            Return New DRAVOLIOAgendaVisibleRangeWindowSnapshot(_viewMode, rangeStart, rangeEnd, 0, -1, _events.Count, 0, capacity, _agendaSourceRevision, Array.Empty(Of DRAVOLIOAgendaVisibleEventWindowEntry)())
        End If

        ' The top position is clamped into the visible list, so a stale value after the list
        ' shrinks still yields a window.
        Dim firstPosition As Integer = Math.Max(0, Math.Min(_topEventIndex, visibleIndices.Count - 1))
        Dim lastPosition As Integer = Math.Min(visibleIndices.Count - 1, firstPosition + capacity - 1)
        Dim entries As New List(Of DRAVOLIOAgendaVisibleEventWindowEntry)()

        For position As Integer = firstPosition To lastPosition
            Dim eventIndex As Integer = visibleIndices(position)
            If eventIndex >= 0 AndAlso eventIndex < _events.Count Then
                Dim item As AgendaEventState = _events(eventIndex)
                If item IsNot Nothing Then
                    entries.Add(New DRAVOLIOAgendaVisibleEventWindowEntry(item.Key, item.EventDay, item.StartMinute, item.EndMinute))
                End If
            End If
        Next

        Return New DRAVOLIOAgendaVisibleRangeWindowSnapshot(_viewMode, rangeStart, rangeEnd, firstPosition, lastPosition, _events.Count, visibleIndices.Count, capacity, _agendaSourceRevision, entries)
    End Function

    Friend Function GetRealizedAgendaEventKeys(Optional requestedEventCapacity As Integer = 0) As IReadOnlyList(Of String)
        ' Keys of the snapshot window, in visible-list order.
        Dim snapshot As DRAVOLIOAgendaVisibleRangeWindowSnapshot = CreateVisibleRangeWindowSnapshot(requestedEventCapacity)
        Dim keys As New List(Of String)()
        For Each entry As DRAVOLIOAgendaVisibleEventWindowEntry In snapshot.RealizedEvents
            If entry IsNot Nothing Then
                keys.Add(entry.EventKey)
            End If
        Next
        Return New ReadOnlyCollection(Of String)(keys)
    End Function

    Friend Function HasBoundedVisibleRangeWindow(Optional requestedEventCapacity As Integer = 0) As Boolean
        Return CreateVisibleRangeWindowSnapshot(requestedEventCapacity).IsBounded
    End Function

    Friend Function SetDiagnosticVisibleEventCapacity(capacity As Integer) As Boolean
        ' Non-positive capacities are rejected with False; larger ones are capped at 1260 and the
        ' top position is re-fitted to the new window size.
        If capacity <= 0 Then
            Return False
        End If

        _diagnosticVisibleEventCapacity = Math.Max(1, Math.Min(capacity, 1260))
        _topEventIndex = DRAVOLIOAgendaViewPolicy.EnsureVisibleEventPosition(_topEventIndex, _topEventIndex, GetVisibleEventCountForCurrentView(), _diagnosticVisibleEventCapacity)
        Return True
    End Function

    ''' <summary>
    ''' When the event lies outside the current view, the day is moved to the event's day by writing
    ''' _day directly, bypassing the Day setter: no AgendaChanged, no selection normalization and no
    ''' motion stop happen here, and the selection is set without SelectedEventChanged.
    ''' </summary>
    Friend Function EnsureEventVisible(eventKey As String) As Boolean
        Dim index As Integer = FindEventIndex(eventKey)
        If index < 0 OrElse index >= _events.Count Then
            Return False
        End If

        Dim item As AgendaEventState = _events(index)
        If item Is Nothing Then
            Return False
        End If

        If Not IsEventVisibleInCurrentView(item) Then
            _day = DRAVOLIOAgendaViewPolicy.NormalizeDay(item.EventDay)
        End If

        Dim visibleIndices As List(Of Integer) = GetVisibleEventIndicesForCurrentView()
        Dim position As Integer = visibleIndices.IndexOf(index)
        If position < 0 Then
            Return False
        End If

        _selectedEventIndex = index
        _topEventIndex = DRAVOLIOAgendaViewPolicy.EnsureVisibleEventPosition(position, _topEventIndex, visibleIndices.Count, _diagnosticVisibleEventCapacity)
        ResetPointerState()
        InvalidateVisual()
        Return True
    End Function

    Private Function ResolveDiagnosticVisibleEventCapacity(requestedEventCapacity As Integer) As Integer
        ' A positive request wins over the stored capacity, 6 is the last fallback, and the result
        ' is clamped to 1..1260: a request of 2000 yields 1260, and a request of 0 uses the stored
        ' value.
        Dim capacity As Integer = If(requestedEventCapacity > 0, requestedEventCapacity, _diagnosticVisibleEventCapacity)
        If capacity <= 0 Then
            capacity = 6
        End If
        Return Math.Max(1, Math.Min(capacity, 1260))
    End Function

    #End Region


    #Region "Layout Contract"

    ''' <summary>
    ''' Preferred and minimum sizes run the same intrinsic measure and read different parts of its
    ''' result.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' A missing layout context falls back to the metrics' default size context.
    ''' </summary>
    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If
        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' The measure does not depend on content: desired 760×460, minimum 220×160, a maximum width of
    ''' 1160 with unlimited height and 16 px padding on each side go to DRAVOLIOSizeResolver with
    ''' the caller's size intent.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim desiredSize As New SKSize(760.0F, 460.0F)
        Dim minimumSize As New SKSize(220.0F, 160.0F)
        Return DRAVOLIOSizeResolver.FromMeasured(desiredSize, minimumSize, New SKSize(1160.0F, Single.PositiveInfinity), intent, sizeContext, True, True, New DRAVOLIOLayoutInset(16.0F, 16.0F, 16.0F, 16.0F), DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
    End Function

    #End Region


    #Region "Timed Layout"

    ''' <summary>
    ''' Produces one rectangle per event on _day that overlaps the hour range. Candidates are
    ''' clipped to the range, sorted by start, end and title, split into overlap groups, and each
    ''' group is laid out in side-by-side lanes by AddTimedLayoutGroup. An empty list, a body or
    ''' timeline of a pixel or less, or an empty hour range give no slots.
    ''' </summary>
    Private Function BuildTimedEventLayout(body As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan) As List(Of AgendaEventLayoutSlot)
        Dim slots As New List(Of AgendaEventLayoutSlot)()
        If body.Width <= 1.0F OrElse body.Height <= 1.0F Then
            Return slots
        End If
        If _events.Count = 0 Then
            Return slots
        End If

        Dim timelineRect As SKRect = ResolveTimelineEventsRect(body, isRtl, plan)
        If timelineRect.Width <= 1.0F OrElse timelineRect.Height <= 1.0F Then
            Return slots
        End If

        Dim rangeStartMinute As Integer = _startHour * 60
        Dim rangeEndMinute As Integer = _endHour * 60
        If rangeEndMinute <= rangeStartMinute Then
            Return slots
        End If

        Dim candidates As New List(Of AgendaEventLayoutCandidate)()
        For eventIndex As Integer = 0 To _events.Count - 1
            Dim item As AgendaEventState = _events(eventIndex)
            ' Only the selected day is laid out here; DrawAgendaBody calls this for Day mode only.
            If Date.Compare(DRAVOLIOAgendaViewPolicy.NormalizeDay(item.EventDay), _day) = 0 Then
                Dim clippedStart As Integer = Math.Max(rangeStartMinute, item.StartMinute)
                Dim clippedEnd As Integer = Math.Min(rangeEndMinute, item.EndMinute)
                If clippedEnd > clippedStart Then
                    candidates.Add(New AgendaEventLayoutCandidate(eventIndex, clippedStart, clippedEnd))
                End If
            End If
        Next

        If candidates.Count = 0 Then
            Return slots
        End If

        ' The sort order decides lane assignment: earlier starts claim lanes first, and among
        ' equal starts the shorter event goes first.
        candidates.Sort(Function(left As AgendaEventLayoutCandidate, right As AgendaEventLayoutCandidate)
                            Dim comparison As Integer = left.StartMinute.CompareTo(right.StartMinute)
                            If comparison <> 0 Then
                                Return comparison
                            End If
                            comparison = left.EndMinute.CompareTo(right.EndMinute)
                            If comparison <> 0 Then
                                Return comparison
                            End If
                            Return StringComparer.OrdinalIgnoreCase.Compare(_events(left.EventIndex).Title, _events(right.EventIndex).Title)
                        End Function)

        Dim group As New List(Of AgendaEventLayoutCandidate)()
        Dim groupEndMinute As Integer = -1
        Dim overlapGroupIndex As Integer = 0

        ' A group closes when a candidate starts at or after the latest end seen so far. With A
        ' 540–600, B 570–630 and C 630–660, A and B share group 0 (end 630) and C opens group 1,
        ' so an event starting exactly when the group ends is laid out on its own.
        For Each candidate As AgendaEventLayoutCandidate In candidates
            If group.Count > 0 AndAlso candidate.StartMinute >= groupEndMinute Then
                AddTimedLayoutGroup(slots, group, overlapGroupIndex, timelineRect, dpi, isRtl, rangeStartMinute, rangeEndMinute)
                group.Clear()
                overlapGroupIndex += 1
                groupEndMinute = -1
            End If
            group.Add(candidate)
            groupEndMinute = Math.Max(groupEndMinute, candidate.EndMinute)
        Next

        If group.Count > 0 Then
            AddTimedLayoutGroup(slots, group, overlapGroupIndex, timelineRect, dpi, isRtl, rangeStartMinute, rangeEndMinute)
        End If

        ' Slots are reordered by start, lane and index. This is the order they are painted and
        ' pushed into the hit list, so where rects overlap the earlier one wins the hit test.
        slots.Sort(Function(left As AgendaEventLayoutSlot, right As AgendaEventLayoutSlot)
                       Dim comparison As Integer = left.StartMinute.CompareTo(right.StartMinute)
                       If comparison <> 0 Then
                           Return comparison
                       End If
                       comparison = left.LaneIndex.CompareTo(right.LaneIndex)
                       If comparison <> 0 Then
                           Return comparison
                       End If
                       Return left.EventIndex.CompareTo(right.EventIndex)
                   End Function)

        Return slots
    End Function

    ''' <summary>
    ''' Gives each candidate the first lane whose last event ended at or before its start, opening a
    ''' new lane otherwise; the group's lane count then sets every member's width.
    ''' </summary>
    Private Sub AddTimedLayoutGroup(slots As List(Of AgendaEventLayoutSlot), group As List(Of AgendaEventLayoutCandidate), overlapGroupIndex As Integer, timelineRect As SKRect, dpi As Single, isRtl As Boolean, startMinute As Integer, endMinute As Integer)
        If slots Is Nothing OrElse group Is Nothing OrElse group.Count = 0 Then
            Return
        End If

        Dim laneEnds As New List(Of Integer)()
        Dim laneByEvent As New Dictionary(Of Integer, Integer)()

        For Each candidate As AgendaEventLayoutCandidate In group
            Dim lane As Integer = -1
            ' Worked example: A 540–600 takes lane 0; B 570–630 cannot reuse lane 0 (600 > 570),
            ' so it opens lane 1; a later D 600–620 reuses lane 0. The group has two lanes, each
            ' half the timeline width.
            For laneIndex As Integer = 0 To laneEnds.Count - 1
                If laneEnds(laneIndex) <= candidate.StartMinute Then
                    lane = laneIndex
                    Exit For
                End If
            Next

            If lane < 0 Then
                lane = laneEnds.Count
                laneEnds.Add(candidate.EndMinute)
            Else
                laneEnds(lane) = candidate.EndMinute
            End If
            laneByEvent(candidate.EventIndex) = lane
        Next

        Dim laneCount As Integer = Math.Max(1, laneEnds.Count)
        Dim laneWidth As Single = timelineRect.Width / laneCount
        ' The gap between lanes is 6 px scaled by DPI, but never more than a fifth of the lane
        ' width, so narrow lanes keep most of their area.
        Dim laneGap As Single = Math.Min(6.0F * Math.Max(0.64F, dpi), Math.Max(0.0F, laneWidth * 0.2F))
        ' DPI is floored at 0.64 here, and since 24 + 12 exceeds 28 the minimum height is 36
        ' scaled units, e.g. 36 px at DPI 1, so short events stay tall enough for a line of text.
        Dim minimumHeight As Single = Math.Max(28.0F * Math.Max(0.64F, dpi), 24.0F * Math.Max(0.64F, dpi) + 12.0F * Math.Max(0.64F, dpi))
        Dim minuteSpan As Single = Math.Max(1, endMinute - startMinute)

        For Each candidate As AgendaEventLayoutCandidate In group
            Dim lane As Integer = 0
            If laneByEvent.ContainsKey(candidate.EventIndex) Then
                lane = laneByEvent(candidate.EventIndex)
            End If

            ' In right-to-left layout lane 0 is placed at the right edge.
            Dim visualLane As Integer = If(isRtl, laneCount - lane - 1, lane)
            Dim laneLeft As Single = timelineRect.Left + visualLane * laneWidth
            ' Vertical position is linear in minutes: with a range of 480–1080 and a 600 px
            ' timeline, a 540–600 event spans 60 to 120 px below the top.
            Dim slotTop As Single = timelineRect.Top + (candidate.StartMinute - startMinute) / minuteSpan * timelineRect.Height
            Dim slotBottom As Single = timelineRect.Top + (candidate.EndMinute - startMinute) / minuteSpan * timelineRect.Height
            If slotBottom - slotTop < minimumHeight Then
                ' Stretching to the minimum height stops at the timeline bottom, so an event near
                ' the end of the range may stay shorter.
                slotBottom = Math.Min(timelineRect.Bottom, slotTop + minimumHeight)
            End If

            ' The snapped rect leaves half a gap on each side and 2 px (DPI-scaled) above and
            ' below while keeping at least 4 px of height; slots too small after snapping are
            ' skipped and get no hit rect.
            Dim slotRect As SKRect = PixelSnap.SnapRect(New SKRect(laneLeft + laneGap * 0.5F, slotTop + 2.0F * dpi, laneLeft + laneWidth - laneGap * 0.5F, Math.Max(slotTop + 4.0F * dpi, slotBottom - 2.0F * dpi)), dpi)
            If slotRect.Width <= 1.0F OrElse slotRect.Height <= 1.0F Then
                Continue For
            End If

            Dim item As AgendaEventState = _events(candidate.EventIndex)
            ' The clipped flags compare the stored minutes with the range, marking events that
            ' continue beyond the visible hours.
            slots.Add(New AgendaEventLayoutSlot(candidate.EventIndex, slotRect, lane, laneCount, overlapGroupIndex, candidate.StartMinute, candidate.EndMinute, item.StartMinute < startMinute, item.EndMinute > endMinute))
        Next
    End Sub

    ''' <summary>
    ''' Removes the time rail from the leading side (left, or right in RTL) when the plan shows one,
    ''' clamping so the rect never inverts.
    ''' </summary>
    Private Function ResolveTimelineEventsRect(body As SKRect, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan) As SKRect
        Dim railWidth As Single = If(plan Is Nothing OrElse Not plan.ShowTimeRail, 0.0F, plan.TimeRailWidthPx)
        If isRtl Then
            Return New SKRect(body.Left, body.Top, Math.Max(body.Left, body.Right - railWidth), body.Bottom)
        End If
        Return New SKRect(Math.Min(body.Right, body.Left + railWidth), body.Top, body.Right, body.Bottom)
    End Function

    ''' <summary>
    ''' Runs the real layout on a body at the origin, with a plan built from the given logical size
    ''' and the default size intent, and maps each slot's index back to its event key.
    ''' </summary>
    Friend Function CreateTimedLayoutEvidenceForTests(widthPx As Single, heightPx As Single, Optional dpi As Single = 1.0F, Optional isRtl As Boolean = False) As IReadOnlyList(Of AgendaEventLayoutEvidence)
        Dim safeDpi As Single = Math.Max(0.64F, dpi)
        Dim body As New SKRect(0.0F, 0.0F, Math.Max(1.0F, widthPx), Math.Max(1.0F, heightPx))
        Dim plan As DRAVOLIOAgendaViewLayoutPlan = DRAVOLIOAgendaViewLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, New SKSize(Math.Max(1.0F, widthPx), Math.Max(1.0F, heightPx)), DRAVOLIOSize.[Default], DRAVOLIOAgendaViewLayoutPlan.Thresholds))
        Dim slots As List(Of AgendaEventLayoutSlot) = BuildTimedEventLayout(body, safeDpi, isRtl, plan)
        Dim evidence As New List(Of AgendaEventLayoutEvidence)()

        For Each slot As AgendaEventLayoutSlot In slots
            Dim key As String = String.Empty
            If slot.EventIndex >= 0 AndAlso slot.EventIndex < _events.Count Then
                key = _events(slot.EventIndex).Key
            End If
            evidence.Add(New AgendaEventLayoutEvidence(key, slot.Rect, slot.LaneIndex, slot.LaneCount, slot.OverlapGroupIndex, slot.StartMinute, slot.EndMinute, slot.ClippedStart, slot.ClippedEnd))
        Next

        Return New ReadOnlyCollection(Of AgendaEventLayoutEvidence)(evidence)
    End Function

    #End Region


    #Region "Rendering"

    ''' <summary>
    ''' Order matters: the card is drawn first, then the content rect is stored and header, body and
    ''' footer paint into it. Each step also stores the rects the pointer handlers use, so
    ''' hit-testing reflects the last completed paint.
    ''' </summary>
    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Dim snappedBounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
        If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then
            Return
        End If

        Dim plan As DRAVOLIOAgendaViewLayoutPlan = DRAVOLIOAgendaViewLayoutPlan.Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, snappedBounds, SizeIntent, DRAVOLIOAgendaViewLayoutPlan.Thresholds))
        _primitives.DrawCardSurface(canvas, ctx, snappedBounds, dpi, ArchitectureContract, DRAVOLIOCardVisualStyle.Secondary)
        _contentRect = PixelSnap.SnapRect(Inset(snappedBounds, plan.PaddingPx), dpi)
        If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then
            Return
        End If

        Dim isRtl As Boolean = DRAVOLIOAgendaViewPolicy.ResolveRightToLeft()
        DrawHeader(canvas, ctx, _contentRect, dpi, isRtl, plan)
        DrawAgendaBody(canvas, ctx, _contentRect, dpi, isRtl, plan)
        DrawFooter(canvas, ctx, _contentRect, dpi, isRtl, plan)
    End Sub

    Private Sub DrawHeader(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
        ' A hidden header empties both button rects so pointer input cannot hit buttons that are
        ' not drawn.
        If plan Is Nothing OrElse Not plan.ShowHeader Then
            _previousRect = SKRect.Empty
            _nextRect = SKRect.Empty
            Return
        End If

        Dim headerHeight As Single = plan.HeaderHeightPx
        Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + headerHeight)
        ' The button size is the plan's size, limited to the header height minus 4 px but never
        ' below 18 px (both DPI-scaled).
        Dim buttonSize As Single = Math.Min(plan.NavButtonSizePx, Math.Max(18.0F * dpi, headerRect.Height - 4.0F * dpi))
        Dim buttonTop As Single = headerRect.Top + (headerRect.Height - buttonSize) * 0.5F
        Dim startButtonRect As New SKRect(headerRect.Left, buttonTop, headerRect.Left + buttonSize, buttonTop + buttonSize)
        Dim endButtonRect As New SKRect(headerRect.Right - buttonSize, buttonTop, headerRect.Right, buttonTop + buttonSize)
        ' In RTL the previous button sits at the right and next at the left; hover and press flags
        ' follow the logical button, not its side.
        _previousRect = If(isRtl, endButtonRect, startButtonRect)
        _nextRect = If(isRtl, startButtonRect, endButtonRect)
        DrawNavButton(canvas, ctx, _previousRect, dpi, True, isRtl)
        DrawNavButton(canvas, ctx, _nextRect, dpi, False, isRtl)

        ' With a subtitle the title takes the top 56 percent of the header and the subtitle starts
        ' at 52 percent, so the two rects overlap slightly.
        Dim titleRect As New SKRect(headerRect.Left + buttonSize + plan.RowGapPx, headerRect.Top, headerRect.Right - buttonSize - plan.RowGapPx, If(plan.ShowHeaderSubtitle, headerRect.Top + headerRect.Height * 0.56F, headerRect.Bottom))
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

        If plan.ShowHeaderSubtitle Then
            Dim subtitleRect As New SKRect(titleRect.Left, headerRect.Top + headerRect.Height * 0.52F, titleRect.Right, headerRect.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, DRAVOLIOAgendaViewPolicy.BuildViewTitle(_day, _viewMode), subtitleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End If

        Using separatorPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(48)}
            canvas.DrawLine(headerRect.Left, headerRect.Bottom, headerRect.Right, headerRect.Bottom, separatorPaint)
        End Using
    End Sub

    Private Sub DrawNavButton(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, isPrevious As Boolean, isRtl As Boolean)
        Dim isHover As Boolean = If(isPrevious, _hoverPrevious, _hoverNext)
        Dim isPressed As Boolean = If(isPrevious, _pressedPrevious, _pressedNext)
        Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
        Dim radius As Single = rect.Height * 0.42F
        ' Pressed shows alpha 64, hover 36, and no fill otherwise.
        Dim fillAlpha As Byte = If(isPressed, CByte(64), If(isHover, CByte(36), CByte(0)))

        If fillAlpha > 0 Then
            Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(fillAlpha)}
                canvas.DrawRoundRect(rect, radius, radius, fillPaint)
            End Using
        End If

        ' The chevron points toward the earlier range: left for previous in LTR, mirrored in RTL
        ' so previous points right.
        Dim pointsBackward As Boolean = If(isPrevious, Not isRtl, isRtl)
        Dim centerX As Single = rect.MidX
        Dim centerY As Single = rect.MidY
        Dim halfWidth As Single = rect.Width * 0.22F
        Dim halfHeight As Single = rect.Height * 0.28F

        Using chevron As New SKPath()
            If pointsBackward Then
                chevron.MoveTo(centerX + halfWidth * 0.45F, centerY - halfHeight)
                chevron.LineTo(centerX - halfWidth * 0.45F, centerY)
                chevron.LineTo(centerX + halfWidth * 0.45F, centerY + halfHeight)
            Else
                chevron.MoveTo(centerX - halfWidth * 0.45F, centerY - halfHeight)
                chevron.LineTo(centerX + halfWidth * 0.45F, centerY)
                chevron.LineTo(centerX - halfWidth * 0.45F, centerY + halfHeight)
            End If

            Using strokePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.4F * dpi, 1.0F), .StrokeCap = SKStrokeCap.Round, .StrokeJoin = SKStrokeJoin.Round, .Color = DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx)}
                canvas.DrawPath(chevron, strokePaint)
            End Using
        End Using
    End Sub

    Private Sub DrawAgendaBody(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
        ' The hit list is cleared on every body paint and refilled by whichever mode draws, so
        ' entries from another mode do not survive a repaint.
        _eventHitRects.Clear()
        ' The body band sits between the plan's header and footer heights, with a row gap on each
        ' side.
        Dim bodyTop As Single = content.Top + plan.HeaderHeightPx
        Dim bodyBottom As Single = content.Bottom - plan.FooterHeightPx
        _eventsRect = PixelSnap.SnapRect(New SKRect(content.Left, bodyTop + plan.RowGapPx, content.Right, bodyBottom - plan.RowGapPx), dpi)

        If _eventsRect.Width <= 1.0F OrElse _eventsRect.Height <= 1.0F Then
            Return
        End If

        ' Other modes draw the day-cell grid, whose chips add their own hit rects; the empty card
        ' is drawn over the grid when the view has no events.
        If _viewMode <> DRAVOLIOAgendaViewMode.Day Then
            DrawAgendaRangeBody(canvas, ctx, _eventsRect, dpi, isRtl, plan)
            If GetVisibleEventCountForCurrentView() = 0 Then
                DrawAgendaEmptyState(canvas, ctx, _eventsRect, dpi, plan)
            End If
            Return
        End If

        ' The rail and now marker are drawn before the empty check, so they show even when the day
        ' has no events.
        DrawTimeRail(canvas, ctx, _eventsRect, dpi, isRtl, plan)
        DrawNowMarker(canvas, ctx, _eventsRect, dpi, isRtl, plan)
        If GetVisibleEventCountForCurrentView() = 0 Then
            DrawAgendaEmptyState(canvas, ctx, _eventsRect, dpi, plan)
            Return
        End If

        Dim slots As List(Of AgendaEventLayoutSlot) = BuildTimedEventLayout(_eventsRect, dpi, isRtl, plan)
        ' Visible events can still produce no slots, for example after the hour range is narrowed
        ' so that an event's stored minutes fall outside it; the empty card is shown then too.
        If slots.Count = 0 Then
            DrawAgendaEmptyState(canvas, ctx, _eventsRect, dpi, plan)
            Return
        End If

        ' The moving selection highlight is drawn before the rows so their content is painted over
        ' it.
        DrawAgendaEventSelectionMotionOverlay(canvas, ctx, slots, dpi, plan)
        For Each slot As AgendaEventLayoutSlot In slots
            _eventHitRects.Add(New AgendaEventHit(slot.EventIndex, slot.Rect))
            DrawEventRow(canvas, ctx, slot.Rect, dpi, isRtl, slot.EventIndex, plan)
        Next
    End Sub

    ''' <summary>
    ''' Labels only the start, middle and end hours. The middle is the start plus half the span, at
    ''' least one hour: 8 to 18 gives 13, and 8 to 9 gives 9, the same as the end label.
    ''' </summary>
    Private Sub DrawTimeRail(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, body As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
        If plan Is Nothing Then
            Return
        End If

        Dim railWidth As Single = plan.TimeRailWidthPx
        If railWidth <= 1.0F OrElse Not plan.ShowTimeRail Then
            Return
        End If

        Dim railRect As SKRect = If(isRtl, New SKRect(body.Right - railWidth, body.Top, body.Right, body.Bottom), New SKRect(body.Left, body.Top, body.Left + railWidth, body.Bottom))
        Dim mutedColor As SKColor = DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx)
        Dim accentColor As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)

        Using railPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = mutedColor.WithAlpha(48)}
            ' The divider sits on the rail's inner edge, next to the events.
            Dim railX As Single = If(isRtl, railRect.Left, railRect.Right)
            canvas.DrawLine(railX, railRect.Top, railX, railRect.Bottom, railPaint)
        End Using

        Dim startText As String = _startHour.ToString("00", CultureInfo.InvariantCulture) & ":00"
        Dim endText As String = _endHour.ToString("00", CultureInfo.InvariantCulture) & ":00"
        Dim startRect As New SKRect(railRect.Left, railRect.Top, railRect.Right, railRect.Top + 26.0F * dpi)
        Dim endRect As New SKRect(railRect.Left, railRect.Bottom - 26.0F * dpi, railRect.Right, railRect.Bottom)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, startText, startRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, mutedColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, endText, endRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, mutedColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

        Dim middleHour As Integer = _startHour + Math.Max(1, (_endHour - _startHour) \ 2)
        Dim middleText As String = middleHour.ToString("00", CultureInfo.InvariantCulture) & ":00"
        Dim middleRect As New SKRect(railRect.Left, railRect.MidY - 13.0F * dpi, railRect.Right, railRect.MidY + 13.0F * dpi)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, middleText, middleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, mutedColor.WithAlpha(150), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

        Using dotPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accentColor.WithAlpha(130)}
            canvas.DrawCircle(railRect.MidX, railRect.MidY, 3.0F * dpi, dotPaint)
        End Using
    End Sub

    ''' <summary>
    ''' The card is at most 72 percent of the width or 320 px (DPI-scaled). When the plan's mode
    ''' value is 3 or more, the card is 58 instead of 86 units tall and the hint line is omitted.
    ''' </summary>
    Private Sub DrawAgendaEmptyState(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, plan As DRAVOLIOAgendaViewLayoutPlan)
        Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
        Dim cardWidth As Single = Math.Min(rect.Width * 0.72F, 320.0F * dpi)
        Dim cardHeight As Single = If(plan IsNot Nothing AndAlso CInt(plan.Mode) >= 3, 58.0F * dpi, 86.0F * dpi)
        Dim cardRect As New SKRect(rect.MidX - cardWidth * 0.5F, rect.MidY - cardHeight * 0.5F, rect.MidX + cardWidth * 0.5F, rect.MidY + cardHeight * 0.5F)

        Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(18)}
            canvas.DrawRoundRect(cardRect, 18.0F * dpi, 18.0F * dpi, fillPaint)
        End Using

        Using borderPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(44)}
            canvas.DrawRoundRect(cardRect, 18.0F * dpi, 18.0F * dpi, borderPaint)
        End Using

        Dim headlineRect As New SKRect(cardRect.Left + 14.0F * dpi, cardRect.Top + 16.0F * dpi, cardRect.Right - 14.0F * dpi, cardRect.Top + 42.0F * dpi)
        Dim hintRect As New SKRect(cardRect.Left + 14.0F * dpi, headlineRect.Bottom + 4.0F * dpi, cardRect.Right - 14.0F * dpi, cardRect.Bottom - 12.0F * dpi)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No events for this day", headlineRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

        If plan Is Nothing OrElse CInt(plan.Mode) < 3 Then
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Use AddEvent to populate the day timeline", hintRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Drawn only when the view day is today by ResolveNow, the current minute lies within the hour
    ''' range (ends included) and the rail is shown. With hours 8–18 at 13:00, progress is (780 −
    ''' 480) / 600 = 0.5, so the line crosses the middle of the body.
    ''' </summary>
    Private Sub DrawNowMarker(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, body As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
        Dim nowValue As Date = ResolveNow()
        If Date.Compare(_day, nowValue.Date) <> 0 Then
            Return
        End If

        Dim nowMinute As Integer = nowValue.Hour * 60 + nowValue.Minute
        Dim rangeStartMinute As Integer = _startHour * 60
        Dim rangeEndMinute As Integer = _endHour * 60
        If nowMinute < rangeStartMinute OrElse nowMinute > rangeEndMinute OrElse rangeEndMinute <= rangeStartMinute OrElse plan Is Nothing Then
            Return
        End If

        Dim railWidth As Single = plan.TimeRailWidthPx
        If railWidth <= 1.0F OrElse Not plan.ShowTimeRail Then
            Return
        End If

        Dim railRect As SKRect = If(isRtl, New SKRect(body.Right - railWidth, body.Top, body.Right, body.Bottom), New SKRect(body.Left, body.Top, body.Left + railWidth, body.Bottom))
        Dim progress As Single = CSng(nowMinute - rangeStartMinute) / CSng(rangeEndMinute - rangeStartMinute)
        ' The line spans the whole body width, across rail and events, while the dot and label sit
        ' on the rail.
        Dim markerY As Single = body.Top + Math.Max(0.0F, Math.Min(1.0F, progress)) * body.Height
        Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)

        Using linePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(70)}
            canvas.DrawLine(body.Left, markerY, body.Right, markerY, linePaint)
        End Using

        Using dotPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(220)}
            canvas.DrawCircle(railRect.MidX, markerY, 4.2F * dpi, dotPaint)
        End Using

        Dim labelRect As New SKRect(railRect.Left, markerY - 10.0F * dpi, railRect.Right, markerY + 10.0F * dpi)
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "now", labelRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Lays out a 7-column grid of day cells starting at the week start or the month grid start;
    ''' the row count follows from the policy's cell count, so 42 cells give 6 rows and 7 cells give
    ''' one.
    ''' </summary>
    Private Sub DrawAgendaRangeBody(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, body As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
        If canvas Is Nothing OrElse body.Width <= 1.0F OrElse body.Height <= 1.0F Then
            Return
        End If

        Dim mode As DRAVOLIOAgendaViewMode = DRAVOLIOAgendaViewPolicy.NormalizeViewMode(_viewMode)
        Dim gridStart As Date
        Select Case mode
            Case DRAVOLIOAgendaViewMode.Day
                Return
            Case DRAVOLIOAgendaViewMode.Month
                gridStart = DRAVOLIOAgendaViewPolicy.ResolveMonthGridStart(_day)
            Case Else
                gridStart = DRAVOLIOAgendaViewPolicy.ResolveWeekStart(_day)
        End Select

        Dim cellCount As Integer = DRAVOLIOAgendaViewPolicy.ResolveRangeCellCount(mode)
        Dim columns As Integer = 7
        Dim rows As Integer = Math.Max(1, CInt(Math.Ceiling(CDbl(cellCount) / CDbl(columns))))
        ' The gap is 45 percent of the plan's row gap, never under 2 px (DPI-scaled).
        Dim gap As Single = Math.Max(2.0F * dpi, If(plan Is Nothing, 4.0F * dpi, plan.RowGapPx * 0.45F))
        Dim cellWidth As Single = Math.Max(1.0F, (body.Width - gap * (columns - 1)) / columns)
        Dim cellHeight As Single = Math.Max(1.0F, (body.Height - gap * (rows - 1)) / rows)
        Dim primaryColor As SKColor = DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx)
        Dim mutedColor As SKColor = DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx)
        Dim accentColor As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)

        For cellIndex As Integer = 0 To cellCount - 1
            Dim column As Integer = cellIndex Mod columns
            ' RTL mirrors the columns so the first day of each row sits at the right.
            If isRtl Then
                column = columns - column - 1
            End If
            Dim row As Integer = cellIndex \ columns
            Dim cellLeft As Single = body.Left + column * (cellWidth + gap)
            Dim cellTop As Single = body.Top + row * (cellHeight + gap)
            Dim cellRect As SKRect = PixelSnap.SnapRect(New SKRect(cellLeft, cellTop, cellLeft + cellWidth, cellTop + cellHeight), dpi)
            Dim cellDay As Date = gridStart.AddDays(cellIndex)
            ' In Month mode, cells from the neighbouring months still show their events but with
            ' muted labels and fainter chips; Week cells are always in scope.
            Dim inScope As Boolean = If(mode = DRAVOLIOAgendaViewMode.Month, cellDay.Month = _day.Month AndAlso cellDay.Year = _day.Year, True)
            Dim isSelectedDay As Boolean = Date.Compare(cellDay, _day) = 0
            Dim isToday As Boolean = Date.Compare(cellDay, ResolveNow().Date) = 0

            Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                ' Fill strength marks the selected day (alpha 28) over today (18) over other days
                ' (8); only the selected day gets the stronger border.
                fillPaint.Color = accentColor.WithAlpha(If(isSelectedDay, CByte(28), If(isToday, CByte(18), CByte(8))))
                canvas.DrawRoundRect(cellRect, 12.0F * dpi, 12.0F * dpi, fillPaint)
            End Using

            Using borderPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi)}
                borderPaint.Color = accentColor.WithAlpha(If(isSelectedDay, CByte(88), CByte(32)))
                canvas.DrawRoundRect(Inset(cellRect, 0.5F * dpi), 12.0F * dpi, 12.0F * dpi, borderPaint)
            End Using

            ' Week cells show the short weekday and day number, month cells only the day number,
            ' both in the current culture.
            Dim labelText As String = If(mode = DRAVOLIOAgendaViewMode.Week, cellDay.ToString("ddd d", CultureInfo.CurrentCulture), cellDay.Day.ToString(CultureInfo.CurrentCulture))
            Dim labelRect As New SKRect(cellRect.Left + 7.0F * dpi, cellRect.Top + 5.0F * dpi, cellRect.Right - 7.0F * dpi, cellRect.Top + 25.0F * dpi)
            Dim labelColor As SKColor = If(inScope, primaryColor, mutedColor.WithAlpha(92))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, labelText, labelRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, labelColor, If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            DrawRangeCellEvents(canvas, ctx, cellRect, dpi, isRtl, cellDay, inScope, plan)
        Next
    End Sub

    ''' <summary>
    ''' Scans every event for this cell's day in list order, so chips appear by start minute and
    ''' then title.
    ''' </summary>
    Private Sub DrawRangeCellEvents(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, isRtl As Boolean, cellDay As Date, inScope As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
        Dim normalizedDay As Date = DRAVOLIOAgendaViewPolicy.NormalizeDay(cellDay)
        Dim dayEventIndices As New List(Of Integer)()
        For eventIndex As Integer = 0 To _events.Count - 1
            If Date.Compare(DRAVOLIOAgendaViewPolicy.NormalizeDay(_events(eventIndex).EventDay), normalizedDay) = 0 Then
                dayEventIndices.Add(eventIndex)
            End If
        Next

        If dayEventIndices.Count = 0 Then
            Return
        End If

        Dim accentColor As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
        Dim primaryColor As SKColor = DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx)
        Dim mutedColor As SKColor = DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx)
        Dim chipTop As Single = rect.Top + 29.0F * dpi
        Dim chipHeight As Single = Math.Max(16.0F * dpi, If(plan Is Nothing, 18.0F * dpi, plan.TimePillHeightPx * 0.76F))
        Dim chipGap As Single = Math.Max(2.0F * dpi, 3.0F * dpi)
        ' The chip count is how many chip-plus-gap rows fit below the label, at least one and at
        ' most four, and never more than the day's events. With 18 px chips, a 3 px gap and 100 px
        ' free, Math.Floor(100 / 21) = 4 chips, and six events then add a "+2 more" line.
        Dim visibleChips As Integer = Math.Min(Math.Min(Math.Max(1, CInt(Math.Floor(CDbl(Math.Max(1.0F, rect.Bottom - chipTop - 4.0F * dpi)) / CDbl(chipGap + chipHeight)))), 4), dayEventIndices.Count)

        For chipIndex As Integer = 0 To visibleChips - 1
            Dim eventIndex As Integer = dayEventIndices(chipIndex)
            Dim item As AgendaEventState = _events(eventIndex)
            Dim chipRect As SKRect = PixelSnap.SnapRect(New SKRect(rect.Left + 7.0F * dpi, chipTop + chipIndex * (chipHeight + chipGap), rect.Right - 7.0F * dpi, chipTop + chipIndex * (chipHeight + chipGap) + chipHeight), dpi)
            If chipRect.Width <= 1.0F OrElse chipRect.Height <= 1.0F Then
                Continue For
            End If

            ' Each drawn chip becomes a hit rect, so clicking a chip selects that event in Week or
            ' Month mode too.
            _eventHitRects.Add(New AgendaEventHit(eventIndex, chipRect))
            Dim isSelected As Boolean = _selectedEventIndex = eventIndex

            Using chipPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                ' Chip alpha: selected 96, in scope 46, outside the month 22.
                chipPaint.Color = accentColor.WithAlpha(If(isSelected, CByte(96), If(inScope, CByte(46), CByte(22))))
                canvas.DrawRoundRect(chipRect, chipRect.Height * 0.5F, chipRect.Height * 0.5F, chipPaint)
            End Using

            Dim textRect As SKRect = Inset(chipRect, 5.0F * dpi)
            Dim chipText As String = DRAVOLIOAgendaViewPolicy.BuildTimeText(item.StartMinute, item.EndMinute) & "  " & item.Title
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, chipText, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, If(inScope, primaryColor, mutedColor), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        Next

        If dayEventIndices.Count > visibleChips Then
            Dim moreRect As New SKRect(rect.Left + 7.0F * dpi, chipTop + visibleChips * (chipHeight + chipGap), rect.Right - 7.0F * dpi, Math.Min(rect.Bottom - 2.0F * dpi, chipTop + visibleChips * (chipHeight + chipGap) + chipHeight))
            ' The overflow line is drawn only when more than 8 px (DPI-scaled) of it fit inside
            ' the cell.
            If moreRect.Height > 8.0F * dpi Then
                Dim moreText As String = "+" & (dayEventIndices.Count - visibleChips).ToString(CultureInfo.CurrentCulture) & " more"
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, moreText, moreRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, mutedColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches _viewMode temporarily to compute the range and counts for the given mode, then
    ''' restores it in Finally, so the visible state is unchanged and no event or repaint is
    ''' triggered. Month ranges cover the whole cell grid and week ranges seven days.
    ''' </summary>
    Friend Function CreateRangeViewEvidenceForTests(mode As DRAVOLIOAgendaViewMode) As AgendaRangeViewEvidence
        Dim previousMode As DRAVOLIOAgendaViewMode = _viewMode
        Try
            _viewMode = DRAVOLIOAgendaViewPolicy.NormalizeViewMode(mode)
            Dim rangeStart As Date
            Dim rangeEnd As Date
            Dim cellCount As Integer = DRAVOLIOAgendaViewPolicy.ResolveRangeCellCount(_viewMode)

            If _viewMode = DRAVOLIOAgendaViewMode.Month Then
                rangeStart = DRAVOLIOAgendaViewPolicy.ResolveMonthGridStart(_day)
                rangeEnd = rangeStart.AddDays(cellCount - 1)
            ElseIf _viewMode = DRAVOLIOAgendaViewMode.Week Then
                rangeStart = DRAVOLIOAgendaViewPolicy.ResolveWeekStart(_day)
                rangeEnd = rangeStart.AddDays(6)
            Else
                rangeStart = _day
                rangeEnd = _day
            End If

            Return New AgendaRangeViewEvidence(_viewMode, rangeStart, rangeEnd, cellCount, GetVisibleEventCountForCurrentView(), GetEventCountForDay(_day))
        Finally
            _viewMode = previousMode
        End Try
    End Function

    ''' <summary>
    ''' Fill alpha follows the last matching rule: pressed 74, else hover 50, else selected 92, else
    ''' 28, so hovering a selected row makes it lighter.
    ''' </summary>
    Private Sub DrawEventRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, isRtl As Boolean, eventIndex As Integer, plan As DRAVOLIOAgendaViewLayoutPlan)
        If eventIndex < 0 OrElse eventIndex >= _events.Count Then
            Return
        End If

        Dim item As AgendaEventState = _events(eventIndex)
        Dim isSelected As Boolean = _selectedEventIndex = eventIndex
        Dim isHover As Boolean = _hoverEventIndex = eventIndex
        ' While the selection highlight is still moving toward this row, its own selected fill and
        ' marker are withheld, so the overlay arrives at full strength instead of the row lighting
        ' up at once.
        If isSelected AndAlso ShouldSuppressAgendaEventSelectionFill(eventIndex) Then
            isSelected = False
        End If
        Dim isPressed As Boolean = _pressedEventIndex = eventIndex

        Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
        Dim fillAlpha As Byte = 28
        If isSelected Then
            fillAlpha = 92
        End If
        If isHover Then
            fillAlpha = 50
        End If
        If isPressed Then
            fillAlpha = 74
        End If

        Dim radius As Single = If(plan Is Nothing, 14.0F * dpi, plan.EventRadiusPx)

        Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(fillAlpha)}
            canvas.DrawRoundRect(rect, radius, radius, fillPaint)
        End Using

        Using borderPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(54)}
            canvas.DrawRoundRect(Inset(rect, 0.5F * dpi), radius, radius, borderPaint)
        End Using

        If isSelected Then
            ' The selection marker is a thin bar on the leading edge, inset 9 px (DPI-scaled) from
            ' top and bottom.
            Dim markerRect As SKRect = If(isRtl, New SKRect(rect.Right - 4.0F * dpi, rect.Top + 9.0F * dpi, rect.Right - 2.0F * dpi, rect.Bottom - 9.0F * dpi), New SKRect(rect.Left + 2.0F * dpi, rect.Top + 9.0F * dpi, rect.Left + 4.0F * dpi, rect.Bottom - 9.0F * dpi))
            Using markerPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(230)}
                canvas.DrawRoundRect(markerRect, 2.0F * dpi, 2.0F * dpi, markerPaint)
            End Using
        End If

        ' Content is inset by the row gap (at least 4 px); the time pill sits at the leading
        ' corner and the title and detail fill the space beside it, with the detail below the
        ' first 25 px.
        Dim innerRect As SKRect = Inset(rect, If(plan Is Nothing, 8.0F * dpi, Math.Max(4.0F * dpi, plan.RowGapPx)))
        Dim pillWidth As Single = If(plan Is Nothing, 72.0F * dpi, plan.TimePillWidthPx)
        Dim pillHeight As Single = If(plan Is Nothing, 24.0F * dpi, plan.TimePillHeightPx)
        Dim pillRect As SKRect
        If isRtl Then
            pillRect = New SKRect(innerRect.Right - pillWidth, innerRect.Top, innerRect.Right, innerRect.Top + pillHeight)
        Else
            pillRect = New SKRect(innerRect.Left, innerRect.Top, innerRect.Left + pillWidth, innerRect.Top + pillHeight)
        End If
        DrawTimePill(canvas, ctx, pillRect, dpi, item)

        Dim textLeft As Single = If(isRtl, innerRect.Left, pillRect.Right + 8.0F * dpi)
        Dim textRight As Single = If(isRtl, pillRect.Left - 8.0F * dpi, innerRect.Right)
        Dim titleRect As New SKRect(textLeft, innerRect.Top - 2.0F * dpi, textRight, innerRect.Top + 25.0F * dpi)
        Dim detailRect As New SKRect(textLeft, innerRect.Top + 25.0F * dpi, textRight, innerRect.Bottom)
        Dim textAlign As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)

        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Title, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx), textAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        ' Detail is drawn only when it is non-empty and the plan allows it, or when there is no
        ' plan.
        If item.Detail.Length > 0 Then
            If plan Is Nothing OrElse plan.ShowEventDetail Then
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, item.Detail, detailRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx), textAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If
        End If
    End Sub

    Private Sub DrawTimePill(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, item As AgendaEventState)
        Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)
        Using pillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(38)}
            canvas.DrawRoundRect(rect, 12.0F * dpi, 12.0F * dpi, pillPaint)
        End Using
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, DRAVOLIOAgendaViewPolicy.BuildTimeText(item.StartMinute, item.EndMinute), Inset(rect, 3.0F * dpi), dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolvePrimaryTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Combines the summary for the current view with the selected event's time range, when there
    ''' is one.
    ''' </summary>
    Private Sub DrawFooter(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, isRtl As Boolean, plan As DRAVOLIOAgendaViewLayoutPlan)
        If plan Is Nothing OrElse Not plan.ShowFooter Then
            Return
        End If

        Dim footerRect As New SKRect(content.Left, content.Bottom - plan.FooterHeightPx, content.Right, content.Bottom)
        Dim selected As AgendaEventState = GetSelectedEvent()
        Dim footerText As String = If(selected Is Nothing, SummaryText, SummaryText & " • Selected " & DRAVOLIOAgendaViewPolicy.BuildTimeText(selected.StartMinute, selected.EndMinute))
        TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, footerText, footerRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, DRAVOLIOAgendaViewPolicy.ResolveMutedTextColor(ctx), If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left), False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    #End Region


    #Region "Input"

    ''' <summary>
    ''' Hover state changes and a repaint is requested only when a target actually changed, so
    ''' movement inside one target does not repaint. Targets are tested against the rects stored by
    ''' the last paint.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        Dim overPrevious As Boolean = _previousRect.Contains(ptPx.X, ptPx.Y)
        Dim overNext As Boolean = _nextRect.Contains(ptPx.X, ptPx.Y)
        Dim overEvent As Integer = HitTestEvent(ptPx)
        If overPrevious <> _hoverPrevious OrElse overNext <> _hoverNext OrElse overEvent <> _hoverEventIndex Then
            _hoverPrevious = overPrevious
            _hoverNext = overNext
            _hoverEventIndex = overEvent
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Only the left button is handled. Pressing a button or an event records it and claims the
    ''' press; any other point inside the content rect is claimed too, but nothing is recorded.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        _pressedPrevious = _previousRect.Contains(ptPx.X, ptPx.Y)
        _pressedNext = _nextRect.Contains(ptPx.X, ptPx.Y)
        _pressedEventIndex = HitTestEvent(ptPx)
        If _pressedPrevious OrElse _pressedNext OrElse _pressedEventIndex >= 0 Then
            InvalidateVisual()
            Return True
        End If

        Return _contentRect.Contains(ptPx.X, ptPx.Y)
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        ' Pressed state is cleared first; an action fires only if the release is over the same
        ' target that was pressed, and releasing elsewhere just cancels the press while still
        ' consuming the release.
        Dim wasPreviousPressed As Boolean = _pressedPrevious
        Dim wasNextPressed As Boolean = _pressedNext
        Dim pressedEvent As Integer = _pressedEventIndex
        _pressedPrevious = False
        _pressedNext = False
        _pressedEventIndex = -1

        If wasPreviousPressed AndAlso _previousRect.Contains(ptPx.X, ptPx.Y) Then
            MovePreviousRange()
            InvalidateVisual()
            Return True
        End If

        If wasNextPressed AndAlso _nextRect.Contains(ptPx.X, ptPx.Y) Then
            MoveNextRange()
            InvalidateVisual()
            Return True
        End If

        ' An event click compares indices from the hit list, so press and release must land on the
        ' same event's rect.
        If pressedEvent >= 0 AndAlso pressedEvent = HitTestEvent(ptPx) Then
            SetSelection(pressedEvent, True)
            InvalidateVisual()
            Return True
        End If

        If wasPreviousPressed OrElse wasNextPressed OrElse pressedEvent >= 0 Then
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ResetPointerState()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        ResetPointerState()
    End Sub

    ''' <summary>
    ''' Losing focus cancels a press but keeps hover, unlike leave and cancel.
    ''' </summary>
    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        _pressedPrevious = False
        _pressedNext = False
        _pressedEventIndex = -1
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Up and Down move the selection among events visible in the current view; Left and Right
    ''' change the range and swap meaning in RTL; PageUp and PageDown change it regardless of
    ''' direction; Home jumps to today; Backspace, Escape and Delete clear the selection. Other keys
    ''' are not consumed, and none are while disabled.
    ''' </summary>
    Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
        If Not Enabled Then
            Return False
        End If

        Dim isRtl As Boolean = DRAVOLIOAgendaViewPolicy.ResolveRightToLeft()
        Select Case keyCode
            Case Keys.Up
                MoveSelection(-1)
                Return True
            Case Keys.Down
                MoveSelection(1)
                Return True
            Case Keys.Left
                If isRtl Then
                    MoveNextRange()
                Else
                    MovePreviousRange()
                End If
                Return True
            Case Keys.Right
                If isRtl Then
                    MovePreviousRange()
                Else
                    MoveNextRange()
                End If
                Return True
            Case Keys.PageUp
                MovePreviousRange()
                Return True
            Case Keys.PageDown
                MoveNextRange()
                Return True
            Case Keys.Home
                MoveToday()
                Return True
            Case Keys.Back, Keys.Escape, Keys.Delete
                SetSelection(-1, True)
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
    ''' Returns the first rect in paint order that contains the point, or -1; the index refers to
    ''' _events as ordered at the last paint.
    ''' </summary>
    Private Function HitTestEvent(pt As SKPoint) As Integer
        For Each hit As AgendaEventHit In _eventHitRects
            If hit.Rect.Contains(pt.X, pt.Y) Then
                Return hit.EventIndex
            End If
        Next
        Return -1
    End Function

    #End Region


    #Region "Helpers"

    ''' <summary>
    ''' Shrinks all four sides; a large inset can produce an inverted rect, which callers such as
    ''' Render detect through width and height.
    ''' </summary>
    Private Shared Function Inset(rect As SKRect, insetPx As Single) As SKRect
        Return New SKRect(rect.Left + insetPx, rect.Top + insetPx, rect.Right - insetPx, rect.Bottom - insetPx)
    End Function

    ''' <summary>
    ''' Moves by delta through the visible list without wrapping. With no selection, Down lands on
    ''' the first visible event (-1 + 1 = 0) and Up on the last (count − 1); at either end the
    ''' position is clamped and SetSelection then sees no change.
    ''' </summary>
    Private Sub MoveSelection(delta As Integer)
        If _events.Count = 0 Then
            Return
        End If

        Dim visibleIndices As List(Of Integer) = GetVisibleEventIndicesForCurrentView()
        If visibleIndices.Count = 0 Then
            Return
        End If

        Dim position As Integer = visibleIndices.IndexOf(_selectedEventIndex)
        If position < 0 Then
            position = If(delta < 0, visibleIndices.Count, -1)
        End If
        position = Math.Max(0, Math.Min(visibleIndices.Count - 1, position + delta))
        SetSelection(visibleIndices(position), True)
    End Sub

    ''' <summary>
    ''' Negative input means no selection; other values are clamped by ClampIndex against the event
    ''' count. Selecting the current index returns early, with no motion, repaint or event.
    ''' </summary>
    Private Sub SetSelection(index As Integer, shouldRaiseEvent As Boolean)
        Dim clamped As Integer = DRAVOLIOAgendaViewPolicy.ClampIndex(index, _events.Count)
        If index < 0 Then
            clamped = -1
        End If

        If _selectedEventIndex = clamped Then
            Return
        End If

        Dim previousIndex As Integer = _selectedEventIndex
        _selectedEventIndex = clamped
        Dim visibleIndices As List(Of Integer) = GetVisibleEventIndicesForCurrentView()
        ' The top position is adjusted to keep the newly selected event in view; IndexOf yields -1
        ' when it is not in the current view.
        _topEventIndex = DRAVOLIOAgendaViewPolicy.EnsureVisibleEventIndex(visibleIndices.IndexOf(_selectedEventIndex), _topEventIndex, visibleIndices.Count)
        ' Motion starts from the previous index before any event is raised.
        StartAgendaEventSelectionMotion(previousIndex, _selectedEventIndex)
        InvalidateVisual()

        If shouldRaiseEvent Then
            RaiseSelectedEventChangedSafe()
        End If
    End Sub

    ''' <summary>
    ''' Keeps the sort order and re-resolves the selection by key afterward, because sorting moves
    ''' indices. List.Sort is not stable, so events with equal day, start and title (ignoring case)
    ''' may swap places.
    ''' </summary>
    Private Sub NormalizeEventOrderAndSelection()
        Dim selectedKey As String = String.Empty
        If _selectedEventIndex >= 0 AndAlso _selectedEventIndex < _events.Count Then
            selectedKey = _events(_selectedEventIndex).Key
        End If

        _events.Sort(Function(left As AgendaEventState, right As AgendaEventState)
                         Dim comparison As Integer = left.EventDay.CompareTo(right.EventDay)
                         If comparison <> 0 Then
                             Return comparison
                         End If
                         comparison = left.StartMinute.CompareTo(right.StartMinute)
                         If comparison <> 0 Then
                             Return comparison
                         End If
                         Return StringComparer.OrdinalIgnoreCase.Compare(left.Title, right.Title)
                     End Function)

        ' When no key could be read, the index goes through ClampIndex instead of a lookup; a
        ' selection outside the current view is then cleared.
        _selectedEventIndex = If(selectedKey.Length = 0, DRAVOLIOAgendaViewPolicy.ClampIndex(_selectedEventIndex, _events.Count), FindEventIndex(selectedKey))
        Dim visibleIndices As List(Of Integer) = GetVisibleEventIndicesForCurrentView()
        If _selectedEventIndex >= 0 AndAlso Not visibleIndices.Contains(_selectedEventIndex) Then
            _selectedEventIndex = -1
        End If
        _topEventIndex = DRAVOLIOAgendaViewPolicy.EnsureVisibleEventIndex(visibleIndices.IndexOf(_selectedEventIndex), _topEventIndex, visibleIndices.Count)
    End Sub

    ''' <summary>
    ''' Trims the input and compares ordinally, so lookups are case-sensitive even though projected
    ''' keys are made unique ignoring case.
    ''' </summary>
    Private Function FindEventIndex(eventKey As String) As Integer
        Dim key As String = If(eventKey, String.Empty).Trim()
        For index As Integer = 0 To _events.Count - 1
            If String.Equals(_events(index).Key, key, StringComparison.Ordinal) Then
                Return index
            End If
        Next
        Return -1
    End Function

    Private Function GetSelectedEvent() As AgendaEventState
        If _selectedEventIndex < 0 OrElse _selectedEventIndex >= _events.Count Then
            Return Nothing
        End If
        Return _events(_selectedEventIndex)
    End Function

    ''' <summary>
    ''' Week covers the week start through six days later, inclusive; Month covers only the calendar
    ''' month of _day, so neighbouring-month days shown in the grid do not count as visible; any
    ''' other mode matches _day exactly.
    ''' </summary>
    Private Function IsEventVisibleInCurrentView(item As AgendaEventState) As Boolean
        If item Is Nothing Then
            Return False
        End If

        Dim eventDay As Date = DRAVOLIOAgendaViewPolicy.NormalizeDay(item.EventDay)
        Select Case _viewMode
            Case DRAVOLIOAgendaViewMode.Week
                Dim weekStart As Date = DRAVOLIOAgendaViewPolicy.ResolveWeekStart(_day)
                Return Date.Compare(eventDay, weekStart) >= 0 AndAlso Not Date.Compare(eventDay, weekStart.AddDays(6)) > 0
            Case DRAVOLIOAgendaViewMode.Month
                Return eventDay.Year = _day.Year AndAlso eventDay.Month = _day.Month
        End Select

        Return Date.Compare(eventDay, _day) = 0
    End Function

    Private Function GetVisibleEventIndicesForCurrentView() As List(Of Integer)
        Dim indices As New List(Of Integer)()
        For index As Integer = 0 To _events.Count - 1
            If IsEventVisibleInCurrentView(_events(index)) Then
                indices.Add(index)
            End If
        Next
        Return indices
    End Function

    ''' <summary>
    ''' Counts with the same rule without building an index list.
    ''' </summary>
    Private Function GetVisibleEventCountForCurrentView() As Integer
        Dim count As Integer
        For Each item As AgendaEventState In _events
            If IsEventVisibleInCurrentView(item) Then
                count += 1
            End If
        Next
        Return count
    End Function

    ''' <summary>
    ''' Counts events on one day regardless of view mode.
    ''' </summary>
    Private Function GetEventCountForDay(targetDay As Date) As Integer
        Dim normalizedDay As Date = DRAVOLIOAgendaViewPolicy.NormalizeDay(targetDay)
        Dim count As Integer
        For Each item As AgendaEventState In _events
            If Date.Compare(DRAVOLIOAgendaViewPolicy.NormalizeDay(item.EventDay), normalizedDay) = 0 Then
                count += 1
            End If
        Next
        Return count
    End Function

    #End Region


    #Region "Selection Motion"

    ''' <summary>
    ''' Any running timeline is disposed first without resetting fields, which are overwritten next.
    ''' Motion runs only in Day mode between two real, different events; otherwise progress is set
    ''' to 1 with no highlight.
    ''' </summary>
    Private Sub StartAgendaEventSelectionMotion(previousIndex As Integer, nextIndex As Integer)
        StopAgendaEventSelectionMotion(False)
        If _viewMode <> DRAVOLIOAgendaViewMode.Day OrElse previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
            _hasAgendaSelectionMotion = False
            _agendaSelectionProgress = 1.0F
            Return
        End If

        _agendaSelectionFromIndex = previousIndex
        _agendaSelectionToIndex = nextIndex
        _agendaSelectionProgress = 0.0F
        _hasAgendaSelectionMotion = True

        Dim transitionPlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)
        ' When the motion plan says not to animate, the completion callback runs at once and
        ' resets the state.
        If Not transitionPlan.ShouldAnimate Then
            CompleteAgendaEventSelectionMotionFrame(Nothing)
            Return
        End If

        ' The runner invalidates on every tick, applies each frame's value as progress, and on
        ' completion stops and resets through CompleteAgendaEventSelectionMotionFrame.
        _agendaSelectionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOAgendaView.EventSelection", transitionPlan, New Action(AddressOf InvalidateVisual), New Action(Of DRAVOLIOMotionFrame)(AddressOf ApplyAgendaEventSelectionMotionFrame), New Action(Of DRAVOLIOMotionFrame)(AddressOf CompleteAgendaEventSelectionMotionFrame), Nothing)
        _agendaSelectionRunner.Start()
        InvalidateVisual()
    End Sub

    Private Sub ApplyAgendaEventSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then
            Return
        End If

        _agendaSelectionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
        _hasAgendaSelectionMotion = True
        InvalidateVisual()
    End Sub

    Private Sub CompleteAgendaEventSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
        ' Disposes the runner and resets indices and progress, so the row's normal selected fill
        ' takes over.
        StopAgendaEventSelectionMotion(True)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Passing False disposes the runner but leaves indices and progress, for callers that set them
    ''' right away.
    ''' </summary>
    Private Sub StopAgendaEventSelectionMotion(resetState As Boolean)
        If _agendaSelectionRunner IsNot Nothing Then
            _agendaSelectionRunner.Dispose()
            _agendaSelectionRunner = Nothing
        End If

        If resetState Then
            _agendaSelectionFromIndex = -1
            _agendaSelectionToIndex = -1
            _agendaSelectionProgress = 1.0F
            _hasAgendaSelectionMotion = False
        End If
    End Sub

    ''' <summary>
    ''' The overlay counts as active only in Day mode with a runner still running; once it stops,
    ''' the selected row draws its own fill again.
    ''' </summary>
    Private Function IsAgendaEventSelectionMotionActive() As Boolean
        Return _viewMode = DRAVOLIOAgendaViewMode.Day AndAlso _hasAgendaSelectionMotion AndAlso _agendaSelectionRunner IsNot Nothing AndAlso _agendaSelectionRunner.IsRunning
    End Function

    Private Function ShouldSuppressAgendaEventSelectionFill(eventIndex As Integer) As Boolean
        Return IsAgendaEventSelectionMotionActive() AndAlso eventIndex = _agendaSelectionToIndex
    End Function

    ''' <summary>
    ''' Draws a rounded rect interpolated between the old and new slot at alpha 92, the same as the
    ''' selected fill, so the handoff at the end does not change the look. Nothing is drawn if
    ''' either event has no slot in this layout.
    ''' </summary>
    Private Sub DrawAgendaEventSelectionMotionOverlay(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, slots As List(Of AgendaEventLayoutSlot), dpi As Single, plan As DRAVOLIOAgendaViewLayoutPlan)
        If canvas Is Nothing OrElse ctx Is Nothing OrElse slots Is Nothing OrElse plan Is Nothing OrElse Not IsAgendaEventSelectionMotionActive() Then
            Return
        End If

        Dim fromRect As SKRect = ResolveAgendaSelectionMotionRect(slots, _agendaSelectionFromIndex)
        Dim toRect As SKRect = ResolveAgendaSelectionMotionRect(slots, _agendaSelectionToIndex)
        If fromRect.Width <= 1.0F OrElse fromRect.Height <= 1.0F OrElse toRect.Width <= 1.0F OrElse toRect.Height <= 1.0F Then
            Return
        End If

        Dim motionRect As SKRect = PixelSnap.SnapRect(LerpRect(fromRect, toRect, DRAVOLIOMotionSystem.ClampProgress(_agendaSelectionProgress)), Math.Max(0.64F, dpi))
        Dim radius As Single = Math.Max(4.0F * dpi, plan.EventRadiusPx)
        Dim accent As SKColor = DRAVOLIOAgendaViewPolicy.ResolveAccentColor(ctx)

        Using motionPaint As New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(92), .BlendMode = SKBlendMode.SrcOver}
            canvas.DrawRoundRect(motionRect, radius, radius, motionPaint)
        End Using
    End Sub

    Private Shared Function ResolveAgendaSelectionMotionRect(slots As List(Of AgendaEventLayoutSlot), eventIndex As Integer) As SKRect
        If slots Is Nothing OrElse eventIndex < 0 Then
            Return SKRect.Empty
        End If

        For Each slot As AgendaEventLayoutSlot In slots
            If slot IsNot Nothing AndAlso slot.EventIndex = eventIndex Then
                Return slot.Rect
            End If
        Next

        Return SKRect.Empty
    End Function

    ''' <summary>
    ''' Interpolates each edge linearly: at progress 0.25 a left edge moving from 0 to 100 sits at
    ''' 25.
    ''' </summary>
    Private Shared Function LerpRect(fromRect As SKRect, toRect As SKRect, progress As Single) As SKRect
        Dim amount As Single = DRAVOLIOMotionSystem.ClampProgress(progress)
        Return New SKRect(fromRect.Left + (toRect.Left - fromRect.Left) * amount, fromRect.Top + (toRect.Top - fromRect.Top) * amount, fromRect.Right + (toRect.Right - fromRect.Right) * amount, fromRect.Bottom + (toRect.Bottom - fromRect.Bottom) * amount)
    End Function

    #End Region


    #Region "Lifetime"

    ''' <summary>
    ''' Stops the timeline and unsubscribes from the items source before base cleanup, so the source
    ''' no longer holds this view's handler.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            StopAgendaEventSelectionMotion(True)
            DetachAgendaSource()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Clears all hover and pressed state and repaints only if any of it was set.
    ''' </summary>
    Private Sub ResetPointerState()
        If _hoverPrevious OrElse _hoverNext OrElse _pressedPrevious OrElse _pressedNext OrElse _hoverEventIndex >= 0 OrElse _pressedEventIndex >= 0 Then
            _hoverPrevious = False
            _hoverNext = False
            _pressedPrevious = False
            _pressedNext = False
            _hoverEventIndex = -1
            _pressedEventIndex = -1
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Returns the policy's default manifest; this view's state is not read.
    ''' </summary>
    Friend Function CreateAgendaViewReadinessManifest() As DRAVOLIOAgendaViewReadinessManifest
        Return DRAVOLIOAgendaViewReadinessManifest.CreateDefault()
    End Function

    #End Region


    #Region "Nested Types"

    ''' <summary>
    ''' Mutable event record: the key is fixed for life and is how selection survives re-sorts,
    ''' while day and minutes can be rewritten in place by event edits. The constructor normalizes
    ''' the day, but later assignments to EventDay are stored as given.
    ''' </summary>
    Private NotInheritable Class AgendaEventState
        Friend Sub New(keyValue As String, titleValue As String, detailValue As String, eventDayValue As Date, startMinuteValue As Integer, endMinuteValue As Integer)
            Key = keyValue
            Title = titleValue
            Detail = detailValue
            EventDay = DRAVOLIOAgendaViewPolicy.NormalizeDay(eventDayValue)
            StartMinute = startMinuteValue
            EndMinute = endMinuteValue
        End Sub

        Friend ReadOnly Property Key As String
        Friend Property Title As String
        Friend Property Detail As String
        Friend Property EventDay As Date
        Friend Property StartMinute As Integer
        Friend Property EndMinute As Integer
    End Class

    ''' <summary>
    ''' Pairs an event index with the rect it was drawn in during one paint.
    ''' </summary>
    Private NotInheritable Class AgendaEventHit
        Friend Sub New(eventIndexValue As Integer, rectValue As SKRect)
            EventIndex = eventIndexValue
            Rect = rectValue
        End Sub

        Friend ReadOnly Property EventIndex As Integer
        Friend ReadOnly Property Rect As SKRect
    End Class

    ''' <summary>
    ''' An event's minutes after clipping to the hour range, used only during timed layout.
    ''' </summary>
    Private NotInheritable Class AgendaEventLayoutCandidate
        Friend Sub New(eventIndexValue As Integer, startMinuteValue As Integer, endMinuteValue As Integer)
            EventIndex = eventIndexValue
            StartMinute = startMinuteValue
            EndMinute = endMinuteValue
        End Sub

        Friend ReadOnly Property EventIndex As Integer
        Friend ReadOnly Property StartMinute As Integer
        Friend ReadOnly Property EndMinute As Integer
    End Class

    ''' <summary>
    ''' Result of timed layout: the snapped rect, the lane within its overlap group, the clipped
    ''' minutes and flags for events extending past the range.
    ''' </summary>
    Private NotInheritable Class AgendaEventLayoutSlot
        Friend Sub New(eventIndexValue As Integer, rectValue As SKRect, laneIndexValue As Integer, laneCountValue As Integer, overlapGroupIndexValue As Integer, startMinuteValue As Integer, endMinuteValue As Integer, clippedStartValue As Boolean, clippedEndValue As Boolean)
            EventIndex = eventIndexValue
            Rect = rectValue
            LaneIndex = laneIndexValue
            LaneCount = laneCountValue
            OverlapGroupIndex = overlapGroupIndexValue
            StartMinute = startMinuteValue
            EndMinute = endMinuteValue
            ClippedStart = clippedStartValue
            ClippedEnd = clippedEndValue
        End Sub

        Friend ReadOnly Property EventIndex As Integer
        Friend ReadOnly Property Rect As SKRect
        Friend ReadOnly Property LaneIndex As Integer
        Friend ReadOnly Property LaneCount As Integer
        Friend ReadOnly Property OverlapGroupIndex As Integer
        Friend ReadOnly Property StartMinute As Integer
        Friend ReadOnly Property EndMinute As Integer
        Friend ReadOnly Property ClippedStart As Boolean
        Friend ReadOnly Property ClippedEnd As Boolean
    End Class

    ''' <summary>
    ''' Test-facing copy of a slot that carries the event key instead of its list index; a Nothing
    ''' key becomes empty.
    ''' </summary>
    Friend NotInheritable Class AgendaEventLayoutEvidence
        Friend Sub New(eventKeyValue As String, rectValue As SKRect, laneIndexValue As Integer, laneCountValue As Integer, overlapGroupIndexValue As Integer, startMinuteValue As Integer, endMinuteValue As Integer, clippedStartValue As Boolean, clippedEndValue As Boolean)
            EventKey = If(eventKeyValue, String.Empty)
            Rect = rectValue
            LaneIndex = laneIndexValue
            LaneCount = laneCountValue
            OverlapGroupIndex = overlapGroupIndexValue
            StartMinute = startMinuteValue
            EndMinute = endMinuteValue
            ClippedStart = clippedStartValue
            ClippedEnd = clippedEndValue
        End Sub

        Friend ReadOnly Property EventKey As String
        Friend ReadOnly Property Rect As SKRect
        Friend ReadOnly Property LaneIndex As Integer
        Friend ReadOnly Property LaneCount As Integer
        Friend ReadOnly Property OverlapGroupIndex As Integer
        Friend ReadOnly Property StartMinute As Integer
        Friend ReadOnly Property EndMinute As Integer
        Friend ReadOnly Property ClippedStart As Boolean
        Friend ReadOnly Property ClippedEnd As Boolean
    End Class

    ''' <summary>
    ''' Normalizes both range days and floors the counts at zero.
    ''' </summary>
    Friend NotInheritable Class AgendaRangeViewEvidence
        Friend Sub New(modeValue As DRAVOLIOAgendaViewMode, rangeStartValue As Date, rangeEndValue As Date, cellCountValue As Integer, visibleEventCountValue As Integer, selectedDayCountValue As Integer)
            Mode = modeValue
            RangeStart = DRAVOLIOAgendaViewPolicy.NormalizeDay(rangeStartValue)
            RangeEnd = DRAVOLIOAgendaViewPolicy.NormalizeDay(rangeEndValue)
            CellCount = Math.Max(0, cellCountValue)
            VisibleEventCount = Math.Max(0, visibleEventCountValue)
            SelectedDayCount = Math.Max(0, selectedDayCountValue)
        End Sub

        Friend ReadOnly Property Mode As DRAVOLIOAgendaViewMode
        Friend ReadOnly Property RangeStart As Date
        Friend ReadOnly Property RangeEnd As Date
        Friend ReadOnly Property CellCount As Integer
        Friend ReadOnly Property VisibleEventCount As Integer
        Friend ReadOnly Property SelectedDayCount As Integer
    End Class

    #End Region

End Class
End Namespace
