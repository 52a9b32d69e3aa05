' Supplies the shared rules a star-rating control uses to clamp its inputs, turn pointer positions
' into rating values, format the value text and pick theme colors. Pointer handling runs from
' ValueFromPointerTrack, which finds the star under the pointer, into ValueFromPointer, which
' picks a whole or half value, and ends in NormalizeValue, which does the final clamping and
' snapping. Right-to-left layouts are handled by mirroring the star index and the position inside
' the star. Constant flags at the end feed the readiness manifest's status.
Imports System.Globalization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIORatingPolicy

        ''' <summary>
        ''' A private constructor and only shared members mean the class is used without ever
        ''' creating an instance.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function NormalizeLabel(value As String) As String

            Dim normalized As String

            ' A null, empty or whitespace-only label becomes "Rating". Any other label is returned
            ' with its outer spaces removed.
            normalized = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then
                Return "Rating"
            End If

            Return normalized
        End Function

        Friend Shared Function NormalizeMaximum(value As Integer) As Integer

            ' The star count is clamped to the range 1 to 10, so 0 gives 1 and 12 gives 10.
            If value < 1 Then
                Return 1
            End If
            If value > 10 Then
                Return 10
            End If
            Return value
        End Function

        Friend Shared Function NormalizeValue(value As Double, maximum As Integer, allowHalfValues As Boolean) As Double

            Dim normalizedMaximum As Integer

            normalizedMaximum = NormalizeMaximum(maximum)

            ' NaN and either infinity count as 0 before the range clamp. Values are clamped to 0
            ' through the normalized maximum before rounding.
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                value = 0.0R
            End If
            If value < 0.0R Then
                value = 0.0R
            End If
            If value > normalizedMaximum Then
                value = normalizedMaximum
            End If

            Dim safe_step As Double
            Dim safe_value As Double

            ' Rounding to the nearest step is done away from zero. With half values, 3.3 becomes
            ' 3.5 and 2.25 becomes 2.5. Without half values, 2.5 becomes 3.
            safe_step = If(allowHalfValues, 0.5R, 1.0R)
            safe_value = Math.Round(value / safe_step, MidpointRounding.AwayFromZero) * safe_step

            If safe_value < 0.0R Then
                Return 0.0R
            End If
            If safe_value > normalizedMaximum Then
                Return normalizedMaximum
            End If
            Return safe_value
        End Function

        Friend Shared Function ValueFromPointer(
            starIndex As Integer,
            localX As Single,
            starWidth As Single,
            maximum As Integer,
            allowHalfValues As Boolean,
            isRtl As Boolean
        ) As Double

            Dim safe_max As Integer
            safe_max = NormalizeMaximum(maximum)

            ' An index outside 0 to maximum minus 1 gives a rating of 0 rather than an error.
            If starIndex < 0 OrElse starIndex >= safe_max Then
                Return 0.0R
            End If

            ' When a star is too narrow to measure, the result is the whole value of the index as
            ' given.
            If starWidth <= 1.0F Then
                Return NormalizeValue(starIndex + 1, safe_max, allowHalfValues)
            End If

            Dim effective_index As Integer
            ' In right-to-left layouts the star at visual index 0 is the highest one. With a
            ' maximum of 5, index 0 maps to 4.
            effective_index = If(isRtl, safe_max - starIndex - 1, starIndex)

            If Not allowHalfValues Then
                Return NormalizeValue(effective_index + 1, safe_max, False)
            End If

            Dim safe_ratio As Single
            ' The position inside the star is turned into a ratio from 0 to 1. It is mirrored for
            ' right-to-left layouts. A ratio of 0.5 or less counts as half a star. With a width of
            ' 20 and localX of 6, the ratio is 0.3 and index 2 gives 2.5.
            safe_ratio = Math.Max(0.0F, Math.Min(1.0F, localX / starWidth))

            If isRtl Then
                safe_ratio = 1.0F - safe_ratio
            End If

            Dim safe_partial As Double
            safe_partial = If(safe_ratio <= 0.5F, 0.5R, 1.0R)

            Return NormalizeValue(effective_index + safe_partial, safe_max, True)
        End Function

        Friend Shared Function ValueFromPointerTrack(
            pointerX As Single,
            trackLeft As Single,
            starWidth As Single,
            gapWidth As Single,
            maximum As Integer,
            allowHalfValues As Boolean,
            isRtl As Boolean,
            ByRef visualIndex As Integer
        ) As Double

            ' visualIndex stays -1 only when the method returns early because the geometry is too
            ' small. Callers can use this to tell that no star was hit.
            visualIndex = -1

            Dim safe_max As Integer
            safe_max = NormalizeMaximum(maximum)

            If starWidth <= 1.0F Then
                Return 0.0R
            End If

            Dim safe_gap As Single, pitch As Single, safe_track_width As Single
            safe_gap = Math.Max(0.0F, gapWidth)
            pitch = starWidth + safe_gap
            ' The track covers every star plus the gaps between them, with no gap after the last
            ' star. With a width of 20, a gap of 4 and a maximum of 5, the pitch is 24 and the
            ' track is 116 wide.
            safe_track_width = safe_max * starWidth + Math.Max(0, safe_max - 1) * safe_gap

            If safe_track_width <= 1.0F OrElse pitch <= 1.0F Then
                Return 0.0R
            End If

            Dim local_pointer_x As Single
            local_pointer_x = pointerX - trackLeft
            If local_pointer_x < 0.0F Then
                local_pointer_x = 0.0F
            End If
            If local_pointer_x > safe_track_width Then
                local_pointer_x = safe_track_width
            End If

            ' A pointer at or beyond the right edge is pinned to the last visual star.
            If local_pointer_x >= safe_track_width Then
                visualIndex = safe_max - 1
            Else
                visualIndex = CInt(Math.Floor(local_pointer_x / pitch))
                If visualIndex < 0 Then
                    visualIndex = 0
                End If
                If visualIndex >= safe_max Then
                    visualIndex = safe_max - 1
                End If
            End If

            Dim local_star_x As Single
            ' A pointer in the gap after a star is clamped to that star's right edge. In the
            ' example above, a local x of 45 gives index 1 with a star x of 21, which is clamped
            ' to 20 and yields 2.0.
            local_star_x = local_pointer_x - CSng(visualIndex * pitch)
            If local_star_x < 0.0F Then
                local_star_x = 0.0F
            End If
            If local_star_x > starWidth Then
                local_star_x = starWidth
            End If

            ' The visual index is passed on unchanged, and ValueFromPointer applies any
            ' right-to-left mirroring.
            Return ValueFromPointer(visualIndex, local_star_x, starWidth, safe_max, allowHalfValues, isRtl)
        End Function

        Friend Shared Function BuildValueText(value As Double, maximum As Integer, allowHalfValues As Boolean) As String

            Dim safe_value As Double
            safe_value = NormalizeValue(value, maximum, allowHalfValues)

            Dim format As String
            ' One decimal is shown only for a half value. So 3.5 of 5 gives "3.5 / 5" and 3.0
            ' gives "3 / 5".
            format = If(allowHalfValues AndAlso Math.Abs(safe_value - Math.Truncate(safe_value)) > 0.01R, "0.0", "0")

            Return safe_value.ToString(format, CultureInfo.CurrentCulture) &
                " / " &
                NormalizeMaximum(maximum).ToString(CultureInfo.CurrentCulture)
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean

            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                ' If the localization lookup throws, the exception goes to the silencer and the
                ' layout falls back to left-to-right.
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIORatingPolicy.ResolveRightToLeft")
                Return False
            End Try
        End Function

        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor

            ' The brand primary color is preferred, then the semantic warning color, and then a
            ' fixed opaque color.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Warning
            End If
            Return New SKColor(64, 132, 246)
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor

            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' Text colors keep their hue but get a fixed alpha out of 255: 232 for primary and
                ' 156 for muted text.
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            End If
            Return Color.Text.Primary.WithAlpha(232)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor

            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(156)
            End If
            Return Color.Text.Secondary.WithAlpha(156)
        End Function

        ''' <summary>
        ''' Constant evidence flags read by DRAVOLIORatingReadinessManifest.CreateDefault. Returning
        ''' False from any of them changes the status it reports.
        ''' </summary>
        Friend Shared Function HasNoReviewStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoAnalyticsPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoFeedbackSubmissionPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPersistencePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoRecommendationModelPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

End Namespace
