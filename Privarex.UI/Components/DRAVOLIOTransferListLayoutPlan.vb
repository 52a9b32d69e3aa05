' Derives every pixel measurement of the transfer list from one responsive layout profile and
' stores the results in an immutable plan. Create turns the profile mode into a layout kind,
' visibility flags and a visible-row count. It then multiplies each base size by DPI times the
' matching chrome, gap or content scale factor and passes the values to the private constructor.
' The constructor sanitizes every number, so NaN, infinite or negative input never reaches a
' property. A null profile is replaced by one that the resolver builds from the shared Thresholds
' and empty sizes.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Layout

Namespace Components
    ''' <summary>
    ''' TransferList 的 layout 合同。所有几何都从同一个 Responsive profile 派生。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTransferListLayoutPlan
        ''' <summary>
        ''' Shared thresholds used by both Create and the constructor when they have to build a
        ''' fallback profile for a null input.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            760.0F,
            360.0F,
            620.0F,
            300.0F,
            430.0F,
            260.0F,
            240.0F,
            190.0F
        )

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, kind As DRAVOLIOTransferListLayoutKind,
                       contentInsetPx As Single, headerHeightPx As Single, headerGapPx As Single,
                       panelPaddingPx As Single, gapPx As Single, railWidthPx As Single,
                       railHeightPx As Single, panelRadiusPx As Single, rowHeightPx As Single,
                       rowGapPx As Single, searchHeightPx As Single, buttonHeightPx As Single,
                       buttonGapPx As Single, buttonRadiusPx As Single, maxVisibleRows As Integer,
                       showTitle As Boolean, showSearch As Boolean, showPanelCounts As Boolean)
            ' Applies the same null-profile fallback as Create, so a plan never holds a null
            ' profile.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile =
                If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            _ResponsiveProfile = resolvedProfile
            _Mode = resolvedProfile.Mode
            _Kind = kind
            ' A DPI that is zero, negative, NaN or infinite becomes 1.0. Any DPI is then raised to
            ' at least 0.64, so 0.5 is stored as 0.64.
            _Dpi = Math.Max(0.64F, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F))
            _ContentInsetPx = PositiveOrZero(contentInsetPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _HeaderGapPx = PositiveOrZero(headerGapPx)
            _PanelPaddingPx = PositiveOrZero(panelPaddingPx)
            _GapPx = PositiveOrZero(gapPx)
            _RailWidthPx = PositiveOrZero(railWidthPx)
            _RailHeightPx = PositiveOrZero(railHeightPx)
            _PanelRadiusPx = PositiveOrZero(panelRadiusPx)
            ' Row height falls back to 18 px when the input is not positive, and no row is ever
            ' shorter than 18 px; button height follows the same rule with 20 px.
            _RowHeightPx = Math.Max(18.0F, PositiveOrDefault(rowHeightPx, 18.0F))
            _RowGapPx = PositiveOrZero(rowGapPx)
            _SearchHeightPx = PositiveOrZero(searchHeightPx)
            _ButtonHeightPx = Math.Max(20.0F, PositiveOrDefault(buttonHeightPx, 20.0F))
            _ButtonGapPx = PositiveOrZero(buttonGapPx)
            _ButtonRadiusPx = PositiveOrZero(buttonRadiusPx)
            ' At least one row is always visible, so 0 or negative input becomes 1.
            _MaxVisibleRows = Math.Max(1, maxVisibleRows)
            _ShowTitle = showTitle
            _ShowSearch = showSearch
            _ShowPanelCounts = showPanelCounts
            ' Both Stacked and Minimal count as stacked; only TwoPane lays the panels side by
            ' side.
            _IsStacked = kind <> DRAVOLIOTransferListLayoutKind.TwoPane
        End Sub

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTransferListLayoutPlan
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile =
                If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim dpi As Single = resolvedProfile.DpiScale
            ' Each scale is DPI multiplied by one profile factor, floored at 0.64. For example,
            ' DPI 1.5 with ChromeScale 0.8 gives 1.2, while DPI 0.5 with factor 1.0 gives 0.5 and
            ' is raised to 0.64.
            Dim chromeScale As Single = Math.Max(0.64F, dpi * resolvedProfile.ChromeScale)
            Dim gapScale As Single = Math.Max(0.64F, dpi * resolvedProfile.GapScale)
            Dim contentScale As Single = Math.Max(0.64F, dpi * resolvedProfile.ContentScale)
            Dim kind As DRAVOLIOTransferListLayoutKind
            ' Full and Dense use two side-by-side panes, Compact stacks them, and every other mode
            ' uses the Minimal arrangement.
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full, DRAVOLIOResponsiveLayoutMode.Dense
                    kind = DRAVOLIOTransferListLayoutKind.TwoPane
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    kind = DRAVOLIOTransferListLayoutKind.Stacked
                Case Else
                    kind = DRAVOLIOTransferListLayoutKind.Minimal
            End Select

            ' The title is hidden only in Collapsed mode. Search is hidden in Minimal and
            ' Collapsed. Panel counts appear only in Full, Dense and Compact.
            Dim showTitle As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showSearch As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showPanelCounts As Boolean =
                resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
                resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact

            Dim maxVisibleRows As Integer
            ' Visible rows per mode: 8 in Full, 7 in Dense, 5 in Compact and 3 in every other
            ' mode.
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleRows = 8
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleRows = Math.Min(7, 8)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleRows = 5
                Case Else
                    maxVisibleRows = 3
            End Select

            ' Elements that are hidden get zero height, and the constructor preserves that zero.
            ' TwoPane gets a rail width and no rail height, and stacked kinds get the reverse.
            ' With a chrome scale of 1.2, the content inset is 16 × 1.2 = 19.2 px.
            Return New DRAVOLIOTransferListLayoutPlan(
                resolvedProfile, kind,
                contentInsetPx:=16.0F * chromeScale,
                headerHeightPx:=If(showTitle, 30.0F * chromeScale, 0.0F),
                headerGapPx:=If(showTitle, 12.0F * gapScale, 0.0F),
                panelPaddingPx:=12.0F * chromeScale,
                gapPx:=12.0F * gapScale,
                railWidthPx:=If(kind = DRAVOLIOTransferListLayoutKind.TwoPane, 72.0F * chromeScale, 0.0F),
                railHeightPx:=If(kind = DRAVOLIOTransferListLayoutKind.TwoPane, 0.0F, 42.0F * chromeScale),
                panelRadiusPx:=16.0F * chromeScale,
                rowHeightPx:=(If(showSearch, 34.0F, 30.0F)) * contentScale,
                rowGapPx:=4.0F * gapScale,
                searchHeightPx:=If(showSearch, 26.0F * chromeScale, 0.0F),
                buttonHeightPx:=32.0F * chromeScale,
                buttonGapPx:=8.0F * gapScale,
                buttonRadiusPx:=12.0F * chromeScale,
                maxVisibleRows:=maxVisibleRows,
                showTitle:=showTitle,
                showSearch:=showSearch,
                showPanelCounts:=showPanelCounts
            )
        End Function

        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            ' Used where zero is not acceptable: non-finite or non-positive input returns the
            ' supplied fallback.
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F,
                       fallback, value)
        End Function

        Private Shared Function PositiveOrZero(value As Single) As Single
            ' Used where zero is acceptable: only NaN, infinite or negative input is replaced with
            ' 0.
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F,
                       0.0F, value)
        End Function

        ''' <summary>
        ''' Read-only auto-properties whose backing fields are assigned only in the private
        ''' constructor.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Kind As DRAVOLIOTransferListLayoutKind
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property ContentInsetPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property HeaderGapPx As Single
        Friend ReadOnly Property PanelPaddingPx As Single
        Friend ReadOnly Property GapPx As Single
        Friend ReadOnly Property RailWidthPx As Single
        Friend ReadOnly Property RailHeightPx As Single
        Friend ReadOnly Property PanelRadiusPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property SearchHeightPx As Single
        Friend ReadOnly Property ButtonHeightPx As Single
        Friend ReadOnly Property ButtonGapPx As Single
        Friend ReadOnly Property ButtonRadiusPx As Single
        Friend ReadOnly Property MaxVisibleRows As Integer
        Friend ReadOnly Property ShowTitle As Boolean
        Friend ReadOnly Property ShowSearch As Boolean
        Friend ReadOnly Property ShowPanelCounts As Boolean
        Friend ReadOnly Property IsStacked As Boolean
    End Class
End Namespace
