' Immutable value types for a dashboard grid: public layout and widget snapshots, plus internal
' snapshots for a realized widget window, provider records, provider refresh results, adapter
' policy and keyboard-resize evidence. Each constructor normalizes its inputs once, through
' DRAVOLIODashboardGridPolicy or a private Normalize helper. It clamps counts, trims text and
' drops null or blank entries, so the read-only properties can be read without further checks.
' Provider records reach the public side only through ToWidgetSnapshot. The derived Boolean
' properties combine stored fields on each read and change no state.
Imports System.Collections.ObjectModel

Namespace Components
''' <summary>
''' Public snapshot used by preview and integration layers to replace dashboard
''' widget regions without taking ownership of repository storage or refresh work.
''' </summary>
Public NotInheritable Class DRAVOLIODashboardGridLayoutSnapshot
    Public ReadOnly Property Version As Integer
    Public ReadOnly Property Title As String
    Public ReadOnly Property SelectedWidgetKey As String
    Public ReadOnly Property TopIndex As Integer
    ''' <summary>
    ''' Widgets is never Nothing and never holds a Nothing entry, because the constructor builds it
    ''' from a filtered copy.
    ''' </summary>
    Public ReadOnly Property Widgets As IReadOnlyList(Of DRAVOLIODashboardGridWidgetSnapshot)

    Public Sub New(version As Integer, title As String, selectedWidgetKey As String, topIndex As Integer, widgets As IEnumerable(Of DRAVOLIODashboardGridWidgetSnapshot))
        ' A version below 1 (0 or -5) is stored as 1, and a negative TopIndex as 0, so Version is
        ' at least 1 and TopIndex is never negative.
        Me.Version = Math.Max(1, version)
        Me.Title = DRAVOLIODashboardGridPolicy.NormalizeTitle(title)
        Me.SelectedWidgetKey = DRAVOLIODashboardGridPolicy.NormalizeText(selectedWidgetKey)
        Me.TopIndex = Math.Max(0, topIndex)
        ' The incoming sequence is copied into a fresh list, skipping Nothing entries. Later
        ' changes to the caller's collection therefore do not alter Widgets.
        Dim safeWidgets As New List(Of DRAVOLIODashboardGridWidgetSnapshot)()
        If widgets IsNot Nothing Then
            For Each widget As DRAVOLIODashboardGridWidgetSnapshot In widgets
                If widget IsNot Nothing Then safeWidgets.Add(widget)
            Next
        End If

        ' The wrapper holds the only reference to safeWidgets, so nothing outside the class can
        ' add to or remove from Widgets.
        Me.Widgets = New ReadOnlyCollection(Of DRAVOLIODashboardGridWidgetSnapshot)(safeWidgets)
    End Sub
End Class

''' <summary>
''' Public immutable widget description. The dashboard grid only consumes this
''' value; repositories and refresh providers remain outside the component.
''' </summary>
Public NotInheritable Class DRAVOLIODashboardGridWidgetSnapshot
    Public ReadOnly Property Key As String
    Public ReadOnly Property Title As String
    Public ReadOnly Property ValueText As String
    Public ReadOnly Property Caption As String
    Public ReadOnly Property SpanColumns As Integer
    Public ReadOnly Property SpanRows As Integer

    Public Sub New(key As String, title As String, valueText As String, caption As String, spanColumns As Integer, spanRows As Integer)
        ' The key, text and span go through the same policy calls the provider record uses, with
        ' "widget" and 1 passed to NormalizeKey and 2 passed to ClampSpan. A record converted by
        ' ToWidgetSnapshot is normalized by identical rules.
        Me.Key = DRAVOLIODashboardGridPolicy.NormalizeKey(key, "widget", 1)
        Me.Title = DRAVOLIODashboardGridPolicy.NormalizeWidgetTitle(title)
        Me.ValueText = DRAVOLIODashboardGridPolicy.NormalizeValue(valueText)
        Me.Caption = DRAVOLIODashboardGridPolicy.NormalizeCaption(caption)
        Me.SpanColumns = DRAVOLIODashboardGridPolicy.ClampSpan(spanColumns, 2)
        Me.SpanRows = DRAVOLIODashboardGridPolicy.ClampSpan(spanRows, 2)
    End Sub

End Class
''' <summary>
''' Bounded, already-sorted runtime window of widget keys.
''' It is a projection of complete host data, not repository ownership or provider state.
''' </summary>
Friend NotInheritable Class DRAVOLIODashboardGridWidgetWindowSnapshot
    ''' <summary>
    ''' Holds the realized keys in the order given; the type does not sort them.
    ''' </summary>
    Private ReadOnly _widgetKeys As IReadOnlyList(Of String)

    ''' <summary>
    ''' FirstWidgetIndex is clamped to zero or more, but LastWidgetIndex is stored as passed and may
    ''' be below FirstWidgetIndex or negative. RealizedWidgetIndexCount treats that case as an empty
    ''' range.
    ''' </summary>
    Friend Sub New(firstWidgetIndex As Integer, lastWidgetIndex As Integer, totalWidgets As Integer,
        requestedViewportCapacity As Integer, selectedWidgetKey As String, topIndex As Integer,
        widgetKeys As IEnumerable(Of String))

        Me.FirstWidgetIndex = Math.Max(0, firstWidgetIndex)
        Me.LastWidgetIndex = lastWidgetIndex
        Me.TotalWidgets = Math.Max(0, totalWidgets)
        Me.RequestedViewportCapacity = Math.Max(1, requestedViewportCapacity)
        Me.SelectedWidgetKey = DRAVOLIODashboardGridPolicy.NormalizeText(selectedWidgetKey)
        Me.TopIndex = Math.Max(0, topIndex)

        ' Each key is normalized and kept only if non-empty, so blank or Nothing keys vanish.
        ' Duplicates are kept and count toward RealizedWidgetCount.
        Dim safeKeys As New List(Of String)()
        If widgetKeys IsNot Nothing Then
            For Each key As String In widgetKeys
                Dim normalizedKey As String = DRAVOLIODashboardGridPolicy.NormalizeText(key)
                If normalizedKey.Length > 0 Then safeKeys.Add(normalizedKey)
            Next
        End If
        ' ToArray gives the read-only wrapper its own array, detached from the working list.
        Me._widgetKeys = New ReadOnlyCollection(Of String)(safeKeys.ToArray())
    End Sub

    Friend ReadOnly Property FirstWidgetIndex As Integer
    Friend ReadOnly Property LastWidgetIndex As Integer
    Friend ReadOnly Property TotalWidgets As Integer
    Friend ReadOnly Property RequestedViewportCapacity As Integer
    Friend ReadOnly Property SelectedWidgetKey As String
    Friend ReadOnly Property TopIndex As Integer
    Friend ReadOnly Property RealizedWidgetKeys As IReadOnlyList(Of String)
        Get
            Return Me._widgetKeys
        End Get
    End Property

    Friend ReadOnly Property RealizedWidgetCount As Integer
        Get
            Return Me._widgetKeys.Count
        End Get
    End Property

    Friend ReadOnly Property IsEmpty As Boolean
        Get
            ' The window counts as empty if either side is empty. For example, TotalWidgets 40
            ' with no surviving keys is empty, and so is TotalWidgets 0 with keys.
            Return Me.TotalWidgets <= 0 OrElse Me.RealizedWidgetCount <= 0
        End Get
    End Property

    Friend ReadOnly Property IsBounded As Boolean
        Get
            ' Both the key count and the index span must fit the capacity. With capacity 8, First
            ' 10 and Last 17, the span is 8 and fits. With Last 18 the span is 9, so the window is
            ' not bounded even if only 8 keys were realized.
            Return Me.RealizedWidgetCount <= Me.RequestedViewportCapacity AndAlso
                   Me.RealizedWidgetIndexCount <= Me.RequestedViewportCapacity
        End Get
    End Property

    Friend ReadOnly Property CoversPartialDashboard As Boolean
        Get
            ' The window is partial when fewer keys were realized than exist in total, for example
            ' 8 of 64. With 64 of 64 it is not.
            Return Me.TotalWidgets > Me.RealizedWidgetCount
        End Get
    End Property

    Private ReadOnly Property RealizedWidgetIndexCount As Integer
        Get
            ' This returns 0 for no widgets or an inverted range, so IsBounded never compares a
            ' negative count. Otherwise the range is inclusive: First 3, Last 5 gives 3.
            If Me.TotalWidgets <= 0 OrElse Me.LastWidgetIndex < Me.FirstWidgetIndex Then Return 0
            Return Me.LastWidgetIndex - Me.FirstWidgetIndex + 1
        End Get
    End Property

    Friend Function ContainsWidgetKey(widgetKey As String) As Boolean
        ' The query is normalized with the same call as the stored keys, so surrounding whitespace
        ' matches the same way. A blank query returns False. The scan is linear, ordinal and
        ' case-sensitive.
        Dim key As String = DRAVOLIODashboardGridPolicy.NormalizeText(widgetKey)
        If key.Length = 0 Then Return False
        For Each candidate As String In Me._widgetKeys
            If String.Equals(candidate, key, StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function
End Class

''' <summary>
''' Internal adapter row used only while provider-owned dashboard records exist
''' and the component must render a bounded window of them.
''' It is constructed by a provider/repository integration, never by the public API.
''' </summary>
Friend NotInheritable Class DRAVOLIODashboardGridProviderRecord
    Friend ReadOnly Property Key As String
    Friend ReadOnly Property Title As String
    Friend ReadOnly Property ValueText As String
    Friend ReadOnly Property Caption As String
    Friend ReadOnly Property SpanColumns As Integer
    Friend ReadOnly Property SpanRows As Integer
    ''' <summary>
    ''' RefreshState is kept only on the internal record and is not carried into the public widget
    ''' snapshot.
    ''' </summary>
    Friend ReadOnly Property RefreshState As DRAVOLIODashboardWidgetRefreshState
    Friend ReadOnly Property RefreshMessage As String

    ''' <summary>
    ''' Omitted arguments default to spans of 1, a Ready refresh state, and Nothing for caption and
    ''' message. The message is normalized like a caption.
    ''' </summary>
    Friend Sub New(key As String, title As String, valueText As String, Optional caption As String = Nothing,
                   Optional spanColumns As Integer = 1, Optional spanRows As Integer = 1,
                   Optional refreshState As DRAVOLIODashboardWidgetRefreshState = DRAVOLIODashboardWidgetRefreshState.Ready,
                   Optional refreshMessage As String = Nothing)
        ' These are the same normalization calls as in DRAVOLIODashboardGridWidgetSnapshot, so
        ' ToWidgetSnapshot passes values already shaped by those rules through them again.
        Me.Key = DRAVOLIODashboardGridPolicy.NormalizeKey(key, "widget", 1)
        Me.Title = DRAVOLIODashboardGridPolicy.NormalizeWidgetTitle(title)
        Me.ValueText = DRAVOLIODashboardGridPolicy.NormalizeValue(valueText)
        Me.Caption = DRAVOLIODashboardGridPolicy.NormalizeCaption(caption)
        Me.SpanColumns = DRAVOLIODashboardGridPolicy.ClampSpan(spanColumns, 2)
        Me.SpanRows = DRAVOLIODashboardGridPolicy.ClampSpan(spanRows, 2)
        ' The refresh state is stored without any check, unlike every other field.
        Me.RefreshState = refreshState
        Me.RefreshMessage = DRAVOLIODashboardGridPolicy.NormalizeCaption(refreshMessage)
    End Sub

    Friend ReadOnly Property IsStructurallyValid As Boolean
        Get
            ' A record is valid only when both the normalized Key and the normalized Title are
            ' non-empty.
            Return Me.Key.Length > 0 AndAlso Me.Title.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' Only the six display fields are copied. RefreshState and RefreshMessage stay in the internal
    ''' record and never reach the public snapshot.
    ''' </summary>
    Friend Function ToWidgetSnapshot() As DRAVOLIODashboardGridWidgetSnapshot
        Return New DRAVOLIODashboardGridWidgetSnapshot(Me.Key, Me.Title, Me.ValueText, Me.Caption,
            Me.SpanColumns, Me.SpanRows)
    End Function
End Class

''' <summary>
''' Internal snapshot produced by providers/repositories. It uses already-sorted
''' component keys and keeps provider data outside the public contract.
''' </summary>
Friend NotInheritable Class DRAVOLIODashboardGridProviderRefreshSnapshot
    Private ReadOnly _widgetKeys As IReadOnlyList(Of String)
    Private ReadOnly _errorWidgetKeys As IReadOnlyList(Of String)

    Friend Sub New(revision As Integer, reason As String, isRefreshing As Boolean, selectedWidgetKey As String,
                   totalWidgets As Integer, errorWidgetKeys As IEnumerable(Of String), widgetKeys As IEnumerable(Of String))
        ' Revision is clamped to zero or more, not one like the layout Version, so 0 is possible.
        ' HasProviderState treats 0 as having no provider state.
        Me.Revision = Math.Max(0, revision)
        Me.Reason = DRAVOLIODashboardGridPolicy.NormalizeText(reason)
        Me.IsRefreshing = isRefreshing
        Me.SelectedWidgetKey = DRAVOLIODashboardGridPolicy.NormalizeText(selectedWidgetKey)
        Me.TotalWidgets = Math.Max(0, totalWidgets)

        ' Error keys and widget keys are filtered the same way but independently. Nothing here
        ' requires an error key to also appear in WidgetKeys.
        Dim safeErrorKeys As New List(Of String)()
        If errorWidgetKeys IsNot Nothing Then
            For Each key As String In errorWidgetKeys
                Dim normalizedKey As String = DRAVOLIODashboardGridPolicy.NormalizeText(key)
                If normalizedKey.Length > 0 Then safeErrorKeys.Add(normalizedKey)
            Next
        End If
        Me._errorWidgetKeys = New ReadOnlyCollection(Of String)(safeErrorKeys.ToArray())

        Dim safeKeys As New List(Of String)()
        If widgetKeys IsNot Nothing Then
            For Each key As String In widgetKeys
                Dim normalizedKey As String = DRAVOLIODashboardGridPolicy.NormalizeText(key)
                If normalizedKey.Length > 0 Then safeKeys.Add(normalizedKey)
            Next
        End If
        Me._widgetKeys = New ReadOnlyCollection(Of String)(safeKeys.ToArray())
    End Sub

    Friend ReadOnly Property Revision As Integer
    Friend ReadOnly Property Reason As String
    Friend ReadOnly Property IsRefreshing As Boolean
    Friend ReadOnly Property SelectedWidgetKey As String
    Friend ReadOnly Property TotalWidgets As Integer
    Friend ReadOnly Property WidgetKeys As IReadOnlyList(Of String)
        Get
            Return Me._widgetKeys
        End Get
    End Property

    ''' <summary>
    ''' Provider-observed widget keys that remain unrecoverable. The values are
    ''' copied as immutable keys so the component cannot retain provider records.
    ''' </summary>
    Friend ReadOnly Property ErrorWidgetKeys As IReadOnlyList(Of String)
        Get
            Return Me._errorWidgetKeys
        End Get
    End Property

    Friend ReadOnly Property ErrorWidgetCount As Integer
        Get
            Return Me._errorWidgetKeys.Count
        End Get
    End Property

    Friend ReadOnly Property HasProviderState As Boolean
        Get
            ' Both parts must hold. Revision 0 with reason "load" gives False, and so does
            ' revision 3 with a blank reason.
            Return Me.Revision > 0 AndAlso Me.Reason.Length > 0
        End Get
    End Property

    Friend ReadOnly Property HasErrorState As Boolean
        Get
            Return Me.ErrorWidgetCount > 0
        End Get
    End Property

    Friend ReadOnly Property IsStructurallyValid As Boolean
        Get
            ' TotalWidgets is compared with the keys left after filtering. Passing 3 with keys
            ' {"a", " ", "b"} keeps 2, so the snapshot is not valid.
            Return Me.TotalWidgets = Me._widgetKeys.Count AndAlso Me.Revision >= 0
        End Get
    End Property

    ''' <summary>
    ''' Only WidgetKeys is searched; a key present only in ErrorWidgetKeys returns False.
    ''' </summary>
    Friend Function ContainsWidgetKey(widgetKey As String) As Boolean
        Dim key As String = DRAVOLIODashboardGridPolicy.NormalizeText(widgetKey)
        If key.Length = 0 Then Return False
        For Each candidate As String In Me._widgetKeys
            If String.Equals(candidate, key, StringComparison.Ordinal) Then Return True
        Next
        Return False
    End Function
End Class

''' <summary>
''' Policy snapshot for the internal/provider adapter mode of the dashboard grid.
''' </summary>
Friend NotInheritable Class DRAVOLIODashboardGridProviderAdapterPolicySnapshot
    Friend Sub New(version As Integer, componentId As String, evidenceKey As String,
                   mode As DRAVOLIODashboardGridProviderAdapterPolicyMode,
                   exposesPublicProviderAdapter As Boolean,
                   supportsInternalProviderRefresh As Boolean,
                   ownsExternalStorage As Boolean,
                   ownsShellRefreshLoop As Boolean,
                   hasCommandBoundary As Boolean,
                   hasDocumentedPreviewBoundary As Boolean,
                   note As String)
        ' Version is at least 1. The text fields use this class's private Normalize rather than
        ' the grid policy.
        Me.Version = Math.Max(1, version)
        Me.ComponentId = Normalize(componentId)
        Me.EvidenceKey = Normalize(evidenceKey)
        Me.Mode = mode
        Me.ExposesPublicProviderAdapter = exposesPublicProviderAdapter
        Me.SupportsInternalProviderRefresh = supportsInternalProviderRefresh
        Me.OwnsExternalStorage = ownsExternalStorage
        Me.OwnsShellRefreshLoop = ownsShellRefreshLoop
        Me.HasCommandBoundary = hasCommandBoundary
        Me.HasDocumentedPreviewBoundary = hasDocumentedPreviewBoundary
        Me.Note = Normalize(note)
    End Sub

    Friend ReadOnly Property Version As Integer
    Friend ReadOnly Property ComponentId As String
    Friend ReadOnly Property EvidenceKey As String
    Friend ReadOnly Property Mode As DRAVOLIODashboardGridProviderAdapterPolicyMode
    Friend ReadOnly Property ExposesPublicProviderAdapter As Boolean
    Friend ReadOnly Property SupportsInternalProviderRefresh As Boolean
    Friend ReadOnly Property OwnsExternalStorage As Boolean
    Friend ReadOnly Property OwnsShellRefreshLoop As Boolean
    Friend ReadOnly Property HasCommandBoundary As Boolean
    Friend ReadOnly Property HasDocumentedPreviewBoundary As Boolean
    Friend ReadOnly Property Note As String

    Friend ReadOnly Property IsStructurallyValid As Boolean
        Get
            ' For an enum, Mode <> Nothing compares against its zero value. Whichever member has
            ' value 0, or an unset mode, makes the snapshot invalid.
            Return Me.Version > 0 AndAlso Me.ComponentId.Length > 0 AndAlso Me.EvidenceKey.Length > 0 AndAlso
                   Me.Mode <> Nothing AndAlso Me.Note.Length > 0
        End Get
    End Property

    Friend ReadOnly Property IsClosedPreviewPolicy As Boolean
        Get
            ' Every condition must hold: a valid snapshot in InternalProjectionOnly mode, with
            ' internal refresh and both boundaries. It must also not expose a public adapter, own
            ' external storage or own the shell refresh loop. Flipping any one flag makes the
            ' result False.
            Return Me.IsStructurallyValid AndAlso
                   Me.Mode = DRAVOLIODashboardGridProviderAdapterPolicyMode.InternalProjectionOnly AndAlso
                   Me.SupportsInternalProviderRefresh AndAlso
                   Me.HasCommandBoundary AndAlso
                   Me.HasDocumentedPreviewBoundary AndAlso
                   Not Me.ExposesPublicProviderAdapter AndAlso
                   Not Me.OwnsExternalStorage AndAlso
                   Not Me.OwnsShellRefreshLoop
        End Get
    End Property

    ''' <summary>
    ''' Nothing becomes an empty string. The text is trimmed, and runs of spaces are collapsed by
    ''' repeated replacement. One pass over five spaces leaves three, the next leaves two and the
    ''' last leaves one, hence the loop. Tabs and other whitespace inside the text are left as they
    ''' are.
    ''' </summary>
    Private Shared Function Normalize(value As String) As String
        If value Is Nothing Then Return String.Empty
        Dim result As String = value.Trim()
        While result.Contains("  ")
            result = result.Replace("  ", " ")
        End While
        Return result
    End Function
End Class

''' <summary>
''' Evidence for keyboard resizing of widgets. Keeping the snapshot internal
''' prevents resize thresholds from becoming part of the public control contract.
''' </summary>
Friend NotInheritable Class DRAVOLIODashboardGridKeyboardResizeThresholdSnapshot
    Friend Sub New(version As Integer, evidenceKey As String, selectedWidgetKey As String, totalWidgets As Integer,
                   viewportCapacity As Integer, realizedWidgetCount As Integer, hostedWidgetCount As Integer,
                   selectedSpanColumns As Integer, selectedSpanRows As Integer, minSpanColumns As Integer,
                   maxSpanColumns As Integer, minSpanRows As Integer, maxSpanRows As Integer,
                   supportsIncreaseDecrease As Boolean, description As String)
        ' Counts are clamped to non-negative, and capacity and spans to at least 1.
        Me.Version = Math.Max(1, version)
        Me.EvidenceKey = Normalize(evidenceKey)
        Me.SelectedWidgetKey = Normalize(selectedWidgetKey)
        Me.TotalWidgets = Math.Max(0, totalWidgets)
        Me.ViewportCapacity = Math.Max(1, viewportCapacity)
        Me.RealizedWidgetCount = Math.Max(0, realizedWidgetCount)
        Me.HostedWidgetCount = Math.Max(0, hostedWidgetCount)
        Me.SelectedSpanColumns = Math.Max(1, selectedSpanColumns)
        Me.SelectedSpanRows = Math.Max(1, selectedSpanRows)
        Me.MinSpanColumns = Math.Max(1, minSpanColumns)
        ' Each maximum is raised to its minimum if needed, so min 2 with max 1 stores max 2, and
        ' the range is never inverted.
        Me.MaxSpanColumns = Math.Max(Me.MinSpanColumns, maxSpanColumns)
        Me.MinSpanRows = Math.Max(1, minSpanRows)
        Me.MaxSpanRows = Math.Max(Me.MinSpanRows, maxSpanRows)
        Me.SupportsIncreaseDecrease = supportsIncreaseDecrease
        Me.Description = Normalize(description)
    End Sub

    Friend ReadOnly Property Version As Integer
    Friend ReadOnly Property EvidenceKey As String
    Friend ReadOnly Property SelectedWidgetKey As String
    Friend ReadOnly Property TotalWidgets As Integer
    Friend ReadOnly Property ViewportCapacity As Integer
    Friend ReadOnly Property RealizedWidgetCount As Integer
    Friend ReadOnly Property HostedWidgetCount As Integer
    Friend ReadOnly Property SelectedSpanColumns As Integer
    Friend ReadOnly Property SelectedSpanRows As Integer
    Friend ReadOnly Property MinSpanColumns As Integer
    Friend ReadOnly Property MaxSpanColumns As Integer
    Friend ReadOnly Property MinSpanRows As Integer
    Friend ReadOnly Property MaxSpanRows As Integer
    Friend ReadOnly Property SupportsIncreaseDecrease As Boolean
    Friend ReadOnly Property Description As String

    Friend ReadOnly Property HasReadableResizeDescription As Boolean
        Get
            ' The normalized description must be at least 16 characters long and contain both
            ' "span" and "keyboard", ignoring case.
            Return Me.Description.Length >= 16 AndAlso
                   Me.Description.IndexOf("span", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   Me.Description.IndexOf("keyboard", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    Friend ReadOnly Property HasBoundedSpanThresholds As Boolean
        Get
            ' The selected spans must lie within their min and max, and each max must be at most
            ' 2. Min 1 with max 3 fails even when the selected span is 1.
            Return Me.SelectedSpanColumns >= Me.MinSpanColumns AndAlso
                   Me.SelectedSpanColumns <= Me.MaxSpanColumns AndAlso
                   Me.SelectedSpanRows >= Me.MinSpanRows AndAlso
                   Me.SelectedSpanRows <= Me.MaxSpanRows AndAlso
                   Me.MaxSpanColumns <= 2 AndAlso
                   Me.MaxSpanRows <= 2
        End Get
    End Property

    Friend ReadOnly Property UsesBoundedWidgetWindow As Boolean
        Get
            ' 8 realized, capacity 12 and 64 total gives True. 8 realized with 8 total gives
            ' False, because the window must cover only part of the dashboard. Capacity 13 also
            ' gives False.
            Return Me.RealizedWidgetCount > 0 AndAlso
                   Me.RealizedWidgetCount <= Me.ViewportCapacity AndAlso
                   Me.ViewportCapacity <= 12 AndAlso
                   Me.TotalWidgets > Me.RealizedWidgetCount
        End Get
    End Property

    Friend ReadOnly Property IsProductionThresholdEvidence As Boolean
        Get
            ' At least 64 total widgets and at least one hosted widget are required. Combined with
            ' UsesBoundedWidgetWindow, which caps capacity at 12, this means passing evidence
            ' realizes at most 12 of 64 or more widgets.
            Return Me.Version > 0 AndAlso
                   Me.EvidenceKey.Length > 0 AndAlso
                   Me.SelectedWidgetKey.Length > 0 AndAlso
                   Me.TotalWidgets >= 64 AndAlso
                   Me.HostedWidgetCount >= 1 AndAlso
                   Me.SupportsIncreaseDecrease AndAlso
                   Me.HasReadableResizeDescription AndAlso
                   Me.HasBoundedSpanThresholds AndAlso
                   Me.UsesBoundedWidgetWindow
        End Get
    End Property

    ''' <summary>
    ''' This behaves like the helper in the adapter policy snapshot: Nothing becomes empty, the text
    ''' is trimmed and repeated spaces are collapsed to one.
    ''' </summary>
    Private Shared Function Normalize(value As String) As String
        If value Is Nothing Then Return String.Empty
        Dim result As String = value.Trim()
        While result.Contains("  ")
            result = result.Replace("  ", " ")
        End While
        Return result
    End Function
End Class
End Namespace
