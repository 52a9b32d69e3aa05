' Holds the stateless rules the navigation rail applies to its inputs: text cleanup and length
' limits for titles, labels, badges, glyphs and keys, index and scroll-window clamping, a position
' summary string, right-to-left detection and theme colour lookup. Each text normalizer runs
' NormalizeText before any ClampText, so runs of spaces are collapsed before length is counted.
' The Has flags at the end are read by the readiness manifest when it decides its status.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming

Namespace Components
    Friend NotInheritable Class DRAVOLIONavigationRailPolicy
        ''' <summary>
        ''' The private constructor leaves the class usable only through its shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Blank titles become "Navigation"; longer ones are cut to 56 characters, counting the
        ''' trailing ellipsis.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim cleaned = NormalizeText(value)
            If cleaned.Length = 0 Then Return "Navigation"
            Return ClampText(cleaned, 56)
        End Function

        Friend Shared Function NormalizeLabel(value As String) As String
            Dim cleaned = NormalizeText(value)
            If cleaned.Length = 0 Then Return "Item"
            Return ClampText(cleaned, 64)
        End Function

        ''' <summary>
        ''' Badges have no fallback, so an empty result means no badge text.
        ''' </summary>
        Friend Shared Function NormalizeBadge(value As String) As String
            Return ClampText(NormalizeText(value), 8)
        End Function

        ''' <summary>
        ''' An explicit glyph keeps up to 3 characters. Otherwise the label's first character is
        ''' uppercased in the current culture, and with no label a bullet is used.
        ''' </summary>
        Friend Shared Function NormalizeGlyph(value As String, fallbackLabel As String) As String
            Dim cleaned = NormalizeText(value)
            If cleaned.Length > 0 Then Return ClampText(cleaned, 3)
            Dim label = NormalizeText(fallbackLabel)
            If label.Length = 0 Then Return "•"
            Return label.Substring(0, 1).ToUpper(CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' Missing keys are built from the prefix and the ordinal, with the ordinal floored at 1,
        ''' so prefix "item" with ordinal 0 gives "item1". Spaces become hyphens only after runs
        ''' have been collapsed, so "Home  Page" becomes "Home-Page".
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, ordinal As Integer) As String
            Dim cleaned = NormalizeText(value)
            If cleaned.Length = 0 Then cleaned = fallbackPrefix & Math.Max(1, ordinal).ToString(CultureInfo.InvariantCulture)
            cleaned = cleaned.Replace(" "c, "-"c)
            Return ClampText(cleaned, 64)
        End Function

        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty
            Dim cleaned = value.Trim()
            If cleaned.Length = 0 Then Return String.Empty
            ' Only plain spaces are collapsed, and the loop repeats, so a run of any length ends
            ' as one space; inner tabs are kept.
            Do While cleaned.Contains("  ")
                cleaned = cleaned.Replace("  ", " ")
            Loop
            Return cleaned
        End Function

        ''' <summary>
        ''' When maxLength is positive, the result never exceeds it, because one character is given
        ''' up for the ellipsis: ClampText("ABCDEFGHIJ", 8) returns "ABCDEFG…". A limit of zero or
        ''' less returns the text untouched.
        ''' </summary>
        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim cleaned = If(value, String.Empty)
            If maxLength <= 0 OrElse cleaned.Length <= maxLength Then Return cleaned
            Return cleaned.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

        ''' <summary>
        ''' Returns -1 for an empty list; otherwise it pins the index into the range 0 to count - 1.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Finds the first visible row so the selected row falls inside the window, moving the
        ''' window as little as possible and never past the last full page. Example: count 12,
        ''' visible 9, first 0 and index 10 give first 10 - 9 + 1 = 2, which is within maxFirst 3.
        ''' Empty lists or windows return 0, not -1.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(index As Integer, firstIndex As Integer, count As Integer, visibleCount As Integer) As Integer
            If count <= 0 OrElse visibleCount <= 0 Then Return 0

            Dim selected = ClampIndex(index, count)
            Dim first = Math.Max(0, firstIndex)
            Dim maxFirst = Math.Max(0, count - visibleCount)
            If selected < first Then first = selected
            If selected >= first + visibleCount Then first = selected - visibleCount + 1
            If first > maxFirst Then first = maxFirst
            If first < 0 Then first = 0
            Return first
        End Function

        ''' <summary>
        ''' Any failure in the localization lookup is passed to the silencer and treated as
        ''' left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIONavigationRailPolicy.ResolveRightToLeft", NameOf(ResolveRightToLeft), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\NavigationRail\DRAVOLIONavigationRailPolicy.vb", 100)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shows the 1-based position and uses the singular for one item. A negative selection
        ''' counts as the first item, so selectedIndex -1 with 3 items gives "1 / 3 items".
        ''' </summary>
        Friend Shared Function BuildSummary(itemCount As Integer, selectedIndex As Integer) As String
            If itemCount <= 0 Then Return "0 items"
            Dim currentText = (Math.Max(0, selectedIndex) + 1).ToString(CultureInfo.CurrentCulture)
            Dim countText = itemCount.ToString(CultureInfo.CurrentCulture)
            Dim unit = If(itemCount = 1, "item", "items")
            Return currentText & " / " & countText & " " & unit
        End Function

        ''' <summary>
        ''' The brand primary colour takes precedence over the semantic info colour; with neither
        ''' theme, a fixed RGB colour is used.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return New SkiaSharp.SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Both text colours keep the same alpha whether they come from the theme or from the
        ''' built-in values, so themed and unthemed rails fade text equally.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            Return Values.Color.Text.Primary.WithAlpha(232)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(160)
            Return Values.Color.Text.Secondary.WithAlpha(160)
        End Function

        ''' <summary>
        ''' Each of these checks returns True unconditionally, and the readiness manifest's status
        ''' is derived from what they return.
        ''' </summary>
        Friend Shared Function HasNoAppRouterPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPageHostOwnershipPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDrawerReplacementPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoContentHostingPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoNativeMenuPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
