' Holds the rules that the badge's measuring and painting share: text cleanup and truncation, the
' "999+" substitution, padding and dot geometry, size formulas, and tone-to-color mapping with
' fallbacks. Every function in the policy class is Shared and depends only on its arguments, so
' measuring and drawing the same state give matching results. A small immutable manifest type
' reports a fixed set of readiness flags, all set.
Imports System
Imports System.Text
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Controls
''' <summary>
''' Shared sizing, text and color rules used by both measurement and rendering of DRAVOLIOBadge.
''' </summary>
Friend NotInheritable Class DRAVOLIOBadgeVisualPolicy

    Private Sub New()
    End Sub

    Friend Const MaxVisibleCharacters As Integer = 14
    Friend Const NumericOverflowText As String = "999+"

    Friend Shared Function NormalizeText(value As String) As String
        ' Null becomes empty, and trimming first means all-whitespace input becomes empty rather
        ' than a single space.
        Dim normalized As String = If(value, String.Empty).Trim()
        If normalized.Length = 0 Then
            Return String.Empty
        End If

        normalized = CollapseInlineWhitespace(normalized)
        If normalized.Length > MaxVisibleCharacters Then
            ' Keeps 13 characters plus the ellipsis, so the result is exactly 14 long. For
            ' example, "Synchronizing now" (17 characters) becomes "Synchronizing…".
            normalized = normalized.Substring(0, MaxVisibleCharacters - 1) & "…"
        End If

        Return normalized
    End Function

    Friend Shared Function ResolveRenderText(text As String) As String
        ' Normalizes again, so text that did not pass through the badge setters still follows the
        ' same rules.
        Dim normalized As String = NormalizeText(text)
        If String.IsNullOrWhiteSpace(normalized) Then
            ' A single space is returned instead of empty, so the measurer and the text painter
            ' always receive a non-empty string.
            Return " "
        End If

        ' Digit strings of four or more characters, up to the 14 that normalization allows, render
        ' as "999+", e.g. "1000" or "25000". Longer digit strings were already cut to 13 digits
        ' plus "…", so the check fails and they render truncated.
        If IsNumericOverflow(normalized) Then
            Return NumericOverflowText
        End If

        Return normalized
    End Function

    Friend Shared Function ResolveTextStyle() As Values.DRAVOLIOTypography.DRAVOLIOTextStyle
        Return Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Micro
    End Function

    Friend Shared Function BuildContentRect(bounds As SkiaSharp.SKRect,
                                            dpi As Single) As SkiaSharp.SKRect
        ' The offsets are multiplied by dpi, so the 8/3 padding used during measurement becomes
        ' pixels. At dpi 2 the content shrinks by 16 pixels on each side and 6 at top and bottom.
        Return New SkiaSharp.SKRect(bounds.Left + 8.0! * dpi,
                                    bounds.Top + 3.0! * dpi,
                                    bounds.Right - 8.0! * dpi,
                                    bounds.Bottom - 3.0! * dpi)
    End Function

    Friend Shared Function BuildDotRect(bounds As SkiaSharp.SKRect,
                                        dpi As Single) As SkiaSharp.SKRect
        ' The diameter is the smaller of the bounds' shorter side and 9*dpi. A 12x12 bound at dpi
        ' 1 gives 9, and a 24x24 bound at dpi 2 gives 18.
        Dim diameter As Single = Math.Min(Math.Min(bounds.Width, bounds.Height), 9.0! * dpi)
        If diameter <= 1.0! Then
            Return SkiaSharp.SKRect.Empty
        End If

        Return New SkiaSharp.SKRect(bounds.MidX - diameter / 2.0!,
                                    bounds.MidY - diameter / 2.0!,
                                    bounds.MidX + diameter / 2.0!,
                                    bounds.MidY + diameter / 2.0!)
    End Function

    Friend Shared Function ResolveToneColor(ctx As DRAVOLIOThemeContext,
                                            tone As DRAVOLIOToastTone) As SkiaSharp.SKColor
        ' With no theme context every tone falls back to gray.
        If ctx Is Nothing Then
            Return SkiaSharp.SKColors.Gray
        End If

        Select Case tone
            ' Each semantic tone uses its matching theme color when the semantic theme exists. If
            ' it does not, control falls through to the Info/gray fallback after the Select.
            Case DRAVOLIOToastTone.Success
                If ctx.SemanticTheme IsNot Nothing Then
                    Return ctx.SemanticTheme.Success
                End If
            Case DRAVOLIOToastTone.Warning
                If ctx.SemanticTheme IsNot Nothing Then
                    Return ctx.SemanticTheme.Warning
                End If
            Case DRAVOLIOToastTone.Danger
                If ctx.SemanticTheme IsNot Nothing Then
                    Return ctx.SemanticTheme.Danger
                End If
            Case DRAVOLIOToastTone.Info
                If ctx.SemanticTheme IsNot Nothing Then
                    Return ctx.SemanticTheme.Info
                End If
            Case Else
                ' Neutral and any other tone use the brand's primary color when a brand theme
                ' exists.
                If ctx.BrandTheme IsNot Nothing Then
                    Return ctx.BrandTheme.BrandPrimary
                End If
        End Select

        ' Shared fallback for a missing theme: Info from the semantic theme, otherwise gray.
        If ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If

        Return SkiaSharp.SKColors.Gray
    End Function

    Friend Shared Function ResolveEffectiveFillColor(ctx As DRAVOLIOThemeContext,
                                                     tone As DRAVOLIOToastTone,
                                                     enabled As Boolean) As SkiaSharp.SKColor
        Dim fillColor As SkiaSharp.SKColor = ResolveToneColor(ctx, tone)
        If Not enabled Then
            ' WithAlpha replaces the alpha rather than scaling it, so a disabled badge always
            ' draws its fill at alpha 112.
            fillColor = fillColor.WithAlpha(CByte(112))
        End If

        Return fillColor
    End Function

    Friend Shared Function ResolveTextColor(ctx As DRAVOLIOThemeContext,
                                            fillColor As SkiaSharp.SKColor) As SkiaSharp.SKColor
        ' The label contrasts with the fill. Light fills get primary text and dark fills get
        ' inverse text, white when no text theme is set.
        If IsLight(fillColor) Then
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText
            End If

            Return Values.Color.Text.Primary
        End If

        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.InverseText
        End If

        Return SkiaSharp.SKColors.White
    End Function

    ''' <summary>
    ''' Dot mode's 12x12 size matches the fixed dot size used in DRAVOLIOBadge.MeasureIntrinsicSize;
    ''' a text badge is at least 20x18.
    ''' </summary>
    Friend Shared Function ResolveMinimumSize(dotOnly As Boolean) As SkiaSharp.SKSize
        If dotOnly Then
            Return New SkiaSharp.SKSize(12.0!, 12.0!)
        End If

        Return New SkiaSharp.SKSize(20.0!, 18.0!)
    End Function

    Friend Shared Function ResolveMinimumSize(textSize As SkiaSharp.SKSize,
                                              dotOnly As Boolean) As SkiaSharp.SKSize
        If dotOnly Then
            Return ResolveMinimumSize(True)
        End If

        ' The width is text plus 16 for the 8+8 padding plus 2, never below 20. The height is
        ' fixed at 18, so only the desired size grows with the font.
        Return New SkiaSharp.SKSize(
            Math.Max(20.0!, 16.0! + SanitizeTextExtent(textSize.Width) + 2.0!),
            18.0!)
    End Function

    Friend Shared Function ResolveDesiredSize(textSize As SkiaSharp.SKSize,
                                              dotOnly As Boolean) As SkiaSharp.SKSize
        If dotOnly Then
            Return ResolveMinimumSize(True)
        End If

        ' The height is text height plus the 3+3 padding, never below 18. For example, text 30x14
        ' gives 48x20.
        Return New SkiaSharp.SKSize(
            Math.Max(20.0!, 16.0! + SanitizeTextExtent(textSize.Width) + 2.0!),
            Math.Max(18.0!, 6.0! + SanitizeTextExtent(textSize.Height)))
    End Function

    Friend Shared Function BuildReadinessManifest() As DRAVOLIOBadgeReadinessManifest
        Return DRAVOLIOBadgeReadinessManifest.Ready()
    End Function

    Private Shared Function SanitizeTextExtent(value As Single) As Single
        ' An invalid or negative measurement counts as zero, so the size falls back to the 20x18
        ' floor instead of turning NaN or negative.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0! Then
            Return 0.0!
        End If

        Return value
    End Function

    Private Shared Function IsNumericOverflow(text As String) As Boolean
        If String.IsNullOrWhiteSpace(text) Then
            Return False
        End If

        Dim trimmed As String = text.Trim()
        ' Strings of three digits or fewer are shown as they are, so the "999+" cap applies from
        ' 1000 upward.
        If trimmed.Length <= 3 Then
            Return False
        End If

        For Each ch As Char In trimmed
            ' Any non-digit, such as a sign, a separator or the ellipsis, keeps the original text.
            If Not Char.IsDigit(ch) Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Shared Function IsLight(color As SkiaSharp.SKColor) As Boolean
        ' Computes weighted luminance from the Rec. 709 coefficients on 0–255 channels and ignores
        ' alpha. Yellow (255,255,0) gives about 236.6 and counts as light; blue (0,0,255) gives
        ' about 18.4 and counts as dark.
        Return CSng(0.2126 * color.Red + 0.7152 * color.Green + 0.0722 * color.Blue) >= 156.0!
    End Function

    Private Shared Function CollapseInlineWhitespace(value As String) As String
        Dim source As String = If(value, String.Empty)
        If source.Length = 0 Then
            Return String.Empty
        End If

        Dim builder As New StringBuilder(source.Length)
        Dim previousWasWhitespace As Boolean = False

        ' Each run of whitespace characters, including tabs and newlines, becomes one space. For
        ' example, "a \t\n b" becomes "a b".
        For Each ch As Char In source
            If Char.IsWhiteSpace(ch) Then
                If Not previousWasWhitespace Then
                    builder.Append(" "c)
                End If

                previousWasWhitespace = True
                Continue For
            End If

            builder.Append(ch)
            previousWasWhitespace = False
        Next

        ' The final Trim drops a space produced by leading or trailing whitespace when the input
        ' was not trimmed beforehand.
        Return builder.ToString().Trim()
    End Function
End Class

''' <summary>
''' An immutable set of readiness flags, whose values are fixed by the constructor arguments.
''' </summary>
Friend NotInheritable Class DRAVOLIOBadgeReadinessManifest

    Friend Sub New(status As DRAVOLIOBadgeReadinessStatus,
                   hasVisualPolicy As Boolean,
                   hasToneMatrix As Boolean,
                   hasOverflowPolicy As Boolean,
                   hasDisabledStatePolicy As Boolean,
                   hasSmallSizeProofPolicy As Boolean,
                   parallelBadgeRouteAbsent As Boolean)
        Me.Status = status
        Me.HasVisualPolicy = hasVisualPolicy
        Me.HasToneMatrix = hasToneMatrix
        Me.HasOverflowPolicy = hasOverflowPolicy
        Me.HasDisabledStatePolicy = hasDisabledStatePolicy
        Me.HasSmallSizeProofPolicy = hasSmallSizeProofPolicy
        Me.ParallelBadgeRouteAbsent = parallelBadgeRouteAbsent
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOBadgeReadinessStatus
    Friend ReadOnly Property HasVisualPolicy As Boolean
    Friend ReadOnly Property HasToneMatrix As Boolean
    Friend ReadOnly Property HasOverflowPolicy As Boolean
    Friend ReadOnly Property HasDisabledStatePolicy As Boolean
    Friend ReadOnly Property HasSmallSizeProofPolicy As Boolean
    Friend ReadOnly Property ParallelBadgeRouteAbsent As Boolean

    ''' <summary>
    ''' Returns the Ready status with every flag True; BuildReadinessManifest in the policy class
    ''' returns this instance.
    ''' </summary>
    Friend Shared Function Ready() As DRAVOLIOBadgeReadinessManifest
        Return New DRAVOLIOBadgeReadinessManifest(
            DRAVOLIOBadgeReadinessStatus.Ready,
            True,
            True,
            True,
            True,
            True,
            True)
    End Function
End Class
End Namespace
