' Builds a read-only diagnostics dashboard on an owning window: labels, a four-column metric list
' and a refresh button, all arranged as a dashboard presentation page. Build must run first,
' because it stores the window that every later step reads, and then creates the controls, lays
' them out and loads data, in that order. Each refresh rebuilds a snapshot and flows it through
' row filling, summary text and selection handling. Selecting a row reads the metric stored in
' that row's Tag into the details label. Failures switch the labels to an unavailable state and
' raise an error dialog whose own failures are swallowed.
Imports System.Globalization
Imports Privarex.UI.Application
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Presentation

Namespace DiagnosticsDashboard
''' <summary>
''' Produces and presents the legacy diagnostics dashboard page through Privarex UI primitives.
''' </summary>
Friend NotInheritable Class DRAVOLIODiagnosticsDashboardPage
    Implements IDisposable

    ''' <summary>
    ''' Passed as the owner key of every error dialog this page raises in ShowPageError.
    ''' </summary>
    Private Const DialogOwnerKey As String = "DRAVOLIO.DiagnosticsDashboard.Page"

    ''' <summary>
    ''' Set by Build and read by CreateControls, LayoutControls and ShowPageError, so Build must
    ''' assign it before the other steps run; Dispose clears it, after which ShowPageError raises no
    ''' dialog.
    ''' </summary>
    Private _window As DRAVOLIOApplicationWindow
    ''' <summary>
    ''' Created only when a header is requested, so it stays Nothing for the overload that receives
    ''' an external page builder.
    ''' </summary>
    Private _title As DRAVOLIOTitle
    Private _description As DRAVOLIOLabel
    Private _status As DRAVOLIOLabel
    Private _summary As DRAVOLIOLabel
    ''' <summary>
    ''' Each row's Tag holds the metric it was built from, which UpdateDetailsFromSelection reads
    ''' back on selection.
    ''' </summary>
    Private _metrics As DRAVOLIOListView
    Private _details As DRAVOLIOLabel
    Private _ownership As DRAVOLIOLabel
    Private _refresh As DRAVOLIOButton
    ''' <summary>
    ''' Replaced only when DRAVOLIODiagnosticsDashboardBuilder.CreateCurrent returns; if that call
    ''' throws, the previous snapshot is kept while the labels show the unavailable state.
    ''' </summary>
    Private _snapshot As DRAVOLIODiagnosticsDashboardSnapshot
    ''' <summary>
    ''' Makes Dispose run its body at most once.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Initializes a Privarex UI diagnostics dashboard page instance from the Privarex UI surface.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes the legacy diagnostics dashboard page.
    ''' </summary>
    ''' <param name="window">Owning application window.</param>
    Friend Sub Build(ByVal window As DRAVOLIOApplicationWindow)
        ' Validation happens before any field is assigned, so a rejected call leaves the page
        ' unchanged.
        If window Is Nothing Then Throw New ArgumentNullException("window")

        _window = window
        ' Controls must exist before layout places them and before the refresh writes text into
        ' them; the initial load also shows a dialog on failure.
        CreateControls(includeHeader:=True)
        LayoutControls()
        RefreshDashboardSafely(showDialogOnFailure:=True)
    End Sub

    ''' <summary>
    ''' Initializes the diagnostics dashboard page using the supplied application page.
    ''' </summary>
    ''' <param name="window">Owning application window.</param>
    ''' <param name="page">Application page receiving the page content.</param>
    Friend Sub Build(ByVal window As DRAVOLIOApplicationWindow, ByVal page As DRAVOLIOApplicationLayoutPageBuilder)
        If window Is Nothing Then Throw New ArgumentNullException("window")
        If page Is Nothing Then Throw New ArgumentNullException("page")

        _window = window
        ' No title is created here; LayoutControls then places the description full width instead
        ' of in a header.
        CreateControls(includeHeader:=False)
        LayoutControls(page, includeHeader:=False)
        RefreshDashboardSafely(showDialogOnFailure:=True)
    End Sub

    ''' <summary>
    ''' Only detaches the two event handlers and drops the snapshot and window references; the
    ''' controls added through the window's Controls are not removed or disposed here.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        If _disposed Then Return

        ' The flag is set before the cleanup, so a repeated call returns at the guard above.
        _disposed = True
        If _metrics IsNot Nothing Then RemoveHandler _metrics.SelectedIndexChanged, AddressOf HandleSelectionChanged
        If _refresh IsNot Nothing Then RemoveHandler _refresh.Click, AddressOf HandleRefresh

        _snapshot = Nothing
        _window = Nothing
    End Sub

    ''' <summary>
    ''' Each control is added through the window's Controls with a configuration callback and then
    ''' given its default size; the handlers attached here are the same delegates that Dispose
    ''' removes.
    ''' </summary>
    Private Sub CreateControls(ByVal includeHeader As Boolean)
        If includeHeader Then
            _title = _window.Controls.AddTitle("Privarex UI Diagnostics Dashboard", Nothing)
            _title.WithDefaultSize()
        End If

        _description = _window.Controls.AddLabel("Read-only engineering visibility in product language: this Privarex UI-owned page aggregates existing PerformanceSystem, VirtualizationSystem, layout-owner, and baseline-benchmark facts. The host only attaches the page; it does not create counters, scan controls, or expose telemetry.", Sub(label)
                                                                                                                                                                                                                                                                                                         label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                                                                                                                                                                                                                                                                         label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                                                                                                                                                                                                                                                                         label.MultiLine = True
                                                                                                                                                                                                                                                                                                         label.WordWrap = True
                                                                                                                                                                                                                                                                                                     End Sub)
        _description.WithDefaultSize()
        _status = _window.Controls.AddLabel("Diagnostics status: loading...", Sub(label)
                                                                                    label.LabelVariant = DRAVOLIOLabelVariant.Heading
                                                                                    label.TextRole = DRAVOLIOLabelTextRole.Primary
                                                                                    label.MultiLine = True
                                                                                    label.WordWrap = True
                                                                                End Sub)
        _status.WithDefaultSize()
        _summary = _window.Controls.AddLabel("Loading diagnostics metrics...", Sub(label)
                                                                                 label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                                                 label.TextRole = DRAVOLIOLabelTextRole.Primary
                                                                                 label.MultiLine = True
                                                                                 label.WordWrap = True
                                                                             End Sub)
        _summary.WithDefaultSize()
        _metrics = _window.Controls.AddListView(Nothing, Sub(view)
                                                             view.WithDetailsView()
                                                             view.StandaloneChrome()
                                                             ' Column order matches the sub-items written by
                                                             ' PopulateRows: title, display value, source name,
                                                             ' then state joined to the description.
                                                             view.AddColumn("Metric", 230.0F)
                                                             view.AddColumn("Value", 120.0F)
                                                             view.AddColumn("Source", 245.0F)
                                                             view.AddColumn("Meaning", 520.0F)
                                                         End Sub)
        _metrics.WithDefaultSize()
        AddHandler _metrics.SelectedIndexChanged, AddressOf HandleSelectionChanged
        _details = _window.Controls.AddLabel("Select a metric to see which Privarex UI owner supplies it and why the row matters.", Sub(label)
                                                                                                                                       label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                                                                                                       label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                                                                                                       label.MultiLine = True
                                                                                                                                       label.WordWrap = True
                                                                                                                                   End Sub)
        _details.WithDefaultSize()
        _ownership = _window.Controls.AddLabel("Boundary: DiagnosticsDashboardSystem displays already-owned facts only. PerformanceSystem owns frame/render/invalidation counters, VirtualizationSystem owns realization facts, layout/application owners supply layout facts, and PerformanceSystem owns baseline benchmark evidence. No public telemetry API is opened.", Sub(label)
                                                                                                                                                                                                                                                                                                                                           label.LabelVariant = DRAVOLIOLabelVariant.Caption
                                                                                                                                                                                                                                                                                                                                           label.TextRole = DRAVOLIOLabelTextRole.Muted
                                                                                                                                                                                                                                                                                                                                           label.MultiLine = True
                                                                                                                                                                                                                                                                                                                                           label.WordWrap = True
                                                                                                                                                                                                                                                                                                                                       End Sub)
        _ownership.WithDefaultSize()
        ' AsPrimary returns the button, so the styled instance is the one stored and later wired
        ' to HandleRefresh.
        _refresh = _window.Controls.AddButton("Refresh diagnostics", Nothing).AsPrimary()
        _refresh.WithDefaultSize()
        AddHandler _refresh.Click, AddressOf HandleRefresh
    End Sub

    ''' <summary>
    ''' Used by the standalone Build; the window's LayoutPage supplies the page builder, and the
    ''' header is always requested.
    ''' </summary>
    Private Sub LayoutControls()
        _window.Controls.LayoutPage(Sub(page)
            LayoutControls(page, includeHeader:=True)
        End Sub)
    End Sub

    Private Sub LayoutControls(ByVal page As DRAVOLIOApplicationLayoutPageBuilder, ByVal includeHeader As Boolean)
        If page Is Nothing Then Throw New ArgumentNullException("page")

        ' The page uses the Dashboard layout kind and the window's Shell, which is why _window
        ' must already be set.
        Dim presentation As DRAVOLIOPresentationPageBuilder = DRAVOLIOPresentationPage.Begin(page, DRAVOLIOApplicationPageLayoutKind.Dashboard, _window.Shell)

        ' The header is used only when it was requested and a title exists; otherwise the
        ' description still appears as a full-width row.
        If includeHeader AndAlso _title IsNot Nothing Then
            presentation.Header(_title, _description)
        Else
            presentation.FullWidth(_description, DRAVOLIOSize.FillWidth)
        End If

        ' Status and summary form the section intro that UpdateSummary and SetUnavailableState
        ' later rewrite.
        presentation.SectionIntro(_status, _summary)
        presentation.DataGridSurface(_metrics)
        presentation.FullWidth(_details, DRAVOLIOSize.FillWidth)
        ' Details fill the width, while the ownership caption only takes the space of its content.
        presentation.FullWidth(_ownership, DRAVOLIOSize.HugContent)
        presentation.Actions(Sub(actions)
            actions.Gap(DRAVOLIOLayoutSpacing.Medium).AlignCenter()
            actions.Add(_refresh, DRAVOLIOSize.Default)
        End Sub)
    End Sub

    Private Sub HandleRefresh(ByVal sender As Object, ByVal e As EventArgs)
        RefreshDashboardSafely(showDialogOnFailure:=True)
    End Sub

    ''' <summary>
    ''' A selection failure raises a dialog but leaves the status and summary labels as they are.
    ''' </summary>
    Private Sub HandleSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            UpdateDetailsFromSelection()
        Catch ex As Exception
            ShowPageError("The selected diagnostics metric could not be displayed.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The labels switch to the unavailable state before the dialog, so they show the failure even
    ''' if the dialog cannot be raised.
    ''' </summary>
    Private Sub RefreshDashboardSafely(ByVal showDialogOnFailure As Boolean)
        Try
            RefreshDashboard()
        Catch ex As Exception
            SetUnavailableState("The diagnostics dashboard could not be refreshed.", ex)
            If showDialogOnFailure Then ShowPageError("The diagnostics dashboard could not be refreshed.", ex)
        End Try
    End Sub

    Private Sub RefreshDashboard()
        ' The snapshot is built from the fixed host layout snapshot plus two Nothing arguments.
        ' Rows are filled before the summary and the selection step, because selection indexes
        ' into those rows.
        _snapshot = DRAVOLIODiagnosticsDashboardBuilder.CreateCurrent(CreateHostLayoutSnapshot(), Nothing, Nothing)
        PopulateRows()
        UpdateSummary()
        SelectFirstRowIfNeeded()
    End Sub

    ''' <summary>
    ''' Returns the same fixed arguments on every call, so this input does not vary between
    ''' refreshes.
    ''' </summary>
    Private Shared Function CreateHostLayoutSnapshot() As DRAVOLIODiagnosticsDashboardLayoutSnapshot
        Return DRAVOLIODiagnosticsDashboardLayoutSnapshot.FromCounts(0L, 8, "DRAVOLIODiagnosticsDashboardPageHost")
    End Function

    Private Sub PopulateRows()
        If _metrics Is Nothing Then Return

        ' Items are cleared before the snapshot check, so a Nothing snapshot leaves an empty list
        ' rather than stale rows.
        _metrics.ClearItems()
        If _snapshot Is Nothing Then Return

        For Each metric As DRAVOLIODiagnosticsDashboardMetric In _snapshot.Metrics
            ' Nothing entries are skipped, so the list can hold fewer rows than the snapshot's
            ' Metrics.
            If metric Is Nothing Then Continue For

            ' Warning takes precedence over availability: a metric with IsWarning True and
            ' IsAvailable False is shown as "Warning", not "Unavailable".
            Dim state As String
            If metric.IsWarning Then
                state = "Warning"
            ElseIf metric.IsAvailable Then
                state = "Ready"
            Else
                state = "Unavailable"
            End If

            ' The fourth column joins state and description, for example "Ready — " followed by
            ' the metric's Description.
            Dim item As DRAVOLIOListViewItem = DRAVOLIOListViewItem.Create(metric.Title).WithSubItems(metric.DisplayValue, metric.SourceName, state & " — " & metric.Description)
            item.Tag = metric
            _metrics.Add(item)
        Next
    End Sub

    Private Sub UpdateSummary()
        ' A missing snapshot is reported through the same unavailable state used for refresh
        ' failures, with no exception detail.
        If _snapshot Is Nothing Then
            SetUnavailableState("No diagnostics snapshot is available.", Nothing)
            Return
        End If

        Dim statusWord As String
        ' The baseline-aware flag is checked first, so it wins when both readiness flags are True.
        If _snapshot.ReadyForBaselineAwareDisplay Then
            statusWord = "baseline-aware display ready"
        ElseIf _snapshot.ReadyForReadOnlyDisplay Then
            statusWord = "read-only display ready"
        Else
            statusWord = "partial metrics available"
        End If

        _status.Text = "Diagnostics status: " & statusWord
        ' With MetricCount 12, WarningMetricCount 2 and only HasRenderMetrics True, this gives
        ' "Rows: 12 | Warnings: 2 | Render: yes | Layout: n/a | Virtualization: n/a | Baseline:
        ' n/a". Invariant culture keeps the number format independent of the UI culture.
        _summary.Text = "Rows: " & _snapshot.MetricCount.ToString(CultureInfo.InvariantCulture) & " | Warnings: " & _snapshot.WarningMetricCount.ToString(CultureInfo.InvariantCulture) & " | Render: " & ResolveAvailability(_snapshot.HasRenderMetrics) & " | Layout: " & ResolveAvailability(_snapshot.HasLayoutMetrics) & " | Virtualization: " & ResolveAvailability(_snapshot.HasVirtualizationMetrics) & " | Baseline: " & ResolveAvailability(_snapshot.HasBaselineBenchmarkMetrics)
    End Sub

    Private Sub SelectFirstRowIfNeeded()
        ' A missing list, a missing snapshot or a zero MetricCount all end here with a fixed
        ' message and no selection change.
        If _metrics Is Nothing OrElse _snapshot Is Nothing OrElse _snapshot.MetricCount = 0 Then
            If _details IsNot Nothing Then _details.Text = "No diagnostics metrics are available."
            Return
        End If

        ' With no selection, row 0 is selected and this branch does not call
        ' UpdateDetailsFromSelection itself; an existing index is kept and its details are
        ' rewritten from the rows just rebuilt.
        If _metrics.SelectedIndex < 0 Then
            _metrics.SelectedIndex = 0
        Else
            UpdateDetailsFromSelection()
        End If
    End Sub

    Private Sub UpdateDetailsFromSelection()
        If _metrics Is Nothing Then Return
        Dim item As DRAVOLIOListViewItem = _metrics.SelectedItem
        Dim metric As DRAVOLIODiagnosticsDashboardMetric = Nothing
        ' TryCast yields Nothing when the Tag holds something other than a metric, which falls
        ' through to the prompt below.
        If item IsNot Nothing Then metric = TryCast(item.Tag, DRAVOLIODiagnosticsDashboardMetric)

        ' With no selection, or no metric on the selected row, the same prompt text that
        ' CreateControls set is restored.
        If metric Is Nothing Then
            _details.Text = "Select a metric to see which Privarex UI owner supplies it and why the row matters."
            Return
        End If

        ' Boolean ToString renders the flags as "True" or "False"; blank lines separate the title
        ' line, the owner and flag lines, the description and the closing note.
        _details.Text = metric.Title & " — " & metric.DisplayValue & Environment.NewLine & Environment.NewLine & "Source owner: " & metric.SourceName & Environment.NewLine & "Available: " & metric.IsAvailable.ToString() & " | Warning: " & metric.IsWarning.ToString() & Environment.NewLine & Environment.NewLine & metric.Description & Environment.NewLine & Environment.NewLine & "The host called DRAVOLIODiagnosticsDashboard.AttachDashboard only; metric contracts and aggregation remain inside Privarex.UI."
    End Sub

    Private Sub SetUnavailableState(ByVal message As String, ByVal ex As Exception)
        ' Each label is checked for Nothing, so this can run even if only some controls exist.
        If _status IsNot Nothing Then _status.Text = "Diagnostics status: unavailable"
        If _summary IsNot Nothing Then
            Dim detail As String = If(ex Is Nothing, String.Empty, " Details: " & ex.Message)
            ' A Nothing message falls back to a default sentence; with message "Refresh failed."
            ' and an exception message "boom", the summary reads "Refresh failed. Details: boom".
            _summary.Text = (If(message, "The diagnostics dashboard is unavailable.") & detail)
        End If
        If _details IsNot Nothing Then _details.Text = "The Diagnostics Dashboard kept ownership inside Privarex UI and did not fall back to demo-owned telemetry logic."
    End Sub

    Private Sub ShowPageError(ByVal message As String, ByVal ex As Exception)
        Try
            ' A dialog is raised only while the window is set, not disposed, and has Services;
            ' otherwise nothing is shown.
            If _window IsNot Nothing AndAlso Not _window.IsDisposed AndAlso _window.Services IsNot Nothing Then
                _window.Services.Dialogs.[Error](If(message, "The Diagnostics Dashboard could not complete the requested action."), "Privarex UI Diagnostics Dashboard", If(ex Is Nothing, String.Empty, ex.Message), DialogOwnerKey, Nothing)
            End If
        Catch dialogEx As Exception
            ' Any exception from the dialog call is passed to the silencer, so error reporting
            ' never throws back into the calling event handler or refresh path.
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(dialogEx, "DiagnosticsDashboard.Page.DialogBoundary", "ShowPageError")
        End Try
    End Sub

    Private Shared Function ResolveAvailability(ByVal available As Boolean) As String
        ' Maps availability flags to the "yes" or "n/a" text used in the summary line.
        If Not available Then Return "n/a"

        Return "yes"
    End Function
End Class
End Namespace
