' Measures a message box panel in device pixels and records every size and count a renderer needs
' in a MessageBoxMeasureResult, without drawing anything. Measure converts the metrics to pixels,
' picks theme paints and then calls MeasureFixedSize up to three times. The first pass uses the
' fixed panel height. If the body must scroll, a second pass grows the panel toward the maximum
' height. If the body still scrolls, a final pass narrows the text column so a scroll rail fits.
' Each pass builds a shell spec to find the content rectangle, wraps message and detail text,
' arranges button rows and splits the leftover height into a body viewport.
Option Strict On
Option Explicit On

Imports Privarex.UI.Components
Imports Privarex.UI.Theming
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Rendering
    Friend NotInheritable Class MessageBoxMeasureEngine
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Entry point that returns a result object in every case. Early exits return a default
        ''' result whose sizes are zero and whose lists are empty, so callers must handle that
        ''' result.
        ''' </summary>
        Friend Shared Function Measure(
                                      dpi As Single,
                                      request As MessageBoxRequest,
                                      ctx As DRAVOLIOThemeContext,
                                      metrics As MessageBoxMetrics) As MessageBoxMeasureResult

            Dim result As New MessageBoxMeasureResult()

            ' A missing request is replaced by an empty one, so later member reads and the shell
            ' adapter never see Nothing.
            If request Is Nothing Then
                request = New MessageBoxRequest()
            End If

            ' Without typography no paints can be made. In that case nothing is measured, not even
            ' the panel size.
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                Return result
            End If

            ' The metrics chosen here are in device-independent units. Every one of them is
            ' multiplied by dpi before use.
            metrics = ResolveMetrics(request, metrics)

            dpi = Privarex.UI.General.PixelSnap.SafeDpi(dpi)

            ' The panel size is clamped to at least one pixel, so a zero or negative metric still
            ' gives a non-degenerate panel rectangle.
            Dim panelWidth As Single = Math.Max(1.0F, metrics.FixedPanelWidth * dpi)
            Dim panelHeight As Single = Math.Max(1.0F, metrics.FixedPanelHeight * dpi)
            ' The maximum height never falls below the fixed height. This keeps the growth clamp
            ' below consistent.
            Dim maxPanelHeight As Single = Math.Max(panelHeight, metrics.MaxPanelHeight * dpi)

            Dim buttons As IReadOnlyList(Of DRAVOLIOButtonSpec) = MessageBoxLayoutEngine.GetSafeButtons(request)

            Dim panelBackColor As SKColor = SKColors.Black
            Dim titleColor As SKColor = SKColors.Black
            Dim detailColor As SKColor = SKColors.Gray

            ' The black and gray defaults remain only when no surface profile resolves. Title and
            ' button text share the title color.
            Dim profile As DRAVOLIOSurfaceThemeProfile = DRAVOLIOSurfaceThemeProfileResolver.Resolve(ctx)
            If profile IsNot Nothing Then
                titleColor = profile.Chrome.TextTitle
                detailColor = profile.Chrome.TextDetail
            End If

            Dim messagePaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, titleColor)
            Dim detailPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, detailColor)
            Dim buttonPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Button, titleColor)

            If messagePaint Is Nothing OrElse detailPaint Is Nothing OrElse buttonPaint Is Nothing Then
                Return result
            End If

            ' The first pass measures at the fixed size with no scroll rail reserved.
            Dim firstPass As MessageBoxMeasureResult = MeasureFixedSize(
                panelWidth,
                panelHeight,
                dpi,
                request,
                buttons,
                messagePaint,
                detailPaint,
                buttonPaint,
                metrics,
                False)

            Dim resultFinal As MessageBoxMeasureResult = firstPass

            ' The panel grows only when there is real headroom; the 0.5 px tolerance skips a
            ' useless second pass when the maximum equals the fixed height. The growth equals the
            ' overflow. For example, with a fixed height of 200, an overflow of 80 and a maximum
            ' of 250, the request of 280 is clamped to 250.
            If firstPass.HasScrollableContent AndAlso maxPanelHeight > panelHeight + 0.5F Then
                Dim reqH As Single = panelHeight + firstPass.MaxContentScrollOffsetY
                If reqH < panelHeight Then reqH = panelHeight
                If reqH > maxPanelHeight Then reqH = maxPanelHeight

                resultFinal = MeasureFixedSize(
                    panelWidth,
                    reqH,
                    dpi,
                    request,
                    buttons,
                    messagePaint,
                    detailPaint,
                    buttonPaint,
                    metrics,
                    False)
            End If

            ' When content still overflows, the panel is measured again at the same height with
            ' the rail reserved. The narrower column can wrap into more lines, so only this pass's
            ' figures match what is drawn with a scrollbar.
            If resultFinal.HasScrollableContent Then
                resultFinal = MeasureFixedSize(
                    panelWidth,
                    resultFinal.PanelHeight,
                    dpi,
                    request,
                    buttons,
                    messagePaint,
                    detailPaint,
                    buttonPaint,
                    metrics,
                    True)
            End If

            Return resultFinal
        End Function

        ''' <summary>
        ''' The request's own override takes precedence over the caller's metrics, and library
        ''' defaults come last.
        ''' </summary>
        Private Shared Function ResolveMetrics(
                                               request As MessageBoxRequest,
                                               metrics As MessageBoxMetrics) As MessageBoxMetrics

            If request IsNot Nothing AndAlso request.MetricsOverride IsNot Nothing Then
                Return request.MetricsOverride
            End If

            If metrics IsNot Nothing Then
                Return metrics
            End If

            Return MessageBoxMetricsDefaults.Create()
        End Function

        ''' <summary>
        ''' Produces one complete measurement for a given panel size. The content rectangle comes
        ''' from the shared panel shell, so header, padding and close button sizes are not
        ''' duplicated here.
        ''' </summary>
        Private Shared Function MeasureFixedSize(
                                                 panelWidth As Single,
                                                 panelHeight As Single,
                                                 dpi As Single,
                                                 request As MessageBoxRequest,
                                                 buttons As IReadOnlyList(Of DRAVOLIOButtonSpec),
                                                 messagePaint As SKPaint,
                                                 detailPaint As SKPaint,
                                                 buttonPaint As SKPaint,
                                                 metrics As MessageBoxMetrics,
                                                 reserveScrollRail As Boolean) As MessageBoxMeasureResult
            Dim result As New MessageBoxMeasureResult()
            result.PanelWidth = panelWidth
            result.PanelHeight = panelHeight

            Dim panelRect As New SKRect(0, 0, panelWidth, panelHeight)
            ' A fresh interaction state is passed in, so hover or press on the close button cannot
            ' change the measured geometry.
            Dim shellSpec As DRAVOLIOPanelShellSpec = MessageBoxShellAdapter.CreateSpec(panelRect, request, New MessageBoxInteractionState())
            Dim shellResult As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellRenderer.Measure(dpi, shellSpec)

            ' When the shell leaves no content area, only PanelWidth and PanelHeight are set.
            If shellResult Is Nothing OrElse shellResult.ContentRectPx.IsEmpty Then
                Return result
            End If

            Dim contentRect As SKRect = shellResult.ContentRectPx
            Dim availableTextWidth As Single = Math.Max(0.0F, contentRect.Width)
            If availableTextWidth < 1.0F Then
                Return result
            End If

            Dim contentTopGap As Single = metrics.ContentTopGap * dpi
            Dim contentBottomGap As Single = metrics.ContentBottomGap * dpi
            Dim detailTopGap As Single = metrics.DetailTopGap * dpi
            Dim buttonsRowGap As Single = metrics.ButtonsRowGap * dpi
            Dim buttonsColumnGap As Single = metrics.ButtonsColumnGap * dpi
            Dim buttonHeight As Single = metrics.ButtonHeight * dpi

            ' Extra leading is added between lines only. MeasureParagraphHeight does not apply it
            ' to the first line.
            Dim messageLineExtra As Single = 1.35F * dpi
            Dim detailLineExtra As Single = 1.28F * dpi
            Dim titleMessageExtra As Single = 0.0F * dpi

            Dim companyIconSize As Single = 0.0F
            ' The company icon reserves space only when its object asks for it. Its size scales
            ' with panel width between 360 and 620 dip. For example, at a dpi of 1 and a width of
            ' 490, t is 0.5, so the size lies halfway between the preferred and maximum sizes.
            If request.CompanyIcon IsNot Nothing AndAlso request.CompanyIcon.RequiresLayoutReservation() Then
                companyIconSize = ResolveAdaptiveSize(
                    panelWidth,
                    metrics.CompanyIconMinSize * dpi,
                    metrics.CompanyIconPreferredSize * dpi,
                    metrics.CompanyIconMaxSize * dpi,
                    360.0F * dpi,
                    620.0F * dpi)
            End If

            Dim companyIconBlockHeight As Single = 0.0F
            If companyIconSize > 0.0F Then
                companyIconBlockHeight = companyIconSize + metrics.CompanyIconBottomGap * dpi
            End If

            ' Text is capped at a readable width even when the content rectangle is wider.
            Dim contentWidth As Single = Math.Min(
                availableTextWidth,
                metrics.ContentMaxReadableWidth * dpi)
            ' The rail reservation is 10 dip of rail plus 3 dip of gap. It is taken from the text
            ' column only, not from the button area.
            If reserveScrollRail Then
                Dim rw As Single = 10.0F * dpi
                Dim rg As Single = 3.0F * dpi
                contentWidth -= rw + rg
            End If
            ' A 24 dip floor keeps wrapping possible when the rail eats most of a narrow column.
            If contentWidth < 24.0F * dpi Then contentWidth = 24.0F * dpi

            Dim messageLines As List(Of String) = WrapTextUnlimited(If(request.Message, String.Empty), messagePaint, contentWidth)
            Dim detailLines As List(Of String) = WrapTextUnlimited(If(request.Detail, String.Empty), detailPaint, contentWidth)

            Dim messageHeight As Single = MeasureParagraphHeight(messagePaint, messageLines, messageLineExtra)
            Dim detailHeight As Single = MeasureParagraphHeight(detailPaint, detailLines, detailLineExtra)

            Dim hasText As Boolean = (messageHeight > 0.0F OrElse detailHeight > 0.0F)

            Dim buttonsTopGap As Single
            ' A compact gap above the buttons is used only when there is no detail and the message
            ' fits on at most one line.
            If detailLines.Count = 0 AndAlso messageLines.Count <= 1 Then
                buttonsTopGap = metrics.SingleLineButtonsTopGap * dpi
            Else
                buttonsTopGap = metrics.MultiLineButtonsTopGap * dpi
            End If

            Dim buttonWidths As List(Of Single) = MeasureButtonWidths(buttons, buttonPaint, metrics, dpi)
            ' Buttons are arranged against the full content width, not the narrowed text column.
            ' Row indices refer to positions in buttonWidths.
            Dim rows As List(Of List(Of Integer)) = MessageBoxButtonLayoutPlanner.ArrangeRowsByWidths(
                buttonWidths,
                availableTextWidth,
                buttonsColumnGap)
            Dim buttonsBlockWidth As Single = MessageBoxButtonLayoutPlanner.ComputeMaxRowWidth(
                buttonWidths,
                rows,
                buttonsColumnGap)

            Dim buttonRowsHeight As Single = 0.0F
            Dim rowCount As Integer = rows.Count
            If rowCount > 0 Then
                ' For example, two rows with a button height of 32 and a gap of 8 give 2·32 + 1·8
                ' = 72.
                buttonRowsHeight = (rowCount * buttonHeight) + Math.Max(0, rowCount - 1) * buttonsRowGap
            End If

            ' The natural body height is what the text would need if nothing scrolled. The detail
            ' gap is added only when a message precedes it.
            Dim naturalBodyH As Single = 0.0F
            If hasText Then
                naturalBodyH += contentTopGap
                If messageHeight > 0.0F Then
                    naturalBodyH += titleMessageExtra
                    naturalBodyH += metrics.MessageTopInset * dpi
                    naturalBodyH += messageHeight
                End If
                If detailHeight > 0.0F Then
                    If messageHeight > 0.0F Then
                        naturalBodyH += detailTopGap
                    End If
                    naturalBodyH += detailHeight
                End If
                ' A single-line message with no detail gets a bottom gap of at most 3 dip, which
                ' keeps short dialogs tight.
                If detailHeight > 0.0F OrElse messageLines.Count > 1 Then
                    naturalBodyH += contentBottomGap
                Else
                    naturalBodyH += Math.Min(contentBottomGap, 3.0F * dpi)
                End If
            End If

            Dim naturalCheckHot As Single = 0.0F
            If request.ShowCheckBox Then
                naturalCheckHot = metrics.CheckBoxTopGap * dpi + metrics.CheckBoxHeight * dpi
            End If

            Dim naturalButtonsHot As Single = 0.0F
            If buttonRowsHeight > 0.0F Then
                naturalButtonsHot = buttonsTopGap + buttonRowsHeight + metrics.ButtonsBottomGap * dpi
            End If

            ' The icon, checkbox and button blocks are fixed. The body only gets what remains of
            ' the content height.
            Dim reservedNoBody As Single = companyIconBlockHeight + naturalCheckHot + naturalButtonsHot
            Dim bodyViewportPotential As Single = Math.Max(0.0F, contentRect.Height - reservedNoBody)

            ' The viewport is the smaller of the natural height and the available space. It is
            ' raised to the minimum viewport only when that minimum fits. For example, with a
            ' natural height of 120, space of 40 and a minimum of 60, the viewport stays 40 and
            ' the scroll offset is 80. With space of 70 and a minimum of 60, it becomes 60 and the
            ' offset is 60.
            Dim contentViewportHeight As Single = 0.0F
            If hasText Then
                contentViewportHeight = Math.Min(naturalBodyH, bodyViewportPotential)

                Dim minViewPx As Single = Math.Min(naturalBodyH, metrics.ContentMinViewportHeight * dpi)
                If contentViewportHeight < minViewPx AndAlso bodyViewportPotential >= minViewPx Then
                    contentViewportHeight = minViewPx
                End If
            End If

            result.HeaderHeight = shellResult.HeaderRectPx.Height
            result.CompanyIconSize = companyIconSize
            result.MessageIconSize = shellResult.HeaderIconRectPx.Width
            result.CloseButtonSize = shellResult.HeaderCloseRectPx.Width
            result.TitleHeight = shellResult.HeaderTitleRectPx.Height

            result.MessageHeight = messageHeight
            result.DetailHeight = detailHeight

            ' The title is never wrapped or trimmed. It counts as one line when present.
            result.TitleLineCount = If(String.IsNullOrWhiteSpace(request.Title), 0, 1)
            result.MessageLineCount = messageLines.Count
            result.DetailLineCount = detailLines.Count

            result.ContentWidthUsed = contentWidth

            result.ButtonsBlockWidth = buttonsBlockWidth
            result.ButtonsBlockHeight = buttonRowsHeight
            result.ButtonRowsCount = rowCount
            result.EffectiveButtonsTopGap = buttonsTopGap

            result.ContentNaturalHeight = naturalBodyH
            result.ContentViewportHeight = contentViewportHeight
            ' The scroll range is the natural height minus the viewport. A range under 0.5 px is
            ' treated as no scrolling, so rounding noise does not trigger the growth and rail
            ' passes.
            result.MaxContentScrollOffsetY = Math.Max(0.0F, naturalBodyH - contentViewportHeight)
            result.HasScrollableContent = result.MaxContentScrollOffsetY > 0.5F

            result.ContentOverflowY = result.HasScrollableContent
            result.RequiresScroll = result.HasScrollableContent
            result.WasTitleTrimmed = False

            If Not String.IsNullOrWhiteSpace(request.Title) Then
                result.TitleLines.Add(request.Title)
            End If
            result.MessageLines.AddRange(messageLines)
            result.DetailLines.AddRange(detailLines)
            result.ButtonWidths.AddRange(buttonWidths)

            ' The fixed blocks alone can exceed the content height. In that case the result is
            ' flagged as clamped and overflowing even when the body itself does not scroll.
            If reservedNoBody > contentRect.Height Then
                result.IsHeightClamped = True
                result.ContentOverflowY = True
                result.RequiresScroll = True
            End If

            result.CheckBoxBlockHeight = naturalCheckHot

            Return result
        End Function

        ''' <summary>
        ''' Interpolates linearly from the preferred size at minPanelWidth to maxSize at
        ''' maxPanelWidth, then clamps the result to the range from minSize to maxSize.
        ''' </summary>
        Private Shared Function ResolveAdaptiveSize(
                                                    panelWidth As Single,
                                                    minSize As Single,
                                                    preferredSize As Single,
                                                    maxSize As Single,
                                                    minPanelWidth As Single,
                                                    maxPanelWidth As Single) As Single
            ' When both the preferred and maximum sizes are non-positive, no reservation is made.
            If preferredSize <= 0.0F AndAlso maxSize <= 0.0F Then
                Return 0.0F
            End If

            ' A degenerate width range would divide by zero, so the larger of the minimum and
            ' preferred sizes is returned instead.
            If maxPanelWidth <= minPanelWidth Then
                Return Math.Max(minSize, preferredSize)
            End If

            Dim t As Single = (panelWidth - minPanelWidth) / (maxPanelWidth - minPanelWidth)
            If t < 0.0F Then t = 0.0F
            If t > 1.0F Then t = 1.0F

            Dim value As Single = preferredSize + (maxSize - preferredSize) * t

            If value < minSize Then value = minSize
            If value > maxSize Then value = maxSize

            Return value
        End Function

        ''' <summary>
        ''' Each width is the text width plus padding on both sides, clamped to the button width
        ''' limits. A null spec or text is measured as empty and gets the minimum width. The list
        ''' keeps one entry per button, in order.
        ''' </summary>
        Private Shared Function MeasureButtonWidths(
                                                    buttons As IReadOnlyList(Of DRAVOLIOButtonSpec),
                                                    buttonPaint As SKPaint,
                                                    metrics As MessageBoxMetrics,
                                                    dpi As Single) As List(Of Single)

            Dim result As New List(Of Single)()

            If buttons Is Nothing Then Return result
            If buttonPaint Is Nothing Then Return result

            Dim minWidth As Single = metrics.ButtonMinWidth * dpi
            Dim maxWidth As Single = metrics.ButtonMaxWidth * dpi
            Dim padding As Single = metrics.ButtonTextHorizontalPadding * dpi

            Dim widthMeasure As DRAVOLIOTextWidthMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(buttonPaint)
            For Each spec As DRAVOLIOButtonSpec In buttons
                Dim text As String = If(spec IsNot Nothing, spec.Text, String.Empty)
                Dim width As Single = widthMeasure.Measure(If(text, String.Empty)) + padding * 2.0F
                If width < minWidth Then width = minWidth
                If width > maxWidth Then width = maxWidth
                result.Add(width)
            Next

            Return result
        End Function

        ''' <summary>
        ''' The first line contributes its ascent-to-descent height, and each further line adds that
        ''' height plus the extra leading. For example, three lines with a base height of 16 and
        ''' leading of 1.35 give 16 + 2·17.35 = 50.7.
        ''' </summary>
        Private Shared Function MeasureParagraphHeight(
                                                       paint As SKPaint,
                                                       lines As List(Of String),
                                                       extraLeading As Single) As Single

            If paint Is Nothing Then Return 0.0F
            If lines Is Nothing OrElse lines.Count = 0 Then Return 0.0F

            Dim metrics As SKFontMetrics = paint.FontMetrics
            Dim baseLineHeight As Single = metrics.Descent - metrics.Ascent
            Dim lineHeight As Single = baseLineHeight + extraLeading

            Return baseLineHeight + (lines.Count - 1) * lineHeight
        End Function

        ''' <summary>
        ''' Greedy word wrapping with no line limit. The caller decides how much is visible through
        ''' the viewport and scroll offset.
        ''' </summary>
        Private Shared Function WrapTextUnlimited(
                                                  text As String,
                                                  paint As SKPaint,
                                                  maxWidth As Single) As List(Of String)

            Dim result As New List(Of String)()

            If paint Is Nothing Then Return result
            If String.IsNullOrWhiteSpace(text) Then Return result
            If maxWidth <= 1.0F Then Return result

            Dim widthMeasure As DRAVOLIOTextWidthMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(paint)
            ' CRLF and lone CR are turned into LF first, so each line break splits exactly once.
            Dim normalized As String = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Dim paragraphs As String() = normalized.Split(New Char() {ControlChars.Lf})

            For Each paragraph As String In paragraphs
                Dim trimmedParagraph As String = If(paragraph, String.Empty).Trim()

                ' Blank paragraphs become empty lines. They still count toward the line count and
                ' height.
                If trimmedParagraph.Length = 0 Then
                    result.Add(String.Empty)
                    Continue For
                End If

                ' Only spaces separate words. Other whitespace stays inside a word.
                Dim words As String() = trimmedParagraph.Split(
                    New Char() {" "c},
                    StringSplitOptions.RemoveEmptyEntries)

                Dim currentLine As String = String.Empty

                For Each word As String In words
                    Dim candidate As String = If(currentLine.Length = 0, word, currentLine & " " & word)
                    Dim candidateWidth As Single = widthMeasure.Measure(candidate)

                    If candidateWidth <= maxWidth Then
                        currentLine = candidate
                        Continue For
                    End If

                    ' When a word does not fit, the pending line is emitted first, so that word
                    ' starts a new line.
                    If currentLine.Length > 0 Then
                        result.Add(currentLine)
                        currentLine = String.Empty
                    End If

                    Dim wordWidth As Single = widthMeasure.Measure(word)
                    If wordWidth <= maxWidth Then
                        currentLine = word
                        Continue For
                    End If

                    ' A word wider than the column is split by characters. All pieces but the last
                    ' are emitted as full lines. The last piece stays open so that following words
                    ' can join it.
                    Dim brokenWord As List(Of String) = BreakLongWord(word, widthMeasure, maxWidth)

                    For i As Integer = 0 To brokenWord.Count - 2
                        result.Add(brokenWord(i))
                    Next

                    currentLine = brokenWord(brokenWord.Count - 1)
                Next

                If currentLine.Length > 0 Then
                    result.Add(currentLine)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Splits character by character. The first character of each piece is always accepted,
        ''' even if it alone is wider than maxWidth. This ensures that every piece is non-empty and
        ''' that the loop always advances.
        ''' </summary>
        Private Shared Function BreakLongWord(
                                              word As String,
                                              measureSession As DRAVOLIOTextWidthMeasureSession,
                                              maxWidth As Single) As List(Of String)
            Dim parts As New List(Of String)()

            If String.IsNullOrEmpty(word) Then
                parts.Add(String.Empty)
                Return parts
            End If

            Dim current As String = String.Empty
            For Each ch As Char In word
                Dim candidate As String = current & ch
                If current.Length = 0 OrElse measureSession.Measure(candidate) <= maxWidth Then
                    current = candidate
                Else
                    parts.Add(current)
                    current = ch.ToString()
                End If
            Next

            If current.Length > 0 Then
                parts.Add(current)
            End If

            Return parts
        End Function
    End Class
End Namespace
