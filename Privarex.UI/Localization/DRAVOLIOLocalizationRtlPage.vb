' Builds a dashboard page of localization and right-to-left facts inside an application window,
' either as a standalone page with its own title and layout or inside a page builder the caller
' supplies, where no header is shown. Build creates every control through Own, which records it
' for teardown, then lays the controls out, then loads a snapshot from
' DRAVOLIOLocalization.CreateSnapshot. That snapshot fills a culture picker, four list views and
' several labels. The _snapshot field is the shared state that every population, preview and
' lookup method reads, and the refresh button replaces it. Changing the picker or the culture row
' re-renders the preview and details text, and any failure there becomes an error dialog. Dispose
' unhooks the three event handlers and removes or disposes the owned controls, newest first.
Imports Privarex.UI.Application
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.Presentation

Namespace Localization
    Friend NotInheritable Class DRAVOLIOLocalizationRtlPage
        Implements IDisposable

        ''' <summary>
        ''' Owner key passed with every error dialog this page raises, so the dialog service sees
        ''' all of them as coming from one owner.
        ''' </summary>
        Private Const DialogOwnerKey As String = "DRAVOLIO.LocalizationRtl.Page"
        ''' <summary>
        ''' Upper bound on rows shown per catalog, applied separately to the picker and to each of
        ''' the four list views. A snapshot with 300 cultures shows 256 picker items and 256 culture
        ''' rows. The summary still reports the snapshot's full counts.
        ''' </summary>
        Private Const MaxCatalogPreviewRows As Integer = 256

        Private _window As DRAVOLIOApplicationWindow
        Private _title As DRAVOLIOTitle
        Private _description As DRAVOLIOLabel
        Private _status As DRAVOLIOLabel
        Private _summary As DRAVOLIOLabel
        Private _culturePickerLabel As DRAVOLIOLabel
        Private _culturePicker As DRAVOLIOComboBox
        Private _cultureRows As DRAVOLIOListView
        Private _stringRows As DRAVOLIOListView
        Private _formatRows As DRAVOLIOListView
        Private _expansionRows As DRAVOLIOListView
        Private _preview As DRAVOLIOLabel
        Private _details As DRAVOLIOLabel
        Private _ownership As DRAVOLIOLabel
        Private _refresh As DRAVOLIOButton
        ''' <summary>
        ''' Latest snapshot. It is Nothing before the first refresh and after Dispose. If
        ''' CreateSnapshot throws, the field keeps its previous value, and so do the list rows
        ''' filled from it.
        ''' </summary>
        Private _snapshot As DRAVOLIOLocalizationSnapshot
        ''' <summary>
        ''' Controls in creation order. The list is ReadOnly, so teardown clears it rather than
        ''' replacing it.
        ''' </summary>
        Private ReadOnly _ownedControls As New List(Of DRAVOLIOControlBase)()
        Private _disposed As Boolean

        ''' <summary>
        ''' Exposes the row cap so tests can assert truncation without repeating the constant.
        ''' </summary>
        Friend Shared ReadOnly Property BoundedPreviewLimitForTests As Integer
            Get
                Return MaxCatalogPreviewRows
            End Get
        End Property

        ''' <summary>
        ''' Standalone entry point: the page owns the window's page layout and shows the title.
        ''' Controls must exist before LayoutControls places them, and the labels must exist before
        ''' the first refresh writes into them.
        ''' </summary>
        Friend Sub Build(window As DRAVOLIOApplicationWindow)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            _window = window
            CreateControls(includeHeader:=True)
            LayoutControls()
            ' Passing True means a failure on first load shows a dialog as well as the unavailable
            ' status text.
            RefreshLocalizationSafely(showDialogOnFailure:=True)
        End Sub

        ''' <summary>
        ''' Embedded entry point: the caller's page builder receives the layout, and with no title
        ''' the description is placed full width instead of as a header.
        ''' </summary>
        Friend Sub Build(window As DRAVOLIOApplicationWindow, page As DRAVOLIOApplicationLayoutPageBuilder)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If
            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If

            _window = window
            CreateControls(includeHeader:=False)
            LayoutControls(page, includeHeader:=False)
            RefreshLocalizationSafely(showDialogOnFailure:=True)
        End Sub

        ''' <summary>
        ''' Reachable only through the IDisposable interface because it is Private. The _disposed
        ''' flag turns every later call into a no-op. The window is captured before the field is
        ''' cleared, so RemoveOwnedControls can still detach controls from it.
        ''' </summary>
        Private Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then
                Return
            End If

            _disposed = True
            Dim ownerWindow = _window
            ' Handlers come off before the controls are disposed, so no picker, row or click event
            ' reaches the page while teardown runs.
            If _culturePicker IsNot Nothing Then RemoveHandler _culturePicker.SelectionChanged, AddressOf HandleCultureSelectionChanged
            If _cultureRows IsNot Nothing Then RemoveHandler _cultureRows.SelectedIndexChanged, AddressOf HandleCultureRowSelectionChanged
            If _refresh IsNot Nothing Then RemoveHandler _refresh.Click, AddressOf HandleRefresh
            RemoveOwnedControls(ownerWindow)
            _snapshot = Nothing
            _window = Nothing
        End Sub

        ''' <summary>
        ''' Generic so each caller keeps the concrete control type and can chain calls such as
        ''' WithDefaultSize or AsPrimary. A Nothing control is returned but not recorded.
        ''' </summary>
        Private Function Own(Of TControl As DRAVOLIOControlBase)(control As TControl) As TControl
            If control IsNot Nothing Then
                _ownedControls.Add(control)
            End If
            Return control
        End Function

        ''' <summary>
        ''' Walks the list backwards, so the most recently created control goes first. A control
        ''' still in a live window's collection is removed and disposed there. Otherwise it is
        ''' disposed directly, so each control goes through exactly one of the two paths. An
        ''' exception from one control is swallowed so the remaining controls are still cleaned up.
        ''' </summary>
        Private Sub RemoveOwnedControls(ownerWindow As DRAVOLIOApplicationWindow)
            For index As Integer = _ownedControls.Count - 1 To 0 Step -1
                Dim control = _ownedControls(index)
                If control IsNot Nothing Then
                    Dim removed = False
                    Try
                        If ownerWindow IsNot Nothing AndAlso Not ownerWindow.IsDisposed Then
                            Dim controls = ownerWindow.Controls
                            If controls.Contains(control) Then
                                controls.RemoveAndDispose(control)
                                removed = True
                            End If
                        End If

                        If Not removed Then
                            control.Dispose()
                        End If
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                            ex,
                            "DRAVOLIOLocalizationRtlPage.Dispose.OwnedControl",
                            NameOf(RemoveOwnedControls),
                            "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Localization\LocalizationSystem\Dashboard\DRAVOLIOLocalizationRtlPage.vb",
                            113)
                    End Try
                End If
            Next

            ' After the loop, the tracking list and every control field are emptied. The null
            ' guards in the update methods then turn any late call into a no-op.
            _ownedControls.Clear()
            ClearControlReferences()
        End Sub

        ''' <summary>
        ''' Setting these fields to Nothing is what makes the null checks in PopulateCulturePicker,
        ''' the Populate*Rows methods and SetUnavailableState skip their work after Dispose.
        ''' </summary>
        Private Sub ClearControlReferences()
            _title = Nothing
            _description = Nothing
            _status = Nothing
            _summary = Nothing
            _culturePickerLabel = Nothing
            _culturePicker = Nothing
            _cultureRows = Nothing
            _stringRows = Nothing
            _formatRows = Nothing
            _expansionRows = Nothing
            _preview = Nothing
            _details = Nothing
            _ownership = Nothing
            _refresh = Nothing
        End Sub

        ''' <summary>
        ''' Adds each control to the window's control collection and registers it with Own.
        ''' includeHeader only decides whether the title exists. The placeholder texts stay visible
        ''' until the first refresh overwrites them.
        ''' </summary>
        Private Sub CreateControls(includeHeader As Boolean)
            If includeHeader Then
                _title = Own(_window.Controls.AddTitle("Privarex UI Localization / RTL", Nothing))
                _title.WithDefaultSize()
            End If
            _description = Own(_window.Controls.AddLabel(
                "Product-readable culture and RTL readiness: this Privarex UI-owned page shows supported cultures, direction and mirroring facts, localized sample strings, culture-aware formatting, and expansion pressure. The host only attaches the page; it does not read catalogs, mutate thread culture, or create a translation engine.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub))
            _description.WithDefaultSize()
            _status = Own(_window.Controls.AddLabel(
                "Localization / RTL status: loading...",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Heading
                    label.TextRole = DRAVOLIOLabelTextRole.Primary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub))
            _status.WithDefaultSize()
            _summary = Own(_window.Controls.AddLabel(
                "Loading localization facts...",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Primary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub))
            _summary.WithDefaultSize()
            _culturePickerLabel = Own(_window.Controls.AddLabel(
                "Preview culture",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Caption
                    label.TextRole = DRAVOLIOLabelTextRole.Muted
                End Sub))
            _culturePickerLabel.WithDefaultSize()
            ' Starts with one placeholder item selected at index 0, so the picker is never empty
            ' before PopulateCulturePicker replaces its items.
            _culturePicker = Own(_window.Controls.AddComboBox(New String() {"Loading cultures..."}, 0, Nothing))
            _culturePicker.WithSize(DRAVOLIOSize.Compact)
            ' Must stay paired with the RemoveHandler in Dispose, using the same method, or the
            ' control would keep a reference to the page.
            AddHandler _culturePicker.SelectionChanged, AddressOf HandleCultureSelectionChanged
            ' Four columns match the culture name plus the three subitems that PopulateCultureRows
            ' adds to each row.
            _cultureRows = Own(_window.Controls.AddListView(
                Nothing,
                Sub(view)
                    view.WithDetailsView()
                    view.StandaloneChrome()
                    view.AddColumn("Culture", 120.0F)
                    view.AddColumn("Direction", 140.0F)
                    view.AddColumn("Layout flow", 150.0F)
                    view.AddColumn("Formatting facts", 460.0F)
                End Sub))
            _cultureRows.WithDefaultSize()
            AddHandler _cultureRows.SelectedIndexChanged, AddressOf HandleCultureRowSelectionChanged
            ' Key column plus one column each for the English, German and Arabic text that
            ' PopulateStringRows writes.
            _stringRows = Own(_window.Controls.AddListView(
                Nothing,
                Sub(view)
                    view.WithDetailsView()
                    view.StandaloneChrome()
                    view.AddColumn("String key", 230.0F)
                    view.AddColumn("English", 220.0F)
                    view.AddColumn("German", 240.0F)
                    view.AddColumn("Arabic", 240.0F)
                End Sub))
            _stringRows.WithDefaultSize()
            ' Five columns match the culture name plus the four sample subitems in
            ' PopulateFormatRows.
            _formatRows = Own(_window.Controls.AddListView(
                Nothing,
                Sub(view)
                    view.WithDetailsView()
                    view.StandaloneChrome()
                    view.AddColumn("Culture", 120.0F)
                    view.AddColumn("Number", 170.0F)
                    view.AddColumn("Currency", 170.0F)
                    view.AddColumn("Percent", 140.0F)
                    view.AddColumn("Date", 160.0F)
                End Sub))
            _formatRows.WithDefaultSize()
            ' Key plus target culture, formatted ratio and pressure text, as written by
            ' PopulateExpansionRows.
            _expansionRows = Own(_window.Controls.AddListView(
                Nothing,
                Sub(view)
                    view.WithDetailsView()
                    view.StandaloneChrome()
                    view.AddColumn("Key", 230.0F)
                    view.AddColumn("Target", 110.0F)
                    view.AddColumn("Ratio", 100.0F)
                    view.AddColumn("Layout pressure", 360.0F)
                End Sub))
            _expansionRows.WithDefaultSize()
            _preview = Own(_window.Controls.AddLabel(
                "Select a culture to see direction, sample text, formatting, and expansion pressure.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Primary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub))
            _preview.WithDefaultSize()
            _details = Own(_window.Controls.AddLabel(
                "Select a culture row to see the product meaning of direction and mirrored layout facts.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Body
                    label.TextRole = DRAVOLIOLabelTextRole.Secondary
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub))
            _details.WithDefaultSize()
            _ownership = Own(_window.Controls.AddLabel(
                "Boundary: LocalizationSystem owns the culture snapshot, string samples, format previews, expansion samples, and readiness proof. This page only displays those facts through DRAVOLIO controls and DRAVOLIO layout. Thread culture is never mutated. It does not mutate thread-culture state, mirror arbitrary host controls, or open a public translation API. No public translation API is opened.",
                Sub(label)
                    label.LabelVariant = DRAVOLIOLabelVariant.Caption
                    label.TextRole = DRAVOLIOLabelTextRole.Muted
                    label.MultiLine = True
                    label.WordWrap = True
                End Sub))
            _ownership.WithDefaultSize()
            ' AsPrimary is chained onto the Own result, so _refresh holds the control that
            ' AsPrimary returns.
            _refresh = Own(_window.Controls.AddButton("Refresh localization facts", Nothing)).AsPrimary()
            _refresh.WithDefaultSize()
            AddHandler _refresh.Click, AddressOf HandleRefresh
        End Sub

        ''' <summary>
        ''' Standalone layout wraps the shared overload in the window's own LayoutPage callback and
        ''' always asks for the header.
        ''' </summary>
        Private Sub LayoutControls()
            _window.Controls.LayoutPage(
                Sub(page)
                    LayoutControls(page, includeHeader:=True)
                End Sub)
        End Sub

        ''' <summary>
        ''' Fixed vertical order: header or description, the status and summary intro, the picker
        ''' filter bar, preview, four data grids, details, the ownership note, then the refresh
        ''' action. The filter bar is added to the page builder, not to the section. A title appears
        ''' only when includeHeader is True and a title was created.
        ''' </summary>
        Private Sub LayoutControls(page As DRAVOLIOApplicationLayoutPageBuilder, includeHeader As Boolean)
            If page Is Nothing Then
                Throw New ArgumentNullException(NameOf(page))
            End If
            ' Reads _window.Shell, so _window must already be set, which both Build overloads do
            ' before calling here.
            Dim section = DRAVOLIOPresentationPage.Begin(page, DRAVOLIOApplicationPageLayoutKind.Dashboard, _window.Shell)
            If includeHeader AndAlso _title IsNot Nothing Then
                section.Header(_title, _description)
            Else
                section.FullWidth(_description, DRAVOLIOSize.FillWidth)
            End If
            section.SectionIntro(_status, _summary)
            page.FilterBar(Sub(filters)
                               filters.AlignStart().HugContent().Field(_culturePickerLabel, _culturePicker, DRAVOLIOSize.Compact)
                           End Sub)
            section.FullWidth(_preview, DRAVOLIOSize.FillWidth)
            section.DataGridSurface(_cultureRows)
            section.DataGridSurface(_stringRows)
            section.DataGridSurface(_formatRows)
            section.DataGridSurface(_expansionRows)
            section.FullWidth(_details, DRAVOLIOSize.FillWidth)
            section.FullWidth(_ownership, DRAVOLIOSize.HugContent)
            section.Actions(Sub(actions)
                                actions.Gap(DRAVOLIOLayoutSpacing.Medium).AlignCenter()
                                actions.Add(_refresh, DRAVOLIOSize.Default)
                            End Sub)
        End Sub

        ''' <summary>
        ''' The refresh button does a full reload through the same path as Build, including the
        ''' error dialog.
        ''' </summary>
        Private Sub HandleRefresh(sender As Object, e As EventArgs)
            RefreshLocalizationSafely(showDialogOnFailure:=True)
        End Sub

        ''' <summary>
        ''' A picker change re-renders only the preview and details labels; the list views are
        ''' untouched. Exceptions are caught here because an event handler has no caller to report
        ''' them to.
        ''' </summary>
        Private Sub HandleCultureSelectionChanged(sender As Object, e As EventArgs)
            Try
                UpdatePreviewFromPicker()
            Catch ex As Exception
                ShowPageError("The selected localization culture could not be displayed.", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Row selection only rewrites the details label. The preview keeps showing the picker's
        ''' culture.
        ''' </summary>
        Private Sub HandleCultureRowSelectionChanged(sender As Object, e As EventArgs)
            Try
                UpdateDetailsFromSelection()
            Catch ex As Exception
                ShowPageError("The selected localization row could not be displayed.", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Any exception from the reload becomes unavailable status text carrying the exception
        ''' message, plus an optional dialog, and is not rethrown. Rows from an earlier successful
        ''' load stay in the list views.
        ''' </summary>
        Private Sub RefreshLocalizationSafely(showDialogOnFailure As Boolean)
            Try
                RefreshLocalization()
            Catch ex As Exception
                SetUnavailableState("The localization page could not be refreshed.", ex)
                If showDialogOnFailure Then
                    ShowPageError("The localization page could not be refreshed.", ex)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Order matters. The snapshot is assigned first because every later step reads it. The
        ''' picker is filled before UpdatePreviewFromPicker reads its SelectedIndex. Preview runs
        ''' last, so the details label ends up describing the picker's culture, whatever text the
        ''' row selection produced.
        ''' </summary>
        Private Sub RefreshLocalization()
            _snapshot = DRAVOLIOLocalization.CreateSnapshot()
            PopulateCulturePicker()
            PopulateCultureRows()
            PopulateStringRows()
            PopulateFormatRows()
            PopulateExpansionRows()
            UpdateSummary()
            SelectFirstCultureIfNeeded()
            UpdatePreviewFromPicker()
        End Sub

        Private Sub PopulateCulturePicker()
            If _culturePicker Is Nothing Then
                Return
            End If

            ' Entries that are Nothing are skipped, so an all-Nothing culture list falls through
            ' to the placeholder below.
            Dim items As New List(Of String)()
            If _snapshot IsNot Nothing Then
                For Each culture In _snapshot.Cultures
                    If culture IsNot Nothing Then
                        ' Each item reads as name, dash, display name; a culture "de-DE" with
                        ' display name "German (Germany)" gives "de-DE — German (Germany)".
                        items.Add(culture.CultureName + " — " + culture.DisplayName)
                    End If
                Next
            End If
            ' The placeholder keeps the list non-empty, so setting SelectedIndex to 0 below always
            ' targets an existing item.
            If items.Count = 0 Then
                items.Add("No culture facts")
            End If
            ' Trims the tail: 300 items become 256 through RemoveRange(256, 44).
            If items.Count > MaxCatalogPreviewRows Then
                items.RemoveRange(MaxCatalogPreviewRows, items.Count - MaxCatalogPreviewRows)
            End If
            _culturePicker.SetItems(items)
            _culturePicker.SelectedIndex = 0
        End Sub

        ''' <summary>
        ''' Each row stores its culture entry in Tag so UpdateDetailsFromSelection can read it back.
        ''' Items are cleared before the snapshot check, so a Nothing snapshot leaves the view empty
        ''' rather than stale.
        ''' </summary>
        Private Sub PopulateCultureRows()
            If _cultureRows Is Nothing Then
                Return
            End If

            _cultureRows.ClearItems()
            If _snapshot Is Nothing Then
                Return
            End If

            Dim rowCount = 0
            For Each culture In _snapshot.Cultures
                ' rowCount counts only the rows actually added, so Nothing entries do not use up
                ' the 256-row cap.
                If rowCount >= MaxCatalogPreviewRows Then
                    Exit For
                End If
                If culture Is Nothing Then
                    Continue For
                End If

                ' The last column joins native name, decimal separator and short date pattern with
                ' pipes, such as "Deutsch | decimal , | date dd.MM.yyyy".
                Dim row = DRAVOLIOListViewItem.Create(culture.CultureName).WithSubItems({
                    ResolveDirectionText(culture),
                    ResolveLayoutFlowText(culture),
                    culture.NativeName + " | decimal " + culture.DecimalSeparator + " | date " + culture.ShortDatePattern
                })
                row.Tag = culture
                _cultureRows.Add(row)
                rowCount += 1
            Next
        End Sub

        Private Sub PopulateStringRows()
            If _stringRows Is Nothing Then
                Return
            End If

            _stringRows.ClearItems()
            If _snapshot Is Nothing Then
                Return
            End If

            Dim rowCount = 0
            ' Same clear, cap and skip-Nothing pattern as the culture rows; string rows carry no
            ' Tag.
            For Each entry In _snapshot.LocalizedStrings
                If rowCount >= MaxCatalogPreviewRows Then
                    Exit For
                End If
                If entry Is Nothing Then
                    Continue For
                End If
                _stringRows.Add(DRAVOLIOListViewItem.Create(entry.Key).WithSubItems({
                    entry.EnglishText,
                    entry.GermanText,
                    entry.ArabicText
                }))
                rowCount += 1
            Next
        End Sub

        Private Sub PopulateFormatRows()
            If _formatRows Is Nothing Then
                Return
            End If

            _formatRows.ClearItems()
            If _snapshot Is Nothing Then
                Return
            End If

            Dim rowCount = 0
            ' Same cap pattern. Rows are keyed by the sample's own culture name, which
            ' ResolveFormat also matches on.
            For Each sample In _snapshot.FormatSamples
                If rowCount >= MaxCatalogPreviewRows Then
                    Exit For
                End If
                If sample Is Nothing Then
                    Continue For
                End If
                _formatRows.Add(DRAVOLIOListViewItem.Create(sample.CultureName).WithSubItems({
                    sample.NumberSample,
                    sample.CurrencySample,
                    sample.PercentSample,
                    sample.DateSample
                }))
                rowCount += 1
            Next
        End Sub

        Private Sub PopulateExpansionRows()
            If _expansionRows Is Nothing Then
                Return
            End If

            _expansionRows.ClearItems()
            If _snapshot Is Nothing Then
                Return
            End If

            Dim rowCount = 0
            For Each sample In _snapshot.ExpansionSamples
                If rowCount >= MaxCatalogPreviewRows Then
                    Exit For
                End If
                If sample Is Nothing Then
                    Continue For
                End If
                ' Only the sample's RequiresFlexibleLayout flag chooses the pressure text; the
                ' ratio plays no part in it.
                Dim pressure = If(sample.RequiresFlexibleLayout, "Flexible layout required", "Within compact text pressure")
                ' The ratio is formatted with invariant culture to two decimals plus a
                ' multiplication sign, so 1.3 shows as "1.30×" whatever the thread culture is.
                _expansionRows.Add(DRAVOLIOListViewItem.Create(sample.Key).WithSubItems({
                    sample.TargetCultureName,
                    sample.ExpansionRatio.ToString("0.00", Globalization.CultureInfo.InvariantCulture) + "×",
                    pressure
                }))
                rowCount += 1
            Next
        End Sub

        ''' <summary>
        ''' Without a snapshot, falls back to the unavailable state. Counts come from the snapshot's
        ''' count properties, not from the rows shown, so they can exceed the 256 cap. Invariant
        ''' formatting keeps the digits the same under every thread culture.
        ''' </summary>
        Private Sub UpdateSummary()
            If _snapshot Is Nothing Then
                SetUnavailableState("No localization snapshot is available.", Nothing)
                Return
            End If

            ' ReadyForProductLayer picks between the two status phrases.
            Dim statusText = If(_snapshot.ReadyForProductLayer, "product-layer ready", "partial facts available")
            _status.Text = "Localization / RTL status: " + statusText
            _summary.Text = "Cultures: " + _snapshot.CultureCount.ToString(Globalization.CultureInfo.InvariantCulture) +
                " | Strings: " + _snapshot.LocalizedStringCount.ToString(Globalization.CultureInfo.InvariantCulture) +
                " | Formats: " + _snapshot.FormatSampleCount.ToString(Globalization.CultureInfo.InvariantCulture) +
                " | Expansion samples: " + _snapshot.ExpansionSampleCount.ToString(Globalization.CultureInfo.InvariantCulture) +
                " | Bounded preview limit: " + MaxCatalogPreviewRows.ToString(Globalization.CultureInfo.InvariantCulture) + " rows/catalog" +
                " | RTL: " + ResolveBool(_snapshot.HasRightToLeftCulture) +
                " | Mirrored layout: " + ResolveBool(_snapshot.HasMirroredLayoutCulture)
        End Sub

        ''' <summary>
        ''' Only selects a row when the snapshot reports at least one culture; otherwise the row
        ''' selection is left as it is.
        ''' </summary>
        Private Sub SelectFirstCultureIfNeeded()
            If _cultureRows IsNot Nothing AndAlso _snapshot IsNot Nothing AndAlso _snapshot.CultureCount > 0 Then
                _cultureRows.SelectedIndex = 0
            End If
        End Sub

        ''' <summary>
        ''' Builds a three-line preview: culture name with direction and layout flow, the first
        ''' localized string resolved for that culture, and its format samples or a fallback line.
        ''' It also rewrites the details label for the same culture.
        ''' </summary>
        Private Sub UpdatePreviewFromPicker()
            Dim culture = ResolveSelectedCulture()
            If culture Is Nothing Then
                If _preview IsNot Nothing Then
                    _preview.Text = "No selected culture is available."
                End If
                Return
            End If

            Dim text = ResolveFirstString()
            Dim format = ResolveFormat(culture.CultureName)
            ' When the snapshot has no strings, ResolveLocalizedText returns an empty string, so
            ' the middle line of the preview is blank.
            Dim localized = ResolveLocalizedText(text, culture.CultureName)
            Dim formatText = If(format Is Nothing,
                                "No format preview available.",
                                "Number " + format.NumberSample +
                                " | Currency " + format.CurrencySample +
                                " | Percent " + format.PercentSample +
                                " | Date " + format.DateSample)
            If _preview IsNot Nothing Then
                _preview.Text = culture.CultureName + " preview — " + ResolveDirectionText(culture) + ", " + ResolveLayoutFlowText(culture) + Environment.NewLine +
                                localized + Environment.NewLine +
                                formatText
            End If
            If _details IsNot Nothing Then
                _details.Text = BuildCultureDetails(culture)
            End If
        End Sub

        ''' <summary>
        ''' Takes the culture from the selected row's Tag. With no selection, or a Tag that is not a
        ''' culture entry, the details label keeps its current text.
        ''' </summary>
        Private Sub UpdateDetailsFromSelection()
            Dim culture As DRAVOLIOLocalizationCultureEntry = Nothing
            If _cultureRows IsNot Nothing Then
                Dim row = _cultureRows.SelectedItem
                culture = TryCast(If(row Is Nothing, Nothing, row.Tag), DRAVOLIOLocalizationCultureEntry)
            End If
            If culture IsNot Nothing AndAlso _details IsNot Nothing Then
                _details.Text = BuildCultureDetails(culture)
            End If
        End Sub

        ''' <summary>
        ''' The picker index is used directly as an index into the snapshot's Cultures list.
        ''' </summary>
        Private Function ResolveSelectedCulture() As DRAVOLIOLocalizationCultureEntry
            If _snapshot Is Nothing OrElse _snapshot.CultureCount = 0 Then
                Return Nothing
            End If
            ' A missing picker counts as index 0.
            Dim index = If(_culturePicker Is Nothing, 0, _culturePicker.SelectedIndex)
            ' Out-of-range indexes, such as -1 when nothing is selected, fall back to the first
            ' culture.
            If index < 0 OrElse index >= _snapshot.CultureCount Then
                index = 0
            End If
            Return _snapshot.Cultures(index)
        End Function

        Private Function ResolveFirstString() As DRAVOLIOLocalizationStringEntry
            If _snapshot Is Nothing OrElse _snapshot.LocalizedStringCount = 0 Then
                Return Nothing
            End If
            Return _snapshot.LocalizedStrings(0)
        End Function

        ''' <summary>
        ''' Linear search that returns the first sample whose culture name matches ordinally
        ''' ignoring case, so "DE-de" matches "de-DE". Returns Nothing when there is no match.
        ''' </summary>
        Private Function ResolveFormat(cultureName As String) As DRAVOLIOLocalizationFormatSample
            If _snapshot Is Nothing Then
                Return Nothing
            End If
            For Each sample In _snapshot.FormatSamples
                If sample IsNot Nothing AndAlso String.Equals(sample.CultureName, cultureName, StringComparison.OrdinalIgnoreCase) Then
                    Return sample
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Passes the entry's key, the culture name and the entry's English text to
        ''' DRAVOLIOLocalization.ResolveText. A missing entry yields an empty string.
        ''' </summary>
        Private Shared Function ResolveLocalizedText(entry As DRAVOLIOLocalizationStringEntry, cultureName As String) As String
            If entry Is Nothing Then
                Return String.Empty
            End If
            Return DRAVOLIOLocalization.ResolveText(entry.Key, cultureName, entry.EnglishText)
        End Function

        ''' <summary>
        ''' Text built from the display name plus the two resolved direction and flow phrases.
        ''' </summary>
        Private Shared Function BuildCultureDetails(culture As DRAVOLIOLocalizationCultureEntry) As String
            If culture Is Nothing Then
                Return "No selected culture details are available."
            End If

            Return culture.DisplayName + " uses " + ResolveDirectionText(culture) + " text and " + ResolveLayoutFlowText(culture) + ". " +
                   "Privarex UI exposes this as product-layer facts so consumers can prepare mirrored layout and expansion-safe pages through their own official layer."
        End Function

        ''' <summary>
        ''' IsRightToLeft alone decides the phrase; a missing culture reads "Unknown".
        ''' </summary>
        Private Shared Function ResolveDirectionText(culture As DRAVOLIOLocalizationCultureEntry) As String
            If culture Is Nothing Then
                Return "Unknown"
            End If
            Return If(culture.IsRightToLeft, "Right-to-left", "Left-to-right")
        End Function

        ''' <summary>
        ''' UsesMirroredLayout decides the phrase, independent of IsRightToLeft.
        ''' </summary>
        Private Shared Function ResolveLayoutFlowText(culture As DRAVOLIOLocalizationCultureEntry) As String
            If culture Is Nothing Then
                Return "Unknown"
            End If
            Return If(culture.UsesMirroredLayout, "Mirrored", "Standard")
        End Function

        Private Shared Function ResolveBool(value As Boolean) As String
            Return If(value, "Yes", "No")
        End Function

        ''' <summary>
        ''' Every label is null-guarded, so this also works after Dispose or before all controls
        ''' exist. The summary appends the exception message after a space when there is one. The
        ''' list views are left unchanged.
        ''' </summary>
        Private Sub SetUnavailableState(message As String, ex As Exception)
            If _status IsNot Nothing Then
                _status.Text = "Localization / RTL status: unavailable"
            End If
            If _summary IsNot Nothing Then
                _summary.Text = message + If(ex Is Nothing, String.Empty, " " + ex.Message)
            End If
            If _preview IsNot Nothing Then
                _preview.Text = "The host called DRAVOLIOLocalizationRtl.AttachPage only; Privarex UI kept localization facts unavailable for this display."
            End If
            If _details IsNot Nothing Then
                _details.Text = "No localization details are available."
            End If
        End Sub

        ''' <summary>
        ''' A dialog is raised only while the window is live and exposes services. Any exception
        ''' from the dialog call is swallowed, so reporting an error never throws out of an event
        ''' handler or out of RefreshLocalizationSafely.
        ''' </summary>
        Private Sub ShowPageError(message As String, ex As Exception)
            Try
                If _window IsNot Nothing AndAlso Not _window.IsDisposed AndAlso _window.Services IsNot Nothing Then
                    _window.Services.Dialogs.Error(
                        message,
                        "Privarex UI Localization / RTL",
                        If(ex Is Nothing, String.Empty, ex.Message),
                        DialogOwnerKey,
                        Nothing)
                End If
            Catch diagEx As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    diagEx,
                    "LocalizationRtl.Page.DialogBoundary",
                    NameOf(ShowPageError),
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Localization\LocalizationSystem\Dashboard\DRAVOLIOLocalizationRtlPage.vb",
                    547)
            End Try
        End Sub
    End Class
End Namespace
