Imports System.IO
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.FileSystem
Imports Privarex.UI.PropertyGrid
Imports Privarex.UI.SearchBoxSystem

Namespace Tests

    Public Class ComponentsTests

        ''' <summary>
        ''' Resolving the same type twice must return the very same contract object, so the runtime
        ''' caches contracts after validation. A type never registered, such as this test class, is
        ''' refused without an exception: the out value stays Nothing and the message says why.
        ''' </summary>
        <Fact>
        Public Sub ArchitectureRuntimeResolvesRegisteredControlsAndRefusesUnregisteredTypes()
            DRAVOLIOArchitectureRuntime.EnsureValidated()

            Dim contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton))
            Assert.Same(GetType(DRAVOLIOButton), contract.ComponentType)
            Assert.Same(contract, DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOButton)))

            Dim resolved As DRAVOLIOResolvedComponentContract = Nothing
            Dim message As String = Nothing
            Assert.False(DRAVOLIOArchitectureRuntime.TryResolveContractForConstruction(GetType(ComponentsTests), resolved, message))
            Assert.Null(resolved)
            Assert.Contains("not registered", message)
        End Sub

        <Fact>
        Public Sub DataViewSortsItsRowsAndKeepsTheVisibleCount()
            Dim view As New DRAVOLIODataView()
            view.AddColumn("id", "ID")
            view.AddColumn("name", "Name")
            view.AddRow(3, "c")
            view.AddRow(1, "a")
            view.AddRow(2, "b")

            ' Rows were added as 3, 1, 2; ascending by "id" must give a, b, c, and sorting must
            ' not drop or hide any of the three rows.
            view.SortByColumn("id", DRAVOLIODataGridSortDirection.Ascending)

            Assert.Equal(3, view.VisibleRowCount)
            Assert.Equal("a", CStr(view.GetVisibleRow(0).GetValue("name")))
            Assert.Equal("c", CStr(view.GetVisibleRow(2).GetValue("name")))
        End Sub

        <Fact>
        Public Sub PivotRecordFieldNamedWithATabIsFoundUnderTheDefinitionsName()
            ' The value field name holds a tab character. The record built from the same names
            ' must still find that field under the definition's own spelling.
            Dim definition As New Privarex.UI.DataBinding.DRAVOLIOPivotSourceDefinition("Region", "Quarter", "Net" & vbTab & "Sales")
            Dim record = Privarex.UI.DataBinding.DRAVOLIOPivotSourceRecord.Create("North", "Q1", 42.0, "Region", "Quarter", "Net" & vbTab & "Sales")
            Dim value As Object = Nothing

            Assert.True(record.TryGetField(definition.ValueField, value))
            Assert.Equal(42.0, value)
        End Sub

        <Fact>
        Public Sub LocalProviderListsFoldersAndFilesWithTheirKinds()
            ' A unique folder under the temp path keeps parallel or repeated runs apart; the
            ' Finally block deletes it recursively even when an assertion fails.
            Dim root As String = Path.Combine(Path.GetTempPath(), "components-tests-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(root, "Sub"))
            ' "12345" is five ASCII characters, so the expected size is 5 bytes.
            File.WriteAllText(Path.Combine(root, "note.txt"), "12345")
            Try
                Dim provider As New LocalFileSystemProvider()
                Dim children = provider.GetChildren(root)

                Dim folder = children.Single(Function(e) e.Name = "Sub")
                Dim textFile = children.Single(Function(e) e.Name = "note.txt")
                Assert.True(folder.IsFolderLike)
                Assert.True(textFile.IsFile)
                Assert.Equal(".txt", textFile.Extension)
                Assert.Equal(5L, textFile.SizeBytes)
                ' The parent of the subfolder must equal the root after the provider's own
                ' normalisation, not the raw temp path string.
                Assert.Equal(provider.NormalizePath(root), provider.GetParentPath(folder.FullPath))
            Finally
                Directory.Delete(root, True)
            End Try
        End Sub

        <Fact>
        Public Sub FilePickerFilterKeepsThePatternsOfTheFirstPairAndSaveModeNeverMultiSelects()
            ' Only the pattern half of the first description|pattern pair is kept:
            ' "Sources|*.vb;*.md|..." yields "*.vb;*.md". A filter that is only blank falls back
            ' to "*.*".
            Assert.Equal("*.vb;*.md", DRAVOLIOFilePickerOptions.NormalizeFilter("Sources|*.vb;*.md|All files|*.*"))
            Assert.Equal("*.*", DRAVOLIOFilePickerOptions.NormalizeFilter("  "))

            Dim options As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.SaveFile("Save", "", "", "a.txt", True, False, "", "")
            ' Multi-select is switched on after construction so that Normalize, not the factory,
            ' has to turn it off again in save mode.
            options.AllowMultiSelect = True
            options.Normalize()
            Assert.False(options.AllowMultiSelect)
        End Sub

        <Fact>
        Public Sub CellEditRejectsTextThatIsNotANumberAndCommitsTheConvertedValue()
            Dim column As New DRAVOLIODataGridColumn("qty", "Quantity") With {.ValueTypeCode = TypeCode.Int32}
            ' The session starts on cell (0, 0) with the value 7 and an invariant culture, so "42"
            ' is parsed without culture-specific number rules.
            Dim session = DRAVOLIODataGridCellEditSession.Begin(New DRAVOLIODataGridCellAddress(0, 0), column, 7, DRAVOLIODataViewCultureSnapshot.Invariant)
            Dim value As Object = Nothing
            Dim validation As DRAVOLIODataGridCellEditValidationResult = Nothing

            session.InsertText("abc")
            Assert.False(session.TryResolveCommitValue(value, validation))
            Assert.True(session.HasValidationError)

            ' The commit yields exactly 42, so this key press with the first flag set must select
            ' the rejected "abc" and let "42" replace it. A commit that succeeds also clears the
            ' earlier validation error.
            session.HandleKeyDown(Keys.A, True, False)
            session.InsertText("42")
            Assert.True(session.TryResolveCommitValue(value, validation))
            Assert.Equal(42, value)
            Assert.False(session.HasValidationError)
        End Sub

        <Fact>
        Public Sub NumericSortKeepsNumbersInOrderAndPutsTextThatIsNotANumberAfterThem()
            Dim view As New DRAVOLIODataView()
            view.AddColumn("qty", "Quantity").ValueTypeCode = TypeCode.Int32
            ' 9 and 10 are integers, but "12 kg" cannot be read as Int32. A plain text sort would
            ' give "10", "12 kg", "9"; the numeric sort gives 9, 10 and then the text.
            For Each value In New Object() {9, "12 kg", 10}
                view.AddRow(value)
            Next

            view.SortByColumn("qty", DRAVOLIODataGridSortDirection.Ascending)

            Assert.Equal({"9", "10", "12 kg"}, Enumerable.Range(0, view.VisibleRowCount).Select(Function(i) CStr(view.GetVisibleRow(i).GetValue("qty"))))
        End Sub

        <Fact>
        Public Sub TreeNodeAddedToAnotherParentLeavesItsOldParent()
            Dim first As New DRAVOLIOTreeNode("first")
            Dim second As New DRAVOLIOTreeNode("second")
            Dim child As DRAVOLIOTreeNode = first.AddChild("child")

            ' Adding a node that already has a parent detaches it first, so the child is never
            ' listed under two parents.
            second.AddChild(child)

            Assert.False(first.HasChildren)
            Assert.Same(second, child.Parent)
            Assert.Equal(1, second.Children.Count)
        End Sub

        <Fact>
        Public Sub RecentSearchesMoveRepeatsToTheFrontAndStayWithinTheLimit()
            ' Trace with a limit of 2: alpha gives [alpha]; beta gives [beta, alpha]; ALPHA
            ' matches alpha regardless of case and replaces it at the front, giving [ALPHA, beta];
            ' gamma gives [gamma, ALPHA] and drops beta.
            Dim state As New DRAVOLIOSearchBoxAdvancedState() With {.MaxRecentSearches = 2}
            state.AddRecentSearch("alpha")
            state.AddRecentSearch("beta")
            state.AddRecentSearch("ALPHA")
            state.AddRecentSearch("gamma")

            Assert.Equal(2, state.RecentSearchCount)
            ' An empty query with room for 10 items lists the recent searches newest first, and
            ' the latest casing, "ALPHA", is the one kept.
            Assert.Equal({"gamma", "ALPHA"}, state.BuildSuggestionPopupItems("", 10).ToArray())

            state.AddColumnFilter("Name", "New York")
            ' The typed text is trimmed, and each column filter is appended as Name:"value" with
            ' its value in double quotes.
            Assert.Equal("city Name:""New York""", state.BuildEffectiveSearchText(" city "))
        End Sub

        <Fact>
        Public Sub PropertyGridEditOfAnInspectedObjectConvertsTextAndRefusesBadValues()
            Dim target As New SampleSettings()
            Dim entries = DRAVOLIOPropertyGridObjectInspector.Inspect(target)
            ' Hidden is marked not browsable and so is left out. Count comes before Title by
            ' category (A before B) and also by name.
            Assert.Equal({"Count", "Title"}, entries.Select(Function(e) e.Name).ToArray())

            Dim count = entries(0)
            Assert.True(count.TrySetValueText("12").Success)
            Assert.Equal(12, target.Count)
            ' A failed conversion reports failure and leaves the property at its last good value,
            ' 12.
            Assert.False(count.TrySetValueText("twelve").Success)
            Assert.Equal(12, target.Count)
        End Sub

        <Fact>
        Public Sub DateRangePickerReportsAClampedRangeAndSwapsAReversedPair()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    ' The picker starts with 1 March to 10 March 2024; the handler counts
                    ' RangeChanged events.
                    Dim picker = window.Controls.AddDateRangePicker(#3/1/2024#, #3/10/2024#)
                    Dim changes As Integer = 0
                    AddHandler picker.RangeChanged, Sub(sender, e) changes += 1

                    ' Raising the minimum above the current start clamps the start from 1 March to
                    ' 5 March, and that clamp raises exactly one RangeChanged.
                    picker.MinimumDate = #3/5/2024#
                    Assert.Equal(#3/5/2024#, picker.StartDate.Value)
                    Assert.Equal(1, changes)

                    ' The pair is given end first: 10 May, then 1 May. The picker swaps it so that
                    ' the start is the earlier date.
                    picker.WithRange(#5/10/2024#, #5/1/2024#)
                    Assert.Equal(#5/1/2024#, picker.StartDate.Value)
                    Assert.Equal(#5/10/2024#, picker.EndDate.Value)
                End Sub)
        End Sub

        <Fact>
        Public Sub RightDrawerOpensAtTheRightEdgeOfTheWindow()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim drawer = window.Controls.CreateDrawer("Details", DRAVOLIODrawerSide.Right)
                    drawer.Open()
                    ' Pumping messages once lets the open drawer be laid out before its bounds are
                    ' read.
                    System.Windows.Forms.Application.DoEvents()
                    ' Pixel width divided by Dpi is the window's logical width, so the panel's
                    ' right edge must sit on the window's right edge (compared to 0 decimal
                    ' places).
                    Assert.Equal(window.SurfaceSizePx.Width / window.Dpi, drawer.Panel.BoundsLogical.Right, 0)
                End Sub)
        End Sub

        <Fact>
        Public Sub DataGridSelectionFollowsAnEditedRowThatResorts()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim grid = window.Controls.AddDataGrid()
                    grid.AddColumn("name", "Name")
                    grid.AddColumn("qty", "Quantity")
                    grid.AddRow("apple", 1)
                    grid.AddRow("banana", 2)
                    ' Sorted by quantity, apple (1) is row 0 and banana (2) is row 1; row 0,
                    ' apple, is selected.
                    grid.SortByColumn("qty", DRAVOLIODataGridSortDirection.Ascending)
                    grid.SelectedRowIndex = 0

                    Assert.True(grid.BeginCellEdit(0, 1))
                    ' Committing 9 as apple's quantity resorts apple after banana. The selected
                    ' index must move with the row rather than stay at 0.
                    Assert.True(grid.CommitCellEdit(9))
                    Assert.Equal("apple", grid.DataView.GetVisibleRow(grid.SelectedRowIndex).GetValue("name"))
                End Sub)
        End Sub

        <Fact>
        Public Sub CommandPaletteListsEveryAddedCommand()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim palette = window.Controls.AddCommandPalette("Commands")
                    palette.AddCommand("file.open", "Open file", Sub() Return)
                    palette.AddCommand("file.save", "Save file", Sub() Return)
                    palette.AddCommand("edit.copy", "Copy", Sub() Return)

                    Assert.Equal(3, palette.CommandCount)
                    ' Only "Open file" matches "Open", so the filter leaves file.open as the
                    ' selected command.
                    palette.Query = "Open"
                    Assert.Equal("file.open", palette.SelectedCommandId)
                End Sub)
        End Sub

        <Fact>
        Public Sub ShortValidationSummaryScrollsToItsLastMessages()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim summary = window.Controls.AddFormValidationSummary("Form")
                    summary.AddMessage("Name", "Required").AddMessage("Email", "Invalid").AddMessage("Age", "Too low")
                    ' 200 DIP leaves room for two message rows.
                    summary.BoundsLogical = New SkiaSharp.SKRect(20, 20, 580, 220)

                    ' The rectangle spans 20 to 580 and 20 to 220 in logical units, so (300, 120)
                    ' is its centre, scaled by Dpi into pixels.
                    Dim centre As New SkiaSharp.SKPoint(300 * window.Dpi, 120 * window.Dpi)
                    ' Three messages but room for two means the summary has content to scroll. A
                    ' wheel delta of -120 scrolls down, and the check is retried while messages
                    ' pump because layout may not have run yet.
                    Assert.True(ConsumerAppTests.PumpUntil(Function() summary.CanHandlePointerWheel(summary.Host.TryGetContext(), -120, centre)))
                End Sub)
        End Sub

        ''' <summary>
        ''' Properties for the inspector test: two in categories "B" and "A", and one marked not
        ''' browsable.
        ''' </summary>
        Public NotInheritable Class SampleSettings
            <System.ComponentModel.Category("B")>
            Public Property Title As String = "x"

            <System.ComponentModel.Category("A")>
            Public Property Count As Integer = 1

            <System.ComponentModel.Browsable(False)>
            Public Property Hidden As Integer
        End Class

    End Class

End Namespace
