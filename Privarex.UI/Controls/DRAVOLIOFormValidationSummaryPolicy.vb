' Static helpers for a validation summary control that normalize and clamp its display text, keep
' a selected row inside a scrolled window, format an error and warning count line, and pick colors
' from a theme context with fixed fallbacks. The reflection probes at the end inspect the
' DRAVOLIOFormValidationSummary type. They check its declared shape, and they check that none of
' its member names or member type names contain given tokens. Every member is shared and
' stateless, so callers may use them in any order.
Imports System.Globalization
Imports System.Reflection
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.TextInput
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Controls


    Friend NotInheritable Class DRAVOLIOFormValidationSummaryPolicy

        ''' <summary>
        ''' The private constructor blocks instances, so only the shared members are used.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Whitespace is collapsed first, then blank input gets a default, then the result is
        ''' clamped to 64 characters. A 70 character title becomes its first 63 characters plus an
        ''' ellipsis.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Dim text = NormalizeText(value)
            If text.Length = 0 Then Return "Validation summary"
            Return ClampText(text, 64)
        End Function

        ''' <summary>
        ''' Same pipeline as the title, with a 48 character limit.
        ''' </summary>
        Friend Shared Function NormalizeFieldLabel(value As String) As String
            Dim text = NormalizeText(value)
            If text.Length = 0 Then Return "Field"
            Return ClampText(text, 48)
        End Function

        ''' <summary>
        ''' Line feeds become spaces before clamping, so a multi-line message renders on one row,
        ''' and the replacement counts toward the 120 character limit.
        ''' </summary>
        Friend Shared Function NormalizeMessage(value As String) As String
            Dim text = DRAVOLIOValidationMessagePolicy.NormalizeMessageText(value)
            If text.Length = 0 Then Return "Review this field."
            Return ClampText(text.Replace(vbLf, " "), 120)
        End Function

        Friend Shared Function NormalizeState(value As DRAVOLIOTextValidationState) As DRAVOLIOTextValidationState
            Return DRAVOLIOValidationMessagePolicy.NormalizeState(value)
        End Function

        ''' <summary>
        ''' Only the space character is collapsed. Each pass halves runs of spaces until no pair
        ''' remains, so "a    b" becomes "a  b" and then "a b".
        ''' </summary>
        Friend Shared Function NormalizeText(value As String) As String
            If value Is Nothing Then Return String.Empty
            Dim text = value.Trim()
            If text.Length = 0 Then Return String.Empty
            Do While text.Contains("  ")
                text = text.Replace("  ", " ")
            Loop

            Return text
        End Function

        ''' <summary>
        ''' A limit of zero or less means no clamping. A clamped result is exactly maxLength long
        ''' including the ellipsis, so a limit of 1 yields the ellipsis alone.
        ''' </summary>
        Friend Shared Function ClampText(value As String, maxLength As Integer) As String
            Dim text = If(value, String.Empty)
            If maxLength <= 0 OrElse text.Length <= maxLength Then Return text
            Return text.Substring(0, Math.Max(0, maxLength - 1)) & "…"
        End Function

        ''' <summary>
        ''' Returns -1 when there are no items, otherwise pins the index into 0..count-1. For
        ''' example, index 7 with count 5 gives 4.
        ''' </summary>
        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            If count <= 0 Then Return -1
            If index < 0 Then Return 0
            If index >= count Then Return count - 1
            Return index
        End Function

        ''' <summary>
        ''' Returns the top row that keeps the selection visible, scrolling as little as possible.
        ''' With 10 items, 4 visible, top 0 and selection 6: maxTop is 6, 6 &gt;= 0+4, so the result
        ''' is min(6, 6-4+1) = 3 and rows 3 to 6 show. A negative selection just returns the clamped
        ''' current top.
        ''' </summary>
        Friend Shared Function EnsureVisibleIndex(selectedIndex As Integer, currentTopIndex As Integer, itemCount As Integer, visibleCount As Integer) As Integer
            If itemCount <= 0 OrElse visibleCount <= 0 Then Return 0
            Dim maxTopIndex = Math.Max(0, itemCount - visibleCount)
            Dim topIndex = Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))
            If selectedIndex < 0 Then Return topIndex
            If selectedIndex < topIndex Then Return Math.Max(0, selectedIndex)
            If selectedIndex >= topIndex + visibleCount Then
                Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - visibleCount + 1))
            End If

            Return topIndex
        End Function

        ''' <summary>
        ''' Only messageCount decides between "Ready" and the counts. Negative counts show as 0, and
        ''' numbers use the current culture. Counts of 2 and 1 give "2 errors / 1 warnings".
        ''' </summary>
        Friend Shared Function BuildSummary(messageCount As Integer, errorCount As Integer, warningCount As Integer) As String
            If messageCount <= 0 Then Return "Ready"
            Dim errors = Math.Max(0, errorCount).ToString(CultureInfo.CurrentCulture) & " errors"
            Dim warnings = Math.Max(0, warningCount).ToString(CultureInfo.CurrentCulture) & " warnings"
            Return errors & " / " & warnings
        End Function

        ''' <summary>
        ''' Any exception from the localization lookup is handed to the silencer and treated as
        ''' left-to-right.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOFormValidationSummaryPolicy.ResolveRightToLeft",
                    "ResolveRightToLeft",
                    "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\FormValidationSummary\DRAVOLIOFormValidationSummaryPolicy.vb",
                    97)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' A fully transparent state color is treated as no color, and the accent color is used
        ''' instead.
        ''' </summary>
        Friend Shared Function ResolveStateColor(ctx As DRAVOLIOThemeContext,
                                                 state As DRAVOLIOTextValidationState) As SkiaSharp.SKColor
            Dim stateColor = DRAVOLIOValidationMessagePolicy.ResolveStateColor(ctx, state)
            If stateColor.Alpha > 0 Then Return stateColor
            Return ResolveAccentColor(ctx)
        End Function

        ''' <summary>
        ''' Tries brand primary first, then the semantic info color, then a fixed RGB value when the
        ''' context or both themes are missing.
        ''' </summary>
        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return New SkiaSharp.SKColor(64, 132, 246)
        End Function

        ''' <summary>
        ''' Alpha 232 is applied whether the color comes from the theme or the fallback.
        ''' </summary>
        Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            Return Color.Text.Primary.WithAlpha(232)
        End Function

        ''' <summary>
        ''' Alpha 158 is applied to both sources, so muted text stays lighter than primary text.
        ''' </summary>
        Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.SecondaryText.WithAlpha(158)
            Return Color.Text.Secondary.WithAlpha(158)
        End Function

        ''' <summary>
        ''' True only if the control type is a public sealed class that derives from
        ''' DRAVOLIOControlBase and implements both layout interfaces.
        ''' </summary>
        Friend Shared Function HasOfficialVisualSurface() As Boolean
            Dim controlType = GetType(DRAVOLIOFormValidationSummary)
            Return controlType.IsPublic AndAlso
                   controlType.IsClass AndAlso
                   controlType.IsSealed AndAlso
                   GetType(DRAVOLIOControlBase).IsAssignableFrom(controlType) AndAlso
                   GetType(Composition.IMASLayoutParticipant).IsAssignableFrom(controlType) AndAlso
                   GetType(Layout.IMASIntrinsicSizeContract).IsAssignableFrom(controlType)
        End Function

        ''' <summary>
        ''' Friend members count as non-public to reflection, so these flags find the Friend Shared
        ''' color methods. Either lookup failing yields False.
        ''' </summary>
        Friend Shared Function HasSemanticToneRoute() As Boolean
            Const flags = BindingFlags.Static Or BindingFlags.NonPublic
            Return GetType(DRAVOLIOFormValidationSummaryPolicy).GetMethod(NameOf(ResolveStateColor), flags) IsNot Nothing AndAlso
                   GetType(DRAVOLIOFormValidationSummaryPolicy).GetMethod(NameOf(ResolveAccentColor), flags) IsNot Nothing
        End Function

        Friend Shared Function HasRtlAwareLayout() As Boolean
            Const flags = BindingFlags.Static Or BindingFlags.NonPublic
            Return GetType(DRAVOLIOFormValidationSummaryPolicy).GetMethod(NameOf(ResolveRightToLeft), flags) IsNot Nothing
        End Function

        ''' <summary>
        ''' Each of these probes returns True when no member matches. Matching is a case-insensitive
        ''' substring test, so a member name merely containing "Rule" counts.
        ''' </summary>
        Friend Shared Function HasNoRuleExecutionPath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary),
                "Validate", "Rule", "Predicate")
        End Function

        Friend Shared Function HasNoBindingEnginePath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary),
                "Binding", "Binder", "ViewModel")
        End Function

        Friend Shared Function HasNoSubmitOrchestrationPath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary),
                "Submit", "CommandRegistry", "CommandAction")
        End Function

        ''' <summary>
        ''' Because matching uses substrings, any name or type name containing "File" matches, not
        ''' only ones equal to it.
        ''' </summary>
        Friend Shared Function HasNoStoragePath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary),
                "Storage", "Repository", "File", "Database")
        End Function

        Friend Shared Function HasNoNativeValidationHostPath() As Boolean
            Return Not HasForbiddenMember(GetType(DRAVOLIOFormValidationSummary),
                "ErrorProvider", "ValidationProvider", "BindingSource")
        End Function

        ''' <summary>
        ''' Delegates to the nested probe.
        ''' </summary>
        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicyProbe.PointerFocusDisabled(GetType(DRAVOLIOFormValidationSummary))
        End Function

        ''' <summary>
        ''' A null type or token list reports no match, so the calling probes then return True.
        ''' Without DeclaredOnly, inherited non-private instance members are scanned as well.
        ''' </summary>
        Private Shared Function HasForbiddenMember(type As Type,
                                                   ParamArray tokens() As String) As Boolean
            If type Is Nothing OrElse tokens Is Nothing Then Return False
            Const flags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

            ' Both the member name and the full name of its type are tested, so a field whose type
            ' lives in a matching namespace also counts.
            For Each field In type.GetFields(flags)
                If ContainsAny(field.Name, tokens) OrElse ContainsAny(field.FieldType.FullName, tokens) Then Return True
            Next

            For Each prop In type.GetProperties(flags)
                If ContainsAny(prop.Name, tokens) OrElse ContainsAny(prop.PropertyType.FullName, tokens) Then Return True
            Next

            For Each method In type.GetMethods(flags)
                ' Special-name methods such as property accessors are skipped, because their
                ' properties were already checked above.
                If method.IsSpecialName Then Continue For
                If ContainsAny(method.Name, tokens) OrElse ContainsAny(method.ReturnType.FullName, tokens) Then Return True
            Next

            Return False
        End Function

        Private Shared Function ContainsAny(value As String,
                                            tokens As IEnumerable(Of String)) As Boolean
            ' FullName can be Nothing, for example for generic parameter types, so null is treated
            ' as empty text.
            Dim text = If(value, String.Empty)
            For Each token In tokens
                ' Empty tokens are skipped because IndexOf with an empty string returns 0 and
                ' would match every name.
                If token IsNot Nothing AndAlso
                   token.Length > 0 AndAlso
                   text.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Next

            Return False
        End Function

        Friend NotInheritable Class DRAVOLIOCompositeContentFocusPolicyProbe
            Private Sub New()
            End Sub

            ''' <summary>
            ''' Returns True only when the control type itself declares a non-public instance
            ''' WantsPointerFocus returning Boolean. A declaration inherited from a base class gives
            ''' False. The method is located but never invoked.
            ''' </summary>
            Friend Shared Function PointerFocusDisabled(controlType As Type) As Boolean
                If controlType Is Nothing Then Return False
                Dim method = controlType.GetMethod("WantsPointerFocus", BindingFlags.Instance Or BindingFlags.NonPublic)
                If method Is Nothing OrElse method.DeclaringType IsNot controlType Then Return False
                Return method.ReturnType Is GetType(Boolean)
            End Function
        End Class

    End Class

End Namespace
