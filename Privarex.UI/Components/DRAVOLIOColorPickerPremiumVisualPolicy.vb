' Stateless helpers, behind a private constructor, that turn picker colors, slots and rects into
' display strings, text colors, font sizes, radii and split preview geometry. Sizes derive from
' the given rect and a dpi passed through PixelSnap.SafeDpi.
Imports Privarex.UI.General

Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOColorPickerPremiumVisualPolicy

    Private Sub New()
    End Sub

    Friend Shared Function FormatHex(color As SKColor) As String
        ' Uses uppercase two-digit channels and omits alpha; e.g. red 255, green 128, blue 0 gives
        ' #FF8000.
        Return "#" & color.Red.ToString("X2") & color.Green.ToString("X2") & color.Blue.ToString("X2")
    End Function

    Friend Shared Function FormatHexWithAlpha(color As SKColor) As String
        ' Opaque colors keep the short form; otherwise alpha comes first, so alpha 128 on that
        ' color gives #80FF8000.
        If color.Alpha = 255 Then Return FormatHex(color)
        Return "#" & color.Alpha.ToString("X2") & color.Red.ToString("X2") & color.Green.ToString("X2") & color.Blue.ToString("X2")
    End Function

    Friend Shared Function ResolveActiveSummaryTitle(slot As DRAVOLIOColorPickerSlot) As String
        Return "Editing " & ResolveSlotLabel(slot)
    End Function

    Friend Shared Function ResolveSlotLabel(slot As DRAVOLIOColorPickerSlot) As String
        ' Any slot other than Secondary is labelled Primary.
        Return If(slot = DRAVOLIOColorPickerSlot.Secondary, "Secondary", "Primary")
    End Function

    ''' <summary>Shared split/solid geometry for the color preview chips.</summary>
    Friend Shared Function ResolvePreviewRects(previewRect As SKRect, dpi As Single) As DRAVOLIOColorPickerPremiumPreviewRects
        dpi = PixelSnap.SafeDpi(dpi)
        ' A rect of 2 px or less on either side gives an invalid, empty result.
        If previewRect.Width <= 2.0F OrElse previewRect.Height <= 2.0F Then
            Return New DRAVOLIOColorPickerPremiumPreviewRects() With {
                .PrimaryRect = SKRect.Empty,
                .SecondaryRect = SKRect.Empty,
                .GapPx = 0.0F,
                .IsValid = False
            }
        End If

        Dim gapPx = Math.Max(4.0F, 7.0F * dpi)
        Dim usable = previewRect.Width - gapPx
        ' If the gap would leave under 18 px, one valid chip fills the rect with no gap. Otherwise
        ' the remaining width is halved; e.g. 100 px at dpi 1 gives gap 7 and two 46.5 px chips,
        ' the second starting at 53.5.
        If usable < 18.0F Then
            Return New DRAVOLIOColorPickerPremiumPreviewRects() With {
                .PrimaryRect = previewRect,
                .SecondaryRect = SKRect.Empty,
                .GapPx = 0.0F,
                .IsValid = True
            }
        End If

        Dim leftW = usable * 0.5F
        Dim primaryRect = New SKRect(previewRect.Left, previewRect.Top, previewRect.Left + leftW, previewRect.Bottom)
        Dim secondaryRect = New SKRect(primaryRect.Right + gapPx, previewRect.Top, previewRect.Right, previewRect.Bottom)
        Return New DRAVOLIOColorPickerPremiumPreviewRects() With {
            .PrimaryRect = PixelSnap.SnapRectHalf(primaryRect),
            .SecondaryRect = PixelSnap.SnapRectHalf(secondaryRect),
            .GapPx = gapPx,
            .IsValid = True
        }
    End Function

    Friend Shared Function ResolvePreviewTextColor(color As SKColor) As SKColor
        ' Uses Rec. 601 luma weights scaled to 0–1, with dark text at 0.62 or above. Yellow (255,
        ' 255, 0) scores 0.886 and gets dark text; pure red scores 0.299 and gets white.
        Dim luma = (color.Red * 0.299F + color.Green * 0.587F + color.Blue * 0.114F) / 255.0F
        If luma >= 0.62F Then
            Return New SKColor(23, 40, 57, 238)
        End If
        Return New SKColor(255, 255, 255, 238)
    End Function

    Friend Shared Function ResolveMutedPreviewTextColor(color As SKColor) As SKColor
        ' Makes the same dark/white choice with alpha lowered from 238 to 190.
        Return ResolvePreviewTextColor(color).WithAlpha(190)
    End Function

    Friend Shared Function ResolvePreviewRadius(previewRect As SKRect, dpi As Single) As Single
        dpi = PixelSnap.SafeDpi(dpi)
        ' Takes 32% of the height, clamped to 8–18·dpi; a 40 px rect at dpi 1 gives 12.8.
        Dim measured = previewRect.Height * 0.32F
        Return Math.Max(8.0F * dpi, Math.Min(18.0F * dpi, measured))
    End Function

    Friend Shared Function ResolveTextSize(rect As SKRect, dpi As Single, headline As Boolean) As Single
        dpi = PixelSnap.SafeDpi(dpi)
        If headline Then
            ' Rects shorter than 34·dpi get the smaller of two sizes, separately for headline and
            ' body text.
            Return If(rect.Height < 34.0F * dpi, 9.3F * dpi, 10.5F * dpi)
        End If

        Return If(rect.Height < 34.0F * dpi, 8.2F * dpi, 9.2F * dpi)
    End Function

    Friend Shared Function ResolveSlotRightInset(dpi As Single) As Single
        dpi = PixelSnap.SafeDpi(dpi)
        Return Math.Max(8.0F, 9.0F * dpi)
    End Function

    Friend Shared Function HasCircularWheelComposition() As Boolean
        Return True
    End Function

    Friend Shared Function HasDedicatedPreviewComposition() As Boolean
        Return True
    End Function

    Friend Shared Function HasRoleArcIdentity() As Boolean
        Return True
    End Function

End Class
End Namespace
