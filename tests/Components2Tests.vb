Imports Privarex.UI.Components
Imports Privarex.UI.Theming

Namespace Tests

    Public Class Components2Tests

        <Fact>
        Public Sub ToggleSwitchFlipsAndRaisesCheckedChangedOnlyWhileEnabled()
            Dim toggle As DRAVOLIOToggleSwitch = DRAVOLIOToggleSwitch.Create("Wi-Fi", False)
            Dim raised As Integer = 0
            AddHandler toggle.CheckedChanged, Sub(sender, e) raised += 1

            toggle.Toggle()
            Assert.True(toggle.Checked)
            Assert.Equal(1, raised)

            toggle.Enabled = False
            toggle.Toggle()
            Assert.True(toggle.Checked)
            Assert.Equal(1, raised)
        End Sub

        <Fact>
        Public Sub MessageBoxResultComesFromExplicitResultThenButtonTextThenDefault()
            Dim preset As MessageBoxRequest = MessageBoxRequestBuilder.Create(MessageBoxKind.Warning).WithButtonsYesNoCancel().Build()
            Assert.Equal(MessageBoxResult.No, MessageBoxResultResolver.Resolve(preset, preset.Buttons(1), 1))
            Assert.Equal(MessageBoxResult.Cancel, MessageBoxResultResolver.Resolve(preset, preset.Buttons(2), 2))

            Dim later As New DRAVOLIOButtonSpec("Later", DRAVOLIOButtonPersonality.Tal, DRAVOLIOButtonIntent.Subtle)
            Dim custom As MessageBoxRequest = MessageBoxRequestBuilder.Create(MessageBoxKind.Information).
                WithButtonsAndResults({later, later}, {MessageBoxResult.None, MessageBoxResult.Retry}).Build()
            Assert.Equal(MessageBoxResult.Retry, MessageBoxResultResolver.Resolve(custom, later, 1))
            Assert.Equal(MessageBoxResult.OK, MessageBoxResultResolver.Resolve(custom, later, 0))
            Assert.Equal(MessageBoxResult.None, MessageBoxResultResolver.Resolve(Nothing, later, 3))
        End Sub

        <Fact>
        Public Sub TopBarRunsOnlyStandardWindowCommandIds()
            Assert.Equal(DRAVOLIOTopBarWindowCommand.CloseWindow,
                         DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand("  WINDOW.CLOSE "))
            Assert.Equal(DRAVOLIOTopBarWindowCommand.ToggleMaximizeRestore,
                         DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand(DRAVOLIOTopBar.WindowCommandIds.ToggleMaximizeRestore))
            Assert.False(DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand("file.open").HasValue)
            Assert.False(DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand(Nothing).HasValue)
        End Sub

        <Fact>
        Public Sub PaginationKeysFollowReadingDirectionAndClampToLastPage()
            Assert.Equal(4, DRAVOLIOPaginationNavigationPolicy.ResolveKeyboardPage(Keys.Left, 3, 12, True))
            Assert.Equal(2, DRAVOLIOPaginationNavigationPolicy.ResolveKeyboardPage(Keys.Left, 3, 12, False))
            Assert.Equal(12, DRAVOLIOPaginationNavigationPolicy.ResolveKeyboardPage(Keys.PageDown, 5, 12, False))
        End Sub

        <Fact>
        Public Sub SliderValueSnapsToStepsFromMinimumAndStaysInRange()
            Assert.Equal(25.0, DRAVOLIOSliderRangePolicy.NormalizeValue(23.0, 0.0, 100.0, 5.0), 6)
            Assert.Equal(95.0, DRAVOLIOSliderRangePolicy.NormalizeValue(95.0, 0.0, 95.0, 10.0), 6)
            Assert.Equal(10.0, DRAVOLIOSliderRangePolicy.NormalizeValue(Double.NaN, 10.0, 20.0, 1.0), 6)
        End Sub

        <Fact>
        Public Sub ListViewDetailsListAndTilesShareTheLinearVirtualizer()
            Assert.True(DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(DRAVOLIOListViewMode.Details))
            Assert.True(DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(DRAVOLIOListViewMode.Tiles))
            Assert.False(DRAVOLIOListViewVirtualizationCoordinator.SupportsSharedLinearController(DRAVOLIOListViewMode.LargeIcon))
        End Sub

        <Fact>
        Public Sub TimelineKeepsWarningStateAndDrawsUnknownStatesAsNormal()
            Assert.Equal(DRAVOLIOTimelineItemState.Warning, DRAVOLIOTimelineVisualPolicy.NormalizeState(DRAVOLIOTimelineItemState.Warning))
            Assert.Equal(DRAVOLIOTimelineItemState.Normal, DRAVOLIOTimelineVisualPolicy.NormalizeState(CType(99, DRAVOLIOTimelineItemState)))
        End Sub

    End Class

End Namespace
