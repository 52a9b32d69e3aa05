' Dashboard page that shows render-verification evidence: component coverage rows, a review queue
' of problem rows, summary metric cards, a system inventory table and a baseline/current/diff
' image preview. Build creates the controls, lays them out and loads descriptor-level coverage
' without capturing anything. The Start button runs RefreshSnapshot, which captures a snapshot,
' rebuilds coverage and refreshes every view. _snapshot and _elementCoverage are the shared state
' that every Update and Populate method reads. The two list views stay in step because their rows
' carry the same coverage entry objects as Tag, guarded by _suppressCoverageSelectionSync.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports Privarex.UI.TextInput
Imports Privarex.UI.Application
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Presentation
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Verification
    ''' <summary>
    ''' Holds the control references, their event wiring and the capture read models for one page
    ''' instance. Build must run before any other member. Dispose undoes the event wiring and drops
    ''' the read models.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationDashboardPage
        Implements IDisposable

        ''' <summary>
        ''' Caps how many review-queue rows the list is sized to show. ResolveReviewQueueSurfaceSize
        ''' clamps to it and UpdateReviewQueueStory quotes it, so with 9 rows needing review the
        ''' list is sized for 4 and the other 5 scroll.
        ''' </summary>
        Private Const ReviewQueueVisibleRowLimit As Integer = 4

        Private _window As DRAVOLIOApplicationWindow
        Private _title As DRAVOLIOTitle
        Private _description As DRAVOLIOLabel
        Private _status As DRAVOLIOLabel
        Private _statusBanner As DRAVOLIOStatusBanner
        Private _componentMetric As DRAVOLIOMetricCard
        Private _snapshotMetric As DRAVOLIOMetricCard
        Private _matchedMetric As DRAVOLIOMetricCard
        Private _failedMetric As DRAVOLIOMetricCard
        Private _verificationSummary As DRAVOLIOFormValidationSummary
        Private _reviewQueueStory As DRAVOLIOLabel
        Private _reviewQueueRows As DRAVOLIOListView
        Private _inventoryGrid As DRAVOLIODataGrid
        Private _details As DRAVOLIOLabel
        Private _productStory As DRAVOLIOLabel
        Private _elementCoverageRows As DRAVOLIOListView
        Private _targetStory As DRAVOLIOLabel
        Private _previewModeSelector As DRAVOLIOSegmentedControl
        Private _snapshotViewer As DRAVOLIOImageViewer
        Private _regenerate As DRAVOLIOButton
        Private _previousTarget As DRAVOLIOButton
        Private _nextTarget As DRAVOLIOButton
        Private _openOutputFolder As DRAVOLIOButton
        ''' <summary>
        ''' Result of the last successful capture. It is Nothing before the first capture and after
        ''' a failed one. The update methods test it to choose between the "not started" texts and
        ''' the snapshot-derived texts, so it must be assigned before they run.
        ''' </summary>
        Private _snapshot As DRAVOLIORenderVerificationSnapshot
        ''' <summary>
        ''' Coverage report joined to _snapshot, or built with Nothing when no capture has run. Its
        ''' entries become the Tag of rows in both list views, so matching rows by reference only
        ''' works while both lists are filled from this same report instance.
        ''' </summary>
        Private _elementCoverage As DRAVOLIORenderVerificationElementCoverageReport
        ''' <summary>
        ''' Inventory read model rebuilt by RefreshInventoryReadModel on every load or capture. It
        ''' is set to Nothing on the load-failure path and in Dispose.
        ''' </summary>
        Private _inventorySnapshot As DRAVOLIORenderVerificationInventorySnapshot
        Private _selectedEntryIndex As Integer = -1
        ''' <summary>
        ''' Matches the "diff" segment selected at creation, so the first preview shows the
        ''' difference image before any selection-change event arrives.
        ''' </summary>
        Private _selectedPreviewMode As DRAVOLIORenderVerificationPreviewMode = DRAVOLIORenderVerificationPreviewMode.Difference
        ''' <summary>
        ''' Last count passed to ApplyReviewQueueLayoutState, clamped to zero or more.
        ''' </summary>
        Private _reviewQueueReviewCount As Integer
        Private ReadOnly _outputDirectory As String
        Private ReadOnly _explicitThemeId As String
        ''' <summary>
        ''' Progress handle of a running capture. It is set only inside RefreshSnapshot so
        ''' ReportProgress can forward updates. Its Finally block sets it back to Nothing before
        ''' closing the handle, so a late report finds Nothing and returns.
        ''' </summary>
        Private _captureProgress As DRAVOLIOApplicationProgressHandle
        ''' <summary>
        ''' True while this code itself changes a list's SelectedIndex. Both selection handlers
        ''' return early when it is set, so a programmatic change in one list does not bounce back
        ''' into the other.
        ''' </summary>
        Private _suppressCoverageSelectionSync As Boolean
        Private _disposed As Boolean

        ''' <summary>
        ''' Null arguments become empty strings, so later code can call Trim and test Length without
        ''' null checks. An empty theme id makes ResolveSnapshotThemeId fall back to the window's
        ''' theme.
        ''' </summary>
        Friend Sub New(outputDirectory As String,
                       themeId As String)
            _outputDirectory = If(outputDirectory, String.Empty)
            _explicitThemeId = If(themeId, String.Empty)
        End Sub

        ''' <summary>
        ''' Standalone entry point: creates the title as well and lays the page out through the
        ''' window's own LayoutPage callback. Every helper reads _window and the control fields
        ''' filled here, so this must run once before anything else.
        ''' </summary>
        Friend Sub Build(window As DRAVOLIOApplicationWindow)
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))

            _window = window
            CreateControls(True)
            LayoutControls()
            InitializePendingSnapshotView()
        End Sub

        ''' <summary>
        ''' Embedded entry point for a host that supplies its own page builder. No title is created,
        ''' so _title stays Nothing and LayoutControls skips the header.
        ''' </summary>
        Friend Sub Build(window As DRAVOLIOApplicationWindow,
                         page As DRAVOLIOApplicationLayoutPageBuilder)
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            _window = window
            CreateControls(False)
            LayoutControls(page, False)
            InitializePendingSnapshotView()
        End Sub

        ''' <summary>
        ''' A second call returns at once because of the _disposed flag. Handlers are detached so
        ''' the controls stop calling into this page. A capture handle still registered is closed.
        ''' ClearImageViewers runs before _window is dropped, so the viewer lets go of its image.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            If _regenerate IsNot Nothing Then RemoveHandler _regenerate.Click, AddressOf HandleRegenerate
            If _previousTarget IsNot Nothing Then RemoveHandler _previousTarget.Click, AddressOf HandlePreviousTarget
            If _nextTarget IsNot Nothing Then RemoveHandler _nextTarget.Click, AddressOf HandleNextTarget
            If _openOutputFolder IsNot Nothing Then RemoveHandler _openOutputFolder.Click, AddressOf HandleOpenOutputFolder
            If _reviewQueueRows IsNot Nothing Then RemoveHandler _reviewQueueRows.SelectedIndexChanged, AddressOf HandleReviewQueueSelectionChanged
            If _elementCoverageRows IsNot Nothing Then RemoveHandler _elementCoverageRows.SelectedIndexChanged, AddressOf HandleElementCoverageSelectionChanged
            If _previewModeSelector IsNot Nothing Then RemoveHandler _previewModeSelector.SelectionChanged, AddressOf HandlePreviewModeChanged
            If _captureProgress IsNot Nothing Then
                _captureProgress.Close()
                _captureProgress = Nothing
            End If
            ClearImageViewers()
            _inventorySnapshot = Nothing
            _elementCoverage = Nothing
            _snapshot = Nothing
            _window = Nothing
        End Sub

        ''' <summary>
        ''' Creates every control through _window.Controls in a fixed order and wires the event
        ''' handlers. includeHeader decides only whether _title exists. Controls get default sizes
        ''' here, and LayoutControls places them afterwards.
        ''' </summary>
        Private Sub CreateControls(includeHeader As Boolean)
            If includeHeader Then
                _title = _window.Controls.AddTitle("Render Verification Dashboard", Nothing)
                _title.WithDefaultSize()
            End If

            _description = _window.Controls.AddLabel("Privarex UI-owned PNG proof dashboard with baseline/current/diff previews. The page opens without running capture; press Start when you want to regenerate the official PNG evidence.", Sub(label)
                                                                                                                                                                                                                                label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                                                                                                                                                                                                label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                                                                                                                                                                                                label.MultiLine = True
                                                                                                                                                                                                                                label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                                                                                                                                                                                                                                label.WordWrap = True
                                                                                                                                                                                                                            End Sub)
            _description.WithDefaultSize()

            _status = _window.Controls.AddLabel("PNG capture: not started", Sub(label)
                                                                                label.LabelVariant = DRAVOLIOLabelVariant.Heading
                                                                                label.TextRole = DRAVOLIOLabelTextRole.Primary
                                                                                label.MultiLine = True
                                                                                label.WordWrap = True
                                                                            End Sub)
            _status.WithDefaultSize()


            _statusBanner = _window.Controls.AddStatusBanner("PNG capture not started",
                                                            "Component coverage is listed from DRAVOLIOComponentRegistry. PNG generation is started manually so opening the Showcase page stays lightweight.",
                                                            DRAVOLIOToastTone.Info,
                                                            Nothing)
            _statusBanner.WithDefaultSize()

            _componentMetric = _window.Controls.AddMetricCard("Components", "0",
                                                             Sub(card)
                                                                 card.WithCompact(True)
                                                                 card.WithSubtitle("registered descriptors")
                                                                 card.WithTrendVisible(False)
                                                             End Sub)
            _componentMetric.WithDefaultSize()
            _snapshotMetric = _window.Controls.AddMetricCard("PNG snapshots", "Not run",
                                                             Sub(card)
                                                                 card.WithCompact(True)
                                                                 card.WithSubtitle("baseline/current/diff entries")
                                                                 card.WithTrendVisible(False)
                                                             End Sub)
            _snapshotMetric.WithDefaultSize()
            _matchedMetric = _window.Controls.AddMetricCard("Matched", "0",
                                                            Sub(card)
                                                                card.WithCompact(True)
                                                                card.WithSubtitle("visual rows")
                                                                card.WithTrendVisible(False)
                                                                card.WithTone(DRAVOLIOToastTone.Success)
                                                            End Sub)
            _matchedMetric.WithDefaultSize()
            _failedMetric = _window.Controls.AddMetricCard("Changed", "0",
                                                           Sub(card)
                                                               card.WithCompact(True)
                                                               card.WithSubtitle("baseline differences")
                                                               card.WithTrendVisible(False)
                                                               card.WithTone(DRAVOLIOToastTone.Danger)
                                                           End Sub)
            _failedMetric.WithDefaultSize()

            _verificationSummary = _window.Controls.AddFormValidationSummary("Verification summary",
                                                                             Sub(summary)
                                                                                 summary.AsPassiveInformation()
                                                                             End Sub)
            _verificationSummary.WithDefaultSize()

            _reviewQueueStory = _window.Controls.AddLabel("Review queue is empty until PNG capture has run.", Sub(label)
                                                                                                                   label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                                                                                   label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                                                                                   label.MultiLine = True
                                                                                                                   label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                                                                                                                   label.WordWrap = True
                                                                                                               End Sub)
            _reviewQueueStory.WithDefaultSize()
            _reviewQueueRows = _window.Controls.AddListView(Nothing,
                                                            Sub(view)
                                                                view.WithDetailsView()
                                                                view.StandaloneChrome()
                                                                view.AddColumn("State", 110.0F)
                                                                view.AddColumn("Component", 210.0F)
                                                                view.AddColumn("Delta", 150.0F)
                                                                view.AddColumn("Target / scenario", 330.0F)
                                                                view.AddColumn("Evidence route", 180.0F)
                                                                view.AddColumn("Meaning", 360.0F)
                                                            End Sub)
            ' The review queue starts hidden, with the hug-content size that
            ' ResolveReviewQueueSurfaceSize returns for 0. ApplyReviewQueueLayoutState resizes it
            ' and shows it once a capture produces review rows.
            _reviewQueueRows.WithSize(ResolveReviewQueueSurfaceSize(0))
            _reviewQueueRows.Visible = False
            AddHandler _reviewQueueRows.SelectedIndexChanged, AddressOf HandleReviewQueueSelectionChanged


            ' ConfigureInventoryGrid defines the columns. Rows are filled later by
            ' RefreshInventoryReadModel, so the grid is empty until the first load.
            _inventoryGrid = _window.Controls.AddDataGrid(Sub(grid)
                                                              grid.SelectionMode = DRAVOLIODataGridSelectionMode.Cell
                                                              ConfigureInventoryGrid(grid)
                                                          End Sub)
            _inventoryGrid.WithDefaultSize()

            _productStory = _window.Controls.AddLabel("Render Verification waits for manual PNG capture. Component descriptor coverage is loaded without touching baseline/current/diff files.", Sub(label)
                                                                                               label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                                                               label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                                                               label.MultiLine = True
                                                                                               label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                                                                                               label.WordWrap = True
                                                                                            End Sub)
            _productStory.WithDefaultSize()

            _elementCoverageRows = _window.Controls.AddListView(Nothing,
                                                                Sub(view)
                                                                    view.WithDetailsView()
                                                                    view.StandaloneChrome()
                                                                    view.AddColumn("Component", 210.0F)
                                                                    view.AddColumn("Coverage", 150.0F)
                                                                    view.AddColumn("State", 120.0F)
                                                                    view.AddColumn("Route", 150.0F)
                                                                    view.AddColumn("Target / scenario", 280.0F)
                                                                    view.AddColumn("Evidence", 300.0F)
                                                                End Sub)
            _elementCoverageRows.WithDefaultSize()
            AddHandler _elementCoverageRows.SelectedIndexChanged, AddressOf HandleElementCoverageSelectionChanged

            _targetStory = _window.Controls.AddLabel("Select a component row to inspect its Render Verification evidence route.", Sub(label)
                                                                                                                                     label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                                                                                                     label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                                                                                                     label.MultiLine = True
                                                                                                                                     label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                                                                                                                                     label.WordWrap = True
                                                                                                                                 End Sub)
            _targetStory.WithDefaultSize()
            ' The segment ids "baseline", "current" and "diff" are the strings
            ' HandlePreviewModeChanged matches. If one is renamed here without changing that
            ' Select Case, that segment silently maps to the Difference mode.
            _previewModeSelector = _window.Controls.AddSegmentedControl({
                New DRAVOLIOSegmentEntry("baseline", "Baseline", Nothing),
                New DRAVOLIOSegmentEntry("current", "Current", Nothing),
                New DRAVOLIOSegmentEntry("diff", "Diff", Nothing)
            }, Sub(selector)
                   selector.WithSelectedId("diff")
               End Sub)
            _previewModeSelector.WithDefaultSize()
            AddHandler _previewModeSelector.SelectionChanged, AddressOf HandlePreviewModeChanged

            _snapshotViewer = CreateImageViewer("Snapshot evidence", "Baseline / current / diff PNG")
            _details = _window.Controls.AddLabel("The component list below is descriptor-level: it is built from DRAVOLIOComponentRegistry through DRAVOLIOQualityComponentCoverageMap and joined to Render Verification snapshot entries. No Showcase-owned or parallel component list is used.", Sub(label)
                                                                                                         label.LabelVariant = DRAVOLIOLabelVariant.Caption
                                                                                                         label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                                                                         label.MultiLine = True
                                                                                                         label.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
                                                                                                         label.WordWrap = True
                                                                                                     End Sub)
            _details.WithDefaultSize()

            _regenerate = _window.Controls.AddButton("Start PNG capture", Nothing)
            _regenerate.WithDefaultSize()
            AddHandler _regenerate.Click, AddressOf HandleRegenerate

            _previousTarget = _window.Controls.AddButton("Back component", Nothing)
            _previousTarget.WithDefaultSize()
            AddHandler _previousTarget.Click, AddressOf HandlePreviousTarget

            _nextTarget = _window.Controls.AddButton("Next component", Nothing)
            _nextTarget.WithDefaultSize()
            AddHandler _nextTarget.Click, AddressOf HandleNextTarget

            _openOutputFolder = _window.Controls.AddButton("Open output folder", Nothing)
            _openOutputFolder.WithDefaultSize()
            AddHandler _openOutputFolder.Click, AddressOf HandleOpenOutputFolder
        End Sub

        Private Function CreateImageViewer(title As String, subtitle As String) As DRAVOLIOImageViewer
            Dim viewer = _window.Controls.AddImageViewer(title, subtitle,
                    Sub(imageViewer)
                        imageViewer.WithChromeMode(DRAVOLIOImageViewerChromeMode.Pinned)
                        imageViewer.WithImageFitMode(DRAVOLIOImageViewerImageFitMode.Contain)
                        imageViewer.WithFooter(True)
                    End Sub)
            viewer.WithDefaultSize()
            Return viewer
        End Function

        Private Sub LayoutControls()
            _window.Controls.LayoutPage(Sub(page)
                                            LayoutControls(page, True)
                                        End Sub)
        End Sub

        ''' <summary>
        ''' Places controls top to bottom: optional header, intro, banner, a four-column metric
        ''' grid, inventory grid, summary, review queue, stories, action bar, image viewer, details
        ''' and the coverage list. The review queue uses its own control size rather than FillWidth,
        ''' so its height follows the size set by ApplyReviewQueueLayoutState.
        ''' </summary>
        Private Sub LayoutControls(page As DRAVOLIOApplicationLayoutPageBuilder,
                                   includeHeader As Boolean)
            If page Is Nothing Then Throw New ArgumentNullException(NameOf(page))

            Dim content As DRAVOLIOPresentationPageBuilder = DRAVOLIOPresentationPage.Begin(page, DRAVOLIOApplicationPageLayoutKind.Dashboard, _window.Shell)
            If includeHeader AndAlso _title IsNot Nothing Then content.Header(_title, Nothing)
            content.SectionIntro(_description, _status)
            content.FullWidth(_statusBanner, DRAVOLIOSize.FillWidth)
            With content.Grid(4, DRAVOLIOLayoutSpacing.Medium)
                .Add(_componentMetric, DRAVOLIOSize.FillWidth)
                .Add(_snapshotMetric, DRAVOLIOSize.FillWidth)
                .Add(_matchedMetric, DRAVOLIOSize.FillWidth)
                .Add(_failedMetric, DRAVOLIOSize.FillWidth)
            End With
            content.DataGridSurface(_inventoryGrid)
            content.FullWidth(_verificationSummary, DRAVOLIOSize.FillWidth)
            content.FullWidth(_reviewQueueStory, DRAVOLIOSize.FillWidth)
            content.FullWidthUsingControlSize(_reviewQueueRows)
            content.FullWidth(_productStory, DRAVOLIOSize.FillWidth)
            content.FullWidth(_targetStory, DRAVOLIOSize.FillWidth)
            content.Actions(Sub(actions)
                                actions.Gap(DRAVOLIOLayoutSpacing.Medium).AlignStart().IntrinsicItemSize()
                                actions.Add(_regenerate, DRAVOLIOSize.Default)
                                actions.Add(_previousTarget, DRAVOLIOSize.Default)
                                actions.Add(_nextTarget, DRAVOLIOSize.Default)
                                actions.Add(_openOutputFolder, DRAVOLIOSize.Default)
                                actions.Add(_previewModeSelector, DRAVOLIOSize.FillWidth)
                            End Sub)
            ' The viewer takes its height from the layout policy's VisualProof surface size rather
            ' than from its default size.
            content.FullWidth(_snapshotViewer, DRAVOLIOApplicationLayoutPolicy.ResolveControlSurfaceSize(DRAVOLIOApplicationControlSurfaceSizeKind.VisualProof))
            content.FullWidth(_details, DRAVOLIOSize.FillWidth)
            content.DataGridSurface(_elementCoverageRows)
        End Sub

        ''' <summary>
        ''' Opening state: no capture runs, but the inventory and descriptor-level coverage (built
        ''' with a Nothing snapshot) are loaded so both lists already show components. If anything
        ''' here throws, grids and lists are emptied and the preview is cleared. The error text then
        ''' goes to the banner, the status label and the summary, and the page stays usable.
        ''' </summary>
        Private Sub InitializePendingSnapshotView()
            If _window Is Nothing Then Return

            Try
                _snapshot = Nothing
                _selectedEntryIndex = -1
                RefreshInventoryReadModel()
                _elementCoverage = DRAVOLIORenderVerificationElementCoverageBuilder.BuildCurrent(Nothing)
                PopulateElementCoverageRows()
                PopulateReviewQueueRows()
                SelectFirstTargetIfNeeded()
                UpdateProductStory()
                UpdateDashboardSummary()
                ' Overwrites the banner that UpdateDashboardSummary just set through
                ' SetStatusBannerFromSnapshot, giving the "ready" wording instead of the generic
                ' not-started text.
                SetStatusBanner("PNG capture not started",
                                "The page is ready. Press Start PNG capture to generate baseline/current/diff proof assets through the official DRAVOLIORenderVerification gateway.",
                                DRAVOLIOToastTone.Info)
                ' With 42 components the status reads "PNG capture: not started | 42 components
                ' listed". A Nothing coverage report shows "0".
                SetBusy(False, "PNG capture: not started | " & If(_elementCoverage Is Nothing, "0", _elementCoverage.ComponentCount.ToString(CultureInfo.InvariantCulture)) & " components listed")
            Catch ex As Exception
                _inventorySnapshot = Nothing
                If _inventoryGrid IsNot Nothing Then
                    _inventoryGrid.DataView.ClearRows()
                    _inventoryGrid.DataView.Refresh()
                End If
                _elementCoverage = Nothing
                If _elementCoverageRows IsNot Nothing Then _elementCoverageRows.ClearItems()
                If _reviewQueueRows IsNot Nothing Then _reviewQueueRows.ClearItems()
                ' _snapshot is Nothing here, so this writes the "no capture yet" queue text.
                UpdateReviewQueueStory(0)
                ClearImageViewers()
                SetStatusBanner("Coverage load failed", ex.Message, DRAVOLIOToastTone.Danger)
                If _status IsNot Nothing Then _status.Text = "PNG capture: not started; coverage load failed"
                If _verificationSummary IsNot Nothing Then
                    _verificationSummary.ClearMessages()
                    _verificationSummary.AddMessage("Coverage", "Component coverage could not be loaded: " & ex.Message, DRAVOLIOTextValidationState.Error)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' The Start/Regenerate button runs the whole capture through RefreshSnapshot on the
        ''' handler's call.
        ''' </summary>
        Private Sub HandleRegenerate(sender As Object,
                                     e As EventArgs)
            RefreshSnapshot("Generating PNG snapshots...")
        End Sub

        ''' <summary>
        ''' Moves the selection one row up, with wrap-around. With 5 rows and row 0 selected, 0 − 1
        ''' = −1 becomes 4. With no selection (−1), the result −2 also becomes 4. Syncing the queue
        ''' and redrawing the preview rely on HandleElementCoverageSelectionChanged when the list
        ''' reports the change.
        ''' </summary>
        Private Sub HandlePreviousTarget(sender As Object,
                                         e As EventArgs)
            If _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing OrElse _elementCoverageRows.Items.Count = 0 Then Return

            Dim nextIndex As Integer = _elementCoverageRows.SelectedIndex - 1
            If nextIndex < 0 Then nextIndex = _elementCoverageRows.Items.Count - 1
            _elementCoverageRows.SelectedIndex = nextIndex
        End Sub

        ''' <summary>
        ''' Moves the selection one row down, with wrap-around. With 5 rows and row 4 selected, 5
        ''' wraps to 0. With no selection (−1), the result is 0, the first row.
        ''' </summary>
        Private Sub HandleNextTarget(sender As Object,
                                     e As EventArgs)
            If _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing OrElse _elementCoverageRows.Items.Count = 0 Then Return

            Dim nextIndex As Integer = _elementCoverageRows.SelectedIndex + 1
            If nextIndex >= _elementCoverageRows.Items.Count Then nextIndex = 0
            _elementCoverageRows.SelectedIndex = nextIndex
        End Sub

        ''' <summary>
        ''' The coverage list drives the preview. A user selection is first mirrored into the review
        ''' queue, then the preview and target text are redrawn. It is ignored while the code itself
        ''' is changing a selection.
        ''' </summary>
        Private Sub HandleElementCoverageSelectionChanged(sender As Object,
                                                          e As EventArgs)
            If _suppressCoverageSelectionSync Then Return

            SyncReviewQueueSelectionFromCoverage()
            UpdatePreviewFromSelection()
        End Sub

        ''' <summary>
        ''' Queue rows carry the same coverage entry objects as coverage rows, so a queue selection
        ''' becomes a coverage-list selection by reference. A row with no such tag, or a cleared
        ''' selection, does nothing.
        ''' </summary>
        Private Sub HandleReviewQueueSelectionChanged(sender As Object,
                                                      e As EventArgs)
            If _suppressCoverageSelectionSync OrElse _reviewQueueRows Is Nothing Then Return

            Dim item As DRAVOLIOListViewItem = _reviewQueueRows.SelectedItem
            Dim coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry = If(item Is Nothing, Nothing, TryCast(item.Tag, DRAVOLIORenderVerificationElementCoverageEntry))
            If coverageEntry IsNot Nothing Then SelectCoverageEntry(coverageEntry)
        End Sub

        ''' <summary>
        ''' A null event argument, or any id other than "baseline" or "current", falls to
        ''' Difference, the same default as the field and the initially selected segment. The
        ''' preview for the current row is redrawn at once.
        ''' </summary>
        Private Sub HandlePreviewModeChanged(sender As Object,
                                             e As DRAVOLIOSegmentedControlSelectionChangedEventArgs)
            Dim selectedSegmentId As String = String.Empty
            If e IsNot Nothing AndAlso e.SelectedSegment IsNot Nothing Then selectedSegmentId = e.SelectedSegment.Id

            Select Case selectedSegmentId
                Case "baseline"
                    _selectedPreviewMode = DRAVOLIORenderVerificationPreviewMode.Baseline
                Case "current"
                    _selectedPreviewMode = DRAVOLIORenderVerificationPreviewMode.Current
                Case Else
                    _selectedPreviewMode = DRAVOLIORenderVerificationPreviewMode.Difference
            End Select
            UpdatePreviewFromSelection()
        End Sub

        ''' <summary>
        ''' Works only after a capture: with no snapshot, or a blank output path, it shows a warning
        ''' toast and returns.
        ''' </summary>
        Private Sub HandleOpenOutputFolder(sender As Object,
                                           e As EventArgs)
            If _snapshot Is Nothing OrElse String.IsNullOrWhiteSpace(_snapshot.OutputDirectory) Then
                _window.Services.Toasts.Warning("No Render Verification output folder is available yet. Run PNG capture first.", "Render Verification")
                Return
            End If

            Try
                ' CreateDirectory does nothing when the folder already exists and recreates it if
                ' it was removed, so the shell is given a path that exists.
                Directory.CreateDirectory(_snapshot.OutputDirectory)
                ' UseShellExecute must be True for Process.Start to hand a folder path to the
                ' operating system shell. Its default is False on .NET Core and later, where
                ' starting a directory path directly would throw.
                Dim startInfo As New ProcessStartInfo() With {
                    .FileName = _snapshot.OutputDirectory,
                    .UseShellExecute = True
                }
                Process.Start(startInfo)
            Catch ex As Exception
                _window.Services.Toasts.Failure("Could not open the Render Verification output folder: " & ex.Message, "Render Verification")
            End Try
        End Sub

        ''' <summary>
        ''' Theme precedence: the trimmed constructor theme id wins; otherwise the window's current
        ''' theme id, trimmed; otherwise an empty string. For example, a themeId of "  dark " yields
        ''' "dark" whatever the window's theme is.
        ''' </summary>
        Private Function ResolveSnapshotThemeId() As String
            Dim explicitThemeId As String = If(_explicitThemeId, String.Empty).Trim()
            If explicitThemeId.Length > 0 Then Return explicitThemeId
            If _window Is Nothing OrElse _window.Theme Is Nothing Then Return String.Empty

            Dim currentThemeId As String = If(_window.Theme.CurrentId, String.Empty).Trim()
            If currentThemeId.Length = 0 Then Return String.Empty
            Return currentThemeId
        End Function

        ''' <summary>
        ''' Runs a capture and rebuilds every read model, in order: controls disabled, progress
        ''' shown and registered, snapshot created, inventory refreshed, coverage rebuilt from the
        ''' new snapshot, both lists filled, story updated, first target selected, summary
        ''' refreshed. Coverage must exist before the lists are filled. Both lists must be filled
        ''' before SelectFirstTargetIfNeeded, because it syncs a selection across them.
        ''' </summary>
        Private Sub RefreshSnapshot(statusText As String)
            If _window Is Nothing Then Return

            Dim captureProgress As DRAVOLIOApplicationProgressHandle = Nothing
            Try
                SetBusy(True, statusText)
                SetStatusBanner("Generating PNG snapshots",
                                "Render Verification is capturing official Privarex UI scenarios. The page remains a consumer of the DRAVOLIORenderVerification gateway.",
                                DRAVOLIOToastTone.Info)
                ' The operation starts at 0 percent. The reporter created next pushes the
                ' capture's own progress into this same handle through ReportProgress.
                captureProgress = _window.Services.Progress.ShowOperation("Render Verification PNG capture", statusText, 0.0R, "DRAVOLIO.RenderVerification.Dashboard")
                _captureProgress = captureProgress
                Dim progressReporter As New DashboardProgressReporter(Me)
                ' CreateSnapshot gets the output directory as given (possibly empty), the reporter
                ' and the resolved theme id. If it throws, the assignment does not happen and the
                ' Catch block clears _snapshot.
                _snapshot = DRAVOLIORenderVerification.CreateSnapshot(_outputDirectory, progressReporter, ResolveSnapshotThemeId())
                ' Once CreateSnapshot returns, a fixed 98 percent marks the read-model rebuild
                ' that follows.
                If captureProgress IsNot Nothing Then captureProgress.Update("Building component coverage read model...", 98.0R)
                RefreshInventoryReadModel()
                _elementCoverage = DRAVOLIORenderVerificationElementCoverageBuilder.BuildCurrent(_snapshot)
                PopulateElementCoverageRows()
                PopulateReviewQueueRows()
                UpdateProductStory()
                SelectFirstTargetIfNeeded()
                UpdateDashboardSummary()

                ' Typical result: "Visual proof: PASSED  |  10/10 snapshots matched; new baselines
                ' waiting review: 0; changed against baseline: 0; invalid: 0 | 42 components
                ' listed".
                Dim doneText As String = "Visual proof: " & ResolveSnapshotStateText(_snapshot) & "  |  " & BuildSnapshotCountsText(_snapshot) & " | " & If(_elementCoverage Is Nothing, "0", _elementCoverage.ComponentCount.ToString(CultureInfo.InvariantCulture)) & " components listed"
                SetBusy(False, doneText)
                ' The button caption changes only after a successful capture; a failure keeps the
                ' previous caption.
                _regenerate.Text = "Regenerate PNG snapshots"
                SetStatusBannerFromSnapshot()
                _window.Services.Toasts.Success("Render Verification PNG snapshot is ready.", "Render Verification")
            Catch ex As Exception
                _snapshot = Nothing
                _selectedEntryIndex = -1
                Try
                    RefreshInventoryReadModel()
                    _elementCoverage = DRAVOLIORenderVerificationElementCoverageBuilder.BuildCurrent(Nothing)
                    PopulateElementCoverageRows()
                    PopulateReviewQueueRows()
                    SelectFirstTargetIfNeeded()
                    UpdateDashboardSummary()
                Catch coverageEx As Exception
                    ' Diagnostic fallback: component inventory is optional when baseline/current/diff capture itself fails.
                    _elementCoverage = Nothing
                    If _elementCoverageRows IsNot Nothing Then _elementCoverageRows.ClearItems()
                    If _reviewQueueRows IsNot Nothing Then _reviewQueueRows.ClearItems()
                    UpdateReviewQueueStory(0)
                    If _inventoryGrid IsNot Nothing Then
                        _inventoryGrid.DataView.ClearRows()
                        _inventoryGrid.DataView.Refresh()
                    End If
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(coverageEx,
                                                               "RenderVerificationDashboard.ComponentCoverageFallback",
                                                               NameOf(RefreshSnapshot))
                End Try
                ClearImageViewers()
                If _status IsNot Nothing Then _status.Text = "Snapshot: failed"
                SetStatusBanner("PNG capture failed", ex.Message, DRAVOLIOToastTone.Danger)
                If _details IsNot Nothing Then _details.Text = "The host called DRAVOLIORenderVerification.AttachDashboard only; capture internals remain inside Privarex.UI. Component rows, when available, still come from DRAVOLIOComponentRegistry and DRAVOLIOQualityComponentCoverageMap."
                _window.Services.Toasts.Failure("Render Verification snapshot failed: " & ex.Message, "Render Verification")
            Finally
                _captureProgress = Nothing
                If captureProgress IsNot Nothing Then captureProgress.Close()
                SetBusy(False, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Enables or disables the four buttons and the preview selector together. The status label
        ''' changes only when the text is not blank.
        ''' </summary>
        Private Sub SetBusy(isBusy As Boolean,
                            statusText As String)
            If _regenerate IsNot Nothing Then _regenerate.Enabled = Not isBusy
            If _previousTarget IsNot Nothing Then _previousTarget.Enabled = Not isBusy
            If _nextTarget IsNot Nothing Then _nextTarget.Enabled = Not isBusy
            If _openOutputFolder IsNot Nothing Then _openOutputFolder.Enabled = Not isBusy
            If _previewModeSelector IsNot Nothing Then _previewModeSelector.Enabled = Not isBusy
            If Not String.IsNullOrWhiteSpace(statusText) AndAlso _status IsNot Nothing Then _status.Text = statusText
        End Sub

        ''' <summary>
        ''' Null title or message becomes an empty string; a missing banner makes this a no-op.
        ''' </summary>
        Private Sub SetStatusBanner(title As String,
                                    message As String,
                                    tone As DRAVOLIOToastTone)
            If _statusBanner Is Nothing Then Return
            _statusBanner.Title = If(title, String.Empty)
            _statusBanner.Message = If(message, String.Empty)
            _statusBanner.Tone = tone
        End Sub

        ''' <summary>
        ''' Precedence: any failed or invalid entry gives FAILED, even when approval is also
        ''' required. Otherwise, needing approval or not having passed gives "needs review". Only a
        ''' passed snapshot with no approval pending gives PASSED. This ordering matches
        ''' ResolveSnapshotStateText and ResolveSnapshotTone.
        ''' </summary>
        Private Sub SetStatusBannerFromSnapshot()
            If _snapshot Is Nothing Then
                SetStatusBanner("PNG capture not started",
                                "Press Start PNG capture to generate the official baseline/current/diff evidence.",
                                DRAVOLIOToastTone.Info)
                Return
            End If

            Dim message As String = BuildSnapshotCountsText(_snapshot) & ". Changed rows are baseline differences, not missing component images."
            If _snapshot.FailedCount > 0 OrElse _snapshot.InvalidCount > 0 Then
                SetStatusBanner("Visual proof FAILED", message, DRAVOLIOToastTone.Danger)
            ElseIf _snapshot.RequiresApproval OrElse Not _snapshot.Passed Then
                SetStatusBanner("Visual proof needs review", message, DRAVOLIOToastTone.Warning)
            Else
                SetStatusBanner("Visual proof PASSED", message, DRAVOLIOToastTone.Success)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds every coverage row from _elementCoverage. The list is cleared first, so a
        ''' Nothing report leaves it empty, and null entries are skipped.
        ''' </summary>
        Private Sub PopulateElementCoverageRows()
            If _elementCoverageRows Is Nothing Then Return
            _elementCoverageRows.ClearItems()
            If _elementCoverage Is Nothing OrElse _elementCoverage.Entries Is Nothing Then Return

            For Each coverageEntry In _elementCoverage.Entries
                If coverageEntry Is Nothing Then Continue For

                ' TargetId "button" with ScenarioId "hover" gives "button / hover". A scenario
                ' alone gives "hover". Neither gives "contract-only".
                Dim target As String = If(String.IsNullOrWhiteSpace(coverageEntry.TargetId),
                                         If(String.IsNullOrWhiteSpace(coverageEntry.ScenarioId), "contract-only", coverageEntry.ScenarioId),
                                         coverageEntry.TargetId & If(String.IsNullOrWhiteSpace(coverageEntry.ScenarioId), String.Empty, " / " & coverageEntry.ScenarioId))
                Dim evidence As String = If(String.IsNullOrWhiteSpace(coverageEntry.EvidenceKey), "<none>", coverageEntry.EvidenceKey)
                Dim listItem As DRAVOLIOListViewItem = DRAVOLIOListViewItem.Create(coverageEntry.ComponentTypeName).WithSubItems(coverageEntry.CoverageKind.ToString(), coverageEntry.StateText, coverageEntry.EvidenceRouteText, target, evidence)
                ' SelectCoverageEntry, SyncReviewQueueSelectionFromCoverage,
                ' FindFirstReviewQueueCoverageRowIndex and UpdatePreviewFromSelection all read
                ' this Tag back with TryCast. Entries are compared by reference.
                listItem.Tag = coverageEntry
                _elementCoverageRows.AddItem(listItem)
            Next
        End Sub

        ''' <summary>
        ''' Fills the queue only with entries that IsReviewQueueEntry accepts, and only after a
        ''' capture. Without a snapshot or coverage, the queue is emptied, hidden and its story
        ''' reset. The count of added rows drives both the list's size and its visibility.
        ''' </summary>
        Private Sub PopulateReviewQueueRows()
            If _reviewQueueRows Is Nothing Then Return
            _reviewQueueRows.ClearItems()

            If _snapshot Is Nothing Then
                ApplyReviewQueueLayoutState(0)
                UpdateReviewQueueStory(0)
                Return
            End If

            If _elementCoverage Is Nothing OrElse _elementCoverage.Entries Is Nothing Then
                ApplyReviewQueueLayoutState(0)
                UpdateReviewQueueStory(0)
                Return
            End If

            Dim reviewCount As Integer = 0
            For Each coverageEntry In _elementCoverage.Entries
                If coverageEntry Is Nothing OrElse Not IsReviewQueueEntry(coverageEntry) Then Continue For

                Dim snapshotEntry As DRAVOLIORenderVerificationEntry = coverageEntry.SnapshotEntry
                ' Unlike the coverage list, a missing target shows "<contract>" and the scenario
                ' is still appended: an empty target with scenario "hover" gives "<contract> /
                ' hover".
                Dim target As String = If(String.IsNullOrWhiteSpace(coverageEntry.TargetId), "<contract>", coverageEntry.TargetId)
                If Not String.IsNullOrWhiteSpace(coverageEntry.ScenarioId) Then target &= " / " & coverageEntry.ScenarioId

                ' An entry may have no snapshot row, for example one in the MissingSnapshot state.
                ' The Delta column then reads "No PNG row" instead of a formatted delta.
                Dim listItem As DRAVOLIOListViewItem = DRAVOLIOListViewItem.Create(coverageEntry.StateText).WithSubItems(coverageEntry.ComponentTypeName, If(snapshotEntry Is Nothing, "No PNG row", FormatDelta(snapshotEntry)), target, If(String.IsNullOrWhiteSpace(coverageEntry.EvidenceRouteText), "<unknown>", coverageEntry.EvidenceRouteText), ResolveReviewQueueMeaning(coverageEntry))
                listItem.Tag = coverageEntry
                _reviewQueueRows.AddItem(listItem)
                reviewCount += 1
            Next

            ApplyReviewQueueLayoutState(reviewCount)
            UpdateReviewQueueStory(reviewCount)
        End Sub

        ''' <summary>
        ''' Picks one of three texts: no capture yet, n rows needing review (quoting the visible-row
        ''' limit), or a clean queue. The first text wins whenever _snapshot is Nothing, whatever
        ''' the count.
        ''' </summary>
        Private Sub UpdateReviewQueueStory(reviewCount As Integer)
            If _reviewQueueStory Is Nothing Then Return

            If _snapshot Is Nothing Then
                _reviewQueueStory.Text = "Review queue" & Environment.NewLine & "No visual review rows are available yet. Run PNG capture when you want to compare current proof assets with the approved baseline."
            ElseIf reviewCount > 0 Then
                _reviewQueueStory.Text = "Review queue" & Environment.NewLine & reviewCount.ToString(CultureInfo.InvariantCulture) & " row(s) need visual review. The queue shows up to " & ReviewQueueVisibleRowLimit.ToString(CultureInfo.InvariantCulture) & " row(s) and scrolls for the rest; selecting a row jumps to its baseline/current/diff evidence."
            Else
                _reviewQueueStory.Text = "Review queue" & Environment.NewLine & "No rows need visual review. The current snapshot rows are clean against the approved baseline."
            End If
        End Sub


        ''' <summary>
        ''' Negative counts clamp to 0. The list is resized for the count and is visible only when
        ''' at least one row exists.
        ''' </summary>
        Private Sub ApplyReviewQueueLayoutState(reviewCount As Integer)
            _reviewQueueReviewCount = Math.Max(0, reviewCount)
            If _reviewQueueRows IsNot Nothing Then
                _reviewQueueRows.WithSize(ResolveReviewQueueSurfaceSize(_reviewQueueReviewCount))
                _reviewQueueRows.Visible = _reviewQueueReviewCount > 0
            End If
        End Sub

        ''' <summary>
        ''' Zero or less returns HugContent, which is used while the list is hidden. Otherwise the
        ''' visible rows are the count clamped to 1..4, and the preferred height is 32 (header) +
        ''' rowHeight × visible + 16 (margin), raised to the list-view minimum. With 7 rows and a 40
        ''' DIP row height: 4 visible, 32 + 160 + 16 = 208. FillWidth is offset by 208 minus the
        ''' viewport height the metrics helper reports for all 7 rows.
        ''' </summary>
        Private Shared Function ResolveReviewQueueSurfaceSize(reviewCount As Integer) As DRAVOLIOSize
            If reviewCount <= 0 Then Return DRAVOLIOSize.HugContent

            Dim visibleRowCount As Integer = Math.Min(ReviewQueueVisibleRowLimit, Math.Max(1, reviewCount))
            Dim rowHeight As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Large)
            Dim headerHeight As Single = 32.0F
            Dim frameMargin As Single = 16.0F
            Dim preferredHeight As Single = headerHeight + rowHeight * visibleRowCount + frameMargin
            Dim minimumHeight As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewMinimumSize().Height
            preferredHeight = Math.Max(minimumHeight, preferredHeight)
            Dim defaultViewportHeight As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveListViewPreferredViewportHeight(Math.Max(1, reviewCount), rowHeight, True, headerHeight)
            Return DRAVOLIOSize.FillWidth.OffsetHeight(preferredHeight - defaultViewportHeight)
        End Function

        ''' <summary>
        ''' These five states count as review work; any other state, and Nothing, stays out.
        ''' PopulateReviewQueueRows and FindFirstReviewQueueCoverageRowIndex share this one test, so
        ''' the queue and the automatic first selection agree.
        ''' </summary>
        Private Shared Function IsReviewQueueEntry(coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry) As Boolean
            If coverageEntry Is Nothing Then Return False

            Select Case coverageEntry.State
                Case DRAVOLIORenderVerificationElementCoverageState.Changed,
                     DRAVOLIORenderVerificationElementCoverageState.Invalid,
                     DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot,
                     DRAVOLIORenderVerificationElementCoverageState.Unclassified,
                     DRAVOLIORenderVerificationElementCoverageState.VisualReview
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Gives a fixed explanation for each queue state. Any other state returns the entry's own
        ''' Summary.
        ''' </summary>
        Private Shared Function ResolveReviewQueueMeaning(coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry) As String
            If coverageEntry Is Nothing Then Return String.Empty

            Select Case coverageEntry.State
                Case DRAVOLIORenderVerificationElementCoverageState.Changed
                    Return "Current PNG differs from an approved baseline. Review the diff: approve the new baseline only if the visual change is intentional."
                Case DRAVOLIORenderVerificationElementCoverageState.Invalid
                    Return "The snapshot row is invalid and should be treated as a blocking Render Verification problem."
                Case DRAVOLIORenderVerificationElementCoverageState.VisualReview
                    Return "A new baseline was seeded and needs human approval before the run can become a clean pass."
                Case DRAVOLIORenderVerificationElementCoverageState.MissingSnapshot
                    Return "The component descriptor expects a visual capture, but no snapshot row was joined."
                Case DRAVOLIORenderVerificationElementCoverageState.Unclassified
                    Return "The component descriptor is not classified into a trusted proof route."
                Case Else
                    Return coverageEntry.Summary
            End Select
        End Function

        ''' <summary>
        ''' Finds the coverage row whose Tag is this exact entry (by reference) and selects it with
        ''' the suppression flag raised. This keeps the coverage handler from syncing back into the
        ''' queue that started the change. Because the handler is muted, the preview is redrawn here
        ''' directly. The Finally block resets the flag even if setting the index throws. No match
        ''' leaves the selection unchanged.
        ''' </summary>
        Private Sub SelectCoverageEntry(coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry)
            If coverageEntry Is Nothing OrElse _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing Then Return

            For index As Integer = 0 To _elementCoverageRows.Items.Count - 1
                Dim item As DRAVOLIOListViewItem = _elementCoverageRows.Items(index)
                If item Is Nothing OrElse Not Object.ReferenceEquals(TryCast(item.Tag, DRAVOLIORenderVerificationElementCoverageEntry), coverageEntry) Then Continue For

                _suppressCoverageSelectionSync = True
                Try
                    _elementCoverageRows.SelectedIndex = index
                Finally
                    _suppressCoverageSelectionSync = False
                End Try
                UpdatePreviewFromSelection()
                Return
            Next
        End Sub

        ''' <summary>
        ''' Mirrors the coverage selection into the queue. If the selected entry has a queue row
        ''' (same reference) that is not already selected, it is selected with the suppression flag
        ''' set, so HandleReviewQueueSelectionChanged does not call back. Entries not in the queue
        ''' leave the queue selection as it was.
        ''' </summary>
        Private Sub SyncReviewQueueSelectionFromCoverage()
            If _reviewQueueRows Is Nothing OrElse _reviewQueueRows.Items Is Nothing OrElse _elementCoverageRows Is Nothing Then Return

            Dim item As DRAVOLIOListViewItem = _elementCoverageRows.SelectedItem
            Dim coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry = If(item Is Nothing, Nothing, TryCast(item.Tag, DRAVOLIORenderVerificationElementCoverageEntry))
            If coverageEntry Is Nothing Then Return

            Dim queueIndex As Integer = -1
            For index As Integer = 0 To _reviewQueueRows.Items.Count - 1
                Dim queueItem As DRAVOLIOListViewItem = _reviewQueueRows.Items(index)
                If queueItem Is Nothing OrElse Not Object.ReferenceEquals(TryCast(queueItem.Tag, DRAVOLIORenderVerificationElementCoverageEntry), coverageEntry) Then Continue For

                queueIndex = index
                Exit For
            Next

            If queueIndex >= 0 AndAlso _reviewQueueRows.SelectedIndex <> queueIndex Then
                _suppressCoverageSelectionSync = True
                Try
                    _reviewQueueRows.SelectedIndex = queueIndex
                Finally
                    _suppressCoverageSelectionSync = False
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Returns the first coverage row index that holds review work, or −1.
        ''' SelectFirstTargetIfNeeded uses it so the first view after a capture lands on a problem
        ''' row.
        ''' </summary>
        Private Function FindFirstReviewQueueCoverageRowIndex() As Integer
            If _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing Then Return -1

            For index As Integer = 0 To _elementCoverageRows.Items.Count - 1
                Dim item As DRAVOLIOListViewItem = _elementCoverageRows.Items(index)
                If IsReviewQueueEntry(If(item Is Nothing, Nothing, TryCast(item.Tag, DRAVOLIORenderVerificationElementCoverageEntry))) Then Return index
            Next

            Return -1
        End Function

        ''' <summary>
        ''' Clears any existing rows and columns, then defines five read-only columns. AddRow calls
        ''' in RefreshInventoryReadModel supply five values in this same column order, so the order
        ''' here must stay aligned with them.
        ''' </summary>
        Private Sub ConfigureInventoryGrid(grid As DRAVOLIODataGrid)
            If grid Is Nothing Then Return

            Dim dataView As DRAVOLIODataView = grid.DataView
            dataView.ClearRows()
            dataView.ClearColumns()

            Dim areaColumn As DRAVOLIODataGridColumn = dataView.AddColumn("area", "Area")
            areaColumn.WidthDip = 180.0F
            areaColumn.IsReadOnly = True

            Dim metricColumn As DRAVOLIODataGridColumn = dataView.AddColumn("metric", "Metric")
            metricColumn.WidthDip = 170.0F
            metricColumn.IsReadOnly = True

            Dim valueColumn As DRAVOLIODataGridColumn = dataView.AddColumn("value", "Value")
            valueColumn.WidthDip = 140.0F
            valueColumn.IsReadOnly = True
            valueColumn.TextAlignment = DRAVOLIOHorizontalAlignment.Right

            Dim stateColumn As DRAVOLIODataGridColumn = dataView.AddColumn("state", "State")
            stateColumn.WidthDip = 120.0F
            stateColumn.IsReadOnly = True

            Dim sourceColumn As DRAVOLIODataGridColumn = dataView.AddColumn("source", "Source")
            sourceColumn.WidthDip = 330.0F
            sourceColumn.IsReadOnly = True
            dataView.Refresh()
        End Sub

        ''' <summary>
        ''' Rebuilds the inventory rows. A Nothing inventory yields one "unavailable" placeholder
        ''' row. Facts become rows. Metrics are used only when no fact row was added (Facts is
        ''' Nothing, empty, or all null), so the table never mixes the two.
        ''' </summary>
        Private Sub RefreshInventoryReadModel()
            If _inventoryGrid Is Nothing Then Return

            _inventorySnapshot = DRAVOLIORenderVerificationInventorySnapshotBuilder.Build()
            Dim dataView As DRAVOLIODataView = _inventoryGrid.DataView
            dataView.ClearRows()

            If _inventorySnapshot Is Nothing Then
                dataView.AddRow("System inventory", "Status", "unavailable", "Review", "DRAVOLIORenderVerificationInventorySnapshotBuilder")
                dataView.Refresh()
                Return
            End If

            If _inventorySnapshot.Facts IsNot Nothing Then
                For Each fact In _inventorySnapshot.Facts
                    If fact Is Nothing Then Continue For
                    dataView.AddRow(fact.Category, fact.Name, fact.Value, fact.State, ResolveInventoryFactSource(fact.Category))
                Next
            End If

            If dataView.Rows.Count = 0 AndAlso _inventorySnapshot.Metrics IsNot Nothing Then
                For Each metric In _inventorySnapshot.Metrics
                    If metric Is Nothing Then Continue For
                    dataView.AddRow(metric.Name, "Summary", metric.Value, metric.State, metric.Boundary)
                Next
            End If

            dataView.Refresh()
        End Sub

        ''' <summary>
        ''' Chooses the Source column text from the trimmed category, so " Theme Studio " still
        ''' matches. Null and unknown categories get the inventory builder's name.
        ''' </summary>
        Private Shared Function ResolveInventoryFactSource(category As String) As String
            Select Case If(category, String.Empty).Trim()
                Case "Theme Studio"
                    Return "DRAVOLIOThemeStudio.CreateSnapshot"
                Case "Render Verification"
                    Return "TargetCatalog + SceneRegistry"
                Case "Localization / RTL"
                    Return "DRAVOLIOLocalization.CreateSnapshot"
                Case "Motion + Policy"
                    Return "DRAVOLIOMotionSystem + Render policy"
                Case Else
                    Return "DRAVOLIORenderVerificationInventorySnapshotBuilder"
            End Select
        End Function

        ''' <summary>
        ''' Before a capture, the story explains that the previews stay empty. After a capture, it
        ''' embeds the snapshot state text and the coverage summary, or a placeholder when coverage
        ''' is missing.
        ''' </summary>
        Private Sub UpdateProductStory()
            If _productStory Is Nothing Then Return

            If _snapshot Is Nothing Then
                _productStory.Text = "Product proof" & Environment.NewLine & Environment.NewLine &
                                     "PNG capture has not run during this page visit. Component descriptor coverage and the system inventory table are already available from Privarex UI-owned read models, but baseline/current/diff previews stay empty until Start PNG capture is pressed."
                Return
            End If

            Dim snapshotState As String = ResolveSnapshotStateText(_snapshot)
            Dim elementCoverageSummary As String = If(_elementCoverage Is Nothing, "Component coverage is not available yet.", _elementCoverage.Summary)
            _productStory.Text = "Product proof" & Environment.NewLine & Environment.NewLine &
                                 "The official snapshot is " & snapshotState & ". Baseline, current, and diff PNG assets stay Privarex UI-owned, while this dashboard presents readable evidence and system inventory through Privarex UI read models instead of a readable PNG dashboard card." & Environment.NewLine & Environment.NewLine &
                                 "Component coverage" & Environment.NewLine &
                                 elementCoverageSummary
        End Sub

        ''' <summary>
        ''' Chooses the selection after the lists are refilled. An empty list clears the preview.
        ''' After a capture, the first review-work row wins and the queue is synced to it. Otherwise
        ''' an existing selection is kept, or row 0 is selected; in that row-0 branch it returns
        ''' without redrawing and relies on the list's selection handler.
        ''' </summary>
        Private Sub SelectFirstTargetIfNeeded()
            If _elementCoverageRows Is Nothing OrElse _elementCoverageRows.Items Is Nothing OrElse _elementCoverageRows.Items.Count = 0 Then
                _selectedEntryIndex = -1
                ClearImageViewers()
                If _targetStory IsNot Nothing Then _targetStory.Text = "No registered component coverage row is available for preview."
                Return
            End If

            If _snapshot IsNot Nothing Then
                Dim firstReviewIndex As Integer = FindFirstReviewQueueCoverageRowIndex()
                If firstReviewIndex >= 0 Then
                    _elementCoverageRows.SelectedIndex = firstReviewIndex
                    SyncReviewQueueSelectionFromCoverage()
                    Return
                End If
            End If

            If _elementCoverageRows.SelectedIndex < 0 Then
                _elementCoverageRows.SelectedIndex = 0
                Return
            End If

            ' The selection is unchanged on this path, so syncing and redrawing are called
            ' directly rather than waiting for a selection event.
            SyncReviewQueueSelectionFromCoverage()
            UpdatePreviewFromSelection()
        End Sub

        ''' <summary>
        ''' Refreshes metric cards, the summary and the banner in that order. All three read
        ''' _snapshot and _elementCoverage, so both must already be current.
        ''' </summary>
        Private Sub UpdateDashboardSummary()
            UpdateMetricCards()
            UpdateVerificationSummary()
            SetStatusBannerFromSnapshot()
        End Sub

        ''' <summary>
        ''' Counts default to 0 when there is no snapshot or coverage. The "Changed" card shows
        ''' failed plus invalid: 3 failed and 1 invalid show "4". It turns Danger when that total or
        ''' the count of changed components is above 0. The Components card turns Warning when any
        ''' blocking entry exists.
        ''' </summary>
        Private Sub UpdateMetricCards()
            Dim elementCount As Integer = If(_elementCoverage Is Nothing, 0, _elementCoverage.ComponentCount)
            Dim snapshotCount As Integer = If(_snapshot Is Nothing, 0, _snapshot.EntryCount)
            Dim matchedCount As Integer = If(_snapshot Is Nothing, 0, _snapshot.PassedCount)
            Dim failedCount As Integer = If(_snapshot Is Nothing, 0, _snapshot.FailedCount + _snapshot.InvalidCount)
            Dim changedComponentCount As Integer = If(_elementCoverage Is Nothing, 0, _elementCoverage.ChangedCount)

            If _componentMetric IsNot Nothing Then
                _componentMetric.SetMetric("Components",
                                           elementCount.ToString(CultureInfo.InvariantCulture),
                                           "registered descriptors",
                                           If(_elementCoverage Is Nothing, String.Empty, _elementCoverage.BlockingCount.ToString(CultureInfo.InvariantCulture) & " blocking"),
                                           If(_elementCoverage IsNot Nothing AndAlso _elementCoverage.BlockingCount > 0, DRAVOLIOToastTone.Warning, DRAVOLIOToastTone.Neutral))
            End If

            If _snapshotMetric IsNot Nothing Then
                _snapshotMetric.SetMetric("PNG snapshots",
                                          If(_snapshot Is Nothing, "Not run", snapshotCount.ToString(CultureInfo.InvariantCulture)),
                                          "baseline/current/diff entries",
                                          If(_snapshot Is Nothing, "manual start", ResolveSnapshotStateText(_snapshot)),
                                          If(_snapshot Is Nothing, DRAVOLIOToastTone.Info, ResolveSnapshotTone(_snapshot)))
            End If

            If _matchedMetric IsNot Nothing Then
                _matchedMetric.SetMetric("Matched",
                                         matchedCount.ToString(CultureInfo.InvariantCulture),
                                         "visual rows",
                                         If(_snapshot Is Nothing, "pending", "passed"),
                                         DRAVOLIOToastTone.Success)
            End If

            If _failedMetric IsNot Nothing Then
                _failedMetric.SetMetric("Changed",
                                        failedCount.ToString(CultureInfo.InvariantCulture),
                                        "baseline differences",
                                        changedComponentCount.ToString(CultureInfo.InvariantCulture) & " changed components",
                                        If(failedCount > 0 OrElse changedComponentCount > 0, DRAVOLIOToastTone.Danger, DRAVOLIOToastTone.Info))
            End If

        End Sub

        ''' <summary>
        ''' The first message comes from the snapshot, using the same precedence as the banner. The
        ''' coverage message follows, and the graph message is added only when a graph report
        ''' exists.
        ''' </summary>
        Private Sub UpdateVerificationSummary()
            If _verificationSummary Is Nothing Then Return

            _verificationSummary.ClearMessages()
            If _snapshot Is Nothing Then
                _verificationSummary.AddMessage("Capture", "PNG generation is intentionally manual. Press Start PNG capture when you want to regenerate the official proof assets.", DRAVOLIOTextValidationState.Information)
            ElseIf _snapshot.FailedCount > 0 OrElse _snapshot.InvalidCount > 0 Then
                _verificationSummary.AddMessage("Snapshot", "Visual proof changed against existing baselines: " & _snapshot.FailedCount.ToString(CultureInfo.InvariantCulture) & " changed and " & _snapshot.InvalidCount.ToString(CultureInfo.InvariantCulture) & " invalid entries. This is a baseline-review error, not missing component coverage; the Review queue lists the affected rows.", DRAVOLIOTextValidationState.Error)
            ElseIf _snapshot.RequiresApproval OrElse Not _snapshot.Passed Then
                _verificationSummary.AddMessage("Snapshot", "Visual proof generated " & _snapshot.SeededCount.ToString(CultureInfo.InvariantCulture) & " new baseline item(s); approval/review is required before this becomes a clean pass.", DRAVOLIOTextValidationState.Warning)
            Else
                _verificationSummary.AddMessage("Snapshot", "Visual proof passed against the approved baseline.", DRAVOLIOTextValidationState.Success)
            End If

            If _elementCoverage Is Nothing Then
                _verificationSummary.AddMessage("Coverage", "Component descriptor coverage is unavailable.", DRAVOLIOTextValidationState.Warning)
                Return
            End If

            Dim coverageMessage As String = _elementCoverage.ComponentCount.ToString(CultureInfo.InvariantCulture) & " component descriptor(s), " &
                                           _elementCoverage.MissingSnapshotCount.ToString(CultureInfo.InvariantCulture) & " missing snapshot row(s), " &
                                           _elementCoverage.UnclassifiedCount.ToString(CultureInfo.InvariantCulture) & " unclassified row(s)."
            ' Blocking entries give Error, otherwise Success. Before any capture, missing-snapshot
            ' rows are expected, so any missing count turns the state into Information, overriding
            ' even Error.
            Dim coverageState As DRAVOLIOTextValidationState = If(_elementCoverage.BlockingCount > 0, DRAVOLIOTextValidationState.Error, DRAVOLIOTextValidationState.Success)
            If _snapshot Is Nothing AndAlso _elementCoverage.MissingSnapshotCount > 0 Then coverageState = DRAVOLIOTextValidationState.Information
            _verificationSummary.AddMessage("Coverage", coverageMessage, coverageState)
            If _elementCoverage.GraphReport IsNot Nothing Then
                If _elementCoverage.GraphReport.IsComplete Then
                    _verificationSummary.AddMessage("Coverage graph", "Coverage graph is complete.", DRAVOLIOTextValidationState.Success)
                Else
                    _verificationSummary.AddMessage("Coverage graph", "Coverage graph has " & _elementCoverage.GraphReport.FindingCount.ToString(CultureInfo.InvariantCulture) & " finding(s).", DRAVOLIOTextValidationState.Warning)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Redraws the preview and target story for the selected coverage row. With no tagged
        ''' selection, both are reset. A row without a snapshot entry clears the viewer and explains
        ''' whether a capture has run. Otherwise the chosen preview mode decides which image is
        ''' created and shown.
        ''' </summary>
        Private Sub UpdatePreviewFromSelection()
            If _elementCoverageRows Is Nothing Then Return

            Dim item As DRAVOLIOListViewItem = _elementCoverageRows.SelectedItem
            Dim coverageEntry As DRAVOLIORenderVerificationElementCoverageEntry = If(item Is Nothing, Nothing, TryCast(item.Tag, DRAVOLIORenderVerificationElementCoverageEntry))
            If coverageEntry Is Nothing Then
                ClearImageViewers()
                If _targetStory IsNot Nothing Then _targetStory.Text = "Select a registered component row to inspect its Render Verification coverage."
                Return
            End If

            Dim entry As DRAVOLIORenderVerificationEntry = coverageEntry.SnapshotEntry
            If entry Is Nothing Then
                ClearImageViewers()
                If _snapshotViewer IsNot Nothing Then
                    _snapshotViewer.Title = "Snapshot evidence"
                    _snapshotViewer.Subtitle = If(_snapshot Is Nothing, "PNG capture has not run yet for this page visit.", "No PNG preview is attached to this descriptor row.")
                End If
            Else
                Select Case _selectedPreviewMode
                    Case DRAVOLIORenderVerificationPreviewMode.Baseline
                        SetViewerBitmap(_snapshotViewer, If(entry.HasBaselineImage, entry.CreateBaselineBitmap(), Nothing), "Approved baseline", entry.TargetName, "Baseline PNG is not available for this scenario.")
                    Case DRAVOLIORenderVerificationPreviewMode.Current
                        SetViewerBitmap(_snapshotViewer, If(entry.HasCurrentImage, entry.CreateCurrentBitmap(), Nothing), "Current capture", entry.DisplayName, "Current PNG is not available for this scenario.")
                    ' Diff-mode fallback chain: the diff image if present. Otherwise the current
                    ' capture, with a subtitle that says whether zero pixels differed or the diff
                    ' file is missing. Otherwise an empty viewer whose text separates "no
                    ' difference" from "diff not available".
                    Case Else

                        If entry.HasDifferenceImage Then
                            SetViewerBitmap(_snapshotViewer, entry.CreateDifferenceBitmap(), "Visual difference", FormatDelta(entry), "Visual diff PNG is not available for this scenario.")
                        ElseIf entry.HasCurrentImage Then
                            Dim diffFallbackReason As String = If(entry.DifferentPixelCount = 0,
                                                                  "No diff PNG was needed — showing the complete current capture.",
                                                                  "Diff PNG is not available — showing the complete current capture.")
                            SetViewerBitmap(_snapshotViewer, entry.CreateCurrentBitmap(), "Visual difference", diffFallbackReason, "Current PNG is not available for this scenario.")
                        Else
                            Dim diffEmptyText As String = If(entry.DifferentPixelCount = 0, "No visual difference — 0 changed pixels", "Visual diff PNG is not available for this scenario.")
                            SetViewerBitmap(_snapshotViewer, Nothing, "Visual difference", FormatDelta(entry), diffEmptyText)
                        End If
                End Select
            End If

            Dim selectedPrefix As String = String.Empty
            ' SelectedIndex is zero-based, so index 2 with 30 components gives "Selected component
            ' 3 of 30". The total comes from the report's ComponentCount, not from the list.
            If _elementCoverageRows.SelectedIndex >= 0 AndAlso _elementCoverage IsNot Nothing Then selectedPrefix = "Selected component " & (_elementCoverageRows.SelectedIndex + 1).ToString(CultureInfo.InvariantCulture) & " of " & _elementCoverage.ComponentCount.ToString(CultureInfo.InvariantCulture) & Environment.NewLine & Environment.NewLine
            Dim elementLine As String = selectedPrefix & "Component: " & coverageEntry.ComponentTypeName & Environment.NewLine &
                                        "Category: " & coverageEntry.CategoryName & Environment.NewLine &
                                        "Coverage: " & coverageEntry.CoverageKind.ToString() & "  |  State: " & coverageEntry.StateText & Environment.NewLine &
                                        "Evidence route: " & If(String.IsNullOrWhiteSpace(coverageEntry.EvidenceRouteText), "<unknown>", coverageEntry.EvidenceRouteText) & Environment.NewLine &
                                        "Evidence: " & If(String.IsNullOrWhiteSpace(coverageEntry.EvidenceKey), "<none>", coverageEntry.EvidenceKey) & Environment.NewLine &
                                        "Target: " & If(String.IsNullOrWhiteSpace(coverageEntry.TargetId), "<contract-only>", coverageEntry.TargetId) & Environment.NewLine &
                                        "Scenario: " & If(String.IsNullOrWhiteSpace(coverageEntry.ScenarioId), "<contract-only>", coverageEntry.ScenarioId)
            ' Canvas size, review state and delta are appended only when a snapshot row is
            ' attached.
            If entry IsNot Nothing Then
                elementLine &= Environment.NewLine & "Canvas: " & entry.WidthPx.ToString(CultureInfo.InvariantCulture) & "x" & entry.HeightPx.ToString(CultureInfo.InvariantCulture) & " px" & Environment.NewLine &
                             "Review state: " & ResolveEntryVisualState(entry) & "  |  Delta: " & FormatDelta(entry)
            End If
            elementLine &= Environment.NewLine & Environment.NewLine & coverageEntry.Summary
            If _targetStory IsNot Nothing Then _targetStory.Text = elementLine
            ' Restores the descriptor-level explanation, which the failure path of RefreshSnapshot
            ' replaces with its own text.
            If _details IsNot Nothing Then _details.Text = "The component list below is descriptor-level: it is built from DRAVOLIOComponentRegistry through DRAVOLIOQualityComponentCoverageMap, then joined to Render Verification snapshot entries and the coverage graph audit. No Showcase-owned or parallel component list is used."
        End Sub

        ''' <summary>
        ''' Bitmap ownership: with no viewer, the freshly created bitmap is disposed so it is not
        ''' left behind. A Nothing bitmap clears the viewer and shows emptyText as the subtitle,
        ''' ignoring the subtitle argument. Otherwise the bitmap is handed to SetImage.
        ''' </summary>
        Private Shared Sub SetViewerBitmap(viewer As DRAVOLIOImageViewer,
                                           bitmap As SKBitmap,
                                           title As String,
                                           subtitle As String,
                                           emptyText As String)
            If viewer Is Nothing Then
                bitmap?.Dispose()
                Return
            End If

            If bitmap Is Nothing Then
                viewer.ClearImage()
                viewer.Title = title
                viewer.Subtitle = emptyText
                Return
            End If

            viewer.SetImage(bitmap, title, subtitle, True, True)
        End Sub

        ''' <summary>
        ''' Resets the one preview viewer to its placeholder title and subtitle. Used on empty
        ''' selections, on load and capture failures, and in Dispose.
        ''' </summary>
        Private Sub ClearImageViewers()
            ClearImageViewer(_snapshotViewer, "Snapshot evidence", "Select a Render Verification target to preview PNG assets")
        End Sub

        Private Shared Sub ClearImageViewer(viewer As DRAVOLIOImageViewer,
                                            title As String,
                                            subtitle As String)
            If viewer Is Nothing Then Return

            viewer.ClearImage()
            viewer.Title = title
            viewer.Subtitle = subtitle
        End Sub

        ''' <summary>
        ''' With 8 passed of 10, 1 seeded, 1 failed and 0 invalid: "8/10 snapshots matched; new
        ''' baselines waiting review: 1; changed against baseline: 1; invalid: 0". Nothing gives
        ''' "0/0 snapshots matched".
        ''' </summary>
        Private Shared Function BuildSnapshotCountsText(snapshot As DRAVOLIORenderVerificationSnapshot) As String
            If snapshot Is Nothing Then Return "0/0 snapshots matched"

            Return snapshot.PassedCount.ToString(CultureInfo.InvariantCulture) & "/" & snapshot.EntryCount.ToString(CultureInfo.InvariantCulture) & " snapshots matched; new baselines waiting review: " & snapshot.SeededCount.ToString(CultureInfo.InvariantCulture) & "; changed against baseline: " & snapshot.FailedCount.ToString(CultureInfo.InvariantCulture) & "; invalid: " & snapshot.InvalidCount.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Failed or invalid entries win over approval: 2 failed with RequiresApproval True gives
        ''' "FAILED". Approval pending gives "VISUAL REVIEW". Passed gives "PASSED". Anything else
        ''' also gives "VISUAL REVIEW", and Nothing gives "Unavailable".
        ''' </summary>
        Private Shared Function ResolveSnapshotStateText(snapshot As DRAVOLIORenderVerificationSnapshot) As String
            If snapshot Is Nothing Then Return "Unavailable"
            If snapshot.FailedCount > 0 OrElse snapshot.InvalidCount > 0 Then Return "FAILED"
            If snapshot.RequiresApproval Then Return "VISUAL REVIEW"
            If snapshot.Passed Then Return "PASSED"
            Return "VISUAL REVIEW"
        End Function

        ''' <summary>
        ''' Same precedence as ResolveSnapshotStateText, mapped to tones, so the snapshot card's
        ''' text and colour agree.
        ''' </summary>
        Private Shared Function ResolveSnapshotTone(snapshot As DRAVOLIORenderVerificationSnapshot) As DRAVOLIOToastTone
            If snapshot Is Nothing Then Return DRAVOLIOToastTone.Info
            If snapshot.FailedCount > 0 OrElse snapshot.InvalidCount > 0 Then Return DRAVOLIOToastTone.Danger
            If snapshot.RequiresApproval Then Return DRAVOLIOToastTone.Warning
            If snapshot.Passed Then Return DRAVOLIOToastTone.Success
            Return DRAVOLIOToastTone.Warning
        End Function

        ''' <summary>
        ''' Turns an entry outcome into a short label. Any outcome other than the three named ones
        ''' reads "Invalid", and a Nothing entry reads "Unknown".
        ''' </summary>
        Private Shared Function ResolveEntryVisualState(entry As DRAVOLIORenderVerificationEntry) As String
            If entry Is Nothing Then Return "Unknown"
            Select Case entry.Outcome
                Case DRAVOLIORenderVerificationOutcome.Passed
                    Return "Matched"
                Case DRAVOLIORenderVerificationOutcome.BaselineSeeded
                    Return "Review"
                Case DRAVOLIORenderVerificationOutcome.Failed
                    Return "Changed"
                Case Else
                    Return "Invalid"
            End Select
        End Function

        ''' <summary>
        ''' 1234 pixels with a ratio of 0.0012345 gives "1234 px / 0.12345%". The percent format
        ''' multiplies by 100 and keeps five decimals, and invariant culture keeps the dot
        ''' separator.
        ''' </summary>
        Private Shared Function FormatDelta(entry As DRAVOLIORenderVerificationEntry) As String
            If entry Is Nothing Then Return "0 px / 0.00000%"
            Return entry.DifferentPixelCount.ToString(CultureInfo.InvariantCulture) & " px / " & entry.DifferenceRatio.ToString("0.00000%", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Reached through DashboardProgressReporter. It does nothing outside a capture, because
        ''' _captureProgress is set only during RefreshSnapshot. Blank status text is replaced with
        ''' the default generating text.
        ''' </summary>
        Private Sub ReportProgress(info As DRAVOLIORenderVerificationProgressInfo)
            If info Is Nothing OrElse _captureProgress Is Nothing Then Return
            _captureProgress.Update(If(String.IsNullOrWhiteSpace(info.StatusText), "Generating PNG snapshots...", info.StatusText), info.Percent)
        End Sub

        ''' <summary>
        ''' Which image the viewer shows for the selected row. Difference is the default, and it is
        ''' also what unknown segment ids map to.
        ''' </summary>
        Private Enum DRAVOLIORenderVerificationPreviewMode
            Baseline
            Current
            Difference
        End Enum

        ''' <summary>
        ''' IProgress adapter handed to CreateSnapshot. It holds the page and forwards each report
        ''' to the page's ReportProgress, which therefore can stay Private.
        ''' </summary>
        Private NotInheritable Class DashboardProgressReporter
            Implements IProgress(Of DRAVOLIORenderVerificationProgressInfo)

            Private ReadOnly _owner As DRAVOLIORenderVerificationDashboardPage

            Friend Sub New(owner As DRAVOLIORenderVerificationDashboardPage)
                _owner = owner
            End Sub

            Public Sub Report(value As DRAVOLIORenderVerificationProgressInfo) Implements IProgress(Of DRAVOLIORenderVerificationProgressInfo).Report
                If _owner IsNot Nothing Then _owner.ReportProgress(value)
            End Sub
        End Class
    End Class


End Namespace
