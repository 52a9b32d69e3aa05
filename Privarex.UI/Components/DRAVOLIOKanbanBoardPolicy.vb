' Holds static rules shared by the kanban board and its gates. They cover text and key
' normalization with fixed length caps, index clamping, the scroll math that keeps a selected
' column or card inside a 4-column by 5-card window, and theme colors with fixed fallbacks. The
' capability flags at the end return constants; the readiness manifest reads them to derive its
' status, and the gates check them before probing a board.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp
Imports System.Globalization

Namespace Components
Friend NotInheritable Class DRAVOLIOKanbanBoardPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Nothing or whitespace-only input becomes "Kanban board"; any other title is cleaned and
    ''' capped at 96 characters.
    ''' </summary>
    Friend Shared Function NormalizeTitle(ByVal value As String) As String
        Dim normalizedValue = NormalizeText(value, "Kanban board", 96)
        Return If(normalizedValue.Length = 0, "Kanban board", normalizedValue)
    End Function

    Friend Shared Function NormalizeColumnTitle(ByVal value As String) As String
        Return NormalizeText(value, "Column", 72)
    End Function

    Friend Shared Function NormalizeCardTitle(ByVal value As String) As String
        Return NormalizeText(value, "Untitled card", 96)
    End Function

    ''' <summary>
    ''' Detail and badge fall back to an empty string, so blank input stays blank rather than
    ''' gaining placeholder text; the caps are 128 and 24 characters.
    ''' </summary>
    Friend Shared Function NormalizeCardDetail(ByVal value As String) As String
        Return NormalizeText(value, String.Empty, 128)
    End Function

    Friend Shared Function NormalizeBadgeText(ByVal value As String) As String
        Return NormalizeText(value, String.Empty, 24)
    End Function

    ''' <summary>
    ''' Unlike NormalizeText, this only trims, so inner whitespace and line breaks are kept. Blank
    ''' input becomes the prefix plus the index raised to at least 1, so ("card-", 0) gives "card-1"
    ''' and ("card-", 7) gives "card-7". The 64-character cap applies to that generated key as well.
    ''' </summary>
    Friend Shared Function NormalizeKey(ByVal value As String, ByVal fallbackPrefix As String, ByVal fallbackIndex As Integer) As String
        Dim normalizedValue = If(value, String.Empty).Trim()
        If normalizedValue.Length = 0 Then
            normalizedValue = fallbackPrefix & Math.Max(1, fallbackIndex).ToString(CultureInfo.InvariantCulture)
        End If

        If normalizedValue.Length > 64 Then
            normalizedValue = normalizedValue.Substring(0, 64)
        End If

        Return normalizedValue
    End Function

    ''' <summary>
    ''' The fallback is substituted before cleaning, so it is also flattened and truncated. CR, LF
    ''' and tab each become a space, then the loop collapses runs of spaces; one Replace turns three
    ''' spaces into two, which is why it repeats. For example, "a" &amp; vbCrLf &amp; vbTab &amp;
    ''' "b" ends as "a b". A maxLength of 0 or less disables truncation.
    ''' </summary>
    Friend Shared Function NormalizeText(ByVal value As String, ByVal fallback As String, ByVal maxLength As Integer) As String
        Dim normalizedValue = If(value, String.Empty).Trim()
        If normalizedValue.Length = 0 Then
            normalizedValue = If(fallback, String.Empty)
        End If

        normalizedValue = normalizedValue.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
        Do While normalizedValue.Contains("  ")
            normalizedValue = normalizedValue.Replace("  ", " ")
        Loop

        If maxLength > 0 AndAlso normalizedValue.Length > maxLength Then
            normalizedValue = normalizedValue.Substring(0, maxLength)
        End If

        Return normalizedValue
    End Function

    ''' <summary>
    ''' Returns -1 for an empty range so callers can tell that no valid index exists; otherwise
    ''' clamps into 0..count-1, so (7, 5) gives 4 and (-3, 5) gives 0.
    ''' </summary>
    Friend Shared Function ClampIndex(ByVal index As Integer, ByVal count As Integer) As Integer
        If count <= 0 Then
            Return -1
        End If

        If index < 0 Then
            Return 0
        End If

        If index >= count Then
            Return count - 1
        End If

        Return index
    End Function

    ''' <summary>
    ''' Returns the left index of a 4-column window that keeps selectedIndex visible, moving as
    ''' little as possible. With 10 columns, left 0 and selected 9: maxLeft is 6 and 9 &gt;= 0 + 4,
    ''' so the result is min(6, 9 - 3) = 6, showing columns 6 to 9. A negative selection only
    ''' re-bounds the current left index.
    ''' </summary>
    Friend Shared Function EnsureVisibleColumnIndex(ByVal selectedIndex As Integer, ByVal currentLeftIndex As Integer, ByVal columnCount As Integer) As Integer
        If columnCount <= 0 Then
            Return 0
        End If

        Dim maxLeft = Math.Max(0, columnCount - 4)
        Dim boundedLeft = Math.Max(0, Math.Min(currentLeftIndex, maxLeft))
        If selectedIndex < 0 Then
            Return boundedLeft
        End If

        If selectedIndex < boundedLeft Then
            Return Math.Max(0, selectedIndex)
        End If

        If selectedIndex >= boundedLeft + 4 Then
            Return Math.Max(0, Math.Min(maxLeft, selectedIndex - 4 + 1))
        End If

        Return boundedLeft
    End Function

    ''' <summary>
    ''' Applies the same rule with a 5-card window. For 1000 cards, top 0 and selected 500, maxTop
    ''' is 995 and the result is 500 - 4 = 496, so cards 496 to 500 are visible. Selecting 2 while
    ''' top is 10 jumps back to 2.
    ''' </summary>
    Friend Shared Function EnsureVisibleCardIndex(ByVal selectedIndex As Integer, ByVal currentTopIndex As Integer, ByVal cardCount As Integer) As Integer
        If cardCount <= 0 Then
            Return 0
        End If

        Dim maxTop = Math.Max(0, cardCount - 5)
        Dim boundedTop = Math.Max(0, Math.Min(currentTopIndex, maxTop))
        If selectedIndex < 0 Then
            Return boundedTop
        End If

        If selectedIndex < boundedTop Then
            Return Math.Max(0, selectedIndex)
        End If

        If selectedIndex >= boundedTop + 5 Then
            Return Math.Max(0, Math.Min(maxTop, selectedIndex - 5 + 1))
        End If

        Return boundedTop
    End Function

    Friend Shared Function ResolveRightToLeft() As Boolean
        Try
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            ' LAYOUT BOUNDARY: RTL culture lookup is cosmetic, resolves through the deterministic LTR fallback, and reports the swallowed localization exception.
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                ex,
                NameOf(DRAVOLIOKanbanBoardPolicy) & "." & NameOf(ResolveRightToLeft),
                NameOf(ResolveRightToLeft),
                "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Data\KanbanBoard\DRAVOLIOKanbanBoardPolicy.vb",
                106
            )
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Singular forms are used only for exactly 1, so 0 reads "0 columns"; (2, 1) gives "2 columns
    ''' • 1 card", with counts formatted in the current culture.
    ''' </summary>
    Friend Shared Function BuildSummary(ByVal columnCount As Integer, ByVal cardCount As Integer) As String
        Dim columnText = If(columnCount = 1, "1 column", columnCount.ToString(CultureInfo.CurrentCulture) & " columns")
        Dim cardText = If(cardCount = 1, "1 card", cardCount.ToString(CultureInfo.CurrentCulture) & " cards")
        Return columnText & " • " & cardText
    End Function

    ''' <summary>
    ''' Precedence is the brand primary color, then the semantic info color, then a fixed opaque
    ''' color when the context or both themes are Nothing.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If

        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If

        Return New SKColor(64, 132, 246)
    End Function

    ''' <summary>
    ''' Both branches apply the same alpha, 232 of 255, so the fallback matches the themed color's
    ''' transparency; the muted variant below uses 164 the same way.
    ''' </summary>
    Friend Shared Function ResolvePrimaryTextColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
        End If

        Return Values.Color.Text.Primary.WithAlpha(232)
    End Function

    Friend Shared Function ResolveMutedTextColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(164)
        End If

        Return Values.Color.Text.Secondary.WithAlpha(164)
    End Function

    ''' <summary>
    ''' The capability flags from here on return constants with no runtime check, so editing one
    ''' changes the status that the readiness manifest's CreateDefault derives.
    ''' </summary>
    Friend Shared Function HasNoTaskPersistencePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoWorkflowEnginePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoRemoteProviderPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoOsDragDropRuntimePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoBackgroundSyncPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoDataGridOrListViewWrapperPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function

    Friend Shared Function HasDataSourceProjectionPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasBoardSnapshotPersistencePath() As Boolean
        Return True
    End Function

    Friend Shared Function HasCardReorderPath() As Boolean
        Return True
    End Function

    Friend Shared Function HasWipDropRuleContractPath() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This flag is derived rather than constant: it turns False if any of the four flags it
    ''' combines does, and the manifest then counts it as missing evidence.
    ''' </summary>
    Friend Shared Function HasIntentionalDetachWriteBackPolicyPath() As Boolean
        Return HasDataSourceProjectionPath() _
            AndAlso HasCardReorderPath() _
            AndAlso HasNoRemoteProviderPath() _
            AndAlso HasNoBackgroundSyncPath()
    End Function

    Friend Shared Function HasLargeBoardWindowingProofPath() As Boolean
        Return True
    End Function

End Class
End Namespace
