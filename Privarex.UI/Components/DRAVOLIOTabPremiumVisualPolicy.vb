' Holds the tab control's visual tuning as stateless shared functions: DPI-scaled sizes for the
' rail, items, navigation buttons and viewport fades, plus per-state alpha tables and item insets
' read by DRAVOLIOTabItemStateRenderer. Most size functions take the larger of a fixed floor and a
' base times PixelSnap.SafeDpi(dpi), then pass the result through PixelSnap.SnapHalf, so the floor
' only applies at low DPI factors. Alpha functions that adjust an input value clamp it through
' ClampByte, so sums and products stay within 0..255.
Imports System
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Rendering

Namespace Components

    Friend NotInheritable Class DRAVOLIOTabPremiumVisualPolicy

        ''' <summary>
        ''' The constructor is private because every member is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' This constant is the strip rim alpha used by DrawStrip.
        ''' </summary>
        Friend Shared Function ResolveStripRimAlpha() As Byte
            Return CByte(42)
        End Function

        Friend Shared Function ResolveRailPaddingX(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(4.0F, 4.0F * PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveRailPaddingY(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(3.0F, 3.0F * PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' The floor of 2 is below the base of 3, so it only applies when the DPI factor is under
        ''' 2/3. Before snapping, a factor of 1 gives 3, and a factor of 0.5 gives max(2, 1.5) = 2.
        ''' </summary>
        Friend Shared Function ResolveItemGap(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(2.0F, 3.0F * PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveItemInsetX(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(0.5F, 1.0F * PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveItemInsetY(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(0.5F, 1.0F * PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' The floor of 64 applies only when the DPI factor is below 64/68, about 0.94; a factor of
        ''' 1 gives 68 before snapping.
        ''' </summary>
        Friend Shared Function ResolveItemMinWidth(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(64.0F, 68.0F * PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveItemTextPadX(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(9.0F, 10.0F * PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' The width follows the strip height minus 3 scaled px and is kept between 28 and 34
        ''' scaled px; both bounds scale, so there is no fixed floor. At a factor of 1, height 36
        ''' gives 33, height 44 gives 41 capped to 34, and height 24 gives 21 raised to 28.
        ''' </summary>
        Friend Shared Function ResolveNavSlotWidth(stripHeightPx As Single, dpi As Single) As Single
            Dim d As Single = PixelSnap.SafeDpi(dpi)
            Dim minW As Single = 28.0F * d
            Dim maxW As Single = 34.0F * d
            Dim heightLimited As Single = Math.Max(minW, stripHeightPx - 3.0F * d)

            Return PixelSnap.SnapHalf(Math.Min(maxW, heightLimited))
        End Function

        Friend Shared Function ResolveNavGap(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(1.0F, 2.0F * PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveRevealMarginPx(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(6.0F, 7.0F * PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' SKRect.Inflate with negative amounts shrinks every side, so the width drops by twice
        ''' insetX. Selected has the smallest insets and so the largest chip; Pressed has the
        ''' largest vertical inset and Disabled the largest horizontal one. As an example, ignoring
        ''' snapping, a 100×30 idle item at factor 1 loses 0.85 and 1.25 per side and becomes
        ''' 98.3×27.5. An input of 1 px or less gives SKRect.Empty. If insetting leaves 1 px or
        ''' less, the function returns the unsnapped itemR.
        ''' </summary>
        Friend Shared Function ResolveItemVisualRect(itemR As SKRect,
                                                     st As DRAVOLIOVisualInteractionState,
                                                     dpi As Single) As SKRect
            If itemR.Width <= 1.0F OrElse itemR.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim d As Single = PixelSnap.SafeDpi(dpi)
            Dim insetX As Single = 0.85F * d
            Dim insetY As Single = 1.25F * d

            Select Case st
                Case DRAVOLIOVisualInteractionState.Selected
                    insetX = 0.25F * d
                    insetY = 0.45F * d

                Case DRAVOLIOVisualInteractionState.Hover
                    insetX = 0.65F * d
                    insetY = 0.95F * d

                Case DRAVOLIOVisualInteractionState.Pressed
                    insetX = 0.9F * d
                    insetY = 1.55F * d

                Case DRAVOLIOVisualInteractionState.Disabled
                    insetX = 1.2F * d
                    insetY = 1.45F * d
            End Select

            Dim r As SKRect = itemR
            r.Inflate(-PixelSnap.SnapHalf(insetX), -PixelSnap.SnapHalf(insetY))

            If r.Width <= 1.0F OrElse r.Height <= 1.0F Then
                Return itemR
            End If

            Return PixelSnap.SnapRectHalf(r)
        End Function

        ''' <summary>
        ''' Unlisted states, including Focused, get the default alpha of 76.
        ''' </summary>
        Friend Shared Function ResolveChipBaseAlpha(st As DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case DRAVOLIOVisualInteractionState.Selected
                    Return CByte(255)

                Case DRAVOLIOVisualInteractionState.Pressed
                    Return CByte(168)

                Case DRAVOLIOVisualInteractionState.Hover
                    Return CByte(142)

                Case DRAVOLIOVisualInteractionState.Disabled
                    Return CByte(38)

                Case Else
                    Return CByte(76)
            End Select
        End Function

        ''' <summary>
        ''' Applied after BuildChipFxSpec's own per-state shift. The default case keeps 42% of the
        ''' input, e.g. 40 gives 16.8, which CInt rounds to 17.
        ''' </summary>
        Friend Shared Function ResolveWashAlpha(baseAlpha As Byte, st As DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case DRAVOLIOVisualInteractionState.Selected
                    Return ClampByte(CInt(baseAlpha + 8))

                Case DRAVOLIOVisualInteractionState.Hover
                    Return ClampByte(CInt(baseAlpha + 3))

                Case DRAVOLIOVisualInteractionState.Pressed
                    Return ClampByte(CInt(baseAlpha * 0.68F))

                Case DRAVOLIOVisualInteractionState.Disabled
                    Return ClampByte(CInt(baseAlpha * 0.36F))

                Case Else
                    Return ClampByte(CInt(baseAlpha * 0.42F))
            End Select
        End Function

        ''' <summary>
        ''' Follows the same pattern as ResolveWashAlpha with slightly smaller factors; for example,
        ''' a Pressed input of 20 gives 11.6, which CInt rounds to 12.
        ''' </summary>
        Friend Shared Function ResolveGlossAlpha(baseAlpha As Byte, st As DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case DRAVOLIOVisualInteractionState.Selected
                    Return ClampByte(CInt(baseAlpha + 7))

                Case DRAVOLIOVisualInteractionState.Hover
                    Return ClampByte(CInt(baseAlpha + 2))

                Case DRAVOLIOVisualInteractionState.Pressed
                    Return ClampByte(CInt(baseAlpha * 0.58F))

                Case DRAVOLIOVisualInteractionState.Disabled
                    Return ClampByte(CInt(baseAlpha * 0.32F))

                Case Else
                    Return ClampByte(CInt(baseAlpha * 0.38F))
            End Select
        End Function

        ''' <summary>
        ''' For every state the outer rim alpha exceeds the inner one from ResolveInnerRimAlpha.
        ''' Disabled, at 14, sits just below the default of 16.
        ''' </summary>
        Friend Shared Function ResolveOuterRimAlpha(st As DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case DRAVOLIOVisualInteractionState.Selected
                    Return CByte(62)

                Case DRAVOLIOVisualInteractionState.Hover
                    Return CByte(34)

                Case DRAVOLIOVisualInteractionState.Pressed
                    Return CByte(26)

                Case DRAVOLIOVisualInteractionState.Disabled
                    Return CByte(14)

                Case Else
                    Return CByte(16)
            End Select
        End Function

        Friend Shared Function ResolveInnerRimAlpha(st As DRAVOLIOVisualInteractionState) As Byte
            Select Case st
                Case DRAVOLIOVisualInteractionState.Selected
                    Return CByte(24)

                Case DRAVOLIOVisualInteractionState.Hover
                    Return CByte(12)

                Case DRAVOLIOVisualInteractionState.Pressed
                    Return CByte(8)

                Case DRAVOLIOVisualInteractionState.Disabled
                    Return CByte(4)

                Case Else
                    Return CByte(6)
            End Select
        End Function

        ''' <summary>
        ''' The floor of 0.75 only wins when the DPI factor is below about 0.88.
        ''' </summary>
        Friend Shared Function ResolveViewportPlateInset(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(0.75F, 0.85F * PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveViewportRadiusMultiplier() As Single
            Return 0.9F
        End Function

        ''' <summary>
        ''' The fade is 11.5% of the viewport width, kept within 8 to 22 scaled px. At factor 1, a
        ''' width of 100 gives 11.5, 300 gives 34.5 capped to 22, and 40 gives 4.6 raised to 8.
        ''' </summary>
        Friend Shared Function ResolveViewportFadeWidth(viewportWidthPx As Single, dpi As Single) As Single
            Dim d As Single = PixelSnap.SafeDpi(dpi)
            Dim maxW As Single = 22.0F * d
            Dim minW As Single = 8.0F * d
            Dim prop As Single = viewportWidthPx * 0.115F

            Return PixelSnap.SnapHalf(Math.Min(maxW, Math.Max(minW, prop)))
        End Function

        ''' <summary>
        ''' Insets the button rect, then returns the largest square centred in what remains. At
        ''' factor 1, a 34×30 button insets by 2.5 and 3.5 per side to 29×23, giving a 23×23 square.
        ''' If the shorter side is 1 px or less, the inset rect is returned without being made
        ''' square; buttons of 1 px or less give SKRect.Empty.
        ''' </summary>
        Friend Shared Function ResolveNavPocketRect(buttonR As SKRect,
                                                    kind As DRAVOLIOTabNavButtonKind,
                                                    dpi As Single) As SKRect
            If buttonR.Width <= 1.0F OrElse buttonR.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim d As Single = PixelSnap.SafeDpi(dpi)
            Dim insetX As Single = Math.Max(2.0F, 2.5F * d)
            Dim insetY As Single = Math.Max(3.0F, 3.5F * d)

            Dim pocketR As SKRect = buttonR
            pocketR.Inflate(-PixelSnap.SnapHalf(insetX), -PixelSnap.SnapHalf(insetY))

            Dim side As Single = Math.Min(pocketR.Width, pocketR.Height)
            If side <= 1.0F Then
                Return PixelSnap.SnapRectHalf(pocketR)
            End If

            side = PixelSnap.SnapHalf(side)

            Dim cx As Single = (pocketR.Left + pocketR.Right) * 0.5F
            Dim cy As Single = (pocketR.Top + pocketR.Bottom) * 0.5F

            Dim squareR As New SKRect(cx - side * 0.5F,
                                      cy - side * 0.5F,
                                      cx + side * 0.5F,
                                      cy + side * 0.5F)

            Return PixelSnap.SnapRectHalf(squareR)
        End Function

        ''' <summary>
        ''' The radius is half the shorter side capped at 13 scaled px: at factor 1 a 23 px square
        ''' gives 11.5 and a 30 px one gives 13. Non-positive sizes give 0.
        ''' </summary>
        Friend Shared Function ResolveNavPocketRadiusPx(r As SKRect, dpi As Single) As Single
            If r.Width <= 0.0F OrElse r.Height <= 0.0F Then Return 0.0F

            Dim d As Single = PixelSnap.SafeDpi(dpi)
            Dim minSide As Single = Math.Min(r.Width, r.Height) * 0.5F

            Return PixelSnap.SafeRadius(Math.Min(minSide, 13.0F * d))
        End Function

        Friend Shared Function ResolveNavGlyphInsetX(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(6.0F, 6.75F * PixelSnap.SafeDpi(dpi)))
        End Function

        Friend Shared Function ResolveNavGlyphInsetY(dpi As Single) As Single
            Return PixelSnap.SnapHalf(Math.Max(5.0F, 5.75F * PixelSnap.SafeDpi(dpi)))
        End Function

        ''' <summary>
        ''' Each step scrolls 58% of the viewport, but at least 44 scaled px: at factor 1, 300 gives
        ''' 174 and 60 gives 34.8 raised to 44.
        ''' </summary>
        Friend Shared Function ResolveNavigationScrollStep(viewportWidthPx As Single, dpi As Single) As Single
            Dim d As Single = PixelSnap.SafeDpi(dpi)
            Return PixelSnap.SnapHalf(Math.Max(44.0F * d, viewportWidthPx * 0.58F))
        End Function

        Friend Shared Function HasNoSelectedUnderlineRoute() As Boolean
            Return True
        End Function

        Friend Shared Function HasNoParallelTabRendererRoute() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' This is the same clamp as in DRAVOLIOTabItemStateRenderer; it keeps CByte in range for
        ''' adjusted alphas.
        ''' </summary>
        Private Shared Function ClampByte(v As Integer) As Byte
            If v < 0 Then Return 0
            If v > 255 Then Return 255
            Return CByte(v)
        End Function

    End Class

End Namespace
