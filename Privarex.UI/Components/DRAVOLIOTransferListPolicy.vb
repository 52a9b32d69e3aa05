' Provides shared helpers for a transfer list with no dependence on layout: it trims and filters
' item text, caps the item count, clamps selection indexes and keeps a selected row inside a fixed
' scroll window. It also reads the text direction without letting exceptions through and picks
' theme colors in a fixed order of preference. The parameterless Has… functions return constant
' True values that DRAVOLIOTransferListReadinessManifest.CreateDefault reads. Every member is
' Shared, and the private constructor prevents instances.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Globalization
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
    ''' <summary>
    ''' TransferList 的纯数据策略。只做文本、分页、局部化方向和主题色归一化；不反向依赖 Layout。
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTransferListPolicy
        ''' <summary>
        ''' Size of the scroll window that EnsureVisibleTopIndex works with; it is a fixed 8 and is
        ''' not taken from the layout plan's MaxVisibleRows.
        ''' </summary>
        Private Const DefaultVisibleItemCount As Integer = 8
        Private Const MaxItemCount As Integer = 512

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeTitle(value As String, fallback As String) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            ' The fallback is returned exactly as passed, without trimming, when the trimmed value
            ' is empty.
            Return If(normalized.Length = 0, fallback, normalized)
        End Function

        Friend Shared Function NormalizeItem(value As String) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then Return String.Empty
            Return normalized
        End Function

        ''' <summary>
        ''' A null sequence gives an empty list. Blank entries are skipped before the cap is
        ''' checked, so 600 inputs with 100 blanks still keep the first 500 non-blank ones.
        ''' Duplicates are kept and order is preserved.
        ''' </summary>
        Friend Shared Function NormalizeItems(values As IEnumerable(Of String)) As List(Of String)
            Dim items As New List(Of String)()
            If values Is Nothing Then Return items

            For Each value As String In values
                Dim item As String = NormalizeItem(value)
                If item.Length = 0 Then Continue For
                If items.Count >= MaxItemCount Then Exit For
                items.Add(item)
            Next
            Return items
        End Function

        Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
            ' Returns -1 for an empty list or a negative index and clamps indexes past the end to
            ' the last item; with count 5, index 9 becomes 4.
            If count <= 0 Then Return -1
            If index < 0 Then Return -1
            If index >= count Then Return count - 1
            Return index
        End Function

        Friend Shared Function RemoveFirstByText(source As List(Of String), text As String) As Boolean
            If source Is Nothing OrElse String.IsNullOrEmpty(text) Then Return False

            ' Only the first match is removed, compared case-insensitively under the current
            ' culture. A null list or empty text returns False without searching.
            For index As Integer = 0 To source.Count - 1
                If String.Equals(source(index), text, StringComparison.CurrentCultureIgnoreCase) Then
                    source.RemoveAt(index)
                    Return True
                End If
            Next
            Return False
        End Function

        Friend Shared Function EnsureVisibleTopIndex(selectedIndex As Integer, currentTopIndex As Integer,
                                                     itemCount As Integer) As Integer
            If itemCount <= 0 Then Return 0
            ' The highest top index still shows a full window: with 20 items it is 12, and with 5
            ' items it is 0.
            Dim maxTopIndex As Integer = Math.Max(0, itemCount - DefaultVisibleItemCount)
            Dim normalizedTopIndex As Integer =
                Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))
            If selectedIndex < 0 Then Return normalizedTopIndex
            ' Scrolling up puts the selected row at the top. Scrolling down puts it at the bottom.
            ' With 20 items, top 3 and selection 15, the window 3–10 misses it, so the new top is
            ' 15 − 8 + 1 = 8. A negative selection leaves only the clamped top.
            If selectedIndex < normalizedTopIndex Then Return Math.Max(0, selectedIndex)
            If selectedIndex >= normalizedTopIndex + DefaultVisibleItemCount Then
                Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - DefaultVisibleItemCount + 1))
            End If
            Return normalizedTopIndex
        End Function

        Friend Shared Function ResolveRightToLeft() As Boolean
            ' Any exception from the localization lookup is passed to the silencer and the result
            ' is left-to-right.
            Try
                Return DRAVOLIOLocalization.IsCurrentRightToLeft()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTransferListPolicy.ResolveRightToLeft",
                                                          NameOf(ResolveRightToLeft))
                Return False
            End Try
        End Function

        Friend Shared Function BuildCountText(count As Integer) As String
            ' Only a count of exactly 1 uses the singular form; 0 and negative counts read as "0
            ' items" or "-2 items".
            If count = 1 Then Return "1 item"
            Return count.ToString(CultureInfo.CurrentCulture) & " items"
        End Function

        Friend Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            ' Preference order: the brand theme's primary color, then the semantic theme's Info
            ' color, then a fixed RGB color when the context or both themes are null.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
                Return ctx.SemanticTheme.Info
            End If
            Return New SkiaSharp.SKColor(64, 132, 246)
        End Function

        Friend Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                ' Primary text is drawn at alpha 232 and muted text at alpha 164, whether the
                ' color comes from the theme or from the static Color defaults.
                Return ctx.TextColorTheme.PrimaryText.WithAlpha(232)
            End If
            Return Color.Text.Primary.WithAlpha(232)
        End Function

        Friend Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SkiaSharp.SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText.WithAlpha(164)
            End If
            Return Color.Text.Secondary.WithAlpha(164)
        End Function

        ''' <summary>
        ''' These constants feed DRAVOLIOTransferListReadinessManifest.CreateDefault; with all of them
        ''' True, the status resolves to Ready.
        ''' </summary>
        Friend Shared Function HasNoBindingEnginePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoPermissionModelPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDragDropRuntimePath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoVirtualizationSubsystemPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoDualListBoxWrapperPath() As Boolean
            Return True
        End Function

        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function
    End Class
End Namespace
