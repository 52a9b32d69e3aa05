' Holds the text and color rules for the applied-filters bar as shared, stateless functions. Input
' strings go through NormalizeText, then get a per-role default when empty, then ClampText with a
' role-specific limit. BuildChipText and BuildSummary combine those results into display strings.
' Color resolution falls back from theme-context members to fixed values, and right-to-left
' detection turns a localization failure into a left-to-right answer.
Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.Localization

Namespace Components
    Friend NotInheritable Class DRAVOLIOAppliedFiltersBarPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each Normalize function substitutes an English default when the normalized text is empty
        ''' and otherwise clamps it. The limits are 64 characters for title and saved-view name, 42
        ''' for field label, 24 for operator and 68 for value.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim text As String = NormalizeText(value)
            Return If(text.Length = 0, "Applied filters", ClampText(text, 64))
        End Function

        Friend Shared Function NormalizeSavedViewName(value As String) As String
            Dim text As String = NormalizeText(value)
            Return If(text.Length = 0, "Unsaved view", ClampText(text, 64))
        End Function

        Friend Shared Function NormalizeFieldLabel(value As String) As String
            Dim text As String = NormalizeText(value)
            Return If(text.Length = 0, "Field", ClampText(text, 42))
        End Function

        Friend Shared Function NormalizeOperatorText(value As String) As String
            Dim text As String = NormalizeText(value)
            Return If(text.Length = 0, "is", ClampText(text, 24))
        End Function

        Friend Shared Function NormalizeValueText(value As String) As String
            Dim text As String = NormalizeText(value)
            ' Line feeds become spaces only after spaces were collapsed, so spaces beside a line
            ' feed remain. "a", space, line feed, space, "b" yields three spaces between the
            ' letters, and the 68 limit counts them.
            Return If(text.Length = 0, "Any", ClampText(text.Replace(Chr(10), " "), 68))
        End Function

        ''' <summary>
        ''' Null or whitespace-only input gives an empty string. Otherwise the text is trimmed, and
        ''' the replacement repeats until no double space remains, so five spaces become one. Tabs
        ''' and other whitespace inside the text stay as they are.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty
            Dim result As String = value.Trim()
            If result.Length = 0 Then Return String.Empty
            Do While result.Contains(New String(CChar(" "), 2))
                result = result.Replace(New String(CChar(" "), 2), " ")
            Loop
            Return result
        End Function

        ''' <summary>
        ''' A result longer than maxLength keeps maxLength - 1 characters plus an ellipsis, so its
        ''' length equals maxLength: "abcdef" at 4 becomes "abc…". A limit of zero or less returns
        ''' the text unchanged, and null becomes empty.
        ''' </summary>
        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim text As String = If(value, String.Empty)
            If maxLength <= 0 OrElse text.Length <= maxLength Then Return text
            Return text.Substring(0, Math.Max(0, maxLength - 1)) & ChrW(&H2026)
        End Function

        ''' <summary>
        ''' Each part is normalized on its own, so empty parts show as defaults: three empty parts
        ''' give "Field is Any".
        ''' </summary>
        Friend Shared Function BuildChipText(fieldLabel As String, operatorText As String, valueText As String) As String
            Return NormalizeFieldLabel(fieldLabel) & " " & NormalizeOperatorText(operatorText) & " " & NormalizeValueText(valueText)
        End Function

        ''' <summary>
        ''' Negative counts display as 0. Because the singular check uses the raw count, they read
        ''' as plural: -3 gives "0 active filters".
        ''' </summary>
        Friend Shared Function BuildSummary(filterCount As Integer, savedViewName As String) As String
            Dim countText As String = Math.Max(0, filterCount).ToString(CultureInfo.CurrentCulture)
            If filterCount = 1 Then Return countText & " active filter • " & NormalizeSavedViewName(savedViewName)
            Return countText & " active filters • " & NormalizeSavedViewName(savedViewName)
        End Function

        ''' <summary>
        ''' Estimates width from the character count as 34 plus 6.3 per character. Text shorter than
        ''' four characters counts as four, and the result is clamped to 96–260. Ten characters give
        ''' 97, and 36 or more reach 260.
        ''' </summary>
        Friend Shared Function EstimateChipWidthDip(text As String) As Single
            Dim length As Integer = Math.Max(4, If(text, String.Empty).Length)
            Return Math.Min(260F, Math.Max(96F, 34F + length * 6.3F))
        End Function

        ''' <summary>
        ''' Any exception from the localization lookup goes to the exception silencer, and the
        ''' result is reported as left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAppliedFiltersBarPolicy.ResolveRightToLeft", NameOf(ResolveRightToLeft), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\AppliedFiltersBar\DRAVOLIOAppliedFiltersBarPolicy.vb", 94)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Prefers the brand primary color, then the semantic Info color, then a fixed blue when
        ''' the context is null or both themes are.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As Theming.DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return New SkiaSharp.SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Primary text uses alpha 232 and muted text below uses alpha 158, out of 255. Colors come
        ''' from the theme when present and from the shared Values colors otherwise.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As Theming.DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            Return Values.Color.Text.Primary.WithAlpha(232)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As Theming.DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(158)
            Return Values.Color.Text.Secondary.WithAlpha(158)
        End Function

        ''' <summary>
        ''' This flag and the four after it each return a constant True and read no state.
        ''' </summary>
        Friend Shared Function HasNoQueryExecutionPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoProviderSynchronizationPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoSavedViewStoragePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDataGridOwnershipPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
