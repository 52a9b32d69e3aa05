' Turns a responsive layout profile into fixed pixel metrics, column limits and visibility flags
' for a dashboard grid. Create is the only way to build a plan. It falls back to a default profile
' when none is given, scales base sizes by the profile's DPI and its chrome, gap and content
' factors, and picks column limits from the layout mode. It then hands everything to the private
' constructor, which clamps each value again. The finished plan is immutable, and
' ResolveColumnCount uses its Dpi and column bounds to turn a pixel width into a column count.
Namespace Components

    Friend NotInheritable Class DRAVOLIODashboardGridLayoutPlan

        ''' <summary>
        ''' Shared thresholds given to the resolver whenever no profile is supplied, so both
        ''' fallback paths build their default profile against the same eight values.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As Layout.DRAVOLIOResponsiveLayoutThresholds =
            New Layout.DRAVOLIOResponsiveLayoutThresholds(760.0F, 520.0F, 560.0F, 380.0F, 360.0F, 250.0F, 220.0F, 150.0F)

        ''' <summary>
        ''' Private, so every plan goes through Create. Each argument is sanitized here, so a plan
        ''' never holds NaN, infinite or negative Single metrics.
        ''' </summary>
        Private Sub New(
            ByVal profile As Layout.DRAVOLIOResponsiveLayoutProfile,
            ByVal paddingPx As Single,
            ByVal headerHeightPx As Single,
            ByVal footerHeightPx As Single,
            ByVal cellHeightPx As Single,
            ByVal cellGapPx As Single,
            ByVal widgetRadiusPx As Single,
            ByVal widgetPaddingPx As Single,
            ByVal accentRailWidthPx As Single,
            ByVal maxVisibleWidgets As Integer,
            ByVal maxColumns As Integer,
            ByVal minColumns As Integer,
            ByVal showHeader As Boolean,
            ByVal showSummary As Boolean,
            ByVal showFooter As Boolean,
            ByVal showCaption As Boolean,
            ByVal showAccentRail As Boolean)

            ' Repeats the fallback from Create so the constructor still has a profile to read Mode
            ' and DpiScale from when given Nothing.
            Dim safeProfile = If(profile,
                Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    Layout.DRAVOLIOSize.Default,
                    Thresholds))

            _ResponsiveProfile = safeProfile
            _Mode = safeProfile.Mode
            ' Unlike Create, which clamps DpiScale directly, this maps NaN, infinite or
            ' non-positive scales to 1.0 before the 0.64 floor, so Dpi is at least 0.64.
            _Dpi = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1.0F))
            _PaddingPx = PositiveOrZero(paddingPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _FooterHeightPx = PositiveOrZero(footerHeightPx)
            ' Cell height has a 54 px floor rather than zero, and a non-positive or invalid value
            ' also becomes 54.
            _CellHeightPx = Math.Max(54.0F, PositiveOrDefault(cellHeightPx, 54.0F))
            _CellGapPx = PositiveOrZero(cellGapPx)
            _WidgetRadiusPx = PositiveOrZero(widgetRadiusPx)
            _WidgetPaddingPx = PositiveOrZero(widgetPaddingPx)
            _AccentRailWidthPx = PositiveOrZero(accentRailWidthPx)
            ' Counts are floored at 1, so a maxVisibleWidgets of 0 becomes 1.
            _MaxVisibleWidgets = Math.Max(1, maxVisibleWidgets)
            _MaxColumns = Math.Max(1, maxColumns)
            ' Relies on MaxColumns being assigned on the line before. MinColumns is capped by
            ' MaxColumns and floored at 1, so maxColumns 2 with minColumns 5 gives 2.
            _MinColumns = Math.Max(1, Math.Min(minColumns, Me.MaxColumns))
            _ShowHeader = showHeader
            _ShowSummary = showSummary
            _ShowFooter = showFooter
            _ShowCaption = showCaption
            _ShowAccentRail = showAccentRail

        End Sub

        Friend Shared Function Create(ByVal profile As Layout.DRAVOLIOResponsiveLayoutProfile) As DRAVOLIODashboardGridLayoutPlan

            Dim safeProfile = If(profile,
                Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    Layout.DRAVOLIOSize.Default,
                    Thresholds))

            ' Every scale factor is floored at 0.64. For example, DpiScale 1.5 with ChromeScale
            ' 1.0 gives chromeDpi 1.5, so the header below is 46 x 1.5 = 69 px.
            Dim dpi = Math.Max(0.64F, safeProfile.DpiScale)
            Dim chromeDpi = Math.Max(0.64F, dpi * safeProfile.ChromeScale)
            Dim gapDpi = Math.Max(0.64F, dpi * safeProfile.GapScale)
            Dim contentDpi = Math.Max(0.64F, dpi * safeProfile.ContentScale)

            Dim maxColumns As Integer
            ' Column ceiling by mode is Full 4, Dense 3 and Compact 2; any other mode gets a
            ' single column.
            Select Case safeProfile.Mode
                Case Layout.DRAVOLIOResponsiveLayoutMode.Full
                    maxColumns = 4
                Case Layout.DRAVOLIOResponsiveLayoutMode.Dense
                    maxColumns = Math.Min(3, 4)
                Case Layout.DRAVOLIOResponsiveLayoutMode.Compact
                    maxColumns = 2
                Case Else
                    maxColumns = 1
            End Select

            ' Arguments are positional and must follow the constructor order. Padding, cell gap
            ' and widget padding scale by gapDpi; header, footer, radius and accent rail by
            ' chromeDpi; cell height by contentDpi. The header is dropped only when Collapsed and
            ' the footer is kept only in Full or Dense. The summary shows only in Full with at
            ' least 520 DIP of width, the caption unless compact or smaller, and the accent rail
            ' unless minimal or smaller.
            Return New DRAVOLIODashboardGridLayoutPlan(
                safeProfile,
                16.0F * gapDpi,
                If((safeProfile.Mode <> Layout.DRAVOLIOResponsiveLayoutMode.Collapsed), 46.0F * chromeDpi, 0.0F),
                If(safeProfile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Dense, 28.0F * chromeDpi, 0.0F),
                104.0F * contentDpi,
                10.0F * gapDpi,
                18.0F * chromeDpi,
                12.0F * gapDpi,
                3.0F * chromeDpi,
                If(safeProfile.IsCompactOrSmaller, 8, 12),
                maxColumns,
                If(maxColumns = 1, 1, 2),
                Not (safeProfile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Collapsed),
                safeProfile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Full AndAlso safeProfile.AvailableSizeDip.Width >= 520.0F,
                safeProfile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Full OrElse safeProfile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Dense,
                Not safeProfile.IsCompactOrSmaller,
                Not safeProfile.IsMinimalOrSmaller)

        End Function

        ''' <summary>
        ''' Values are fixed at construction and have no setters, so a changed profile needs a new
        ''' plan from Create.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As Layout.DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As Layout.DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property CellHeightPx As Single
        Friend ReadOnly Property CellGapPx As Single
        Friend ReadOnly Property WidgetRadiusPx As Single
        Friend ReadOnly Property WidgetPaddingPx As Single
        Friend ReadOnly Property AccentRailWidthPx As Single
        Friend ReadOnly Property MaxVisibleWidgets As Integer
        Friend ReadOnly Property MaxColumns As Integer
        Friend ReadOnly Property MinColumns As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowSummary As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowCaption As Boolean
        Friend ReadOnly Property ShowAccentRail As Boolean

        ''' <summary>
        ''' Divides the pixel width by Dpi to get logical units, allots one column per 160 units and
        ''' clamps to MinColumns..MaxColumns. Example: 800 px at Dpi 1.25 is 640 units, giving 4,
        ''' which a Compact plan caps at 2. 200 px at Dpi 1.0 gives 1, which is raised to 2 when
        ''' MinColumns is 2.
        ''' </summary>
        Friend Function ResolveColumnCount(ByVal widthPx As Single) As Integer

            ' Widths of 1 px or less, including zero and negatives, return a single column before
            ' MinColumns is applied.
            If widthPx <= 1.0F Then Return 1
            Dim columns = CInt(Math.Floor(widthPx / Math.Max(0.64F, Dpi) / 160.0F))
            If columns < MinColumns Then columns = MinColumns
            If columns > MaxColumns Then columns = MaxColumns
            Return Math.Max(1, columns)

        End Function

        ''' <summary>
        ''' Zero counts as invalid here and takes the fallback, unlike PositiveOrZero.
        ''' </summary>
        Private Shared Function PositiveOrDefault(ByVal value As Single, ByVal fallback As Single) As Single

            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F,
                fallback,
                value)

        End Function

        ''' <summary>
        ''' Keeps zero, so a hidden header or footer can be sized 0 px; only NaN, infinities and
        ''' negatives become 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(ByVal value As Single) As Single

            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F,
                0.0F,
                value)

        End Function

    End Class

End Namespace
