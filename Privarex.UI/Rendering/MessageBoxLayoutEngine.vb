' Turns a panel rectangle, a message box request and an earlier text and button measurement into
' the pixel rectangles used to draw the box. Compute first measures the panel shell for its header
' and content areas. It then moves a running Y coordinate down the shell content: an optional
' company icon, a text viewport that may scroll, an optional checkbox row, and rows of buttons.
' The viewport height is limited both by the space held back below it and by the measured viewport
' height. Scroll limits are then worked out again from that final height. GetSafeButtons supplies
' the button list that Compute checks against the measured widths.
Imports Privarex.UI.Components
Imports Privarex.UI.General

Namespace Rendering
    Friend NotInheritable Class MessageBoxLayoutEngine
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns a result with every rectangle left Empty when the panel has no area, when
        ''' measure is Nothing, or when the shell yields no content area, so callers must treat that
        ''' as nothing to lay out. Metrics come from the request override first, then the passed
        ''' metrics, then the defaults. Every metric is in logical units and is multiplied by dpi
        ''' here.
        ''' </summary>
        Friend Shared Function Compute(panelRectPx As SkiaSharp.SKRect, dpi As Single, request As MessageBoxRequest, measure As MessageBoxMeasureResult, metrics As MessageBoxMetrics) As MessageBoxLayoutResult
            Dim result As New MessageBoxLayoutResult()
            If panelRectPx.IsEmpty OrElse panelRectPx.Width <= 0F OrElse panelRectPx.Height <= 0F Then Return result
            If request Is Nothing Then request = New MessageBoxRequest()
            If measure Is Nothing Then Return result

            If request.MetricsOverride IsNot Nothing Then metrics = request.MetricsOverride
            If metrics Is Nothing Then metrics = MessageBoxMetricsDefaults.Create()

            ' The dpi is sanitized and the panel is snapped before the shell spec is built, so the
            ' shell rectangles and the ones computed below share the same pixel grid.
            dpi = PixelSnap.SafeDpi(dpi)
            panelRectPx = PixelSnap.SnapRectHalf(panelRectPx)
            ' A fresh interaction state is passed because only the shell geometry is read from
            ' this measurement.
            Dim spec = MessageBoxShellAdapter.CreateSpec(panelRectPx, request, New MessageBoxInteractionState())
            Dim shellResult = DRAVOLIOPanelShellRenderer.Measure(dpi, spec)
            If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then Return result

            Dim shellContent = shellResult.ContentRectPx
            result.PanelRect = panelRectPx
            result.ShellResult = shellResult
            result.ShellContentRect = shellContent
            result.HeaderRect = shellResult.HeaderRectPx
            result.IconRect = shellResult.HeaderIconRectPx
            result.TitleRect = shellResult.HeaderTitleRectPx
            result.CloseRect = shellResult.HeaderCloseRectPx
            result.HeaderHeight = shellResult.HeaderRectPx.Height
            result.CompanyIconSize = measure.CompanyIconSize
            result.CloseButtonSize = shellResult.HeaderCloseRectPx.Width
            result.ButtonsRowCount = measure.ButtonRowsCount
            ' These measured scroll values are only provisional; they are overwritten further down
            ' once the real viewport height is known.
            result.HasScrollableContent = measure.HasScrollableContent
            result.MaxContentScrollOffsetY = measure.MaxContentScrollOffsetY
            result.TitleLines.Clear()
            result.TitleLines.AddRange(measure.TitleLines)
            result.MessageLines.Clear()
            result.MessageLines.AddRange(measure.MessageLines)
            result.DetailLines.Clear()
            result.DetailLines.AddRange(measure.DetailLines)

            Dim topGap As Single = metrics.ContentTopGap * dpi
            Dim bottomGap As Single = metrics.ContentBottomGap * dpi
            Dim detailTopGap As Single = metrics.DetailTopGap * dpi
            Dim buttonsBottomGap As Single = metrics.ButtonsBottomGap * dpi
            Dim buttonsColGap As Single = metrics.ButtonsColumnGap * dpi
            Dim buttonsRowGap As Single = metrics.ButtonsRowGap * dpi
            Dim buttonHeight As Single = metrics.ButtonHeight * dpi
            Dim messageIconSection As Single = 0F * dpi

            Dim logicalY As Single = shellContent.Top

            ' The icon is centered horizontally at the top of the shell content. For example, a
            ' size of 32 with MidX 200 gives a left of 184 and a right of 216, and Y then moves
            ' past the icon plus its bottom gap.
            If measure.CompanyIconSize > 0F Then
                Dim csize = measure.CompanyIconSize
                Dim cx = shellContent.MidX
                Dim cHalf = csize * 0.5F
                result.CompanyIconRect = PixelSnap.SnapRectHalf(New SkiaSharp.SKRect(cx - cHalf, logicalY, cx + cHalf, logicalY + measure.CompanyIconSize))
                logicalY = result.CompanyIconRect.Bottom + metrics.CompanyIconBottomGap * dpi
            Else
                result.CompanyIconRect = SkiaSharp.SKRect.Empty
            End If

            Dim hasText As Boolean = measure.MessageHeight > 0F OrElse measure.DetailHeight > 0F
            ' The top gap is added only when there is message or detail text to show.
            If hasText Then logicalY += topGap

            Dim contentLeft As Single = shellContent.Left
            Dim contentRight As Single = shellContent.Right
            ' reservedBottom is the space kept free below the viewport for the checkbox row and
            ' the buttons block. The checkbox and button layout further down adds these same
            ' amounts again.
            Dim reservedBottom As Single = 0F
            If request.ShowCheckBox Then reservedBottom += metrics.CheckBoxTopGap * dpi + metrics.CheckBoxHeight * dpi
            If measure.ButtonsBlockHeight > 0F Then
                reservedBottom += measure.EffectiveButtonsTopGap + measure.ButtonsBlockHeight + buttonsBottomGap
            End If

            ' Example: logicalY 100, shell bottom 400 and reserved 120 give Max(100, 280) = 280;
            ' with a viewport height of 150 the Min gives 250. The Max stops a large reservation
            ' from pushing the bottom above the top.
            Dim viewportBottom As Single = Math.Min(Math.Max(logicalY, shellContent.Bottom - reservedBottom), logicalY + measure.ContentViewportHeight)
            Dim viewportRect As New SkiaSharp.SKRect(contentLeft, logicalY, contentRight, viewportBottom)
            result.ContentScrollHostRect = PixelSnap.SnapRectHalf(viewportRect)

            Dim viewportHeight As Single = Math.Max(0F, result.ContentScrollHostRect.Height)
            ' Example: a natural height of 300 in a 150 viewport allows 150 of scrolling. The 0.5
            ' threshold keeps sub-pixel leftovers from turning scrolling on.
            Dim maxScroll As Single = Math.Max(0F, measure.ContentNaturalHeight - viewportHeight)
            Dim hasScrollableContent As Boolean = maxScroll > 0.5F
            result.HasScrollableContent = hasScrollableContent
            result.MaxContentScrollOffsetY = maxScroll

            Dim contentViewportRect As SkiaSharp.SKRect = result.ContentScrollHostRect
            result.ContentScrollRailRect = SkiaSharp.SKRect.Empty
            ' When the text scrolls, the rail policy splits the host rect into a narrower content
            ' area and a rail, and the text column is then fitted into that narrower area.
            If hasScrollableContent Then
                Dim railMetrics = Scroll.ScrollRailPolicy.Build(result.ContentScrollHostRect, dpi)
                contentViewportRect = railMetrics.ContentRect
                result.ContentScrollRailRect = railMetrics.RailRect
            End If

            Dim viewportWidth As Single = Math.Max(0F, contentViewportRect.Width)
            Dim effectiveWidth As Single = metrics.ContentMaxReadableWidth * dpi
            ' The text column is left-aligned in the viewport and is as wide as the narrower of
            ' the viewport and the maximum readable width.
            Dim maxWidth As Single = Math.Min(viewportWidth, effectiveWidth)
            Dim textLeft As Single = contentViewportRect.Left
            Dim textRight As Single = textLeft + maxWidth
            result.TextLeft = textLeft
            result.TextRight = textRight

            ' The text rectangles are placed from the viewport top and take no account of any
            ' scroll offset.
            Dim textStartY As Single = logicalY
            Dim currentY As Single = textStartY

            If measure.MessageHeight > 0F Then
                currentY += messageIconSection
                currentY += metrics.MessageTopInset * dpi
                result.MessageRect = New SkiaSharp.SKRect(textLeft, currentY, textRight, currentY + measure.MessageHeight)
                logicalY = result.MessageRect.Bottom
            Else
                result.MessageRect = SkiaSharp.SKRect.Empty
                logicalY = currentY
            End If

            If measure.DetailHeight > 0F Then
                ' The detail gap is added only when a message sits above the detail text.
                If measure.MessageHeight > 0F Then logicalY += detailTopGap
                result.DetailRect = New SkiaSharp.SKRect(textLeft, logicalY, textRight, logicalY + measure.DetailHeight)
                logicalY = result.DetailRect.Bottom
            Else
                result.DetailRect = SkiaSharp.SKRect.Empty
            End If

            If hasText Then
                ' Detail text or a message of more than one line gets the full bottom gap. A
                ' single-line message gets at most 3 logical pixels: with a gap of 12 at dpi 1.5
                ' that is Min(18, 4.5) = 4.5.
                If measure.DetailHeight > 0F OrElse measure.MessageLineCount > 1 Then
                    logicalY += bottomGap
                Else
                    logicalY += Math.Min(bottomGap, 3F * dpi)
                End If
            End If

            ' ContentRect spans the natural extent of the text, which can be taller than the
            ' viewport. The Max keeps its bottom from going above its top.
            result.ContentRect = New SkiaSharp.SKRect(textLeft, textStartY, textRight, Math.Max(textStartY, logicalY))
            result.ContentViewportRect = PixelSnap.SnapRectHalf(New SkiaSharp.SKRect(textLeft, contentViewportRect.Top, textRight, contentViewportRect.Bottom))

            ' Layout below the text starts again from the viewport bottom, not the text bottom, so
            ' overflowing text never pushes the checkbox or buttons down.
            logicalY = result.ContentScrollHostRect.Bottom

            If request.ShowCheckBox Then
                logicalY += metrics.CheckBoxTopGap * dpi
                Dim checkRowHeight As Single = metrics.CheckBoxHeight * dpi
                Dim checkBoxSize As Single = metrics.CheckBoxBoxSize * dpi
                Dim checkTextGap As Single = metrics.CheckBoxTextGap * dpi
                result.CheckBoxRowRect = New SkiaSharp.SKRect(contentLeft, logicalY, contentRight, logicalY + checkRowHeight)
                ' The check box is centered vertically in its row, and the label takes the rest of
                ' the row to the right of the box and its gap.
                Dim checkY = result.CheckBoxRowRect.MidY - checkBoxSize * 0.5F
                result.CheckBoxBoxRect = New SkiaSharp.SKRect(contentLeft, checkY, contentLeft + checkBoxSize, checkY + checkBoxSize)
                result.CheckBoxTextRect = New SkiaSharp.SKRect(result.CheckBoxBoxRect.Right + checkTextGap, result.CheckBoxRowRect.Top, contentRight, result.CheckBoxRowRect.Bottom)
                logicalY = result.CheckBoxRowRect.Bottom
            Else
                result.CheckBoxRowRect = SkiaSharp.SKRect.Empty
                result.CheckBoxBoxRect = SkiaSharp.SKRect.Empty
                result.CheckBoxTextRect = SkiaSharp.SKRect.Empty
            End If

            Dim buttons As IReadOnlyList(Of DRAVOLIOButtonSpec) = GetSafeButtons(request)
            ' Buttons are placed only when the button list, or the OK preset used when the request
            ' has none, has the same count as the measured widths. Otherwise no button rects are
            ' produced.
            If measure.ButtonWidths.Count > 0 AndAlso buttons IsNot Nothing AndAlso buttons.Count = measure.ButtonWidths.Count Then
                logicalY += measure.EffectiveButtonsTopGap

                ' The planner gets the full content width and returns rows of indices into
                ' ButtonWidths. Each row starts at contentLeft.
                Dim rows = MessageBoxButtonLayoutPlanner.ArrangeRowsByWidths(measure.ButtonWidths, contentRight - contentLeft, buttonsColGap)
                Dim buttonsBlockStartY As Single = logicalY
                Dim rowY As Single = buttonsBlockStartY

                For Each row In rows
                    Dim x As Single = contentLeft
                    For i As Integer = 0 To row.Count - 1
                        Dim bi = row(i)
                        Dim buttonWidth = measure.ButtonWidths(bi)
                        result.ButtonRects.Add(New SkiaSharp.SKRect(x, rowY, x + buttonWidth, rowY + buttonHeight))
                        x += buttonWidth + buttonsColGap
                    Next

                    rowY += buttonHeight + buttonsRowGap
                Next

                ' This removes the row gap added after the last row. For example, two rows of
                ' height 32 with a gap of 8 end at start + 72.
                Dim buttonsBlockEndY As Single = rowY - buttonsRowGap
                If rows.Count = 0 Then buttonsBlockEndY = buttonsBlockStartY

                result.ButtonsBlockRect = New SkiaSharp.SKRect(contentLeft, buttonsBlockStartY, contentRight, buttonsBlockEndY)
                ' ButtonsRowRect covers only the first row of buttons.
                result.ButtonsRowRect = If(result.ButtonRects.Count > 0, New SkiaSharp.SKRect(contentLeft, buttonsBlockStartY, contentRight, buttonsBlockStartY + buttonHeight), SkiaSharp.SKRect.Empty)
                logicalY = buttonsBlockEndY + buttonsBottomGap
            Else
                result.ButtonsRowRect = SkiaSharp.SKRect.Empty
                result.ButtonsBlockRect = SkiaSharp.SKRect.Empty
            End If
            Return result
        End Function

        ''' <summary>
        ''' Falls back to the OK preset when the request is missing or has no buttons, so callers
        ''' always get a list that is not empty.
        ''' </summary>
        Friend Shared Function GetSafeButtons(request As MessageBoxRequest) As IReadOnlyList(Of DRAVOLIOButtonSpec)
            If request IsNot Nothing AndAlso request.Buttons IsNot Nothing AndAlso request.Buttons.Count > 0 Then Return request.Buttons
            Return MessageBoxPresets.OK()
        End Function
    End Class
End Namespace
