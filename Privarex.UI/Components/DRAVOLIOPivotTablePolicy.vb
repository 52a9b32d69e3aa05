' Collects stateless helpers shared by the pivot table: text and key normalization, decimal
' formatting and coercion, unique key generation, index clamping and scroll positioning,
' right-to-left detection, a summary line and theme color fallbacks. The private constructor
' leaves only the Shared members in use. Keys pass through NormalizeKey before ResolveUniqueKey
' checks them for collisions. EnsureVisibleIndex treats a negative selection as none, which
' matches the -1 that ClampIndex returns for an empty list.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    ''' <summary>
    ''' Shared, UI-free policies for the Pivot Table skeleton.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPivotTablePolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' NormalizeText already substitutes the fallback for blank input; this extra check makes
        ''' sure the returned title is never empty.
        ''' </summary>
        Friend Shared Function NormalizeTitle(ByVal value As String) As String
            Dim result As String = NormalizeText(value, "Pivot table", 96)
            If result.Length = 0 Then Return "Pivot table"
            Return result
        End Function

        Friend Shared Function NormalizeColumnHeader(ByVal value As String) As String
            Return NormalizeText(value, "Column", 72)
        End Function

        Friend Shared Function NormalizeRowLabel(ByVal value As String) As String
            Return NormalizeText(value, "Row", 96)
        End Function

        ''' <summary>
        ''' Unlike NormalizeText, keys keep internal runs of spaces and are cut at 64 characters.
        ''' </summary>
        Friend Shared Function NormalizeKey(ByVal value As String,
                                            ByVal fallbackPrefix As String,
                                            ByVal fallbackIndex As Integer) As String
            Dim result As String = If(value, String.Empty).Trim()
            ' Blank input becomes prefix plus index, with the index floored at 1: ("", "row", 0)
            ' gives "row1".
            If result.Length = 0 Then result = fallbackPrefix & Math.Max(1, fallbackIndex).ToString(CultureInfo.InvariantCulture)
            result = result.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
            If result.Length > 64 Then result = result.Substring(0, 64)
            Return result
        End Function

        ''' <summary>
        ''' Steps run in order: trim, substitute the fallback for blank input, turn CR, LF and tab
        ''' into spaces, collapse runs of spaces, then truncate; a maxLength of zero or less
        ''' disables truncation.
        ''' </summary>
        Friend Shared Function NormalizeText(ByVal value As String,
                                             ByVal fallback As String,
                                             ByVal maxLength As Integer) As String
            Dim result As String = If(value, String.Empty).Trim()
            If result.Length = 0 Then result = If(fallback, String.Empty)
            result = result.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
            ' Repeats until no double space remains: "a", two tabs, "b" becomes "a  b" after the
            ' tab replacement and then "a b".
            Do While result.Contains("  ")
                result = result.Replace("  ", " ")
            Loop

            If maxLength > 0 AndAlso result.Length > maxLength Then
                result = result.Substring(0, maxLength)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Whole values get no decimals and others get two, in the current culture: under en-US,
        ''' 1234 gives "1,234" and 1234.567 gives "1,234.57".
        ''' </summary>
        Friend Shared Function FormatValue(ByVal value As Decimal) As String
            If value = Decimal.Truncate(value) Then
                Return value.ToString("N0", CultureInfo.CurrentCulture)
            End If
            Return value.ToString("N2", CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' Returns False with result 0 for Nothing or unparsable input; the six listed boxed
        ''' numeric types convert directly, and anything else is turned into text and parsed.
        ''' </summary>
        Friend Shared Function TryCoerceDecimal(ByVal value As Object, ByRef result As Decimal) As Boolean
            result = 0D
            If value Is Nothing Then Return False

            If TypeOf value Is Decimal Then
                result = CDec(value)
                Return True
            ElseIf TypeOf value Is Integer Then
                result = CDec(CInt(value))
                Return True
            ElseIf TypeOf value Is Long Then
                result = CDec(CLng(value))
                Return True
            ElseIf TypeOf value Is Short Then
                result = CDec(CShort(value))
                Return True
            ElseIf TypeOf value Is Single Then
                result = CDec(CSng(value))
                Return True
            ElseIf TypeOf value Is Double Then
                result = CDec(CDbl(value))
                Return True
            End If

            ' Parsing tries the current culture first, then the invariant culture; both allow
            ' surrounding whitespace, a leading or trailing sign, a decimal point, group
            ' separators and a currency symbol, but not exponents, so "1e3" fails both.
            Dim text As String = Convert.ToString(value, CultureInfo.CurrentCulture)
            If Decimal.TryParse(
                text,
                NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or
                NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or
                NumberStyles.AllowCurrencySymbol,
                CultureInfo.CurrentCulture,
                result) Then
                Return True
            End If

            If Decimal.TryParse(
                text,
                NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or
                NumberStyles.AllowLeadingSign Or NumberStyles.AllowTrailingSign Or
                NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or
                NumberStyles.AllowCurrencySymbol,
                CultureInfo.InvariantCulture,
                result) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Returns the normalized label when no used key matches it ignoring case; otherwise
        ''' appends "-2", "-3" and so on, so with "Sales" and "sales-2" used, "Sales" yields
        ''' "Sales-3".
        ''' </summary>
        Friend Shared Function ResolveUniqueKey(ByVal label As String,
                                                ByVal fallbackPrefix As String,
                                                ByVal fallbackIndex As Integer,
                                                ByVal usedKeys As IEnumerable(Of String)) As String
            ' Null and empty entries are skipped, and the set compares keys ignoring case.
            Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If usedKeys IsNot Nothing Then
                For Each key As String In usedKeys
                    If key IsNot Nothing AndAlso key.Length > 0 AndAlso Not used.Contains(key) Then
                        used.Add(key)
                    End If
                Next
            End If

            Dim candidate As String = NormalizeKey(label, fallbackPrefix, fallbackIndex)
            If Not used.Contains(candidate) Then Return candidate

            Dim baseKey As String = candidate
            ' Cutting the base to 56 characters keeps base plus "-" plus a suffix of up to five
            ' digits within 62 characters, under the 64-character key limit.
            If baseKey.Length > 56 Then baseKey = baseKey.Substring(0, 56)
            For suffix As Integer = 2 To 99999
                Dim nextKey As String = baseKey & "-" & suffix.ToString(CultureInfo.InvariantCulture)
                If Not used.Contains(nextKey) Then Return nextKey
            Next

            ' Reached only after every suffix from 2 to 99999 is taken; returns fallbackPrefix
            ' normalized as a key, or prefix plus index when the prefix is blank.
            Return NormalizeKey(fallbackPrefix, fallbackPrefix, fallbackIndex)
        End Function

        ''' <summary>
        ''' Returns -1 for an empty list, otherwise pins the index into 0 to count - 1: (7, 5) gives
        ''' 4 and (-2, 5) gives 0.
        ''' </summary>
        Friend Shared Function ClampIndex(ByVal index As Integer, ByVal count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Returns the top index that keeps the selected item visible while scrolling as little as
        ''' possible. Example: 20 items, 5 visible, top 3, selected 10: maxTop is 15 and 10 is past
        ''' row 7, so the new top is 10 - 5 + 1 = 6 and rows 6 to 10 show; selected 1 instead
        ''' returns 1.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(ByVal selectedIndex As Integer,
                                                  ByVal currentTopIndex As Integer,
                                                  ByVal itemCount As Integer,
                                                  ByVal maxVisible As Integer) As Integer
            If itemCount <= 0 Then Return 0
            Dim maxTop As Integer = Math.Max(0, itemCount - maxVisible)
            Dim top As Integer = Math.Max(0, Math.Min(currentTopIndex, maxTop))
            ' A negative selection only clamps the current top into the range 0 to maxTop.
            If selectedIndex < 0 Then Return top
            If selectedIndex < top Then Return Math.Max(0, selectedIndex)
            If selectedIndex >= top + maxVisible Then Return Math.Max(0, Math.Min(maxTop, selectedIndex - maxVisible + 1))
            Return top
        End Function

        ''' <summary>
        ''' Any exception from the localization lookup is handed to the silencer, and the result
        ''' falls back to left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    NameOf(DRAVOLIOPivotTablePolicy) & ".ResolveRightToLeft",
                    NameOf(ResolveRightToLeft))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Singular wording is used only for exactly 1, so zero reads "0 rows"; under en-US, (3, 2,
        ''' 1500.5) gives "3 rows • 2 columns • total 1,500.50".
        ''' </summary>
        Friend Shared Function BuildSummary(ByVal rowCount As Integer,
                                            ByVal columnCount As Integer,
                                            ByVal grandTotal As Decimal) As String
            Dim rows As String = If(rowCount = 1, "1 row", rowCount.ToString(CultureInfo.CurrentCulture) & " rows")
            Dim columns As String = If(columnCount = 1, "1 column", columnCount.ToString(CultureInfo.CurrentCulture) & " columns")
            Return rows & " • " & columns & " • total " & FormatValue(grandTotal)
        End Function

        ''' <summary>
        ''' Precedence is the brand primary color, then the semantic Info color, then a fixed RGB
        ''' value when the context or both themes are missing.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return New SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Both text colors use the theme's text color when present and otherwise the Color.Text
        ''' default, with alpha 232 of 255 here and 164 for muted text.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            Return Color.Text.Primary.WithAlpha(232)
        End Function

        Friend Shared Function ResolveMutedTextColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(164)
            Return Color.Text.Secondary.WithAlpha(164)
        End Function

        Friend Shared Function HasNoDatabasePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoQueryEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoExcelEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoOlapEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoExternalProviderPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDataGridWrapperPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasPivotSourceProjectionPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasAggregationEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasDrilldownSnapshotPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasExportSnapshotPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMatrixWindowingProofPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMultiLevelGroupingPolicyPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasExportWriterPolicyPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
