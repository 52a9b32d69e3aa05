' Shared helpers that sanitize filter builder text and rules, turn rules into captions, and
' resolve scroll position, reading direction and theme colors. Caller text goes through
' NormalizeText, which flattens whitespace, trims and truncates to a per-kind limit. Fallbacks
' such as "Field" apply only after that. Operators are normalized before captioning or value
' checks, so unknown enum values behave like Equals. Color helpers prefer the theme context and
' fall back when its parts are Nothing. The class has no instances and no state.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components

    Friend NotInheritable Class DRAVOLIOFilterBuilderPolicy

        ''' <summary>
        ''' Character limits applied after whitespace is collapsed and trimmed.
        ''' </summary>
        Friend Const MaxTitleLength As Integer = 96
        Friend Const MaxFieldLength As Integer = 80
        Friend Const MaxValueLength As Integer = 120

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitle(value As String) As String
            Dim normalized As String = NormalizeText(value, MaxTitleLength)
            If normalized.Length = 0 Then
                Return "Filter builder"
            End If
            Return normalized
        End Function

        Friend Shared Function NormalizeFieldName(value As String) As String
            Dim normalized As String = NormalizeText(value, MaxFieldLength)
            If normalized.Length = 0 Then
                Return "Field"
            End If
            Return normalized
        End Function

        ''' <summary>
        ''' No placeholder here, so an empty string can come back; BuildRuleSummary supplies "Value"
        ''' itself.
        ''' </summary>
        Friend Shared Function NormalizeValueText(value As String) As String
            Return NormalizeText(value, MaxValueLength)
        End Function

        ''' <summary>
        ''' Nothing becomes empty, and each whitespace run becomes one space before trimming, so
        ''' truncation counts visible text. Two spaces, "Name", a CRLF, a tab, "City" and a space
        ''' give "Name City". A maxLength of 0 or less disables truncation.
        ''' </summary>
        Friend Shared Function NormalizeText(value As String, maxLength As Integer) As String
            Dim normalized As String = CollapseSpaces(If(value, String.Empty) _
                .Replace(vbCrLf, " ") _
                .Replace(vbCr, " ") _
                .Replace(vbLf, " ")).Trim()
            Dim limit As Integer = Math.Max(0, maxLength)
            If limit > 0 AndAlso normalized.Length > limit Then
                Return normalized.Substring(0, limit)
            End If
            Return normalized
        End Function

        ''' <summary>
        ''' Every character Char.IsWhiteSpace accepts, tabs and non-breaking spaces included,
        ''' becomes one ordinary space per run; previousWasSpace stops a run from emitting a second
        ''' space.
        ''' </summary>
        Private Shared Function CollapseSpaces(value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return String.Empty
            End If

            Dim chars As New List(Of Char)(value.Length)
            Dim previousWasSpace As Boolean = False
            For Each item As Char In value
                Dim isSpace As Boolean = Char.IsWhiteSpace(item)
                If isSpace Then
                    If Not previousWasSpace Then
                        chars.Add(" "c)
                    End If
                Else
                    chars.Add(item)
                End If
                previousWasSpace = isSpace
            Next
            Return New String(chars.ToArray())
        End Function

        ''' <summary>
        ''' Values outside the listed members, such as an arbitrary cast integer, map to Equals.
        ''' </summary>
        Friend Shared Function NormalizeOperator(value As DRAVOLIOFilterOperator) As DRAVOLIOFilterOperator
            Select Case value
                Case DRAVOLIOFilterOperator.Equals, DRAVOLIOFilterOperator.NotEquals, DRAVOLIOFilterOperator.Contains,
                     DRAVOLIOFilterOperator.StartsWith, DRAVOLIOFilterOperator.EndsWith, DRAVOLIOFilterOperator.GreaterThan,
                     DRAVOLIOFilterOperator.GreaterOrEqual, DRAVOLIOFilterOperator.LessThan, DRAVOLIOFilterOperator.LessOrEqual,
                     DRAVOLIOFilterOperator.IsEmpty, DRAVOLIOFilterOperator.IsNotEmpty
                    Return value
                Case Else
                    Return DRAVOLIOFilterOperator.Equals
            End Select
        End Function

        ''' <summary>
        ''' Equals has no case of its own; it and any unknown value reach Case Else and read "is".
        ''' </summary>
        Friend Shared Function BuildOperatorCaption(value As DRAVOLIOFilterOperator) As String
            Select Case NormalizeOperator(value)
                Case DRAVOLIOFilterOperator.NotEquals
                    Return "is not"
                Case DRAVOLIOFilterOperator.Contains
                    Return "contains"
                Case DRAVOLIOFilterOperator.StartsWith
                    Return "starts with"
                Case DRAVOLIOFilterOperator.EndsWith
                    Return "ends with"
                Case DRAVOLIOFilterOperator.GreaterThan
                    Return ">"
                Case DRAVOLIOFilterOperator.GreaterOrEqual
                    Return ">="
                Case DRAVOLIOFilterOperator.LessThan
                    Return "<"
                Case DRAVOLIOFilterOperator.LessOrEqual
                    Return "<="
                Case DRAVOLIOFilterOperator.IsEmpty
                    Return "is empty"
                Case DRAVOLIOFilterOperator.IsNotEmpty
                    Return "is not empty"
                Case Else
                    Return "is"
            End Select
        End Function

        ''' <summary>
        ''' Only IsEmpty and IsNotEmpty ignore the value text; unknown values count as Equals and
        ''' use it.
        ''' </summary>
        Friend Shared Function OperatorUsesValue(value As DRAVOLIOFilterOperator) As Boolean
            Dim normalized As DRAVOLIOFilterOperator = NormalizeOperator(value)
            Return normalized <> DRAVOLIOFilterOperator.IsEmpty _
                AndAlso normalized <> DRAVOLIOFilterOperator.IsNotEmpty
        End Function

        ''' <summary>
        ''' Nothing gives an empty list and null entries are skipped. Each rule is copied through
        ''' its Clone, and copying stops once 64 are held, so 70 non-null rules yield the first 64.
        ''' </summary>
        Friend Shared Function CloneRules(rules As IEnumerable(Of DRAVOLIOFilterRule)) As List(Of DRAVOLIOFilterRule)
            Dim values As New List(Of DRAVOLIOFilterRule)
            If rules Is Nothing Then
                Return values
            End If

            For Each item As DRAVOLIOFilterRule In rules
                If item Is Nothing Then
                    Continue For
                End If
                values.Add(item.Clone())
                If values.Count >= 64 Then
                    Exit For
                End If
            Next
            Return values
        End Function

        ''' <summary>
        ''' An empty list or a negative index gives -1; otherwise the index is capped at the last
        ''' item, so 7 with count 3 gives 2.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then
                Return -1
            End If
            If index < 0 Then
                Return -1
            End If
            Return Math.Min(index, count - 1)
        End Function

        ''' <summary>
        ''' Moves a five-row window as little as needed to show the selection, after clamping the
        ''' top to 0..itemCount-5. With 12 items, top 9 clamps to 7 and selecting 3 moves the top to
        ''' 3. From top 0, selecting 6 moves the top to 2, which shows rows 2 to 6.
        ''' </summary>
        Friend Shared Function EnsureVisibleTopIndex(selectedIndex As Integer,
                                                     currentTopIndex As Integer,
                                                     itemCount As Integer) As Integer
            If itemCount <= 0 Then
                Return 0
            End If

            Dim maxVisibleRows As Integer = 5
            Dim maxTopIndex As Integer = Math.Max(0, itemCount - maxVisibleRows)
            Dim nextTopIndex As Integer = Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))
            If selectedIndex < 0 Then
                Return nextTopIndex
            End If
            If selectedIndex < nextTopIndex Then
                Return Math.Max(0, selectedIndex)
            End If
            If selectedIndex >= nextTopIndex + maxVisibleRows Then
                Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - maxVisibleRows + 1))
            End If
            Return nextTopIndex
        End Function

        ''' <summary>
        ''' Any exception from the localization lookup goes to the silencer and is treated as
        ''' left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOFilterBuilderPolicy.ResolveRightToLeft",
                    "ResolveRightToLeft")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The value is dropped for IsEmpty and IsNotEmpty and replaced by "Value" when it
        ''' normalizes to empty. A field of " City " with Contains and a value of spaces gives "City
        ''' contains Value", and with IsEmpty it gives "City is empty".
        ''' </summary>
        Friend Shared Function BuildRuleSummary(rule As DRAVOLIOFilterRule) As String
            If rule Is Nothing Then
                Return String.Empty
            End If

            Dim fieldName As String = NormalizeFieldName(rule.FieldName)
            Dim operatorCaption As String = BuildOperatorCaption(rule.FilterOperator)
            If Not OperatorUsesValue(rule.FilterOperator) Then
                Return fieldName & " " & operatorCaption
            End If

            Dim valueText As String = NormalizeValueText(rule.ValueText)
            If valueText.Length = 0 Then
                valueText = "Value"
            End If
            Return fieldName & " " & operatorCaption & " " & valueText
        End Function

        ''' <summary>
        ''' Negative counts share the empty message; 3 gives "3 active filters", with the number
        ''' formatted for the current culture.
        ''' </summary>
        Friend Shared Function BuildFooterSummary(count As Integer) As String
            If count <= 0 Then
                Return "No filters added"
            End If
            If count = 1 Then
                Return "1 active filter"
            End If
            Return count.ToString(CultureInfo.CurrentCulture) & " active filters"
        End Function

        ''' <summary>
        ''' Brand primary wins, then the semantic Info color, then a fixed RGB color when the
        ''' context or both themes are Nothing.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If
            Return New SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Primary text uses alpha 232 of 255, whether it comes from the context or the static
        ''' palette.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            End If
            Return Color.Text.Primary.WithAlpha(232)
        End Function

        ''' <summary>
        ''' Muted text uses alpha 164, weaker than the 232 used for primary text.
        ''' </summary>
        Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(164)
            End If
            Return Color.Text.Secondary.WithAlpha(164)
        End Function

        ''' <summary>
        ''' These constant results feed DRAVOLIOFilterBuilderReadinessManifest.CreateDefault. Returning
        ''' False from any of them moves its status to a blocked value.
        ''' </summary>
        Friend Shared Function HasNoQueryExecutionPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoSqlOrLinqTranslatorPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDataBindingEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoProviderSyncPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDataGridWrapperPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

End Namespace
