' Turns a responsive layout profile into fixed pixel sizes and visibility switches for a chart
' legend. Create builds every plan. When no profile is given, it resolves a fallback from an empty
' context and the shared Thresholds. It multiplies base sizes by the profile's DPI and chrome, gap
' or content scales, and picks the visible parts from the mode and available width. The private
' constructor then guards each value, so consumers read immutable properties that are never
' negative.
Imports Privarex.UI.Layout
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOChartLegendLayoutPlan

        ''' <summary>
        ''' Eight breakpoints passed to the resolver whenever no profile is supplied. Sharing them
        ''' means the fallbacks in Create and in the constructor resolve against the same values.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            420.0F,
            300.0F,
            330.0F,
            230.0F,
            240.0F,
            160.0F,
            150.0F,
            96.0F)

        ''' <summary>
        ''' Private, so plans come only from Create. It takes already-scaled pixel values and guards
        ''' each one rather than relying on the caller.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingPx As Single,
                        headerHeightPx As Single,
                        footerHeightPx As Single,
                        rowHeightPx As Single,
                        rowGapPx As Single,
                        rowPaddingPx As Single,
                        rowRadiusPx As Single,
                        swatchSizePx As Single,
                        swatchRadiusPx As Single,
                        valueWidthPx As Single,
                        maxVisibleItems As Integer,
                        showHeader As Boolean,
                        showSummary As Boolean,
                        showFooter As Boolean,
                        showValues As Boolean,
                        showValueBars As Boolean)
            ' Repeats Create's fallback, so the plan always holds a profile even when Nothing
            ' arrives here.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile,
                                                                   DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                                                               SKSize.Empty,
                                                                                                               DRAVOLIOSize.Default,
                                                                                                               Thresholds))
            ResponsiveProfile = resolvedProfile
            Mode = resolvedProfile.Mode
            ' Non-positive, NaN or infinite DPI scales become 1, and anything below 0.64 is raised
            ' to it; for example, 0.5 becomes 0.64.
            Dpi = Math.Max(0.64F, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F))
            ' Sizes that may legitimately be zero, such as a hidden header or footer, go through
            ' PositiveOrZero, which also maps NaN and infinities to 0.
            Me.PaddingPx = PositiveOrZero(paddingPx)
            Me.HeaderHeightPx = PositiveOrZero(headerHeightPx)
            Me.FooterHeightPx = PositiveOrZero(footerHeightPx)
            ' Rows and swatches keep minimum sizes of 24 and 8 pixels, so invalid or tiny input
            ' still yields a non-degenerate row and a visible swatch.
            Me.RowHeightPx = Math.Max(24.0F, PositiveOrDefault(rowHeightPx, 24.0F))
            Me.RowGapPx = PositiveOrZero(rowGapPx)
            Me.RowPaddingPx = PositiveOrZero(rowPaddingPx)
            Me.RowRadiusPx = PositiveOrZero(rowRadiusPx)
            Me.SwatchSizePx = Math.Max(8.0F, PositiveOrDefault(swatchSizePx, 8.0F))
            Me.SwatchRadiusPx = PositiveOrZero(swatchRadiusPx)
            Me.ValueWidthPx = PositiveOrZero(valueWidthPx)
            ' At least one item is always allowed, so a zero or negative count cannot produce an
            ' empty window.
            Me.MaxVisibleItems = Math.Max(1, maxVisibleItems)
            Me.ShowHeader = showHeader
            Me.ShowSummary = showSummary
            Me.ShowFooter = showFooter
            Me.ShowValues = showValues
            Me.ShowValueBars = showValueBars
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property FooterHeightPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property RowPaddingPx As Single
        Friend ReadOnly Property RowRadiusPx As Single
        Friend ReadOnly Property SwatchSizePx As Single
        Friend ReadOnly Property SwatchRadiusPx As Single
        Friend ReadOnly Property ValueWidthPx As Single
        Friend ReadOnly Property MaxVisibleItems As Integer
        Friend ReadOnly Property ShowHeader As Boolean
        Friend ReadOnly Property ShowSummary As Boolean
        Friend ReadOnly Property ShowFooter As Boolean
        Friend ReadOnly Property ShowValues As Boolean
        Friend ReadOnly Property ShowValueBars As Boolean

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOChartLegendLayoutPlan
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile,
                                                                   DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                                                                                               SKSize.Empty,
                                                                                                               DRAVOLIOSize.Default,
                                                                                                               Thresholds))
            Dim dpi As Single = Math.Max(0.64F, resolvedProfile.DpiScale)
            ' Each scale is the DPI scale times the profile factor, floored at 0.64. For example,
            ' DpiScale 1.25 with ChromeScale 1.0 gives 1.25, so the header is 42 × 1.25 = 52.5
            ' pixels. DpiScale 1.0 with ContentScale 0.5 is floored to 0.64, giving rows of 42 ×
            ' 0.64 = 26.88 pixels.
            Dim chromeScale As Single = Math.Max(0.64F, dpi * resolvedProfile.ChromeScale)
            Dim gapScale As Single = Math.Max(0.64F, dpi * resolvedProfile.GapScale)
            Dim contentScale As Single = Math.Max(0.64F, dpi * resolvedProfile.ContentScale)
            ' The header is hidden only in Collapsed, and the footer appears only in Full or
            ' Dense. The summary needs Full plus at least 300 DIP of available width.
            Dim showHeader As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showFooter As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                        resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim showSummary As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full AndAlso
                                         resolvedProfile.AvailableSizeDip.Width >= 300.0F
            ' Values need a mode above minimal and at least 230 DIP of width. When they are off,
            ' the value column width below is 0, and value bars are further limited to modes above
            ' compact.
            Dim showValues As Boolean = Not resolvedProfile.IsMinimalOrSmaller AndAlso
                                        resolvedProfile.AvailableSizeDip.Width >= 230.0F
            Dim maxVisibleItems As Integer

            ' Row cap per mode: Full and Dense show 5, Compact shows 4, and every other mode shows
            ' 3.
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleItems = 5
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleItems = 4
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleItems = 5
                Case Else
                    maxVisibleItems = 3
            End Select

            ' Arguments are positional and must follow the constructor's parameter order, because
            ' swapping two Single values would still compile.
            Return New DRAVOLIOChartLegendLayoutPlan(resolvedProfile,
                                                16.0F * gapScale,
                                                If(showHeader, 42.0F * chromeScale, 0.0F),
                                                If(showFooter, 26.0F * chromeScale, 0.0F),
                                                42.0F * contentScale,
                                                7.0F * gapScale,
                                                10.0F * gapScale,
                                                13.0F * chromeScale,
                                                14.0F * chromeScale,
                                                5.0F * chromeScale,
                                                If(showValues, 96.0F * contentScale, 0.0F),
                                                maxVisibleItems,
                                                showHeader,
                                                showSummary,
                                                showFooter,
                                                showValues,
                                                showValues AndAlso Not resolvedProfile.IsCompactOrSmaller)
        End Function

        ''' <summary>
        ''' Used where a real positive size is required: zero, negatives, NaN and infinities fall
        ''' back to the supplied default.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' Unlike PositiveOrDefault, zero passes through unchanged, which lets hidden sections keep
        ''' a 0 height.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

    End Class

End Namespace
