' Builds and refreshes a certification status page inside a DRAVOLIOApplicationWindow. The page
' shows a status headline, an executive summary, a fixed readiness narrative, a list of
' certification areas, and a details label for the selected area. Build creates the controls, lays
' them out either as a whole page with a title or inside a caller-supplied page builder, then
' loads a manifest from PrivarexUICertification.CreateManifest. The refresh button runs the same
' load path, which repopulates rows, rewrites the summary labels and selects a row so the details
' label follows the selection. Row tags carry the manifest entries, and static resolvers turn each
' entry's SystemKey into display text, with the entry's own fields as fallback. Failures put the
' labels into an unavailable state and raise an error dialog whose own failures are swallowed.
Imports System.Globalization
Imports Privarex.UI.Application
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Presentation

Namespace Certification

    ''' <summary>
    ''' Keeps the window and each control it creates in fields so later refreshes and selection
    ''' changes can rewrite their text. Controls are added through the window's Controls collection;
    ''' on dispose this class detaches its two event handlers and drops its references.
    ''' </summary>
    Friend NotInheritable Class PrivarexUICertificationCenterPage
        Implements IDisposable

        ''' <summary>
        ''' Passed to the dialog service as the owner key for every error dialog raised by
        ''' ShowPageError.
        ''' </summary>
        Private Const DialogOwnerKey As String = "DRAVOLIO.Certification.Center"

        ''' <summary>
        ''' Set by Build before any control is created. CreateControls, LayoutControls and
        ''' ShowPageError all read it, and Dispose clears it, after which ShowPageError shows
        ''' nothing.
        ''' </summary>
        Private _window As DRAVOLIOApplicationWindow
        ''' <summary>
        ''' Created only when the page builds its own header. It stays Nothing for the overload that
        ''' lays out into a caller's page builder, which sends LayoutControls to the
        ''' description-only branch.
        ''' </summary>
        Private _title As DRAVOLIOTitle
        Private _description As DRAVOLIOLabel
        ''' <summary>
        ''' The headline label. UpdateSummary writes the readiness phrase and proof matrix into it,
        ''' and SetUnavailableState replaces it with a fixed unavailable line.
        ''' </summary>
        Private _status As DRAVOLIOLabel
        ''' <summary>
        ''' Receives BuildExecutiveSummary's text after a good load, or the failure message plus
        ''' exception detail after a failed one.
        ''' </summary>
        Private _summary As DRAVOLIOLabel
        ''' <summary>
        ''' Receives the fixed readiness narrative once a manifest exists, or an unavailable
        ''' sentence otherwise.
        ''' </summary>
        Private _readiness As DRAVOLIOLabel
        ''' <summary>
        ''' The area list. Each row's Tag holds the PrivarexUICertificationEntry it was built from,
        ''' which is how UpdateDetailsFromSelection gets back from a selected row to its entry.
        ''' </summary>
        Private _systems As DRAVOLIOListView
        Private _details As DRAVOLIOLabel
        ''' <summary>
        ''' Written only at creation; no refresh path touches it.
        ''' </summary>
        Private _developerNote As DRAVOLIOLabel
        ''' <summary>
        ''' Its Click handler reruns the full load, so the button doubles as the retry after a
        ''' failure.
        ''' </summary>
        Private _refresh As DRAVOLIOButton
        ''' <summary>
        ''' The last manifest that CreateManifest returned without throwing. If a later refresh
        ''' throws inside CreateManifest, this keeps the previous value while the labels switch to
        ''' the unavailable text.
        ''' </summary>
        Private _manifest As PrivarexUICertificationManifest
        ''' <summary>
        ''' Makes Dispose idempotent: a second call returns at once.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Does no work. A window is supplied later through one of the Build overloads, and nothing
        ''' else in the class is usable before that.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Standalone form: creates the controls including a title, asks the window to lay out a
        ''' full page, then loads the manifest. A null window throws before any field changes.
        ''' </summary>
        Friend Sub Build(ByVal window As DRAVOLIOApplicationWindow)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            ' Must be set before CreateControls, which adds every control through
            ' _window.Controls, and before LayoutControls, which reads _window.Shell.
            _window = window
            CreateControls(includeHeader:=True)
            LayoutControls()
            ' Runs after layout so every label already exists when the load writes its text. A
            ' failure here shows a dialog as well as the unavailable state rather than throwing
            ' out of Build.
            RefreshManifestSafely(showDialogOnFailure:=True)
        End Sub

        ''' <summary>
        ''' Embedded form: places the controls into a page builder owned by the caller, without a
        ''' title. Both arguments are checked before _window is assigned.
        ''' </summary>
        Friend Sub Build(ByVal window As DRAVOLIOApplicationWindow, ByVal page As DRAVOLIOApplicationLayoutPageBuilder)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If

            _window = window
            ' No title is created here, so the later includeHeader:=False layout puts the
            ' description full width instead of pairing it with a title.
            CreateControls(includeHeader:=False)
            LayoutControls(page, includeHeader:=False)
            RefreshManifestSafely(showDialogOnFailure:=True)
        End Sub

        ''' <summary>
        ''' Explicit interface implementation, reachable only through an IDisposable reference. It
        ''' does not dispose the controls; it unhooks the two handlers added in CreateControls so
        ''' the controls no longer call back into this instance.
        ''' </summary>
        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True

            ' The null checks cover a page disposed before Build, or one whose CreateControls
            ' threw partway and left later fields unset.
            If _systems IsNot Nothing Then
                RemoveHandler _systems.SelectedIndexChanged, AddressOf HandleSelectionChanged
            End If

            If _refresh IsNot Nothing Then
                RemoveHandler _refresh.Click, AddressOf HandleRefresh
            End If

            ' Clearing _window makes any late ShowPageError call a no-op through its null check.
            _manifest = Nothing
            _window = Nothing
        End Sub

        ''' <summary>
        ''' Creates the controls in a fixed order and wires the list's SelectedIndexChanged and the
        ''' button's Click. The layout and refresh steps that follow assume every field except
        ''' possibly _title is set once this returns.
        ''' </summary>
        Private Sub CreateControls(ByVal includeHeader As Boolean)
            ' Only the standalone Build asks for a header; the title text is fixed.
            If includeHeader Then
                _title = _window.Controls.AddTitle("Privarex UI Certification Center", Nothing)
                _title.WithDefaultSize()
            End If

            ' Set once at creation; unlike the status labels, no refresh path rewrites it.
            _description = _window.Controls.AddLabel(
                "Commercial readiness in plain language: this Privarex UI-owned page says what is ready, why it matters, and which Privarex UI system owns the proof. The demo only hosts this page; it does not run tests, read reports, or rebuild evidence.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
            _description.WithDefaultSize()

            ' Placeholder text shown until UpdateSummary or SetUnavailableState replaces it on the
            ' first load.
            _status = _window.Controls.AddLabel("Commercial status: loading...",
                                                Sub(label)
                                                    label.LabelVariant = DRAVOLIOLabelVariant.Heading
                                                    label.TextRole = DRAVOLIOLabelTextRole.Primary
                                                    label.MultiLine = True
                                                    label.WordWrap = True
                                                End Sub)
            _status.WithDefaultSize()

            _summary = _window.Controls.AddLabel("Loading the certification summary...",
                                                 Sub(label)
                                                     label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                     label.TextRole = DRAVOLIOLabelTextRole.Primary
                                                     label.MultiLine = True
                                                     label.WordWrap = True
                                                 End Sub)
            _summary.WithDefaultSize()

            ' Later receives the multi-line narrative joined with Environment.NewLine, which is
            ' why MultiLine and WordWrap are set.
            _readiness = _window.Controls.AddLabel("Loading the certification areas...",
                                                   Sub(label)
                                                       label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                       label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                       label.MultiLine = True
                                                       label.WordWrap = True
                                                   End Sub)
            _readiness.WithDefaultSize()

            ' The three columns must match PopulateRows in order: the item text fills the area
            ' column, and the two sub-items fill Status and Customer value. Widths are 210, 100
            ' and 620.
            _systems = _window.Controls.AddListView(Nothing,
                                                    Sub(view)
                                                        view.WithDetailsView()
                                                        view.StandaloneChrome()
                                                        view.AddColumn("Certification area", 210.0F)
                                                        view.AddColumn("Status", 100.0F)
                                                        view.AddColumn("Customer value", 620.0F)
                                                    End Sub)
            _systems.WithDefaultSize()
            ' Removed again in Dispose. Any exception while updating details from a selection is
            ' caught in HandleSelectionChanged instead of leaving the event.
            AddHandler _systems.SelectedIndexChanged, AddressOf HandleSelectionChanged

            ' UpdateDetailsFromSelection restores this same sentence whenever no row with an entry
            ' tag is selected, so the two strings should stay identical.
            _details = _window.Controls.AddLabel("Select an area to see the simple customer message and the internal owner that protects it.",
                                                 Sub(label)
                                                     label.LabelVariant = DRAVOLIOLabelVariant.Body
                                                     label.TextRole = DRAVOLIOLabelTextRole.Secondary
                                                     label.MultiLine = True
                                                     label.WordWrap = True
                                                 End Sub)
            _details.WithDefaultSize()

            _developerNote = _window.Controls.AddLabel(
                "Internal proof remains available through gates and reports, but this page is intentionally product-readable. Core Showcase capability rows: Application Ownership, Chart, PropertyGrid, Advanced SearchBox, Surface Materials, Services, Diagnostics Dashboard, Application Architecture, Workflow Foundations, Report / Print, and Plugin / Module. Localization / RTL is hosted through the dedicated DRAVOLIOLocalizationRtl page. It is rendered with DRAVOLIO controls, DRAVOLIO layout, DRAVOLIO size intents, and PresentationSystem page slots.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Caption
                    label.TextRole = DRAVOLIOLabelTextRole.Muted
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub)
            _developerNote.WithDefaultSize()

            _refresh = _window.Controls.AddButton("Refresh status", Nothing)
            _refresh.WithDefaultSize()
            ' Each click reruns the full load with a dialog on failure, the same path Build uses.
            AddHandler _refresh.Click, AddressOf HandleRefresh
        End Sub

        ''' <summary>
        ''' Standalone layout: hands the window's LayoutPage a callback that runs the page-builder
        ''' overload with the header included.
        ''' </summary>
        Private Sub LayoutControls()
            _window.Controls.LayoutPage(Sub(page) LayoutControls(page, includeHeader:=True))
        End Sub

        ''' <summary>
        ''' Shared by both Build forms. Sections are added to the presentation builder in a fixed
        ''' sequence: header or description, status with summary, readiness, the list, details,
        ''' developer note, then the action row.
        ''' </summary>
        Private Sub LayoutControls(ByVal page As DRAVOLIOApplicationLayoutPageBuilder, ByVal includeHeader As Boolean)
            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If

            ' The Dashboard layout kind and the window's Shell are passed to the presentation
            ' page, which receives every section below.
            Dim compositions As DRAVOLIOPresentationPageBuilder = DRAVOLIOPresentationPage.Begin(page, DRAVOLIOApplicationPageLayoutKind.Dashboard, _window.Shell)

            ' The header pairs the title with the description. When the title is missing or
            ' includeHeader is False, the description is added on its own with FillWidth so it
            ' still appears.
            If includeHeader AndAlso _title IsNot Nothing Then
                compositions.Header(_title, _description)
            Else
                compositions.FullWidth(_description, DRAVOLIOSize.FillWidth)
            End If

            ' The headline and the summary are passed together as one section intro pair.
            compositions.SectionIntro(_status, _summary)
            compositions.FullWidth(_readiness, DRAVOLIOSize.FillWidth)
            ' The list goes through the data-grid surface slot rather than the full-width label
            ' slot.
            compositions.DataGridSurface(_systems)
            compositions.FullWidth(_details, DRAVOLIOSize.FillWidth)
            ' The developer note uses HugContent, while the other full-width labels use FillWidth.
            compositions.FullWidth(_developerNote, DRAVOLIOSize.HugContent)
            ' The action row holds only the refresh button, centred with a medium gap.
            compositions.Actions(Sub(actions)
                                     actions.Gap(DRAVOLIOLayoutSpacing.Medium).AlignCenter()
                                     actions.Add(_refresh, DRAVOLIOSize.Default)
                                 End Sub)
        End Sub

        ''' <summary>
        ''' Shows a dialog on failure, like the initial load.
        ''' </summary>
        Private Sub HandleRefresh(ByVal sender As Object, ByVal e As EventArgs)
            RefreshManifestSafely(showDialogOnFailure:=True)
        End Sub

        ''' <summary>
        ''' The try/catch keeps an exception from the resolvers or label updates from escaping the
        ''' event. The user sees an error dialog instead, and the details label keeps whatever text
        ''' it had.
        ''' </summary>
        Private Sub HandleSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            Try
                UpdateDetailsFromSelection()
            Catch ex As Exception
                ShowPageError("The selected certification details could not be displayed.", ex)
            End Try
        End Sub

        ''' <summary>
        ''' The only caller of RefreshManifest. On any exception the labels switch to the
        ''' unavailable texts first; then, when requested, a dialog reports the same message with
        ''' the exception's text. Every caller here passes True.
        ''' </summary>
        Private Sub RefreshManifestSafely(ByVal showDialogOnFailure As Boolean)
            Try
                RefreshManifest()
            Catch ex As Exception
                SetUnavailableState("The certification summary could not be refreshed.", ex)
                If showDialogOnFailure Then
                    ShowPageError("The certification summary could not be refreshed.", ex)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' The steps must stay in this order. Rows are rebuilt from the new manifest before the
        ''' summary is written, and selection runs last because it reads both the list and the
        ''' manifest. An exception in any step skips the remaining ones, for example leaving rows
        ''' cleared; SetUnavailableState then overwrites the labels.
        ''' </summary>
        Private Sub RefreshManifest()
            ' Replaced before anything else reads it, so the row tags, summary and selection all
            ' come from the same manifest.
            _manifest = PrivarexUICertification.CreateManifest()

            PopulateRows()
            UpdateSummary()
            SelectFirstRowIfNeeded()
        End Sub

        ''' <summary>
        ''' Rebuilds the list from _manifest, and does nothing when the list was never created.
        ''' </summary>
        Private Sub PopulateRows()
            If _systems Is Nothing Then
                Return
            End If

            ' Cleared before the manifest check, so a missing manifest never leaves rows from an
            ' earlier load.
            _systems.ClearItems()

            If _manifest Is Nothing Then
                Return
            End If

            ' Null entries are skipped, so the row count can be lower than Entries.Count, which
            ' the summary uses as its total.
            For Each entry As PrivarexUICertificationEntry In _manifest.Entries
                If entry Is Nothing Then Continue For

                ' Example: an entry with SystemKey "datagrid" and status Certified becomes the row
                ' "DataGrid", "Ready", "Commercial grid ownership is closed."
                Dim item As DRAVOLIOListViewItem =
                    DRAVOLIOListViewItem.Create(ResolveAreaText(entry)).WithSubItems(New String() {ResolveStatusText(entry.Status), ResolveProofText(entry)})
                ' Keeps the entry itself on the row, so the details label can resolve its owner
                ' and plain meaning later without searching the manifest.
                item.Tag = entry
                _systems.Add(item)
            Next
        End Sub

        ''' <summary>
        ''' Writes the three summary labels from the current manifest. A Nothing manifest switches
        ''' the page to the unavailable state instead, without exception detail.
        ''' </summary>
        Private Sub UpdateSummary()
            If _manifest Is Nothing Then
                SetUnavailableState("No Privarex UI certification manifest is available.", Nothing)
                Return
            End If

            ' Example: manifest status CertifiedWithMonitoring gives "Commercial readiness: Pass
            ' with warnings — source=…, runtime=…, package=…, consumer=…". Each value is the name
            ' of that proof-matrix status as produced by ToString.
            _status.Text = "Commercial readiness: " & ResolveMainStatusText(_manifest.Status) & " — " &
                           ResolveProofMatrixHeadline(_manifest.ProofMatrix)
            _summary.Text = BuildExecutiveSummary(_manifest)

            ' The readiness text does not depend on the manifest's entries; only the manifest's
            ' presence is checked.
            If _readiness IsNot Nothing Then
                _readiness.Text = BuildPlainReadinessNarrative(_manifest)
            End If
        End Sub

        ''' <summary>
        ''' Leaves the details label showing something after a load: an explanatory message when
        ''' there are no entries, the first row when nothing is selected, or the current selection
        ''' otherwise.
        ''' </summary>
        Private Sub SelectFirstRowIfNeeded()
            ' Runs after UpdateSummary, so for a Nothing manifest this message replaces the
            ' details text written by SetUnavailableState.
            If _systems Is Nothing OrElse _manifest Is Nothing OrElse _manifest.Entries.Count = 0 Then
                ' Guarded separately, since this branch is also taken when the list itself is
                ' missing.
                If _details IsNot Nothing Then
                    _details.Text = "No certification entries are available."
                End If

                Return
            End If

            ' Returns straight after selecting row 0 without calling UpdateDetailsFromSelection.
            ' The details text for that row therefore depends on the SelectedIndexChanged handler
            ' wired in CreateControls.
            If _systems.SelectedIndex < 0 Then
                _systems.SelectedIndex = 0
                Return
            End If

            ' When the list still reports a selected index after repopulation, the details are
            ' rebuilt directly from whichever row is selected now.
            UpdateDetailsFromSelection()
        End Sub

        ''' <summary>
        ''' Reads the entry back from the selected row's Tag and writes a two-paragraph message:
        ''' area and plain meaning, a blank line, then the owner.
        ''' </summary>
        Private Sub UpdateDetailsFromSelection()
            If _systems Is Nothing Then
                Return
            End If

            Dim item As DRAVOLIOListViewItem = _systems.SelectedItem
            ' TryCast gives Nothing for a tag of any other type, which falls through to the prompt
            ' text the same way as no selection.
            Dim entry As PrivarexUICertificationEntry = If(item Is Nothing, Nothing, TryCast(item.Tag, PrivarexUICertificationEntry))

            ' Covers both no selection and a selected row without an entry tag.
            If entry Is Nothing Then
                _details.Text = "Select an area to see the simple customer message and the internal owner that protects it."
                Return
            End If

            ' Example: "DataGrid: The commercial DataGrid runtime is closed ...", then a blank
            ' line, then "Privarex UI owner: DRAVOLIODataGrid. The detailed gate/report names ...".
            _details.Text = ResolveAreaText(entry) & ": " & ResolvePlainMeaning(entry) &
                            Environment.NewLine & Environment.NewLine &
                            "Privarex UI owner: " & ResolveOwnerText(entry) & ". The detailed gate/report names remain internal proof, not the main demo message."
        End Sub

        ''' <summary>
        ''' Each label is null-checked, so this can run after a partial CreateControls. The message
        ''' argument may be Nothing, in which case a default sentence is used.
        ''' </summary>
        Private Sub SetUnavailableState(ByVal message As String, ByVal ex As Exception)
            If _status IsNot Nothing Then
                _status.Text = "Commercial status: unavailable"
            End If

            If _summary IsNot Nothing Then
                ' Example: the message "The certification summary could not be refreshed." with an
                ' exception whose Message is "boom" gives "The certification summary could not be
                ' refreshed. Details: boom". With no exception the message stands alone.
                Dim detail As String = If(ex Is Nothing, String.Empty, " Details: " & ex.Message)
                _summary.Text = If(message, "The certification summary is unavailable.") & detail
            End If

            If _readiness IsNot Nothing Then
                _readiness.Text = "Certification areas could not be listed because the manifest is unavailable."
            End If

            If _details IsNot Nothing Then
                _details.Text = "The Certification Center kept ownership inside Privarex UI and did not fall back to demo-owned evidence logic."
            End If
        End Sub

        ''' <summary>
        ''' Called from catch blocks, so it must not throw itself. It shows a dialog only while the
        ''' window exists, is not disposed and has services, and any exception from the dialog call
        ''' goes to the silencer with a boundary tag and the method name.
        ''' </summary>
        Private Sub ShowPageError(ByVal message As String, ByVal ex As Exception)
            Try
                If _window IsNot Nothing AndAlso Not _window.IsDisposed AndAlso _window.Services IsNot Nothing Then
                    ' The arguments are the message (with a default when Nothing), a fixed
                    ' caption, the exception text or an empty string, the page's owner key, and
                    ' Nothing for the last parameter.
                    _window.Services.Dialogs.Error(
                        If(message, "The Certification Center could not complete the requested action."),
                        "Privarex UI Certification Center",
                        If(ex Is Nothing, String.Empty, ex.Message),
                        DialogOwnerKey,
                        Nothing)
                End If
            Catch dialogEx As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    dialogEx,
                    "Certification.Center.DialogBoundary",
                    NameOf(ShowPageError))
            End Try
        End Sub

        ''' <summary>
        ''' Builds the proof-scope part of the headline from four status values. A missing proof
        ''' matrix yields a short phrase instead of throwing.
        ''' </summary>
        Private Shared Function ResolveProofMatrixHeadline(ByVal proofMatrix As DRAVOLIOCertificationProofMatrix) As String
            If proofMatrix Is Nothing Then
                Return "proof scope unavailable"
            End If

            ' Four fixed labels in the order source, runtime, package, consumer, separated by a
            ' comma and space.
            Return "source=" & proofMatrix.SourceStatus.ToString() &
                   ", runtime=" & proofMatrix.RuntimeStatus.ToString() &
                   ", package=" & proofMatrix.PackageStatus.ToString() &
                   ", consumer=" & proofMatrix.ConsumerStatus.ToString()
        End Function

        ''' <summary>
        ''' CertifiedEntryCount is read from the manifest as supplied, the declared-only count is
        ''' computed here, and the total is Entries.Count including any null entries. The overall
        ''' status then chooses which framing sentence wraps the figures.
        ''' </summary>
        Private Shared Function BuildExecutiveSummary(ByVal manifest As PrivarexUICertificationManifest) As String
            If manifest Is Nothing Then
                Return "No certification data is available."
            End If

            ' Only entries with status EvidenceDeclared are counted; CertifiedWithMonitoring and
            ' other statuses are not.
            Dim declaredOnlyCount As Integer = CountEntriesByStatus(manifest, PrivarexUICertificationStatus.EvidenceDeclared)
            ' Invariant culture keeps the digits unaffected by the current culture. Example: 30
            ' certified of 34 entries, with 2 declared and no proof matrix, gives "30 of 34
            ' certification areas are gate-certified, and 2 area(s) are declared evidence under
            ' monitoring".
            Dim summary As String = manifest.CertifiedEntryCount.ToString(CultureInfo.InvariantCulture) &
                                    " of " &
                                    manifest.Entries.Count.ToString(CultureInfo.InvariantCulture) &
                                    " certification areas are gate-certified"

            ' Omitted entirely at zero, so a manifest without declared-only entries gives just the
            ' certified figure.
            If declaredOnlyCount > 0 Then
                summary &= ", and " & declaredOnlyCount.ToString(CultureInfo.InvariantCulture) &
                           " area(s) are declared evidence under monitoring"
            End If

            ' The proof matrix's own Summary is appended as a further sentence, and each Case
            ' below adds the closing period.
            If manifest.ProofMatrix IsNot Nothing Then
                summary &= ". " & manifest.ProofMatrix.Summary
            End If

            ' Example: with status Blocked the text starts "Privarex UI is not certified for
            ' demonstration because …", followed by the figures and a closing instruction. Only
            ' Certified and CertifiedWithMonitoring include the ExpectedSdkHarnessCount figure.
            Select Case manifest.Status
                ' Only this case describes the product as ready without qualification.
                Case PrivarexUICertificationStatus.Certified
                    Return "Privarex UI is ready to demonstrate because " & summary & ". It proves performance discipline, Performance/Diagnostics orchestration, visual proof, component registry coverage, Size/Layout runtime verification, large-data readiness, a commercial DataGrid, governed floating UI, frozen SDK contract, Certification Orchestration closure, and active Showcase coverage. The SDK harness baseline remains " &
                           manifest.ExpectedSdkHarnessCount.ToString(CultureInfo.InvariantCulture) & " tests, and the demo is only a host for the official Privarex UI page."
                Case PrivarexUICertificationStatus.CertifiedWithMonitoring
                    Return "Privarex UI can be demonstrated with warnings, not as a fully clean certificate, because " & summary & ". Declared-only rows must stay visibly monitored until the Quality Orchestrator produces direct gate evidence for them. The SDK harness baseline remains " &
                           manifest.ExpectedSdkHarnessCount.ToString(CultureInfo.InvariantCulture) & " tests."
                ' Example: status SourceCertifiedOnly adds that runtime, package and
                ' packed-consumer proof is still required, and shows no harness figure.
                Case PrivarexUICertificationStatus.SourceCertifiedOnly
                    Return "Privarex UI has source/governance proof only, not a full release certificate, because " & summary & ". Runtime, package, and packed-consumer proof must come from the full quality runner before this can be marketed as fully certified."
                Case PrivarexUICertificationStatus.Blocked
                    Return "Privarex UI is not certified for demonstration because at least one evidence area is blocked. " & summary & ". Fix the blocking gate/result before using this page as a clean certificate."
                ' EvidenceDeclared as an overall manifest status, and any other value, land here.
                Case Else
                    Return "Privarex UI certification is incomplete because the evidence surface or governance chain is not fully registered. " & summary & "."
            End Select
        End Function

        ''' <summary>
        ''' Returns 0 for a Nothing manifest or entry list; null entries are skipped.
        ''' </summary>
        Private Shared Function CountEntriesByStatus(ByVal manifest As PrivarexUICertificationManifest,
                                                     ByVal status As PrivarexUICertificationStatus) As Integer
            If manifest Is Nothing OrElse manifest.Entries Is Nothing Then
                Return 0
            End If

            Dim count As Integer = 0

            For Each entry As PrivarexUICertificationEntry In manifest.Entries
                If entry IsNot Nothing AndAlso entry.Status = status Then
                    count += 1
                End If
            Next

            Return count
        End Function

        ''' <summary>
        ''' The lines are fixed text: entry statuses are not consulted, so the check marks appear
        ''' whenever a manifest exists. A new certification area appears here only if a line is
        ''' added.
        ''' </summary>
        Private Shared Function BuildPlainReadinessNarrative(ByVal manifest As PrivarexUICertificationManifest) As String
            If manifest Is Nothing Then
                Return "No certification areas are available."
            End If

            Dim lines As New List(Of String)

            lines.Add("What the page proves:")
            lines.Add("✓ Quality Orchestrator: lightweight gates now aggregate through one Privarex UI-owned evidence route.")
            lines.Add("✓ Asset presence: required docs, scripts, samples, CI, packaging, and project assets are guarded before evidence is trusted.")
            lines.Add("✓ Component coverage: every registered component descriptor must resolve to direct render, family render, or named contract/system proof evidence.")
            lines.Add("✓ Render coverage graph: target catalog scenarios, capture scenes, and component coverage entries must match exactly.")
            lines.Add("✓ Size/Layout runtime: responsive modes, runtime profiles, DPI conversion, tiny bounds, and hit/visual overflow contracts are probed through one gate.")
            lines.Add("✓ Performance/Diagnostics orchestration: budgets, immutable snapshots, dashboard availability truth, layout/render refresh counters, virtualization bridge, and release certification are checked together.")
            lines.Add("✓ Certification closure: the Certification Manifest must own every Quality Orchestrator gate before commercial status can be trusted.")
            lines.Add("✓ Performance: the platform has budgets and regression protection instead of guesswork.")
            lines.Add("✓ Visual proof: important screens have render-verification evidence instead of manual screenshots.")
            lines.Add("✓ Large data: 100k-style list/data scenarios use the shared virtualization system.")
            lines.Add("✓ DataGrid: columns, rows, editing, summaries, pinned/wide columns, and virtualization ownership are closed.")
            lines.Add("✓ Floating UI: dialogs, menus, tooltips, toasts, and overlays are governed by FloatRuntime.")
            lines.Add("✓ SDK API: the public contract is frozen, documented, and protected.")
            lines.Add("✓ Business controls: Chart Dashboard and PropertyGrid Inspector are visible through public PageHost routes.")
            lines.Add("✓ Search + Data: Advanced SearchBox is demonstrated with DataGrid binding and filter-token flow.")
            lines.Add("✓ Surface materials: eligible broad surfaces update live through public surface-material gateways.")
            lines.Add("✓ Services: dialogs, toasts, tooltips, context menus, progress, file picker, and file explorer are shown through Window.Services.")
            lines.Add("✓ Diagnostics: read-only dashboard rows are visible through the Privarex UI-owned AttachDashboard host route without telemetry ownership in Showcase.")
            lines.Add("✓ Application architecture: PageHost, ApplicationPage, SplitPane, FilterBar, FormRow, Gallery, Flow, and ActionGroup are visible as one product-facing architecture page.")
            lines.Add("✓ Workflow foundations: Command / Action, Binding, and Validation capability boundaries are visible through public-safe action groups, inputs, validation visuals, and services.")
            lines.Add("✓ Localization / RTL: culture, direction, mirrored layout, formatting, strings, and expansion facts are visible through DRAVOLIOLocalizationRtl.AttachPage without exposing localization internals.")
            lines.Add("✓ Commercial Gate + SDK Harness: future changes must keep this chain valid.")
            ' The empty string becomes a blank line between the claims and the limits once the
            ' lines are joined.
            lines.Add("")
            ' The second group lists limits of the claims above and, like the first group, is not
            ' derived from the manifest.
            lines.Add("What this page must not overclaim:")
            lines.Add("• The lightweight Quality Orchestrator is source/governance evidence only.")
            lines.Add("• Runtime, package, and packed-consumer certification require the full quality runner proof matrix.")
            lines.Add("• StaticOnly/local diagnostics are non-releaseable unless the report explicitly marks FullReleaseEligible=True.")

            ' Joined with the platform newline so the multi-line readiness label breaks lines as
            ' written.
            Return String.Join(Environment.NewLine, lines)
        End Function

        ''' <summary>
        ''' Long form, used only in the status headline; ResolveStatusText gives the short labels
        ''' for the list's Status column. Both map unlisted values to "Incomplete".
        ''' </summary>
        Private Shared Function ResolveMainStatusText(ByVal status As PrivarexUICertificationStatus) As String
            Select Case status
                Case PrivarexUICertificationStatus.Certified
                    Return "Certified — ready to show"
                Case PrivarexUICertificationStatus.CertifiedWithMonitoring
                    Return "Pass with warnings"
                Case PrivarexUICertificationStatus.SourceCertifiedOnly
                    Return "Source-certified only"
                Case PrivarexUICertificationStatus.EvidenceDeclared
                    Return "Declared evidence"
                Case PrivarexUICertificationStatus.Blocked
                    Return "Blocked"
                Case Else
                    Return "Incomplete"
            End Select
        End Function

        ''' <summary>
        ''' Short labels for the Status column, one per row.
        ''' </summary>
        Private Shared Function ResolveStatusText(ByVal status As PrivarexUICertificationStatus) As String
            Select Case status
                Case PrivarexUICertificationStatus.Certified
                    Return "Ready"
                Case PrivarexUICertificationStatus.CertifiedWithMonitoring
                    Return "Ready + monitored"
                Case PrivarexUICertificationStatus.SourceCertifiedOnly
                    Return "Source-only"
                Case PrivarexUICertificationStatus.EvidenceDeclared
                    Return "Declared"
                Case PrivarexUICertificationStatus.Blocked
                    Return "Blocked"
                Case Else
                    Return "Incomplete"
            End Select
        End Function

        ''' <summary>
        ''' The four SystemKey resolvers share the same key list. A key missing from one of them
        ''' falls back to that resolver's own entry field, so a new area should be added to all four
        ''' to keep the row, details and owner texts consistent.
        ''' </summary>
        Private Shared Function ResolveAreaText(ByVal entry As PrivarexUICertificationEntry) As String
            If entry Is Nothing Then
                Return "Unknown"
            End If

            Select Case entry.SystemKey
                Case "quality-orchestrator"
                    Return "Quality Orchestrator"
                Case "quality-asset-presence"
                    Return "Quality assets"
                Case "architecture-validation"
                    Return "Architecture validation"
                Case "dead-path-closure"
                    Return "Dead paths"
                Case "component-coverage-map"
                    Return "Component coverage"
                Case "render-verification-coverage"
                    Return "Render coverage graph"
                Case "render-verification-readiness"
                    Return "Render readiness"
                Case "surface-material-proof"
                    Return "Surface material proof"
                Case "render-verification-element-coverage-closure"
                    Return "Render element coverage"
                Case "size-layout-runtime-verification"
                    Return "Size/Layout runtime"
                Case "size-layout-element-closure"
                    Return "Size/Layout elements"
                Case "localization-runtime-ownership"
                    Return "Localization runtime"
                Case "output-application-route"
                    Return "Output product"
                Case "performance-diagnostics-orchestration"
                    Return "Performance diagnostics"
                Case "performance"
                    Return "Performance"
                Case "render-verification"
                    Return "Visual proof"
                Case "virtualization"
                    Return "Large data"
                Case "datagrid"
                    Return "DataGrid"
                Case "floatruntime"
                    Return "Floating UI"
                Case "sdk-release-readiness"
                    Return "SDK API"
                Case "commercial-gate"
                    Return "Commercial gate"
                Case "sdk-harness"
                    Return "SDK tests"
                Case "showcase-pagehost-coverage"
                    Return "Showcase coverage gate"
                Case "showcase-business-controls"
                    Return "Chart + PropertyGrid"
                Case "showcase-search-datagrid"
                    Return "Search + DataGrid"
                Case "showcase-surface-materials"
                    Return "Surface Material Live Lab"
                Case "showcase-services"
                    Return "Services lab"
                Case "showcase-certification-refresh"
                    Return "Certification refresh"
                Case "showcase-diagnostics-dashboard"
                    Return "Diagnostics Dashboard"
                Case "showcase-layout-architecture"
                    Return "Application Architecture"
                Case "showcase-workflow-foundations"
                    Return "Workflow Foundations"
                Case "showcase-reportprint-foundation"
                    Return "Report / Print Foundation"
                Case "showcase-pluginmodule-foundation"
                    Return "Plugin / Module Foundation"
                Case "showcase-localization-rtl-host"
                    Return "Localization / RTL"
                ' Unlisted keys show the entry's DisplayName.
                Case Else
                    Return entry.DisplayName
            End Select
        End Function

        ''' <summary>
        ''' Produces the Customer value column text for a row.
        ''' </summary>
        Private Shared Function ResolveProofText(ByVal entry As PrivarexUICertificationEntry) As String
            If entry Is Nothing Then
                Return String.Empty
            End If

            Select Case entry.SystemKey
                Case "quality-orchestrator"
                    Return "Quality gates have one aggregator."
                Case "quality-asset-presence"
                    Return "Required assets are present or blocked."
                Case "architecture-validation"
                    Return "Architecture registry validation has no blockers."
                Case "dead-path-closure"
                    Return "Unowned source and parallel paths are blocked."
                Case "component-coverage-map"
                    Return "All descriptors have coverage classification."
                Case "render-verification-coverage"
                    Return "Targets, scenarios, and capture scenes are aligned."
                Case "render-verification-readiness"
                    Return "Target/scenario readiness is checked before capture."
                Case "surface-material-proof"
                    Return "Surface material proof maps to official visual scenarios."
                Case "render-verification-element-coverage-closure"
                    Return "Every descriptor has a dashboard evidence row."
                Case "size-layout-runtime-verification"
                    Return "Runtime size/layout facts are probed."
                Case "size-layout-element-closure"
                    Return "Registry, intrinsic, layout, and responsive facts match."
                Case "localization-runtime-ownership"
                    Return "Text lookup, RTL facts, and public host boundary are checked."
                Case "output-application-route"
                    Return "Public Output facade, capability catalog, chart/report manifests, product bundle, and unsupported PDF/print truth are checked."
                Case "performance-diagnostics-orchestration"
                    Return "Snapshots and dashboard truth are checked."
                Case "performance"
                    Return "Fast UI discipline is protected."
                Case "render-verification"
                    Return "Screens have visual proof."
                Case "virtualization"
                    Return "Huge data uses one shared engine."
                Case "datagrid"
                    Return "Commercial grid ownership is closed."
                Case "floatruntime"
                    Return "Dialogs and popups use one runtime."
                Case "sdk-release-readiness"
                    Return "SDK contract surface is frozen."
                Case "commercial-gate"
                    Return "Release gates protect the chain."
                Case "sdk-harness"
                    Return "Runtime harness baseline is stable."
                Case "showcase-pagehost-coverage"
                    Return "Visible pages are checked against public gateways."
                Case "showcase-business-controls"
                    Return "Charts and inspectors are visible."
                Case "showcase-search-datagrid"
                    Return "SearchBox strength is tied to data."
                Case "showcase-surface-materials"
                    Return "Surface material gateways are visible."
                Case "showcase-services"
                    Return "Official Privarex UI services are demonstrated."
                Case "showcase-certification-refresh"
                    Return "The center mirrors current Showcase strength."
                Case "showcase-diagnostics-dashboard"
                    Return "Read-only diagnostics are visible."
                Case "showcase-layout-architecture"
                    Return "Application architecture is visible."
                Case "showcase-workflow-foundations"
                    Return "Workflow boundaries are visible."
                Case "showcase-reportprint-foundation"
                    Return "Report / Print boundary is visible."
                Case "showcase-pluginmodule-foundation"
                    Return "Plugin / Module boundary is visible."
                Case "showcase-localization-rtl-host"
                    Return "Localization / RTL host page is visible."
                ' Unlisted keys show the entry's Summary, which is also the fallback for
                ' ResolvePlainMeaning, so the column and the details show the same sentence for
                ' such an entry.
                Case Else
                    Return entry.Summary
            End Select
        End Function

        ''' <summary>
        ''' Names the owner shown in the details paragraph. Some keys share an owner; for example,
        ''' "quality-orchestrator" and "sdk-release-readiness" both give "CertificationSystem".
        ''' </summary>
        Private Shared Function ResolveOwnerText(ByVal entry As PrivarexUICertificationEntry) As String
            If entry Is Nothing Then
                Return String.Empty
            End If

            Select Case entry.SystemKey
                Case "quality-orchestrator"
                    Return "CertificationSystem"
                Case "quality-asset-presence"
                    Return "CertificationSystem Gate"
                Case "architecture-validation"
                    Return "ArchitectureSystem Validator"
                Case "dead-path-closure"
                    Return "CertificationSystem Source Tree Gate"
                Case "component-coverage-map"
                    Return "CertificationSystem + ArchitectureSystem + RenderVerificationSystem"
                Case "render-verification-coverage"
                    Return "RenderVerificationSystem Coverage Audit"
                Case "render-verification-readiness"
                    Return "RenderVerificationSystem Readiness Gate"
                Case "surface-material-proof"
                    Return "RenderVerificationSystem Surface Material Proof Audit"
                Case "render-verification-element-coverage-closure"
                    Return "RenderVerificationSystem Element Coverage Closure Audit"
                Case "size-layout-runtime-verification"
                    Return "SizeLayoutSystem Runtime Verification Audit"
                Case "size-layout-element-closure"
                    Return "SizeLayoutSystem Element Closure Audit"
                Case "localization-runtime-ownership"
                    Return "LocalizationSystem Runtime Ownership Audit"
                Case "output-application-route"
                    Return "ApplicationSystem + OutputSystem Route Audit"
                Case "performance-diagnostics-orchestration"
                    Return "PerformanceSystem + DiagnosticsDashboardSystem Audit"
                Case "performance"
                    Return "PerformanceSystem"
                Case "render-verification"
                    Return "RenderVerificationSystem"
                Case "virtualization"
                    Return "VirtualizationSystem"
                Case "datagrid"
                    Return "DRAVOLIODataGrid"
                Case "floatruntime"
                    Return "FloatRuntime"
                Case "sdk-release-readiness"
                    Return "CertificationSystem"
                Case "commercial-gate"
                    Return "eng/ci"
                Case "sdk-harness"
                    Return "eng/tests"
                Case "showcase-pagehost-coverage"
                    Return "PrivarexUIShowcase eng/tests"
                Case "showcase-business-controls"
                    Return "PrivarexUIShowcase PageHost"
                Case "showcase-search-datagrid"
                    Return "DRAVOLIOSearchTextBox + DRAVOLIODataGrid public route"
                Case "showcase-surface-materials"
                    Return "VisualSurface public surface gateway route"
                Case "showcase-services"
                    Return "DRAVOLIOApplicationWindow.Services"
                Case "showcase-certification-refresh"
                    Return "CertificationSystem + Showcase coverage reports"
                Case "showcase-diagnostics-dashboard"
                    Return "DiagnosticsDashboardSystem host route"
                Case "showcase-layout-architecture"
                    Return "ApplicationSystem PageHost + DRAVOLIOApplicationLayoutPageBuilder"
                Case "showcase-workflow-foundations"
                    Return "PrivarexUIShowcase public action/input/validation routes"
                Case "showcase-reportprint-foundation"
                    Return "ReportPrintSystem Friend foundation + Showcase capability decision"
                Case "showcase-pluginmodule-foundation"
                    Return "PluginModuleSystem Friend foundation + Showcase capability decision"
                Case "showcase-localization-rtl-host"
                    Return "LocalizationSystem host route"
                ' Unlisted keys show the entry's ClosureContractName.
                Case Else
                    Return entry.ClosureContractName
            End Select
        End Function

        ''' <summary>
        ''' Gives the longer sentence placed after the area name in the details label; the row
        ''' column uses the shorter ResolveProofText text for the same key.
        ''' </summary>
        Private Shared Function ResolvePlainMeaning(ByVal entry As PrivarexUICertificationEntry) As String
            If entry Is Nothing Then
                Return "No details are available."
            End If

            Select Case entry.SystemKey
                Case "quality-orchestrator"
                    Return "Quality certification now flows through one internal orchestrator that aggregates lightweight gate results instead of relying only on static manifest declarations."
                Case "quality-asset-presence"
                    Return "The project tree must contain the scripts, docs, CI files, samples, packaging files, resources, and project-declared assets named by the official quality route."
                Case "architecture-validation"
                    Return "The registered architecture catalog must validate cleanly before certification trusts any higher-level ownership claims. This prevents Application, component, layout, and verification evidence from sitting on top of a broken registry."
                Case "dead-path-closure"
                    Return "The product source tree must not contain missing declared assets, duplicate project Includes, active DRAVOLIOSystem/Component/My Project VB files outside Privarex.UI.vbproj, or root-level bin/obj outputs that behave like dead or parallel source paths."
                Case "component-coverage-map"
                    Return "Every registered DRAVOLIOComponentRegistry descriptor must be classified against direct render scenarios, family render scenarios, or explicit contract/system proof evidence, so no element remains invisible to Quality."
                Case "render-verification-coverage"
                    Return "Render Verification catalog targets, scenarios, capture-scene registrations, and component coverage entries must stay aligned so visual proof cannot drift from the actual component inventory."
                Case "render-verification-readiness"
                    Return "Render Verification targets and scenarios must have stable identity, deterministic file names, valid capture-scene ownership, safe dimensions, allowed DPI values, known themes, and an owned baseline store before any screenshot evidence is trusted."
                Case "surface-material-proof"
                    Return "Surface material proof must remain tied to the official runtime-surface visual consumer catalog, public gateway manifest, target catalog scenarios, and capture-scene registry instead of separate demo-only material screenshots."
                Case "render-verification-element-coverage-closure"
                    Return "The Render Verification dashboard must list every DRAVOLIOComponentRegistry descriptor using the existing component coverage map and target catalog. Direct and family rows resolve to catalog scenarios and capture scenes; contract/system rows remain explicit evidence rows instead of hidden elements."
                Case "size-layout-runtime-verification"
                    Return "Size/Layout verification now probes the live resolver/profile/DPI/size-contract path for normal, compact, tiny, and collapsed bounds, and it composes the existing responsive, bypass, weak-path, source-contract, migration, surface-boundary, and behavioral lockdown audits."
                Case "size-layout-element-closure"
                    Return "Every registered DRAVOLIOComponentRegistry descriptor must have responsive-consumption evidence, and every concrete registered DRAVOLIOControlBase element must expose intrinsic-size and Friend-only layout-participant contracts. This keeps element ownership in the existing registry and Size/Layout systems instead of a parallel element list."
                Case "localization-runtime-ownership"
                    Return "Localization now has one Friend-owned runtime resolver for product strings, one culture/direction source for RTL and mirrored layout facts, and one public host route through DRAVOLIOLocalizationRtl.AttachPage. Catalogs and translation lookup stay internal instead of becoming public or Showcase-owned."
                Case "output-application-route"
                    Return "Output now has a public DRAVOLIOApplication.Output product facade with governed request/result/capability catalog contracts, directory/file destinations, PNG visual capture, overwrite protection, and a product evidence bundle. Chart/Visualization, Report/Print, and Render Verification internals remain Friend-owned behind the Application route."
                Case "performance-diagnostics-orchestration"
                    Return "Performance and Diagnostics are now checked as one read-only evidence chain: budgets must be sane, snapshots must preserve layout/render refresh counters, the dashboard must not pretend missing owner facts are available, virtualization facts must bridge from PerformanceSystem, and release certification must remain complete."
                Case "performance"
                    Return "The platform has an evidence chain for performance pressure, budgets, remediation, and release readiness."
                Case "render-verification"
                    Return "The important screens and product states are covered by official render-verification evidence instead of manual screenshots."
                Case "virtualization"
                    Return "Large data surfaces are protected by the shared virtualization system, not by private control-specific engines."
                Case "datagrid"
                    Return "The commercial DataGrid runtime is closed across layout, columns, rows, selection, editing, summaries, pinned/wide columns, and virtualization consumption."
                Case "floatruntime"
                    Return "Floating UI surfaces are governed by one FloatRuntime route, so dialogs, popups, and overlays do not drift into separate ownership paths."
                Case "sdk-release-readiness"
                    Return "The public SDK contract is frozen and documented, while internal governance remains Friend-only."
                Case "commercial-gate"
                    Return "The main commercial gate has registrations that protect the certification chain from accidental regression."
                Case "sdk-harness"
                    Return "The runtime harness baseline remains stable, so certification is tied to executable SDK behavior."
                Case "showcase-pagehost-coverage"
                    Return "The external Showcase is no longer allowed to silently miss public Privarex UI control gateways or capability decisions."
                Case "showcase-business-controls"
                    Return "Chart Dashboard and PropertyGrid Inspector prove that business dashboards and inspector/editor scenarios are visible in the active Showcase."
                Case "showcase-search-datagrid"
                    Return "Advanced SearchBox behavior is demonstrated where it matters commercially: suggestions, recents, tokens, commit, and DataGrid binding in one scenario."
                Case "showcase-surface-materials"
                    Return "The Surface Materials page shows live broad-surface material switching through public gateways while keeping interactive controls and internals outside the material route."
                Case "showcase-services"
                    Return "The Services page demonstrates the public application-service facade instead of using native dialogs or service internals."
                Case "showcase-certification-refresh"
                    Return "The Certification Center now tells the user which visible Showcase areas correspond to the current Privarex UI product strengths."
                Case "showcase-diagnostics-dashboard"
                    Return "The Diagnostics Dashboard page is hosted through DRAVOLIODiagnosticsDashboard.AttachDashboard, so users can see performance, layout, virtualization, and baseline-awareness rows without Showcase owning telemetry."
                Case "showcase-layout-architecture"
                    Return "The Application Architecture page proves that Privarex UI owns PageHost navigation, Shell-aware page presets, semantic layout builders, and host-level surface boundaries while Showcase only declares public page intent."
                Case "showcase-workflow-foundations"
                    Return "The Workflow Foundations page explains Command / Action, Data Binding, and Form Validation capability boundaries while demonstrating only public-safe action groups, fields, validation visuals, and services."
                Case "showcase-reportprint-foundation"
                    Return "The Commercial Foundations page explains Report / Print as a certified Friend-owned foundation and deliberately avoids public print commands, PDF export, report designers, native print dialogs, and Showcase-owned report models."
                Case "showcase-pluginmodule-foundation"
                    Return "The Commercial Foundations page explains Plugin / Module as a certified Friend-owned foundation and deliberately avoids external plugin loading, module execution, demo-owned registries, wrappers, adapters, bridges, and parallel extension hosts."
                Case "showcase-localization-rtl-host"
                    Return "The Localization / RTL page is hosted through DRAVOLIOLocalizationRtl.AttachPage, so users can see cultures, direction, mirrored layout, formatting, localized strings, and expansion behavior without Showcase reading localization internals or mutating thread culture."
                ' Same fallback as ResolveProofText, so unlisted keys repeat the entry's Summary.
                Case Else
                    Return entry.Summary
            End Select
        End Function

    End Class

End Namespace
