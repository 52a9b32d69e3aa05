' Turns a responsive layout profile into a fixed set of pixel sizes, visibility flags and count
' limits for a filter builder. Create is the only caller of the private constructor. It derives
' chrome, gap and content scales from the profile and picks flags and limits from the layout mode
' and the available width in DIPs. The constructor then clamps each value again. When the profile
' is Nothing, both resolve a fallback profile from empty sizes, the default size and the shared
' Thresholds, and no property changes after construction.
Option Strict On
Option Explicit On
Option Infer Off

Imports Privarex.UI.Layout

Namespace Components

    Friend NotInheritable Class DRAVOLIOFilterBuilderLayoutPlan

        ''' <summary>
        ''' Within this class these values are only used to resolve the fallback profile; the width
        ''' cut-offs that Create compares against are written inline instead.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            640.0F,
            320.0F,
            500.0F,
            260.0F,
            340.0F,
            200.0F,
            230.0F,
            140.0F)

        ''' <summary>
        ''' Sanitizes every input, so NaN, infinite or negative measurements still give drawable
        ''' values. Sizes fall to zero, the row height to at least 24, the DPI to at least 0.64, and
        ''' counts to their allowed ranges.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingPx As Single,
                        headerHeightPx As Single,
                        rowHeightPx As Single,
                        rowGapPx As Single,
                        footerHeightPx As Single,
                        actionButtonWidthPx As Single,
                        actionButtonHeightPx As Single,
                        actionButtonGapPx As Single,
                        rowRadiusPx As Single,
                        rowInsetPx As Single,
                        toggleWidthPx As Single,
                        stepWidthPx As Single,
                        chipGapPx As Single,
                        maxVisibleRows As Integer,
                        showHeader As Boolean,
                        showTitle As Boolean,
                        showFooter As Boolean,
                        showClearAction As Boolean,
                        showRemoveAction As Boolean,
                        showToggleText As Boolean,
                        maxConditionChips As Integer)
            Dim nextProfile As DRAVOLIOResponsiveLayoutProfile = If(profile,
                                                              DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                                                                  DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                  SkiaSharp.SKSize.Empty,
                                                                  DRAVOLIOSize.Default,
                                                                  Thresholds))
            Me.ResponsiveProfile = nextProfile
            Me.Mode = nextProfile.Mode
            ' A non-positive or non-finite DpiScale becomes 1.0 before the 0.64 floor applies: 0.5
            ' ends as 0.64, while -2 ends as 1.0.
            Me.Dpi = Math.Max(0.64F, PositiveOrDefault(nextProfile.DpiScale, 1.0F))
            Me.PaddingPx = PositiveOrZero(paddingPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            ' A zero, NaN or too small row height becomes 24, so rows never collapse; 20 also
            ' becomes 24.
            Me.RowHeightPx = Math.Max(24.0F, PositiveOrDefault(rowHeightPx, 24.0F))
            Me.RowGapPx = PositiveOrZero(rowGapPx)
            Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
            Me.ActionButtonWidthPx = PositiveOrZero(actionButtonWidthPx)
            Me.ActionButtonHeightPx = PositiveOrZero(actionButtonHeightPx)
            Me.ActionButtonGapPx = PositiveOrZero(actionButtonGapPx)
            Me.RowRadiusPx = PositiveOrZero(rowRadiusPx)
            Me.RowInsetPx = PositiveOrZero(rowInsetPx)
            Me.ToggleWidthPx = PositiveOrZero(toggleWidthPx)
            Me.StepWidthPx = PositiveOrZero(stepWidthPx)
            Me.ChipGapPx = PositiveOrZero(chipGapPx)
            Me.MaxVisibleRows = Math.Max(1, maxVisibleRows)
            Me.ShowHeader = showHeader
            Me.ShowTitle = showTitle
            Me.ShowFooter = showFooter
            Me.ShowClearAction = showClearAction
            Me.ShowRemoveAction = showRemoveAction
            Me.ShowToggleText = showToggleText
            ' Clamped to 1..3, so 0 becomes 1 and 5 becomes 3; 3 is also the largest value Create
            ' produces.
            Me.MaxConditionChips = Math.Max(1, Math.Min(3, maxConditionChips))
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property ActionButtonWidthPx As Single
        Friend ReadOnly Property ActionButtonHeightPx As Single
        Friend ReadOnly Property ActionButtonGapPx As Single
        Friend ReadOnly Property RowRadiusPx As Single
        Friend ReadOnly Property RowInsetPx As Single
        Friend ReadOnly Property ToggleWidthPx As Single
        Friend ReadOnly Property StepWidthPx As Single
        Friend ReadOnly Property ChipGapPx As Single
        Friend ReadOnly Property MaxVisibleRows As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowTitle As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowClearAction As Boolean
        Friend ReadOnly Property ShowRemoveAction As Boolean
        Friend ReadOnly Property ShowToggleText As Boolean
        Friend ReadOnly Property MaxConditionChips As Integer

        ''' <summary>
        ''' Sizes are base DIP values times one of three scales, while flags and limits come from
        ''' the mode alone or from the mode together with inline width cut-offs.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOFilterBuilderLayoutPlan
            Dim nextProfile As DRAVOLIOResponsiveLayoutProfile = If(profile,
                                                              DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                                                                  DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                  SkiaSharp.SKSize.Empty,
                                                                  DRAVOLIOSize.Default,
                                                                  Thresholds))
            Dim dpiScale As Single = Math.Max(0.64F, nextProfile.DpiScale)
            ' The DPI scale times the profile's factor is floored at 0.64 again. DpiScale 1.5 with
            ' ChromeScale 1.0 gives 1.5 and a 51 px header, while DpiScale 0.5 gives 0.64 and a
            ' 21.76 px header.
            Dim chromeScale As Single = Math.Max(0.64F, dpiScale * nextProfile.ChromeScale)
            Dim gapScale As Single = Math.Max(0.64F, dpiScale * nextProfile.GapScale)
            Dim contentScale As Single = Math.Max(0.64F, dpiScale * nextProfile.ContentScale)
            ' Collapsed zeroes the header height, hides the header, the remove action and toggle
            ' text, and limits chips to one.
            Dim isCollapsed As Boolean = nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
            ' Any mode at 360 DIPs or wider sets the title flag, so a Compact plan 400 wide still
            ' gets it.
            Dim showTitle As Boolean = nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                       nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
                                       nextProfile.AvailableSizeDip.Width >= 360.0F
            Dim showFooter As Boolean = nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                        nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            ' Needs Full mode or at least 460 DIPs; unlike remove, it ignores Minimal and
            ' Collapsed.
            Dim showClearAction As Boolean = nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                             nextProfile.AvailableSizeDip.Width >= 460.0F
            ' All three must hold: a Compact plan 320 wide hides remove, at 330 it shows.
            Dim showRemoveAction As Boolean = nextProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                                              Not isCollapsed AndAlso
                                              nextProfile.AvailableSizeDip.Width >= 330.0F
            ' Checked in order: Collapsed or Minimal gives 1, under 300 DIPs gives 1, Compact or
            ' under 420 gives 2, otherwise 3. Dense at 400 gives 2, Full at 500 gives 3, Compact
            ' at 600 still gives 2.
            Dim maxConditionChips As Integer = If(
                isCollapsed OrElse nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal,
                1,
                If(nextProfile.AvailableSizeDip.Width < 300.0F,
                   1,
                   If(nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact OrElse
                      nextProfile.AvailableSizeDip.Width < 420.0F,
                      2,
                      3)))
            ' Every mode other than Full, Dense and Compact, including Minimal and Collapsed, gets
            ' 3 rows.
            Dim maxVisibleRows As Integer = If(
                nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense,
                5,
                If(nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact,
                   4,
                   3))

            ' Positional arguments must follow the constructor's parameter order. The header and
            ' footer heights are 0 exactly when their flags hide those sections.
            Return New DRAVOLIOFilterBuilderLayoutPlan(
                nextProfile,
                16.0F * gapScale,
                If(isCollapsed, 0.0F, 34.0F * chromeScale),
                38.0F * contentScale,
                6.0F * gapScale,
                If(nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                   nextProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense,
                   28.0F * chromeScale,
                   0.0F),
                68.0F * chromeScale,
                28.0F * chromeScale,
                8.0F * gapScale,
                14.0F * chromeScale,
                10.0F * gapScale,
                44.0F * chromeScale,
                28.0F * chromeScale,
                6.0F * gapScale,
                maxVisibleRows,
                Not isCollapsed,
                showTitle,
                showFooter,
                showClearAction,
                showRemoveAction,
                nextProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                Not isCollapsed,
                maxConditionChips)
        End Function

        ''' <summary>
        ''' Any non-positive or non-finite value takes the fallback, for values where zero is
        ''' meaningless.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return fallback
            End If
            Return value
        End Function

        ''' <summary>
        ''' Negative and non-finite values become 0, while 0 itself passes through unchanged.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If
            Return value
        End Function

    End Class

End Namespace
