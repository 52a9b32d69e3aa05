Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.TextRendering
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Components
''' <summary>
''' Layout computation for check box visuals: an 18 DIP box at the leading edge, vertically
''' centred, then the label 8 DIP after it. Shared by painting and hit testing.
''' </summary>
Friend NotInheritable Class CheckBoxLayoutHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' All rectangles are in pixels. When the bounds are empty, every rectangle except Host stays
    ''' SKRect.Empty.
    ''' </summary>
    Friend Structure LayoutInfo
        Friend Host As SKRect
        Friend BoxRect As SKRect
        Friend TextRect As SKRect
        Friend InteractiveRect As SKRect
    End Structure

    Friend Shared Function BuildLayout(ByVal ctx As DRAVOLIOThemeContext, ByVal boundsPx As SKRect, ByVal text As String) As LayoutInfo
        Dim dpi As Single = If(ctx Is Nothing, 1.0F, PixelSnap.SafeDpi(ctx.Dpi))

        Dim info As New LayoutInfo With {
            .Host = boundsPx,
            .BoxRect = SKRect.Empty,
            .TextRect = SKRect.Empty,
            .InteractiveRect = SKRect.Empty
        }

        If boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then Return info

        ' The box never grows past the bounds' height.
        Dim boxSize As Single = Math.Min(18.0F * dpi, boundsPx.Height)
        Dim textGap As Single = 8.0F * dpi
        Dim interactiveGap As Single = 4.0F * dpi

        Dim boxRect As New SKRect(boundsPx.Left, boundsPx.MidY - (boxSize * 0.5F), boundsPx.Left + boxSize, boundsPx.MidY + (boxSize * 0.5F))
        boxRect = PixelSnap.SnapRectHalf(boxRect)

        Dim hasText As Boolean = Not String.IsNullOrWhiteSpace(text)
        Dim textLeft As Single = boxRect.Right + If(hasText, textGap, 0.0F)
        Dim textWidth As Single = If(hasText, MeasureTextWidthPx(ctx, text, dpi), 0.0F)
        ' The label area is clipped to the bounds and never inverts.
        Dim textRight As Single = Math.Max(textLeft, Math.Min(textLeft + textWidth + interactiveGap, boundsPx.Right))

        ' The whole row from the box to the end of the label is clickable, clipped to the host.
        Dim contentRight As Single = If(hasText, textRight, boxRect.Right)
        contentRight = Math.Min(Math.Max(boundsPx.Left, contentRight), boundsPx.Right)

        info.BoxRect = boxRect
        info.TextRect = New SKRect(textLeft, boundsPx.Top, textRight, boundsPx.Bottom)
        info.InteractiveRect = New SKRect(boundsPx.Left, boundsPx.Top, contentRight, boundsPx.Bottom)
        Return info
    End Function

    Private Shared Function MeasureTextWidthPx(ByVal ctx As DRAVOLIOThemeContext, ByVal text As String, ByVal dpi As Single) As Single
        If String.IsNullOrEmpty(text) Then Return 0.0F

        If ctx IsNot Nothing AndAlso ctx.Typography IsNot Nothing Then
            Using p As SKPaint = ctx.Typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
                If p IsNot Nothing Then
                    p.IsAntialias = True
                    Return Math.Max(0.0F, DRAVOLIOShapedText.MeasureWidth(text, p))
                End If
            End Using
        End If

        ' Without typography, width is estimated at 7 units per character.
        Return text.Length * 7.0F * dpi
    End Function
End Class
End Namespace
