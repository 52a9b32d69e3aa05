Imports SkiaSharp
Imports Privarex.UI.Application
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout

Namespace Tests

    Public Class LayoutTests

        ''' <summary>
        ''' Arrange builds a layout context whose available rectangle starts at the origin and spans
        ''' width by height, uses the empty integration context, and passes the diagnostics bag
        ''' through unchanged. Some tests pass Nothing for the bag, so the engine is expected to
        ''' arrange without one.
        ''' </summary>
        Private Shared Function Arrange(root As DRAVOLIOLayoutNode, width As Single, height As Single, diagnostics As DRAVOLIOSizeLayoutDiagnosticBag) As DRAVOLIOLayoutPlan
            Dim context As New DRAVOLIOLayoutContext(New SKRect(0.0F, 0.0F, width, height), DRAVOLIOSizeLayoutIntegrationContext.Empty, diagnostics)
            Return New DRAVOLIOLayoutEngine().Arrange(root, context)
        End Function

        ''' <summary>
        ''' Worked case: a 400 by 300 page with a uniform inset of 16 places the stretched button
        ''' from x 16 to 400 − 16 = 384, with its top at 16. The height is only required to be
        ''' positive.
        ''' </summary>
        <Fact>
        Public Sub FullWidthPageItemFillsWidthMinusPadding()
            Dim button As DRAVOLIOButton = DRAVOLIOButton.Create("Run")
            Dim page As DRAVOLIOLayoutNode = DRAVOLIOLayoutBuilder.Page(
                {DRAVOLIOLayoutBuilder.Item(button, DRAVOLIOSize.Default, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutCrossAlignment.Stretch)},
                8.0F, New DRAVOLIOLayoutInset(16.0F), 0.0F)

            ' A fresh diagnostics bag is passed here, though nothing in this test reads it.
            Dim plan As DRAVOLIOLayoutPlan = Arrange(page, 400.0F, 300.0F, New DRAVOLIOSizeLayoutDiagnosticBag())

            Dim bounds As SKRect = plan.Slots(button).OuterBounds
            Assert.Equal(16.0F, bounds.Left, 3)
            Assert.Equal(384.0F, bounds.Right, 3)
            Assert.Equal(16.0F, bounds.Top, 3)
            Assert.True(bounds.Height > 0.0F)
        End Sub

        ''' <summary>
        ''' Two buttons with captions of very different lengths must come out the same width under
        ''' the equal-width mode. The gap b.Left − a.Right must be exactly 10. The left margin
        ''' a.Left must equal the right margin 800 − b.Right, which is what centring one row inside
        ''' the 800 wide rectangle means.
        ''' </summary>
        <Fact>
        Public Sub EqualWidthActionGroupIsCentredWithOneItemWidth()
            Dim first As DRAVOLIOButton = DRAVOLIOButton.Create("A")
            Dim second As DRAVOLIOButton = DRAVOLIOButton.Create("A much longer caption")
            Dim group As DRAVOLIOLayoutNode = DRAVOLIOLayoutBuilder.StackHorizontal(
                {DRAVOLIOLayoutBuilder.Item(first, DRAVOLIOSize.Default, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutCrossAlignment.Stretch),
                 DRAVOLIOLayoutBuilder.Item(second, DRAVOLIOSize.Default, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutCrossAlignment.Stretch)},
                10.0F, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutCrossAlignment.Center,
                DRAVOLIOLayoutGroupSizingMode.EqualWidth, DRAVOLIOLayoutMainAlignment.Center)

            Dim plan As DRAVOLIOLayoutPlan = Arrange(group, 800.0F, 100.0F, Nothing)

            Dim a As SKRect = plan.Slots(first).OuterBounds
            Dim b As SKRect = plan.Slots(second).OuterBounds
            ' The widths match even though the captions differ, so each item's width is taken from
            ' the shared group sizing and not from its own caption.
            Assert.Equal(a.Width, b.Width, 3)
            Assert.Equal(10.0F, b.Left - a.Right, 3)
            Assert.Equal(a.Left, 800.0F - b.Right, 3)
        End Sub

        ''' <summary>
        ''' A control with Visible set to False must get no entry in Slots. It must also not push
        ''' the next item down: the visible button starts at top 0 even though the hidden item comes
        ''' first in the section. Both items pass Nothing as their size, which the builder accepts.
        ''' </summary>
        <Fact>
        Public Sub HiddenControlTakesNoSpaceAndGetsNoSlot()
            Dim hidden As DRAVOLIOButton = DRAVOLIOButton.Create("Hidden")
            hidden.Visible = False
            Dim shown As DRAVOLIOButton = DRAVOLIOButton.Create("Shown")
            Dim stack As DRAVOLIOLayoutNode = DRAVOLIOLayoutBuilder.Section(
                {DRAVOLIOLayoutBuilder.Item(hidden, Nothing, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutCrossAlignment.Stretch),
                 DRAVOLIOLayoutBuilder.Item(shown, Nothing, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutCrossAlignment.Stretch)},
                12.0F, DRAVOLIOLayoutInset.Empty)

            Dim plan As DRAVOLIOLayoutPlan = Arrange(stack, 300.0F, 300.0F, Nothing)

            Assert.False(plan.Slots.ContainsKey(hidden))
            Assert.Equal(0.0F, plan.Slots(shown).OuterBounds.Top, 3)
        End Sub

        ''' <summary>
        ''' The same button is placed in two items of one section. Arranging must not throw, because
        ''' the test would fail if it did. Instead, the duplicate placement must show up as an error
        ''' in the bag passed in.
        ''' </summary>
        <Fact>
        Public Sub PlacingOneControlTwiceRecordsAnError()
            Dim button As DRAVOLIOButton = DRAVOLIOButton.Create("Twice")
            Dim diagnostics As New DRAVOLIOSizeLayoutDiagnosticBag()
            Dim stack As DRAVOLIOLayoutNode = DRAVOLIOLayoutBuilder.Section(
                {DRAVOLIOLayoutBuilder.Item(button, Nothing, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutCrossAlignment.Stretch),
                 DRAVOLIOLayoutBuilder.Item(button, Nothing, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutCrossAlignment.Stretch)},
                0.0F, DRAVOLIOLayoutInset.Empty)

            Arrange(stack, 300.0F, 300.0F, diagnostics)

            Assert.True(diagnostics.HasErrors)
        End Sub

        ''' <summary>
        ''' Both calls resolve a measured 100 by 32 against an unbounded constraint inside a 320 by
        ''' 200 context. Fill-width takes the context width of 320 and reports that it can grow.
        ''' Hug-content keeps the measured width of 100 and reports that it cannot grow. Only the
        ''' hug call passes the two trailing True flags.
        ''' </summary>
        <Fact>
        Public Sub SizeResolverAppliesFillWidthAndHugContent()
            Dim context As New DRAVOLIOSizeContext(New SKSize(320.0F, 200.0F), DRAVOLIOSizeProfile.Default, 1.0F, Nothing)
            Dim unbounded As New SKSize(Single.PositiveInfinity, Single.PositiveInfinity)

            Dim fill As DRAVOLIOSizeResult = DRAVOLIOSizeResolver.FromMeasured(New SKSize(100.0F, 32.0F), New SKSize(40.0F, 24.0F), unbounded, DRAVOLIOSize.FillWidth, context)
            Dim hug As DRAVOLIOSizeResult = DRAVOLIOSizeResolver.FromMeasured(New SKSize(100.0F, 32.0F), New SKSize(40.0F, 24.0F), unbounded, DRAVOLIOSize.HugContent, context, True, True)

            Assert.Equal(320.0F, fill.DesiredSize.Width, 3)
            Assert.True(fill.CanGrowWidth)
            Assert.Equal(100.0F, hug.DesiredSize.Width, 3)
            Assert.False(hug.CanGrowWidth)
        End Sub

        ''' <summary>
        ''' The measured 10 by 10 is smaller than the 80 by 28 passed after it, in a 120 by 80
        ''' compact context at scale 1.25. Whatever minimum the resolver derives, the desired size
        ''' must not fall below it on either axis. The hit overflow must also extend at least as far
        ''' left as the visual overflow.
        ''' </summary>
        <Fact>
        Public Sub DesiredSizeIsClampedToMinimumAndHitCoversVisualOverflow()
            Dim context As New DRAVOLIOSizeContext(New SKSize(120.0F, 80.0F), DRAVOLIOSizeProfile.Compact, 1.25F, Nothing)
            Dim result As DRAVOLIOSizeResult = DRAVOLIOSizeResolver.FromMeasured(New SKSize(10.0F, 10.0F), New SKSize(80.0F, 28.0F), New SKSize(160.0F, 60.0F), DRAVOLIOSize.Compact, context, False, False, New DRAVOLIOLayoutInset(4.0F), New DRAVOLIOLayoutInset(6.0F), New DRAVOLIOLayoutInset(1.0F))

            Assert.True(result.DesiredSize.Width >= result.MinSize.Width)
            Assert.True(result.DesiredSize.Height >= result.MinSize.Height)
            Assert.True(result.HitOverflowInset.Left >= result.VisualOverflowInset.Left)
        End Sub

        ''' <summary>
        ''' The mode thresholds are checked only through sample sizes: 360 by 260 resolves to Full,
        ''' 240 by 170 to Compact, and 64 by 40 to Collapsed.
        ''' </summary>
        <Fact>
        Public Sub ResponsiveModeFollowsThresholdsAndTinyBoundsCollapse()
            Assert.Equal(DRAVOLIOResponsiveLayoutMode.Full, DRAVOLIOResponsiveLayoutResolver.ResolveMode(New SKSize(360.0F, 260.0F), Nothing))
            Assert.Equal(DRAVOLIOResponsiveLayoutMode.Compact, DRAVOLIOResponsiveLayoutResolver.ResolveMode(New SKSize(240.0F, 170.0F), Nothing))
            Assert.Equal(DRAVOLIOResponsiveLayoutMode.Collapsed, DRAVOLIOResponsiveLayoutResolver.ResolveMode(New SKSize(64.0F, 40.0F), Nothing))

            ' A 720 by 520 rectangle at scale 2 must yield an available size of 720 / 2 = 360 by
            ' 520 / 2 = 260 in DIP, which is the same size that resolves to Full above.
            Dim profile As DRAVOLIOResponsiveLayoutProfile = DRAVOLIOResponsiveLayoutResolver.FromIntegration(
                DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, DRAVOLIOSizeProfile.Default, 2.0F), New SKRect(0.0F, 0.0F, 720.0F, 520.0F), DRAVOLIOSize.Default, Nothing)
            Assert.Equal(360.0F, profile.AvailableSizeDip.Width, 3)
            Assert.Equal(260.0F, profile.AvailableSizeDip.Height, 3)
        End Sub

        ''' <summary>
        ''' Worked case: the fixed entry keeps its 100. The two gaps of 10 take 20, which leaves 520
        ''' − 100 − 20 = 400 for the two growable entries. Their weights of 1 and 3 split that 400
        ''' into 100 and 300.
        ''' </summary>
        <Fact>
        Public Sub AxisAllocatorSharesSpareLengthByWeightAndShrinksOnOverflow()
            Dim fits As New List(Of DRAVOLIOLayoutAxisAllocation(Of String)) From {
                New DRAVOLIOLayoutAxisAllocation(Of String)("fixed", 100.0F, 50.0F, 0.0F, 0.0F, False, 1.0F),
                New DRAVOLIOLayoutAxisAllocation(Of String)("one", 0.0F, 0.0F, 0.0F, 0.0F, True, 1.0F),
                New DRAVOLIOLayoutAxisAllocation(Of String)("three", 0.0F, 0.0F, 0.0F, 0.0F, True, 3.0F)}
            Dim sharedOut As List(Of DRAVOLIOLayoutAxisAllocation(Of String)) = DRAVOLIOLayoutAxisAllocator.Allocate(fits, 520.0F, 10.0F)
            Assert.Equal(100.0F, sharedOut(0).AssignedPrimary, 3)
            Assert.Equal(100.0F, sharedOut(1).AssignedPrimary, 3)
            Assert.Equal(300.0F, sharedOut(2).AssignedPrimary, 3)

            Dim tight As New List(Of DRAVOLIOLayoutAxisAllocation(Of String)) From {
                New DRAVOLIOLayoutAxisAllocation(Of String)("a", 100.0F, 50.0F, 0.0F, 0.0F, False, 1.0F),
                New DRAVOLIOLayoutAxisAllocation(Of String)("b", 100.0F, 50.0F, 0.0F, 0.0F, False, 1.0F)}
            ' Two fixed entries of 100 overflow 150 by 50 when no spacing is given. Each shrinks
            ' evenly to 75, which stays above the 50 passed as each entry's third argument.
            Dim shrunk As List(Of DRAVOLIOLayoutAxisAllocation(Of String)) = DRAVOLIOLayoutAxisAllocator.Allocate(tight, 150.0F, 0.0F)
            Assert.Equal(75.0F, shrunk(0).AssignedPrimary, 3)
            Assert.Equal(75.0F, shrunk(1).AssignedPrimary, 3)
        End Sub

        ''' <summary>
        ''' Two full-width buttons are laid out on a real window, and LayoutPage must report
        ''' success. A finished layout must then stop producing frames.
        ''' </summary>
        <Fact>
        Public Sub LaidOutPageLeavesTheWindowIdleOnceDrawn()
            ConsumerAppTests.WithWindow(
                Sub(app, window)
                    Dim first = window.Controls.AddButton("First", Nothing)
                    Dim second = window.Controls.AddButton("Second", Nothing)
                    Assert.True(window.Controls.LayoutPage(Sub(page) page.FullWidth(first).FullWidth(second)))
                    Dim forms = System.Windows.Forms.Application.OpenForms
                    Dim paints As Integer = 0
                    ' The window under test is taken to be the last entry in OpenForms, and its
                    ' first child control is the surface whose Paint events are counted.
                    AddHandler forms(forms.Count - 1).Controls(0).Paint, Sub(sender, e) paints += 1
                    ' The first 400 ms end the first frames; the next 400 ms must draw nothing.
                    Dim watch = Stopwatch.StartNew()
                    ConsumerAppTests.PumpUntil(Function() watch.ElapsedMilliseconds > 400)
                    ' Resetting the counter discards paints from the settling period, so only
                    ' paints after the 400 ms mark are counted.
                    paints = 0
                    ConsumerAppTests.PumpUntil(Function() watch.ElapsedMilliseconds > 800)
                    Assert.Equal(0, paints)
                End Sub)
        End Sub

        ''' <summary>
        ''' The height at width 600 for a short sentence serves as the one-line height. Twenty
        ''' repetitions of a sentence at width 300 need more room than that. The result must still
        ''' be exactly twice the one-line height, so the description never takes more than two body
        ''' lines.
        ''' </summary>
        <Fact>
        Public Sub SelectionPanelDescriptionTakesTheBodyLinesItWrapsToAtMostTwo()
            Dim oneLine As Single = DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelDescriptionHeight(600.0F, True, "Pick one.")
            Dim longText As String = String.Join(" ", Enumerable.Repeat("Pick the items to keep.", 20))
            Assert.Equal(2.0F * oneLine, DRAVOLIOApplicationPanelShellLayoutPolicy.SelectionPanelDescriptionHeight(300.0F, True, longText), 3)
        End Sub

    End Class

End Namespace
