Imports System.Reflection
Imports Privarex.UI.Application
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Tests

    ''' <summary>
    ''' Tests component policies as plain functions and, through ConsumerAppTests.WithWindow, drives
    ''' live windows with synthetic mouse and key events sent to the window's SKGLControl host; many
    ''' click points are logical offsets that hold only for the layout each test builds.
    ''' </summary>
    Public Class Components2Tests

        <Fact>
        Public Sub ToggleSwitchFlipsAndRaisesCheckedChangedOnlyWhileEnabled()
            Dim toggle As DRAVOLIOToggleSwitch = DRAVOLIOToggleSwitch.Create("Wi-Fi", False)
            Dim raised As Integer = 0
            AddHandler toggle.CheckedChanged, Sub(sender, e) raised += 1

            ' One Toggle turns the switch from off to on and raises CheckedChanged exactly once.
            toggle.Toggle()
            Assert.True(toggle.Checked)
            Assert.Equal(1, raised)

            ' Once disabled, Toggle must change nothing: Checked stays True and the count stays 1.
            toggle.Enabled = False
            toggle.Toggle()
            Assert.True(toggle.Checked)
            Assert.Equal(1, raised)
        End Sub

        <Fact>
        Public Sub MessageBoxResultComesFromExplicitResultThenButtonTextThenDefault()
            ' The preset buttons are Yes, No, Cancel in that order, so index 1 resolves to No and
            ' index 2 to Cancel.
            Dim preset As MessageBoxRequest = MessageBoxRequestBuilder.Create(MessageBoxKind.Warning).WithButtonsYesNoCancel().Build()
            Assert.Equal(MessageBoxResult.No, MessageBoxResultResolver.Resolve(preset, preset.Buttons(1), 1))
            Assert.Equal(MessageBoxResult.Cancel, MessageBoxResultResolver.Resolve(preset, preset.Buttons(2), 2))

            ' Both buttons are the same "Later" spec, so only the index tells them apart.
            Dim later As New DRAVOLIOButtonSpec("Later", DRAVOLIOButtonPersonality.Tal, DRAVOLIOButtonIntent.Subtle)
            Dim custom As MessageBoxRequest = MessageBoxRequestBuilder.Create(MessageBoxKind.Information).
                WithButtonsAndResults({later, later}, {MessageBoxResult.None, MessageBoxResult.Retry}).Build()
            ' Index 1 carries the explicit Retry result, which wins.
            Assert.Equal(MessageBoxResult.Retry, MessageBoxResultResolver.Resolve(custom, later, 1))
            ' Index 0's explicit result is None, which is expected to count as no result; "Later"
            ' names no standard button either, so the default OK applies.
            Assert.Equal(MessageBoxResult.OK, MessageBoxResultResolver.Resolve(custom, later, 0))
            ' With no request at all the result is None.
            Assert.Equal(MessageBoxResult.None, MessageBoxResultResolver.Resolve(Nothing, later, 3))
        End Sub

        <Fact>
        Public Sub TopBarRunsOnlyStandardWindowCommandIds()
            ' Surrounding spaces and letter case are ignored when matching the id.
            Assert.Equal(DRAVOLIOTopBarWindowCommand.CloseWindow,
                         DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand("  WINDOW.CLOSE "))
            Assert.Equal(DRAVOLIOTopBarWindowCommand.ToggleMaximizeRestore,
                         DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand(DRAVOLIOTopBar.WindowCommandIds.ToggleMaximizeRestore))
            ' Ids outside the standard window commands, and Nothing, give an empty Nullable rather
            ' than a command.
            Assert.False(DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand("file.open").HasValue)
            Assert.False(DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand(Nothing).HasValue)
        End Sub

        <Fact>
        Public Sub PaginationKeysFollowReadingDirectionAndClampToLastPage()
            ' On page 3 of 12, Left is expected to go forward to 4 when the last argument is True
            ' and back to 2 when it is False, so that flag flips the reading direction.
            Assert.Equal(4, DRAVOLIOPaginationNavigationPolicy.ResolveKeyboardPage(Keys.Left, 3, 12, True))
            Assert.Equal(2, DRAVOLIOPaginationNavigationPolicy.ResolveKeyboardPage(Keys.Left, 3, 12, False))
            ' PageDown from page 5 must stop at 12, the last page.
            Assert.Equal(12, DRAVOLIOPaginationNavigationPolicy.ResolveKeyboardPage(Keys.PageDown, 5, 12, False))
        End Sub

        <Fact>
        Public Sub SliderValueSnapsToStepsFromMinimumAndStaysInRange()
            ' 23 is 4.6 steps of 5 above the minimum 0, which snaps to 5 steps, 25.
            Assert.Equal(25.0, DRAVOLIOSliderRangePolicy.NormalizeValue(23.0, 0.0, 100.0, 5.0), 6)
            ' 95 lies halfway between steps 90 and 100; the expected 95 is the maximum, so the
            ' result stays in range even off the step grid.
            Assert.Equal(95.0, DRAVOLIOSliderRangePolicy.NormalizeValue(95.0, 0.0, 95.0, 10.0), 6)
            ' NaN falls back to the minimum, 10.
            Assert.Equal(10.0, DRAVOLIOSliderRangePolicy.NormalizeValue(Double.NaN, 10.0, 20.0, 1.0), 6)
        End Sub

        <Fact>
        Public Sub ListViewDetailsListAndTilesShareTheLinearVirtualizer()
            ' Details and Tiles may use the shared linear controller; LargeIcon may not.
            Assert.True(DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(DRAVOLIOListViewMode.Details))
            Assert.True(DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(DRAVOLIOListViewMode.Tiles))
            Assert.False(DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(DRAVOLIOListViewMode.LargeIcon))
        End Sub

        <Fact>
        Public Sub DownInAListViewWithNothingSelectedSelectsTheFirstItem()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    ' No item is selected after AddListView, so the first Down has no current item
                    ' to move from.
                    Dim list = window.Controls.AddListView({"Alpha", "Beta", "Gamma"})
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(list))
                    window.RefreshNow()
                    window.Controls.Focus(list)

                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Down))
                    ' Down with nothing selected selects index 0, "Alpha", rather than index 1.
                    Assert.Equal(0, list.SelectedIndex)
                End Sub)
        End Sub

        <Fact>
        Public Sub TimelineKeepsWarningStateAndDrawsUnknownStatesAsNormal()
            Assert.Equal(DRAVOLIOTimelineItemState.Warning, DRAVOLIOTimelineVisualPolicy.NormalizeState(DRAVOLIOTimelineItemState.Warning))
            ' 99 is not a defined state; it is expected to be treated as Normal.
            Assert.Equal(DRAVOLIOTimelineItemState.Normal, DRAVOLIOTimelineVisualPolicy.NormalizeState(CType(99, DRAVOLIOTimelineItemState)))
        End Sub

        <Fact>
        Public Sub TimelineKeepsTheSelectedItemWhenAnEarlierOneIsRemoved()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim timeline = window.Controls.AddTimeline("Release")
                    timeline.AddItem("Build").AddItem("Test").AddItem("Ship").AddItem("Announce")
                    ' Index 2 is "Ship"; the handler is added after this, so only the removal's
                    ' change is counted.
                    timeline.SelectedIndex = 2
                    Dim raised As Integer = 0
                    AddHandler timeline.SelectedIndexChanged, Sub(sender, e) raised += 1

                    ' Removing "Build" shifts the later items down one, so "Ship" moves from index
                    ' 2 to 1 and the selection must follow it, raising SelectedIndexChanged once.
                    timeline.RemoveItemAt(0)
                    Assert.Equal("Ship", timeline.GetItemTitle(timeline.SelectedIndex))
                    Assert.Equal(1, raised)
                End Sub)
        End Sub

        ''' <summary>
        ''' Raises a mouse or key event on the window's surface control, as WinForms does when the
        ''' host receives one, then lets the float transitions run.
        ''' </summary>
        Private Shared Sub Send(window As DRAVOLIOApplicationWindow, eventName As String, args As EventArgs)
            ' Single throws unless the owner form holds exactly one SKGLControl, so a window with
            ' no host or with two fails here.
            Dim host = window.OwnerForm.Controls.OfType(Of SkiaSharp.Views.Desktop.SKGLControl)().Single()
            ' The protected Control method named by eventName is found by name and by the exact
            ' argument type, so a KeyEventArgs reaches OnKeyDown(KeyEventArgs) and a
            ' MouseEventArgs the mouse handler, as WinForms would call them.
            GetType(Control).GetMethod(eventName, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {args.GetType()}, Nothing).Invoke(host, {args})
            ' Each event is followed by 300 ms of message pumping by wall clock; the host control
            ' spaces its paints at least 16 ms apart, so at most about 18 frames run in that time.
            Dim until = Date.UtcNow.AddMilliseconds(300)
            ConsumerAppTests.PumpUntil(Function() Date.UtcNow >= until)
        End Sub

        Private Shared Sub Click(window As DRAVOLIOApplicationWindow, x As Single, y As Single)
            ' Logical coordinates are scaled by window.Dpi and rounded to device pixels: at a Dpi
            ' of 2, logical (10.4, 20) becomes pixel (21, 40).
            Dim at As New MouseEventArgs(MouseButtons.Left, 1, CInt(x * window.Dpi), CInt(y * window.Dpi), 0)
            ' Down and up at the same point make one left click, each followed by its own 300 ms
            ' pump.
            Send(window, "OnMouseDown", at)
            Send(window, "OnMouseUp", at)
        End Sub

        ''' <summary>
        ''' Repaints the window and returns the frame it drew.
        ''' </summary>
        Private Shared Function PaintedFrame(window As DRAVOLIOApplicationWindow) As SKBitmap
            Dim frame As SKBitmap = Nothing
            Dim host = window.OwnerForm.Controls.OfType(Of SkiaSharp.Views.Desktop.SKGLControl)().Single()
            ' Each paint while the handler is attached replaces frame with a bitmap copied from a
            ' snapshot of the surface just drawn.
            Dim grab As EventHandler(Of SkiaSharp.Views.Desktop.SKPaintGLSurfaceEventArgs) = Sub(sender, e) frame = SKBitmap.FromImage(e.Surface.Snapshot())
            AddHandler host.PaintSurface, grab
            window.RefreshNow()
            ' A False result from PumpUntil fails the test here, before a Nothing frame could be
            ' returned.
            Assert.True(ConsumerAppTests.PumpUntil(Function() frame IsNot Nothing))
            ' Removed so later paints no longer snapshot and overwrite the returned frame.
            RemoveHandler host.PaintSurface, grab
            Return frame
        End Function

        <Fact>
        Public Sub DayPickedInTheCalendarClosesThePopup()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    ' 10 May 2024 is a Friday, so the initial date sits in the week that starts on
                    ' Sunday 5 May.
                    Dim picker = window.Controls.AddDatePicker(New Date(2024, 5, 10))
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(picker))
                    window.RefreshNow()

                    ' The calendar opens under the picker, its week of 5 to 11 May about 150 px below
                    ' it, with Wednesday in the middle column.
                    Click(window, picker.BoundsLogical.MidX, picker.BoundsLogical.MidY)
                    ' The first click opened the calendar; this one picks Wednesday 8 May, and the
                    ' pick also closes the popup, which the Right key below checks.
                    Click(window, picker.BoundsLogical.MidX, picker.BoundsLogical.Bottom + 150)
                    Assert.Equal(New Date?(New Date(2024, 5, 8)), picker.SelectedDate)

                    ' With the calendar gone, the next key reaches the picker rather than the calendar.
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Right))
                    ' Right moves the date one day, from 8 to 9 May.
                    Assert.Equal(New Date?(New Date(2024, 5, 9)), picker.SelectedDate)
                End Sub)
        End Sub

        <Fact>
        Public Sub ReturnOnABreadcrumbActivatesItsSelectedCrumb()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim crumbs = window.Controls.AddBreadcrumb({"Home", "Docs", "File"})
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(crumbs))
                    window.RefreshNow()
                    Dim raised As Integer = 0
                    AddHandler crumbs.SelectedIndexChanged, Sub(sender, e) raised += 1

                    ' Pointing at the first crumb and clicking selects it and gives the breadcrumb the keys.
                    Dim x = crumbs.BoundsLogical.Left + 24, y = crumbs.BoundsLogical.MidY
                    ' The move comes first so the pointer is already over the first crumb, 24
                    ' logical units in from its left edge, when the button goes down.
                    Send(window, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, CInt(x * window.Dpi), CInt(y * window.Dpi), 0))
                    Click(window, x, y)
                    Assert.Equal(0, crumbs.SelectedIndex)
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Return))
                    ' Return must raise SelectedIndexChanged even though index 0 is already
                    ' selected; the expected 2 covers that and the click's selection.
                    Assert.Equal(2, raised)
                End Sub)
        End Sub

        <Fact>
        Public Sub PickerPopupClosedWithEscapeOpensOnTheNextClick()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim datePicker = window.Controls.AddDatePicker(New Date(2024, 5, 10))
                    Dim timePicker = window.Controls.AddTimePicker(New TimeSpan(9, 30, 0))
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(datePicker).FullWidth(timePicker))
                    window.RefreshNow()

                    ' Escape closes the popup; the next click on the picker opens it again.
                    Dim reopen = Sub(picker As DRAVOLIOControlBase)
                                     Click(window, picker.BoundsLogical.MidX, picker.BoundsLogical.MidY)
                                     Send(window, "OnKeyDown", New KeyEventArgs(Keys.Escape))
                                     Click(window, picker.BoundsLogical.MidX, picker.BoundsLogical.MidY)
                                 End Sub

                    ' The calendar takes a click on Wednesday 8 May, the clock one on its hour's plus,
                    ' then Return.
                    reopen(datePicker)
                    ' The popup reopened by reopen stays open, so this click lands on Wednesday 8
                    ' May as in the earlier calendar test.
                    Click(window, datePicker.BoundsLogical.MidX, datePicker.BoundsLogical.Bottom + 150)
                    reopen(timePicker)
                    ' A quarter of the field's width in and 128 below its bottom is the hour's
                    ' plus, taking 9:30 to 10:30 before Enter commits it.
                    Click(window, timePicker.BoundsLogical.Left + timePicker.BoundsLogical.Width / 4, timePicker.BoundsLogical.Bottom + 128)
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                    Assert.Equal(New Date?(New Date(2024, 5, 8)), datePicker.SelectedDate)
                    Assert.Equal(New TimeSpan?(New TimeSpan(10, 30, 0)), timePicker.SelectedTime)
                End Sub)
        End Sub

        <Fact>
        Public Sub PickerPopupClosedByAClickOutsideLeavesTheFieldDrawnAsBefore()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim datePicker = window.Controls.AddDatePicker(New Date(2024, 5, 10))
                    Dim timePicker = window.Controls.AddTimePicker(New TimeSpan(9, 30, 0))
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(datePicker).FullWidth(timePicker))
                    ' The pixels across a field's left edge, where a focused field draws its ring.
                    Dim edge = Function(picker As DRAVOLIOControlBase) As String
                                   ' Each call paints a fresh frame, so the edge is read as the
                                   ' window now stands.
                                   Dim frame = PaintedFrame(window)
                                   ' Five pixels, from 2 left to 2 right of the field's left edge
                                   ' at its vertical middle in device pixels; one joined string
                                   ' lets Assert.Equal compare all five exactly and show them on
                                   ' failure.
                                   Return String.Join(" ", From dx In Enumerable.Range(-2, 5)
                                                           Select frame.GetPixel(CInt(picker.BoundsLogical.Left * window.Dpi) + dx, CInt(picker.BoundsLogical.MidY * window.Dpi)))
                               End Function
                    Dim openThenClickOutside = Sub(picker As DRAVOLIOControlBase)
                                                   Click(window, picker.BoundsLogical.MidX, picker.BoundsLogical.MidY)
                                                   ' The second click lands 8 past the field's right
                                                   ' edge and 100 below its bottom, outside the field.
                                                   Click(window, picker.BoundsLogical.Right + 8, picker.BoundsLogical.Bottom + 100)
                                               End Sub
                    ' Both baselines are taken before any click, while neither field has focus.
                    Dim dateBefore = edge(datePicker)
                    Dim timeBefore = edge(timePicker)

                    ' Each picker keeps the keyboard focus until the other one takes it.
                    openThenClickOutside(datePicker)
                    openThenClickOutside(timePicker)
                    ' Focus is now on the time picker, so the date field must look exactly as it
                    ' did unfocused, with no ring left behind.
                    Assert.Equal(dateBefore, edge(datePicker))
                    openThenClickOutside(datePicker)
                    ' The date picker has focus again, so the time field must now match its own
                    ' unfocused baseline.
                    Assert.Equal(timeBefore, edge(timePicker))
                End Sub)
        End Sub

        <Fact>
        Public Sub SplitButtonAndGridHeaderMenusTakeArrowKeysAndReturn()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim ran As String = Nothing
                    ' "As CSV" is the first action and "As JSON" the second; each sets ran to its
                    ' own key.
                    Dim split = window.Controls.AddSplitButton("Export", Sub(b) b.WithAction("As CSV", "csv", Sub() ran = "csv").WithAction("As JSON", "json", Sub() ran = "json"))
                    Dim grid = window.Controls.AddDataGrid(Sub(g)
                                                               g.AddColumn("name", "Name")
                                                               g.AddRow("pear")
                                                           End Sub)
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(split).FullWidth(grid))
                    window.RefreshNow()

                    ' The chevron opens the split button's menu; a right click on the header opens
                    ' the column menu, whose first item sorts ascending.
                    Click(window, split.BoundsLogical.Right - 8, split.BoundsLogical.MidY)
                    ' The first Down highlights the first entry, so two Downs reach "As JSON"
                    ' before Enter runs it.
                    For Each key In {Keys.Down, Keys.Down, Keys.Enter}
                        Send(window, "OnKeyDown", New KeyEventArgs(key))
                    Next
                    ' Click sends only left clicks, so the right press is built by hand, 40 right
                    ' of and 16 below the grid's top-left corner, on the header row.
                    Dim header As New MouseEventArgs(MouseButtons.Right, 1, CInt((grid.BoundsLogical.Left + 40) * window.Dpi), CInt((grid.BoundsLogical.Top + 16) * window.Dpi), 0)
                    Send(window, "OnMouseDown", header)
                    Send(window, "OnMouseUp", header)
                    ' One Down highlights the column menu's first item, the ascending sort, which
                    ' Enter runs.
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Down))
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Enter))

                    Assert.Equal("json", ran)
                    ' Sorting on the only column records its key, "name".
                    Assert.Equal("name", grid.DataView.SortColumnKey)
                End Sub)
        End Sub

        <Fact>
        Public Sub OpenComboListTakesArrowKeysAndReturnPicksAndCloses()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    ' Alpha, index 0, starts selected.
                    Dim combo = window.Controls.AddComboBox({"Alpha", "Beta", "Gamma"}, 0)
                    Dim changes As Integer = 0
                    AddHandler combo.SelectionChanged, Sub(sender, e) changes += 1
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(combo))
                    window.RefreshNow()

                    Click(window, combo.BoundsLogical.MidX, combo.BoundsLogical.MidY)
                    ' In the open list the highlight goes Alpha, Beta, Gamma, then back to Beta
                    ' before Enter picks it.
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Down))
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Down))
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Up))
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Enter))

                    Assert.Equal("Beta", combo.SelectedText)
                    ' Only some change is required, not an exact count.
                    Assert.True(changes > 0)

                    ' Up moves only through an open list, so the list is closed.
                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Up))
                    Assert.Equal("Beta", combo.SelectedText)
                End Sub)
        End Sub

        <Fact>
        Public Sub DashboardGridShowsAWidgetSelectedBeforeItsFirstPaint()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim grid = window.Controls.AddDashboardGrid("Metrics")
                    For i = 1 To 20
                        ' Keys run w1 to w20 and titles Metric 1 to Metric 20.
                        grid.AddWidget("w" & i, "Metric " & i, i.ToString())
                    Next
                    ' Selected before the grid has ever been painted.
                    grid.SelectWidget("w15")
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(grid, DRAVOLIOSize.Compact))
                    ' A timed pump instead of RefreshNow lets the grid paint on its own before the
                    ' click.
                    Dim painted = Date.UtcNow.AddMilliseconds(300)
                    ConsumerAppTests.PumpUntil(Function() Date.UtcNow >= painted)

                    ' Three rows of three tiles about 110 high fit from about 66 below the top,
                    ' ending at the selected w15, so the first tile is w7.
                    Click(window, grid.BoundsLogical.Left + 150, grid.BoundsLogical.Top + 110)
                    ' In rows of three, w13 to w15 is the fifth row; the three rows ending there
                    ' are w7–w9, w10–w12 and w13–w15, and Top+110 falls in the first, which runs
                    ' from about 66 to 176.
                    Assert.Equal("w7", grid.SelectedWidgetKey)
                End Sub)
        End Sub

        <Fact>
        Public Sub ButtonAddedToADrawerTakesAClickOnceTheDrawerOpens()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim button = DRAVOLIOButton.Create("Apply")
                    Dim clicks As Integer = 0
                    AddHandler button.Click, Sub(sender, e) clicks += 1
                    Dim opened As Boolean = False
                    ' The rect is relative to the drawer's content, so the click below reads the
                    ' button's bounds only after the drawer has opened.
                    Dim drawer = window.Controls.CreateDrawer("Details", DRAVOLIODrawerSide.Right, Sub(d) d.Add(button, New SKRect(0, 0, 200, 40)))
                    AddHandler drawer.Opened, Sub(sender, e) opened = True
                    drawer.Open()
                    ' Waiting for Opened lets the drawer finish opening before its button is
                    ' clicked.
                    Assert.True(ConsumerAppTests.PumpUntil(Function() opened))

                    Click(window, button.BoundsLogical.MidX, button.BoundsLogical.MidY)
                    ' One down-and-up pair must give exactly one Click.
                    Assert.Equal(1, clicks)
                End Sub)
        End Sub

        <Fact>
        Public Sub CalloutOnAPageDrawsItsCardBehindTheText()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim callout = window.Controls.AddCallout("Saved", "Your changes are stored.")
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(callout))
                    Dim frame = PaintedFrame(window)

                    ' The card's lower edge is shaded darker than the page below it, away from the text.
                    Dim x = CInt((callout.BoundsLogical.Right - 40) * window.Dpi)
                    Dim card = frame.GetPixel(x, CInt((callout.BoundsLogical.Bottom - 6) * window.Dpi))
                    Dim below = frame.GetPixel(x, CInt((callout.BoundsLogical.Bottom + 20) * window.Dpi))
                    ' Red is a Byte; CInt makes this Integer subtraction, so a lighter card gives
                    ' a negative result that fails the check rather than overflowing Byte
                    ' arithmetic; page 240 over card 225 gives 15 and passes.
                    Assert.True(CInt(below.Red) - card.Red > 10)
                End Sub)
        End Sub

        <Fact>
        Public Sub SelectedTabShadesTheGapBesideIt()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim selected = window.Controls.AddTabControl(Sub(t) t.WithTab("Tab").WithTab("Tab"))
                    ' A second tab strip with no tab selected, index -1, is the unshaded
                    ' reference.
                    Dim none = window.Controls.AddTabControl(Sub(t) t.WithTab("Tab").WithTab("Tab").WithSelectedIndex(-1))
                    window.Controls.LayoutPage(Sub(page)
                                                   page.FullWidth(selected)
                                                   page.FullWidth(none)
                                               End Sub)
                    Dim frame = PaintedFrame(window)

                    ' Two equal tabs leave a gap in the middle; the selected first tab's shadow darkens it.
                    Dim x = CInt(selected.BoundsLogical.MidX * window.Dpi)
                    Dim shaded = frame.GetPixel(x, CInt(selected.BoundsLogical.MidY * window.Dpi))
                    Dim plain = frame.GetPixel(x, CInt(none.BoundsLogical.MidY * window.Dpi))
                    ' The gap beside the selected tab must be at least 3 darker in red than the
                    ' same spot with no selection.
                    Assert.True(CInt(plain.Red) - shaded.Red >= 3)
                End Sub)
        End Sub

        <Fact>
        Public Sub ChartLegendShowsAnItemSelectedBeforeItsFirstPaint()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim legend = window.Controls.AddChartLegend("Series")
                    For i = 1 To 20
                        ' Keys run k1 to k20.
                        legend.AddItem("k" & i, "Series " & i)
                    Next
                    legend.SelectItem("k15")
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(legend))
                    Dim painted = Date.UtcNow.AddMilliseconds(300)
                    ' The legend is never refreshed by hand; the pump lets it paint on its own
                    ' with k15 already selected.
                    ConsumerAppTests.PumpUntil(Function() Date.UtcNow >= painted)

                    ' Three rows about 49 high fit from about 66 below the top, ending at the
                    ' selected k15, so the first of them is k13.
                    Click(window, legend.BoundsLogical.MidX, legend.BoundsLogical.Top + 85)
                    ' Rows about 49 high from about 66: k13 at 66 to 115, k14 at 115 to 164, k15
                    ' at 164 to 213; Top+85 falls in k13's row.
                    Assert.Equal("k13", legend.SelectedItemKey)
                End Sub)
        End Sub

        <Fact>
        Public Sub ClickOnACommandPaletteRowRunsThatCommand()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim ran As String = Nothing
                    Dim palette = window.Controls.AddCommandPalette("Commands")
                    palette.AddCommand("file.open", "Open file", Sub() ran = "file.open")
                    palette.AddCommand("file.save", "Save file", Sub() ran = "file.save")
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(palette))
                    ' The rows are hit-tested where they were last painted.
                    Dim painted = Date.UtcNow.AddMilliseconds(300)
                    ConsumerAppTests.PumpUntil(Function() Date.UtcNow >= painted)

                    ' Rows 62 high start about 110 below the palette's top, in title order.
                    Click(window, palette.BoundsLogical.MidX, palette.BoundsLogical.Top + 200)
                    ' Sorted by title, "Open file" fills about 110 to 172 and "Save file" 172 to
                    ' 234, so Top+200 hits "Save file".
                    Assert.Equal("file.save", ran)
                End Sub)
        End Sub

        <Fact>
        Public Sub StepKeyOnANumberBeyondTheIntegerRangeStopsAtTheLargestInteger()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim box = window.Controls.AddNumericTextBox()
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(box))
                    window.RefreshNow()
                    ' 99,999,999,999 is far above Integer.MaxValue, 2,147,483,647, so the step
                    ' starts from a number no Integer holds.
                    box.Text = "99999999999"
                    window.Controls.Focus(box)

                    Send(window, "OnKeyDown", New KeyEventArgs(Keys.Up))
                    Assert.Equal(New Integer?(Integer.MaxValue), box.IntegerValue)
                End Sub)
        End Sub

        <Fact>
        Public Sub WheelOverACommandPaletteScrollsItsRows()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim ran As String = Nothing
                    Dim palette = window.Controls.AddCommandPalette("Commands")
                    For i = 1 To 12
                        ' id is declared inside the loop, so each action captures its own id
                        ' rather than the last one.
                        Dim id = "command." & i.ToString("00")
                        palette.AddCommand(id, "Command " & i.ToString("00"), Sub() ran = id)
                    Next
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(palette))
                    Dim painted = Date.UtcNow.AddMilliseconds(300)
                    ConsumerAppTests.PumpUntil(Function() Date.UtcNow >= painted)

                    ' One notch down moves the list by one row, so the top row is the second command.
                    Dim x = CInt(palette.BoundsLogical.MidX * window.Dpi)
                    ' Top+140 lies inside the first row, which runs from about 110 to 172.
                    Dim y = CInt((palette.BoundsLogical.Top + 140) * window.Dpi)
                    ' The move puts the pointer over the palette before the wheel event arrives.
                    Send(window, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, x, y, 0))
                    ' A delta of -120 is one notch toward the user, scrolling the rows down by
                    ' one.
                    Send(window, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, x, y, -120))
                    Click(window, palette.BoundsLogical.MidX, palette.BoundsLogical.Top + 140)
                    ' After the scroll the first visible row is command 02, so the same point now
                    ' runs it.
                    Assert.Equal("command.02", ran)
                End Sub)
        End Sub

        <Fact>
        Public Sub CommandPaletteShowsARowSelectedBeforeItsFirstPaint()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim ran As String = Nothing
                    Dim palette = window.Controls.AddCommandPalette("Commands")
                    For i = 1 To 20
                        Dim id = "command." & i.ToString("00")
                        palette.AddCommand(id, "Command " & i.ToString("00"), Sub() ran = id)
                    Next
                    For i = 1 To 14
                        ' Fourteen SelectNext steps from command 01 land on command 15, before the
                        ' palette is ever painted.
                        palette.SelectNext()
                    Next
                    window.Controls.LayoutPage(Sub(page) page.FullWidth(palette))
                    Dim painted = Date.UtcNow.AddMilliseconds(300)
                    ConsumerAppTests.PumpUntil(Function() Date.UtcNow >= painted)

                    ' Four rows fit, ending at the selected command 15, so the first row is command 12.
                    Click(window, palette.BoundsLogical.MidX, palette.BoundsLogical.Top + 140)
                    ' With commands 12 to 15 visible, Top+140, inside the first row, runs command
                    ' 12.
                    Assert.Equal("command.12", ran)
                End Sub)
        End Sub

        <Fact>
        Public Sub CommandPickedUnderMoreReachesItsHiddenMenusHandler()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim ran As String = Nothing
                    Dim bar = window.Controls.AddMenuBar()
                    For i = 1 To 12
                        Dim id = "command." & i
                        ' Each menu gets its own command handler; ids count 1 to 12 without
                        ' padding, while titles are padded to two digits.
                        bar.AddMenu("Menu" & i.ToString("00") & " Preferences", Sub(m) m.AddAction("Run", id), Sub(c) ran = c)
                    Next
                    Dim painted = Date.UtcNow.AddMilliseconds(300)
                    ConsumerAppTests.PumpUntil(Function() Date.UtcNow >= painted)

                    ' Six menus fit, and More follows them about 880 from the left; its first
                    ' entry is the seventh menu.
                    Click(window, 880, bar.BoundsLogical.MidY)
                    ' After the click on More, Down highlights its first entry, the seventh menu;
                    ' Right opens that menu, Down highlights Run and Enter runs it.
                    For Each key In {Keys.Down, Keys.Right, Keys.Down, Keys.Enter}
                        Send(window, "OnKeyDown", New KeyEventArgs(key))
                    Next
                    ' The command reaches the seventh menu's own handler even though that menu
                    ' sits under More.
                    Assert.Equal("command.7", ran)
                End Sub)
        End Sub

        <Fact>
        Public Sub RightToLeftMenuBarPutsTheFirstMenuAtTheRight()
            Dim culture = Threading.Thread.CurrentThread.CurrentUICulture
            ' ar-SA is a right-to-left culture, so the bar lays its menus out from the right.
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("ar-SA")
            Try
                ConsumerAppTests.WithWindow(
                    Sub(app, window)
                        Dim ran As String = Nothing
                        Dim bar = window.Controls.AddMenuBar(Sub(b) b.AddMenu("File", Sub(m) m.AddAction("Open", "file.open")).AddMenu("Edit", Sub(m) m.AddAction("Undo", "edit.undo")).OnCommand(Sub(c) ran = c))
                        Dim painted = Date.UtcNow.AddMilliseconds(300)
                        ConsumerAppTests.PumpUntil(Function() Date.UtcNow >= painted)

                        ' 24 in from the bar's right edge is where the first menu, File, is
                        ' expected.
                        Click(window, bar.BoundsLogical.Right - 24, bar.BoundsLogical.MidY)
                        Send(window, "OnKeyDown", New KeyEventArgs(Keys.Down))
                        Send(window, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                        Assert.Equal("file.open", ran)
                    End Sub)
            Finally
                ' Restoring the culture and resynchronising localization keeps right-to-left state
                ' from leaking into later tests, which share that state since tests run one at a
                ' time.
                Threading.Thread.CurrentThread.CurrentUICulture = culture
                Localization.DRAVOLIOLocalization.SynchronizeRuntimeEnvironmentWithCurrentThread("test", False)
            End Try
        End Sub

    End Class

End Namespace
