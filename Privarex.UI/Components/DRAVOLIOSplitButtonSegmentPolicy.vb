Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
''' <summary>
''' Rules of DRAVOLIOSplitButton's two segments: the main action and the chevron that opens the
''' menu. The chevron sits at the trailing edge, so on the right, or on the left in RTL.
''' </summary>
Friend NotInheritable Class DRAVOLIOSplitButtonSegmentPolicy

    Private Sub New()
    End Sub

    Friend Shared Function NormalizeText(value As String) As String
        Return If(value, String.Empty)
    End Function

    Friend Shared Function NormalizeTooltip(value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Undefined values fall back to Default.
    ''' </summary>
    Friend Shared Function NormalizeIntent(value As DRAVOLIOButtonIntent) As DRAVOLIOButtonIntent
        Return If([Enum].IsDefined(GetType(DRAVOLIOButtonIntent), value), value, DRAVOLIOButtonIntent.Default)
    End Function

    ''' <summary>
    ''' Undefined values fall back to Left.
    ''' </summary>
    Friend Shared Function NormalizeIconPlacement(value As DRAVOLIOButtonIconPlacement) As DRAVOLIOButtonIconPlacement
        Return If([Enum].IsDefined(GetType(DRAVOLIOButtonIconPlacement), value), value, DRAVOLIOButtonIconPlacement.Left)
    End Function

    Friend Shared Function CanActivate(enabled As Boolean, visible As Boolean) As Boolean
        Return enabled AndAlso visible
    End Function

    ''' <summary>
    ''' The chevron segment is ButtonTokens.SplitButtonMenuWidth wide (scaled), but never more
    ''' than half the button.
    ''' </summary>
    Friend Shared Function ResolveSegmentRects(bounds As SKRect, dpi As Single, isRightToLeft As Boolean) As DRAVOLIOSplitButtonSegmentRects
        Dim rects As New DRAVOLIOSplitButtonSegmentRects()
        If bounds.Width <= 0F OrElse bounds.Height <= 0F Then Return rects

        Dim safeDpi As Single = If(dpi > 0F AndAlso Not Single.IsNaN(dpi) AndAlso Not Single.IsInfinity(dpi), dpi, 1F)
        Dim menuWidth As Single = Math.Min(ButtonTokens.SplitButtonMenuWidth * safeDpi, bounds.Width / 2F)

        If isRightToLeft Then
            rects.Menu = New SKRect(bounds.Left, bounds.Top, bounds.Left + menuWidth, bounds.Bottom)
            rects.Main = New SKRect(bounds.Left + menuWidth, bounds.Top, bounds.Right, bounds.Bottom)
        Else
            rects.Main = New SKRect(bounds.Left, bounds.Top, bounds.Right - menuWidth, bounds.Bottom)
            rects.Menu = New SKRect(bounds.Right - menuWidth, bounds.Top, bounds.Right, bounds.Bottom)
        End If

        Return rects
    End Function

    Friend Shared Function HitTest(bounds As SKRect, ptPx As SKPoint, dpi As Single, isRightToLeft As Boolean) As DRAVOLIOSplitButtonSegment
        If Not bounds.Contains(ptPx) Then Return DRAVOLIOSplitButtonSegment.None

        Dim rects As DRAVOLIOSplitButtonSegmentRects = ResolveSegmentRects(bounds, dpi, isRightToLeft)
        If rects.Menu.Contains(ptPx) Then Return DRAVOLIOSplitButtonSegment.Menu
        If rects.Main.Contains(ptPx) Then Return DRAVOLIOSplitButtonSegment.Main
        Return DRAVOLIOSplitButtonSegment.None
    End Function

    ''' <summary>
    ''' Arrow keys move toward the segment on that side; other keys keep the current segment.
    ''' No segment counts as Main.
    ''' </summary>
    Friend Shared Function ResolveKeyboardSegment(current As DRAVOLIOSplitButtonSegment, keyCode As Keys, isRightToLeft As Boolean) As DRAVOLIOSplitButtonSegment
        Dim towardMenu As Keys = If(isRightToLeft, Keys.Left, Keys.Right)
        Dim towardMain As Keys = If(isRightToLeft, Keys.Right, Keys.Left)

        If keyCode = towardMenu Then Return DRAVOLIOSplitButtonSegment.Menu
        If keyCode = towardMain Then Return DRAVOLIOSplitButtonSegment.Main
        Return If(current = DRAVOLIOSplitButtonSegment.None, DRAVOLIOSplitButtonSegment.Main, current)
    End Function

    Friend Shared Function IsPrimaryActivationKey(keyCode As Keys) As Boolean
        Return keyCode = Keys.Enter OrElse keyCode = Keys.Space
    End Function

    ''' <summary>
    ''' Down and F4 open the menu, as on a combo box.
    ''' </summary>
    Friend Shared Function IsMenuActivationKey(keyCode As Keys) As Boolean
        Return keyCode = Keys.Down OrElse keyCode = Keys.F4
    End Function

    Friend Shared Function IsRightToLeftCulture() As Boolean
        Return CultureInfo.CurrentUICulture.TextInfo.IsRightToLeft
    End Function

End Class
End Namespace
