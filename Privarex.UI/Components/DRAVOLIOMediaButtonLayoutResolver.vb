' Works out the geometry inside one media button: its corner radius, and where the icon and label
' sit vertically. Each value mixes a fixed size, scaled by a sanitized dpi factor, with a share of
' the button rectangle. Every member is a shared pure function, and the private constructor stops
' instances from being created.
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaButtonLayoutResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' In compact mode the radius is at least 12*dpi or 36% of the height; otherwise it is at
        ''' most 15.5*dpi or 21.5% of the height. It is then capped at half the shorter side so
        ''' opposite corners cannot overlap. Example at dpi 1, compact, 40x40: max(12, 14.4)=14.4,
        ''' under the cap of 20, so 14.4.
        ''' </summary>
        Friend Shared Function ResolveRadius(rect As SKRect, dpi As Single, compact As Boolean) As Single
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)
            Dim radius As Single

            If compact Then
                radius = Math.Max(12.0F * safeDpi, rect.Height * 0.36F)
            Else
                radius = Math.Min(15.5F * safeDpi, rect.Height * 0.215F)
            End If

            Return PixelSnap.SafeRadius(Math.Min(radius, Math.Min(rect.Width, rect.Height) * 0.5F))
        End Function

        ''' <summary>
        ''' Stacks icon, gap and label as one block and centres it vertically with a small downward
        ''' nudge. It then pushes the block down to keep a 9*dpi top inset and pulls it up to keep
        ''' an 8*dpi bottom inset. The bottom clamp runs second, so it wins when the button is too
        ''' short for both.
        ''' </summary>
        Friend Shared Function ResolveContentProfile(rect As SKRect, dpi As Single) As DRAVOLIOMediaButtonContentProfile
            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

            Dim iconSize As Single = Math.Min(26.5F * safeDpi, Math.Min(rect.Width * 0.34F, rect.Height * 0.315F))
            ' The floor is applied after the cap, so on small buttons the icon stays at 23.5*dpi
            ' even when that exceeds 34% of the width or 31.5% of the height. Example at dpi 1,
            ' 72x76: min(26.5, 24.48, 23.94)=23.94, floor 23.5, result 23.94.
            iconSize = Math.Max(23.5F * safeDpi, iconSize)

            ' Text size is held between 13.2*dpi and 14*dpi. The label box is 1.52 times that, but
            ' never under 19*dpi.
            Dim labelTextSize As Single = Math.Max(13.2F * safeDpi, Math.Min(14.0F * safeDpi, rect.Height * 0.168F))
            Dim labelHeight As Single = Math.Max(19.0F * safeDpi, labelTextSize * 1.52F)
            Dim gap As Single = Math.Max(5.2F * safeDpi, rect.Height * 0.066F)
            Dim totalHeight As Single = iconSize + gap + labelHeight

            Dim iconTop As Single = rect.Top + (rect.Height - totalHeight) * 0.5F + Math.Max(0.4F * safeDpi, rect.Height * 0.008F)
            Dim labelTop As Single = iconTop + iconSize + gap
            Dim labelBottom As Single = labelTop + labelHeight
            Dim minTop As Single = rect.Top + 9.0F * safeDpi
            Dim maxBottom As Single

            If iconTop < minTop Then
                Dim offset As Single = minTop - iconTop
                iconTop += offset
                labelTop += offset
                labelBottom += offset
            End If

            maxBottom = rect.Bottom - 8.0F * safeDpi
            If labelBottom > maxBottom Then
                Dim offset As Single = labelBottom - maxBottom
                iconTop -= offset
                labelTop -= offset
                labelBottom -= offset
            End If

            Return New DRAVOLIOMediaButtonContentProfile() With {
                .IconSize = iconSize,
                .IconTop = iconTop,
                .LabelTop = labelTop,
                .LabelBottom = labelBottom,
                .LabelSideInset = Math.Max(5.0F * safeDpi, rect.Width * 0.09F),
                .LabelTextSize = labelTextSize,
                .OpticalOffsetY = 0.0F
            }
        End Function

        ''' <summary>
        ''' Moves the rectangle by (dx, dy) without changing its size.
        ''' </summary>
        Friend Shared Function OffsetRect(rect As SKRect, dx As Single, dy As Single) As SKRect
            Return New SKRect(rect.Left + dx, rect.Top + dy, rect.Right + dx, rect.Bottom + dy)
        End Function

    End Class

End Namespace
