' Holds the metric card's input normalization, value formatting and color choice as stateless
' shared functions. Text passes through NormalizeText, which flattens line breaks, collapses
' whitespace and caps length, and the field-specific wrappers add fallbacks for empty input. The
' layout plan uses NormalizeTrendVisible to decide whether a trend pill can appear. Colors come
' from the theme context when it is present and fall back to built-in values. The HasNo functions
' supply the constant answers that the readiness manifest builds its status from.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming

Namespace Components

    Friend NotInheritable Class DRAVOLIOMetricCardPolicy

        ''' <summary>
        ''' Character caps used by the field wrappers below; longer text is truncated, not rejected.
        ''' </summary>
        Friend Const MaxTitleLength As Integer = 96
        Friend Const MaxValueLength As Integer = 64
        Friend Const MaxSubtitleLength As Integer = 160
        Friend Const MaxTrendLength As Integer = 64
        Friend Const MaxSparklineSamples As Integer = 48

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A title that is empty after normalization becomes "Metric", so the card always has a
        ''' header text.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim normalized = NormalizeText(value, MaxTitleLength)
            Return If(normalized.Length = 0, "Metric", normalized)
        End Function

        ''' <summary>
        ''' An empty value text becomes "0", so the value row is never blank.
        ''' </summary>
        Friend Shared Function NormalizeValueText(value As String) As String
            Dim normalized = NormalizeText(value, MaxValueLength)
            Return If(normalized.Length = 0, "0", normalized)
        End Function

        Friend Shared Function NormalizeSubtitle(value As String) As String
            Return NormalizeText(value, MaxSubtitleLength)
        End Function

        Friend Shared Function NormalizeTrendText(value As String) As String
            Return NormalizeText(value, MaxTrendLength)
        End Function

        ''' <summary>
        ''' Null becomes empty, CR, LF and CRLF become spaces, runs of whitespace shrink to one
        ''' space, and ends are trimmed before the cap applies: "  Net\r\n  revenue " becomes "Net
        ''' revenue". A maxLength of zero or less means no cap.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String, maxLength As Integer) As String
            Dim normalized = CollapseSpaces((If(value, String.Empty)).Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")).Trim()
            Dim cap = Math.Max(0, maxLength)
            Return If(cap > 0 AndAlso normalized.Length > cap, normalized.Substring(0, cap), normalized)
        End Function

        ''' <summary>
        ''' Every Char.IsWhiteSpace run, tabs included, becomes a single plain space; trimming is
        ''' left to the caller.
        ''' </summary>
        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim chars As New List(Of Char)(value.Length)
            Dim previousWasWhitespace = False
            For Each ch In value
                Dim isWhitespace = Char.IsWhiteSpace(ch)
                If isWhitespace Then
                    If Not previousWasWhitespace Then
                        chars.Add(" "c)
                    End If
                Else
                    chars.Add(ch)
                End If

                previousWasWhitespace = isWhitespace
            Next

            Return New String(chars.ToArray())
        End Function

        ''' <summary>
        ''' Any enum value outside 0 to 4, such as one cast from an unknown integer, falls back to
        ''' Info.
        ''' </summary>
        Friend Shared Function NormalizeTone(value As DRAVOLIOToastTone) As DRAVOLIOToastTone
            Return If(CInt(value) >= 0 AndAlso CInt(value) <= 4, value, DRAVOLIOToastTone.Info)
        End Function

        ''' <summary>
        ''' The flag alone is not enough: trend text that is null or only whitespace hides the
        ''' trend.
        ''' </summary>
        Friend Shared Function NormalizeTrendVisible(showTrend As Boolean, trendText As String) As Boolean
            Return showTrend AndAlso NormalizeTrendText(trendText).Length > 0
        End Function

        ''' <summary>
        ''' NaN and infinite samples are skipped rather than replaced, and enumeration stops as soon
        ''' as 48 valid samples are kept; null input gives an empty list, never Nothing.
        ''' </summary>
        Friend Shared Function NormalizeSparklineSamples(samples As IEnumerable(Of Double)) As List(Of Double)
            Dim result As New List(Of Double)()
            If samples Is Nothing Then
                Return result
            End If

            For Each sample In samples
                If Not Double.IsNaN(sample) AndAlso Not Double.IsInfinity(sample) Then
                    result.Add(sample)
                    If result.Count >= MaxSparklineSamples Then
                        Exit For
                    End If
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' NaN or infinite input prints as zero. Values of magnitude 1000 or more use grouped
        ''' digits without decimals, values within 0.001 of a whole number print as integers, and
        ''' the rest show up to two decimals: 1234.56 gives "1,235" under an English culture, 3.0004
        ''' gives "3", and 12.5 with suffix "ms" gives "12.5 ms".
        ''' </summary>
        Friend Shared Function BuildFormattedValue(value As Double, Optional suffix As String = Nothing) As String
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                value = 0.0
            End If

            Dim format = If(Math.Abs(value) >= 1000.0, "N0", If(Math.Abs(value - Math.Truncate(value)) < 0.001, "0", "0.##"))
            Return value.ToString(format, CultureInfo.CurrentCulture) & NormalizeSuffix(suffix)
        End Function

        ''' <summary>
        ''' A suffix is capped at 12 characters and gets a leading space only when something remains
        ''' after normalization.
        ''' </summary>
        Friend Shared Function NormalizeSuffix(value As String) As String
            Dim normalized = NormalizeText(value, 12)
            Return If(normalized.Length = 0, String.Empty, " " & normalized)
        End Function

        ''' <summary>
        ''' Any failure while reading the localization direction is passed to the silencer and
        ''' treated as left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOMetricCardPolicy) & "." & NameOf(ResolveRightToLeft), NameOf(ResolveRightToLeft), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\MetricCard\DRAVOLIOMetricCardPolicy.vb", 130)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Success, Warning, Danger and Info come from the semantic theme when it exists; Neutral,
        ''' or a missing semantic theme, uses the brand primary color, and with no brand theme
        ''' either a fixed RGB fallback is returned.
        ''' </summary>
        Friend Shared Function ResolveToneColor(ctx As DRAVOLIOThemeContext, tone As DRAVOLIOToastTone) As SKColor
            Dim normalizedTone = NormalizeTone(tone)
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Select Case normalizedTone
                    Case DRAVOLIOToastTone.Success
                        Return ctx.SemanticTheme.Success
                    Case DRAVOLIOToastTone.Warning
                        Return ctx.SemanticTheme.Warning
                    Case DRAVOLIOToastTone.Danger
                        Return ctx.SemanticTheme.Danger
                    Case DRAVOLIOToastTone.Info
                        Return ctx.SemanticTheme.Info
                End Select
            End If

            If normalizedTone = DRAVOLIOToastTone.Neutral AndAlso ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If

            Return New SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' The title uses the secondary text color at alpha 178, taken from the context theme or
        ''' the built-in values.
        ''' </summary>
        Friend Shared Function ResolveTitleColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing,
                      ctx.TextColorTheme.SecondaryText.WithAlpha(178),
                      Values.Color.Text.Secondary.WithAlpha(178))
        End Function

        ''' <summary>
        ''' The value uses the primary text color at alpha 238, the most opaque of the three text
        ''' colors.
        ''' </summary>
        Friend Shared Function ResolveValueColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing,
                      ctx.TextColorTheme.PrimaryText.WithAlpha(238),
                      Values.Color.Text.Primary.WithAlpha(238))
        End Function

        Friend Shared Function ResolveSubtitleColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing,
                      ctx.TextColorTheme.SecondaryText.WithAlpha(MaxSubtitleLength),
                      Values.Color.Text.Secondary.WithAlpha(MaxSubtitleLength))
        End Function

        ''' <summary>
        ''' Each HasNo function returns a constant True with no checks, and the readiness manifest
        ''' reads these results.
        ''' </summary>
        Friend Shared Function HasNoMetricStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoAnalyticsCollectionPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoTelemetryRefreshLoop() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoChartEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDashboardCompositionPath() As Boolean
            Return True
        End Function

    End Class

End Namespace
