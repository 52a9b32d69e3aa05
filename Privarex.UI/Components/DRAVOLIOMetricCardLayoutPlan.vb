' Turns a resolved responsive profile plus a card's content hints into a fixed set of pixel sizes
' and visibility switches for a metric card. Create derives three scale factors from the profile's
' DPI and its chrome, gap and content scales, then multiplies fixed base sizes by them. It decides
' which optional parts appear from the compact state, the trend text, the subtitle and the
' sparkline sample count. The private constructor then clamps each size so the plan cannot carry
' negative, NaN or infinite values, and callers only read the resulting immutable properties.
Option Strict On
Option Explicit On
Option Infer On

Imports Privarex.UI.Layout

Namespace Components

    Friend NotInheritable Class DRAVOLIOMetricCardLayoutPlan

        ''' <summary>
        ''' Breakpoint set handed to the resolver whenever a null profile must be replaced by one
        ''' resolved from an empty integration context, an empty size and the default size.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(300.0F, 142.0F, 240.0F, 116.0F, 180.0F, 84.0F, 128.0F, 58.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile

        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode

        Friend ReadOnly Property Dpi As Single

        Friend ReadOnly Property PaddingPx As Single

        Friend ReadOnly Property TextInsetPx As Single

        Friend ReadOnly Property HeaderHeightPx As Single

        Friend ReadOnly Property BodyGapPx As Single

        Friend ReadOnly Property ValueHeightPx As Single

        Friend ReadOnly Property SubtitleHeightPx As Single

        Friend ReadOnly Property SparklineHeightPx As Single

        Friend ReadOnly Property AccentRailWidthPx As Single

        Friend ReadOnly Property TrendPillHeightPx As Single

        Friend ReadOnly Property TrendPillMinWidthPx As Single

        Friend ReadOnly Property TrendPillRadiusPx As Single

        Friend ReadOnly Property ShowHeader As Boolean

        Friend ReadOnly Property ShowTrendPill As Boolean

        Friend ReadOnly Property ShowSubtitle As Boolean

        Friend ReadOnly Property ShowSparkline As Boolean

        Friend ReadOnly Property ShowAccentMarker As Boolean

        ''' <summary>
        ''' Stores already-scaled sizes after sanitizing them, so the plan never trusts its inputs
        ''' even though Create is the only shown caller; show flags are kept exactly as passed.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile, paddingPx As Single, textInsetPx As Single, headerHeightPx As Single, bodyGapPx As Single, valueHeightPx As Single, subtitleHeightPx As Single, sparklineHeightPx As Single, accentRailWidthPx As Single, trendPillHeightPx As Single, trendPillMinWidthPx As Single, trendPillRadiusPx As Single, showHeader As Boolean, showTrendPill As Boolean, showSubtitle As Boolean, showSparkline As Boolean, showAccentMarker As Boolean)
            Dim layoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            _ResponsiveProfile = layoutProfile
            _Mode = layoutProfile.Mode
            ' A zero, negative, NaN or infinite DpiScale counts as 1, and the result is floored at
            ' 0.64, so a profile DpiScale of 0.5 yields Dpi 0.64.
            _Dpi = Math.Max(0.64F, PositiveOrDefault(layoutProfile.DpiScale, 1.0F))
            _PaddingPx = PositiveOrZero(paddingPx)
            _TextInsetPx = PositiveOrZero(textInsetPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _BodyGapPx = PositiveOrZero(bodyGapPx)
            ' The value row is never shorter than 18 px, even when the passed height is zero or
            ' invalid.
            _ValueHeightPx = Math.Max(18.0F, PositiveOrDefault(valueHeightPx, 18.0F))
            _SubtitleHeightPx = PositiveOrZero(subtitleHeightPx)
            _SparklineHeightPx = PositiveOrZero(sparklineHeightPx)
            _AccentRailWidthPx = PositiveOrZero(accentRailWidthPx)
            _TrendPillHeightPx = PositiveOrZero(trendPillHeightPx)
            _TrendPillMinWidthPx = PositiveOrZero(trendPillMinWidthPx)
            _TrendPillRadiusPx = PositiveOrZero(trendPillRadiusPx)
            _ShowHeader = showHeader
            _ShowTrendPill = showTrendPill
            _ShowSubtitle = showSubtitle
            _ShowSparkline = showSparkline
            _ShowAccentMarker = showAccentMarker
        End Sub

        ''' <summary>
        ''' A null profile is resolved the same way the constructor does, so every later step reads
        ''' a real profile; trend, subtitle and sparkline inputs only switch parts on or off, they
        ''' are not stored.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile, isExplicitCompact As Boolean, showTrend As Boolean, trendText As String, subtitle As String, sparklineSampleCount As Integer) As DRAVOLIOMetricCardLayoutPlan
            Dim layoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SkiaSharp.SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim dpiScale = Math.Max(0.64F, layoutProfile.DpiScale)
            ' Each scale is DPI times the profile factor, floored at 0.64: DpiScale 1.5 with
            ' GapScale 0.5 gives 0.75 and padding 12 px, while DpiScale 1 with GapScale 0.5 gives
            ' 0.64 and padding 10.24 px.
            Dim chromeScale = Math.Max(0.64F, dpiScale * layoutProfile.ChromeScale)
            Dim gapScale = Math.Max(0.64F, dpiScale * layoutProfile.GapScale)
            Dim contentScale = Math.Max(0.64F, dpiScale * layoutProfile.ContentScale)
            ' Two levels of compaction: compactLayout (explicit, or a profile of compact or
            ' smaller) hides the trend pill, sparkline and accent marker, and compactType (minimal
            ' or smaller) tightens the insets and gaps and drops the subtitle.
            Dim compactLayout = isExplicitCompact OrElse layoutProfile.IsCompactOrSmaller
            Dim compactType = layoutProfile.IsMinimalOrSmaller
            Dim normalizedTrendVisible = DRAVOLIOMetricCardPolicy.NormalizeTrendVisible(showTrend, trendText)
            Dim hasSubtitle = Not String.IsNullOrWhiteSpace(subtitle)
            Return New DRAVOLIOMetricCardLayoutPlan(
                layoutProfile,
                16.0F * gapScale,
                (If(compactType, 8.0F, 12.0F)) * gapScale,
                If(layoutProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed, 0.0F, 24.0F * chromeScale),
                (If(compactType, 3.0F, 8.0F)) * gapScale,
                42.0F * contentScale,
                If(hasSubtitle AndAlso Not compactType, 22.0F * contentScale, 0.0F),
                If(sparklineSampleCount >= 2 AndAlso Not compactLayout, 24.0F * contentScale, 0.0F),
                3.0F * chromeScale,
                24.0F * chromeScale,
                56.0F * chromeScale,
                12.0F * chromeScale,
                layoutProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed,
                normalizedTrendVisible AndAlso Not compactLayout AndAlso layoutProfile.AvailableSizeDip.Width >= 220.0F,
                hasSubtitle AndAlso Not compactType,
                sparklineSampleCount >= 2 AndAlso Not compactLayout,
                Not compactLayout
            )
        End Function

        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F, fallback, value)
        End Function

        Private Shared Function PositiveOrZero(value As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F, 0.0F, value)
        End Function

    End Class

End Namespace
