' Computes the pixel layout of a horizontal tab strip: outer and strip rectangles, an optional
' pair of scroll-button slots, one outer and one inset rectangle per tab, and the scroll range.
' Compute is the only producer of a Metrics value. The other shared functions only read a Metrics
' for hit testing, for picking which scroll button was hit and for finding the scroll offset that
' brings a tab into view. Callers keep the scroll offset between calls and pass it back to
' Compute, which clamps it.
Imports Privarex.UI.General
Imports Privarex.UI.Controls
Imports SkiaSharp

Namespace Components
    ' ==========================================================
    ' DRAVOLIOTabLayout  (Painel de Abas)
    ' ==========================================================
    Friend NotInheritable Class DRAVOLIOTabLayout

        ''' <summary>
        ''' Result of one Compute pass. Rectangles are in the same pixel space as the bounds given
        ''' to Compute, and tab rectangles are already shifted left by EffectiveScrollOffset.
        ''' </summary>
        Friend Structure Metrics
            Friend OuterR As SKRect
            Friend StripR As SKRect
            Friend ViewportR As SKRect
            Friend LeftNavR As SKRect
            Friend RightNavR As SKRect

            Friend PadX As Single
            Friend PadY As Single
            Friend Gap As Single
            Friend ItemInsetX As Single
            Friend ItemInsetY As Single
            Friend ItemMinW As Single
            Friend ItemH As Single
            Friend HairW As Single
            Friend TextPadX As Single
            ''' <summary>
            ''' Width left for tabs after the scroll-button slots are reserved, or the whole strip
            ''' width when no slots are reserved.
            ''' </summary>
            Friend ViewportW As Single
            Friend ContentW As Single
            ''' <summary>
            ''' ContentW minus ViewportW, never below zero, so it is zero whenever the tabs fit.
            ''' </summary>
            Friend MaxScrollOffset As Single
            Friend EffectiveScrollOffset As Single
            ''' <summary>
            ''' Left is shown only when scrolled away from the start, right only when not yet at the
            ''' end, each with a 0.5 px tolerance.
            ''' </summary>
            Friend HasOverflow As Boolean
            Friend ShowLeftNav As Boolean
            Friend ShowRightNav As Boolean

            Public ItemRects() As SKRect          ' coordenadas do texto/conteudo interno
            Public ItemOuterRects() As SKRect     ' coordenadas da faixa de cada aba
        End Structure

        ''' <summary>
        ''' Measures every tab through the caller's delegate and decides whether the tabs overflow
        ''' the strip. It then either stretches the tabs to fill the strip or keeps their natural
        ''' widths and reserves scroll-button slots. Finally it lays the tabs out left to right from
        ''' the clamped scroll offset.
        ''' </summary>
        Friend Shared Function Compute(fullBoundsPx As SKRect,
                                       dpi As Single,
                                       items As IReadOnlyList(Of DRAVOLIOTabItem),
                                       measureTextWidth As Func(Of String, Single),
                                       requestedScrollOffsetPx As Single) As Metrics
            ' Every field is set first so that each early return yields empty rectangles and
            ' zero-length arrays, not Nothing.
            Dim lay As New Metrics()
            lay.OuterR = SKRect.Empty
            lay.StripR = SKRect.Empty
            lay.ViewportR = SKRect.Empty
            lay.LeftNavR = SKRect.Empty
            lay.RightNavR = SKRect.Empty
            lay.PadX = 0F
            lay.PadY = 0F
            lay.Gap = 0F
            lay.ItemInsetX = 0F
            lay.ItemInsetY = 0F
            lay.ItemMinW = 0F
            lay.ItemH = 0F
            lay.HairW = 0F
            lay.TextPadX = 0F
            lay.ViewportW = 0F
            lay.ContentW = 0F
            lay.MaxScrollOffset = 0F
            lay.EffectiveScrollOffset = 0F
            lay.HasOverflow = False
            lay.ShowLeftNav = False
            lay.ShowRightNav = False
            lay.ItemRects = Array.Empty(Of SKRect)()
            lay.ItemOuterRects = Array.Empty(Of SKRect)()

            ' Bounds of one pixel or less on either axis give the all-empty layout.
            If fullBoundsPx.Width <= 1F OrElse fullBoundsPx.Height <= 1F Then
                Return lay
            End If

            Dim cdpi As Single = PixelSnap.SafeDpi(dpi)

            lay.OuterR = PixelSnap.SnapRectHalf(fullBoundsPx)
            lay.PadX = DRAVOLIOTabPremiumVisualPolicy.ResolveRailPaddingX(dpi)
            lay.PadY = DRAVOLIOTabPremiumVisualPolicy.ResolveRailPaddingY(dpi)
            lay.Gap = DRAVOLIOTabPremiumVisualPolicy.ResolveItemGap(dpi)
            lay.ItemInsetX = DRAVOLIOTabPremiumVisualPolicy.ResolveItemInsetX(dpi)
            lay.ItemInsetY = DRAVOLIOTabPremiumVisualPolicy.ResolveItemInsetY(dpi)
            lay.ItemMinW = DRAVOLIOTabPremiumVisualPolicy.ResolveItemMinWidth(dpi)
            ' The tab height is the outer height minus top and bottom padding, with at least 1.
            lay.ItemH = PixelSnap.SnapHalf(Math.Max(1F, lay.OuterR.Height - (lay.PadY * 2F)))
            lay.HairW = PixelSnap.SnapHalf(Math.Max(1.0F, 1.0F * cdpi))
            lay.TextPadX = DRAVOLIOTabPremiumVisualPolicy.ResolveItemTextPadX(dpi)

            Dim stripRectDraft As SKRect = lay.OuterR
            ' Inflate with negative values shrinks the rectangle by the padding on each side.
            stripRectDraft.Inflate(-lay.PadX, -lay.PadY)
            lay.StripR = PixelSnap.SnapRectHalf(stripRectDraft)

            ' Nao temos fonte no SKPaint fornecido, logo eh necessario usar o delegate ao inves do Graphics
            If items Is Nothing OrElse items.Count <= 0 OrElse measureTextWidth Is Nothing Then
                ' Without tabs or a measuring delegate there is nothing to lay out, so the whole
                ' strip is the viewport and the arrays stay empty.
                lay.ViewportR = lay.StripR
                lay.ViewportW = Math.Max(0F, lay.StripR.Width)
                Return lay
            End If

            Dim count As Integer = items.Count
            Dim baseWidths(count - 1) As Single

            Dim contentBaseWidth As Single = 0F

            For i As Integer = 0 To count - 1
                Dim item = items(i)
                ' A Nothing item is measured as an empty string, so it still gets a tab of at
                ' least ItemMinW.
                Dim textWidth As Single = Math.Max(0F, measureTextWidth(If(item Is Nothing, String.Empty, item.Text)))
                Dim tabWidth As Single = textWidth + (lay.TextPadX * 2F) + (lay.ItemInsetX * 2F)
                tabWidth = Math.Max(lay.ItemMinW, PixelSnap.SnapHalf(tabWidth))
                baseWidths(i) = tabWidth
                contentBaseWidth += tabWidth
            Next

            ' There is one gap between each pair of neighbouring tabs, so three tabs have two
            ' gaps.
            Dim totalGapsWidth As Single = lay.Gap * Math.Max(0, count - 1)
            Dim stripAvailableWidth As Single = Math.Max(0F, lay.StripR.Width)

            Dim navSlotWidth As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveNavSlotWidth(lay.StripR.Height, dpi)
            Dim navGap As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveNavGap(dpi)

            Dim totalContentBaseW As Single = contentBaseWidth + totalGapsWidth

            ' Overflow is judged against the full strip with 0.5 px of tolerance, before any space
            ' is taken for the buttons.
            If totalContentBaseW > (stripAvailableWidth + 0.5F) Then
                Dim viewportRect As SKRect = lay.StripR
                ' Both slots are reserved whenever the tabs overflow, even if one of the buttons
                ' is later hidden at a scroll end. This keeps the viewport fixed while scrolling.
                viewportRect.Left += (navSlotWidth + navGap)
                viewportRect.Right -= (navSlotWidth + navGap)

                lay.ViewportR = PixelSnap.SnapRectHalf(viewportRect)
                lay.LeftNavR = PixelSnap.SnapRectHalf(New SKRect(lay.StripR.Left, lay.StripR.Top, lay.StripR.Left + navSlotWidth, lay.StripR.Bottom))
                lay.RightNavR = PixelSnap.SnapRectHalf(New SKRect(lay.StripR.Right - navSlotWidth, lay.StripR.Top, lay.StripR.Right, lay.StripR.Bottom))
            Else
                lay.ViewportR = lay.StripR
                lay.LeftNavR = SKRect.Empty
                lay.RightNavR = SKRect.Empty
            End If

            lay.ViewportW = Math.Max(0.0F, lay.ViewportR.Width)

            ' --- Fase 3: Distribuir as sobras pelas abas
            Dim finalTabWidths(count - 1) As Single
            ' When the tabs fit, the spare width is shared equally. For example, a 400 px viewport
            ' with three 100 px tabs and 8 px gaps leaves 400 - 316 = 84 px, so each tab becomes
            ' 128 px and the content exactly fills the viewport.
            If totalContentBaseW <= (lay.ViewportW + 0.5F) Then
                Dim totalExtraSpaceVal As Single = lay.ViewportW - totalContentBaseW
                Dim perTabExtraSpaceVal As Single
                If count > 0 Then perTabExtraSpaceVal = totalExtraSpaceVal / count Else perTabExtraSpaceVal = 0F

                For i As Integer = 0 To count - 1
                    finalTabWidths(i) = PixelSnap.SnapHalf(baseWidths(i) + perTabExtraSpaceVal)
                Next
            Else
                For i As Integer = 0 To count - 1
                    finalTabWidths(i) = baseWidths(i)
                Next
            End If

            ' --- Fase 4: Medição exata de content boundaries e scroll (Arredondamento com SnapHalf)
            Dim exactContentWidth As Single = totalGapsWidth
            For i As Integer = 0 To count - 1
                exactContentWidth += finalTabWidths(i)
            Next

            ' The content width is summed again from the final widths because stretching changed
            ' them, and that change also shifts MaxScrollOffset.
            lay.ContentW = PixelSnap.SnapHalf(exactContentWidth)
            lay.MaxScrollOffset = Math.Max(0.0F, PixelSnap.SnapHalf(lay.ContentW - lay.ViewportW))

            ' Stale or out-of-range offsets from the caller, such as one kept after tabs were
            ' removed, are pulled into 0 to MaxScrollOffset here.
            lay.EffectiveScrollOffset = Clamp(requestedScrollOffsetPx, 0.0F, lay.MaxScrollOffset)
            lay.HasOverflow = lay.MaxScrollOffset > 0.5F
            lay.ShowLeftNav = lay.HasOverflow AndAlso lay.EffectiveScrollOffset > 0.5F
            lay.ShowRightNav = lay.HasOverflow AndAlso lay.EffectiveScrollOffset < (lay.MaxScrollOffset - 0.5F)

            ' --- Fase 5: Alocação dos Rect(s)
            Dim itemOuterRects(count - 1) As SKRect
            Dim itemRects(count - 1) As SKRect

            ' The cursor starts left of the viewport by the scroll amount, so scrolled-out tabs
            ' get rectangles left of ViewportR.Left.
            Dim cursorX As Single = lay.ViewportR.Left - lay.EffectiveScrollOffset
            Dim itemTop As Single = lay.ViewportR.Top
            Dim itemBottom As Single = lay.ViewportR.Bottom

            For i As Integer = 0 To count - 1
                Dim w As Single = finalTabWidths(i)

                Dim outer As New SKRect(cursorX, itemTop, cursorX + w, itemBottom)
                outer = PixelSnap.SnapRectHalf(outer)
                itemOuterRects(i) = outer

                Dim content As SKRect = outer
                ' The inner rectangle is the outer one shrunk by the item insets, and it is the
                ' one used for hit testing.
                content.Inflate(-lay.ItemInsetX, -lay.ItemInsetY)
                itemRects(i) = PixelSnap.SnapRectHalf(content)

                ' Avança para o cursor no próximo item
                cursorX += w + lay.Gap
            Next

            lay.ItemOuterRects = itemOuterRects
            lay.ItemRects = itemRects

            Return lay
        End Function

        ''' <summary>
        ''' Returns the inset rectangle for a tab, or an empty rectangle for a bad index or missing
        ''' array.
        ''' </summary>
        Friend Shared Function ComputeItemRect(lay As Metrics, index As Integer) As SKRect
            If lay.ItemRects Is Nothing Then Return SKRect.Empty
            If index < 0 OrElse index >= lay.ItemRects.Length Then Return SKRect.Empty
            Return lay.ItemRects(index)
        End Function

        ''' <summary>
        ''' Returns the index of the tab whose visible inset rectangle holds the point, or -1.
        ''' Points in gaps, insets or the button slots give -1 because they lie outside every inset
        ''' rectangle or outside the viewport.
        ''' </summary>
        Friend Shared Function HitIndex(lay As Metrics, ptPx As SKPoint) As Integer
            If lay.ItemRects Is Nothing OrElse lay.ItemRects.Length <= 0 Then Return -1
            If lay.ViewportR.IsEmpty Then Return -1
            If Not lay.ViewportR.Contains(ptPx.X, ptPx.Y) Then Return -1

            For i As Integer = 0 To lay.ItemRects.Length - 1
                ' Clipping to the viewport stops a tab that is scrolled partly out of view from
                ' catching clicks in the button slots.
                Dim visibleRect As SKRect = Intersect(lay.ItemRects(i), lay.ViewportR)
                If visibleRect.Width <= 0.5F OrElse visibleRect.Height <= 0.5F Then Continue For
                If visibleRect.Contains(ptPx.X, ptPx.Y) Then Return i
            Next

            Return -1
        End Function

        ''' <summary>
        ''' A button counts as hit only while it is shown, so clicking the slot of a hidden button
        ''' at a scroll end returns None.
        ''' </summary>
        Friend Shared Function HitNavButton(lay As Metrics, ptPx As SKPoint) As DRAVOLIOTabNavButtonKind
            If lay.HasOverflow Then
                If lay.ShowLeftNav AndAlso Not lay.LeftNavR.IsEmpty AndAlso lay.LeftNavR.Contains(ptPx.X, ptPx.Y) Then
                    Return DRAVOLIOTabNavButtonKind.LeftButton
                ElseIf lay.ShowRightNav AndAlso Not lay.RightNavR.IsEmpty AndAlso lay.RightNavR.Contains(ptPx.X, ptPx.Y) Then
                    Return DRAVOLIOTabNavButtonKind.RightButton
                End If
            End If
            Return DRAVOLIOTabNavButtonKind.None
        End Function

        ''' <summary>
        ''' Returns the smallest change to the current offset that puts the tab's outer rectangle
        ''' inside the viewport, minus a reveal margin on each side. It leaves the offset unchanged
        ''' when the tab is already inside.
        ''' </summary>
        Friend Shared Function GetScrollOffsetToRevealItem(lay As Metrics, index As Integer) As Single
            If lay.ItemOuterRects Is Nothing Then Return lay.EffectiveScrollOffset
            If index < 0 OrElse index >= lay.ItemOuterRects.Length Then Return lay.EffectiveScrollOffset
            If lay.ViewportR.IsEmpty Then Return lay.EffectiveScrollOffset

            ' Busca o Rect EXTERNO conciso
            Dim rect As SKRect = lay.ItemOuterRects(index)
            Dim scroll As Single = lay.EffectiveScrollOffset
            Dim reveal As Single = DRAVOLIOTabPremiumVisualPolicy.ResolveRevealMarginPx(lay.HairW)
            Dim innerLeft As Single = lay.ViewportR.Left + reveal
            Dim innerRight As Single = lay.ViewportR.Right - reveal

            ' Lowering the offset moves tabs right. For example, with innerLeft 42, a tab left
            ' edge at 30 and a scroll of 50, the new scroll is 38, which puts that edge at 42.
            If rect.Left < innerLeft Then
                scroll -= (innerLeft - rect.Left)
            ElseIf rect.Right > innerRight Then
                scroll += (rect.Right - innerRight)
            End If

            ' Clamping means the first and last tabs may stop short of the margin rather than
            ' scroll past the content ends.
            Return Clamp(scroll, 0.0F, lay.MaxScrollOffset)
        End Function

        ' ------------------------------------------------------------
        ' Private helper functions
        ' ------------------------------------------------------------

        Private Shared Function Intersect(a As SKRect, b As SKRect) As SKRect
            ' Overlap of two rectangles, or empty when they touch or do not overlap.
            Dim l As Single = Math.Max(a.Left, b.Left)
            Dim t As Single = Math.Max(a.Top, b.Top)
            Dim r As Single = Math.Min(a.Right, b.Right)
            Dim bo As Single = Math.Min(a.Bottom, b.Bottom)
            If r <= l OrElse bo <= t Then Return SKRect.Empty
            Return New SKRect(l, t, r, bo)
        End Function

        ''' <summary>
        ''' If value is below minValue it returns minValue, and otherwise caps it at maxValue.
        ''' Callers pass a maximum of zero or more.
        ''' </summary>
        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function
    End Class
End Namespace
