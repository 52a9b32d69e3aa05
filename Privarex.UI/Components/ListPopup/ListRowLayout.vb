' Computes the rectangles and corner radius for one row of a list popup. The slot spans the full
' row, the body is inset inside the slot, and the text area is padded inside the body. Each
' rectangle is snapped with the interaction ring metrics. The result is all empty with a zero
' radius whenever the content, the slot or the body is too small.
Option Strict On

Imports SkiaSharp

Namespace Components.ListPopup

    Friend NotInheritable Class ListRowLayout

        ''' <summary>
        ''' The private constructor keeps this class from being instantiated; it exposes only shared
        ''' members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The three rectangles are nested from outside in: slot, then body, then text.
        ''' </summary>
        Friend Structure RowMetrics
            Friend SlotRect As SKRect
            Friend BodyRect As SKRect
            Friend TextRect As SKRect
            Friend RadiusPx As Single
        End Structure

        Friend Shared Function BuildRowMetrics(
            contract As Architecture.DRAVOLIOResolvedComponentContract,
            contentRect As SKRect,
            rowTop As Single,
            rowHeight As Single,
            dpi As Single,
            rowIndex As Integer,
            totalItems As Integer) As RowMetrics

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' The contract is checked before any geometry, so a null or unusable contract throws
            ' even when the row would come out empty.
            contract.AssertConsumable()

            dpi = General.PixelSnap.SafeDpi(dpi)

            Dim result As RowMetrics = Nothing
            result.SlotRect = SKRect.Empty
            result.BodyRect = SKRect.Empty
            result.TextRect = SKRect.Empty
            result.RadiusPx = 0.0F

            If contentRect.Width <= 1.0F OrElse rowHeight <= 1.0F Then
                Return result
            End If

            Dim ringMetrics = General.DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi, -1.0F, -1.0F, -1.0F, -1.0F)

            Dim slotRect = New SKRect(contentRect.Left, rowTop, contentRect.Right, rowTop + rowHeight)
            slotRect = General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(slotRect, ringMetrics)

            If slotRect.Width <= 1.0F OrElse slotRect.Height <= 1.0F Then
                Return result
            End If

            ' The vertical inset is half of a 2 dip gap and is capped so the body stays at least
            ' 12 dip tall; for example, at dpi 1 a 14 px slot allows an inset of only 1 px.
            Dim stackGap = 2.0F * dpi

            If Single.IsNaN(stackGap) OrElse Single.IsInfinity(stackGap) Then
                stackGap = 0.0F
            End If

            If stackGap < 0.0F Then stackGap = 0.0F

            Dim vInset = stackGap * 0.5F
            Dim maxInset = Math.Max(0.0F, (slotRect.Height - 12.0F * dpi) * 0.5F)

            If vInset > maxInset Then
                vInset = maxInset
            End If

            ' The body is inset 1 dip from the content edges on the left and right.
            Dim border = Math.Max(0.0F, 1.0F * dpi)
            Dim rightBorder = Math.Max(0.0F, 1.0F * dpi)

            Dim bodyRect = New SKRect(
            contentRect.Left + border,
            slotRect.Top + vInset,
            contentRect.Right - rightBorder,
            slotRect.Bottom - vInset)

            bodyRect = General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(bodyRect, ringMetrics)

            If bodyRect.Width <= 1.0F OrElse bodyRect.Height <= 1.0F Then
                Return result
            End If

            ' The radius comes from the body rectangle, not the slot, so it follows the inset
            ' shape.
            Dim radiusPx = Architecture.DRAVOLIORadiusResolver.ResolveSurfacePx(contract, bodyRect, dpi)
            radiusPx = General.PixelSnap.SafeRadius(radiusPx)

            ' The text is padded 12 dip from the left and 8 dip from the right, with no vertical
            ' padding; at dpi 1.5 that is 18 px and 12 px.
            Dim padLeft = 12.0F * dpi
            Dim padRight = 8.0F * dpi
            Dim padV = 0.0F

            Dim effectivePadRight = Math.Max(6.0F * dpi, padRight)
            Dim textRect = New SKRect(bodyRect.Left + padLeft, bodyRect.Top + padV, bodyRect.Right - effectivePadRight, bodyRect.Bottom - padV)
            textRect = General.DRAVOLIOSurfaceInteractionRing.SnapBaseRect(textRect, ringMetrics)

            result.SlotRect = slotRect
            result.BodyRect = bodyRect
            result.TextRect = textRect
            result.RadiusPx = radiusPx

            Return result
        End Function

    End Class

End Namespace
