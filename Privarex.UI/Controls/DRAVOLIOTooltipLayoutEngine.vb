' Computes where a tooltip panel sits in pixels and how its text wraps, reading and writing a
' shared DRAVOLIOTooltipState. GetPanelRectPx drives the flow. It picks a viewport, takes sizes
' from a DRAVOLIOTooltipLayoutPlan, wraps the text with BuildWrappedLines and measures the lines
' to size the panel. It then chooses a side with ResolveStablePlacement and clamps the result with
' BoundPanelToViewport. The chosen side, the wrap width and the snapped panel rect are written
' back to the state, so each placement choice depends on the one before it. GetTextRectPx builds
' on the panel rect by insetting it by the plan's padding.
Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Controls
    Friend NotInheritable Class DRAVOLIOTooltipLayoutEngine

        ''' <summary>
        ''' Returns the eased anchor rather than the raw AnchorClientPx, so the panel glides while
        ''' the timeline moves SmoothAnchorClientPx toward its target; ctx is only checked for null
        ''' here.
        ''' </summary>
        Friend Function GetAnchorPx(ctx As DRAVOLIOThemeContext, s As DRAVOLIOTooltipState) As SKPoint
            If ctx Is Nothing OrElse s Is Nothing Then Return SKPoint.Empty
            Return s.SmoothAnchorClientPx
        End Function

        ''' <summary>
        ''' Without a context the arrow size falls back to 7 px; otherwise it comes from a plan
        ''' built with an empty viewport, so no viewport measurement goes into it.
        ''' </summary>
        Friend Function GetArrowSizePx(ctx As DRAVOLIOThemeContext) As Single
            If ctx Is Nothing Then Return 7S

            Return DRAVOLIOTooltipLayoutPlan.Create(ctx, SKRect.Empty, DRAVOLIOSize.Default).ArrowSizePx
        End Function

        ''' <summary>
        ''' Returns an empty rect when the text, context, typography, paint or a usable viewport is
        ''' missing, or when wrapping yields no lines; on success it also updates
        ''' LastTextMaxWidthPx, LastPlacement and LastPanelRectPx on s.
        ''' </summary>
        Friend Function GetPanelRectPx(ctx As DRAVOLIOThemeContext, s As DRAVOLIOTooltipState, ownerPixelBounds As SKRect) As SKRect
            If ctx Is Nothing OrElse s Is Nothing OrElse ctx.Typography Is Nothing Then Return SKRect.Empty
            Dim txt = s.GetRenderedTooltipText()
            If String.IsNullOrWhiteSpace(txt) Then Return SKRect.Empty

            Dim viewportPx = ResolveViewportPx(s, ownerPixelBounds)
            Dim layoutPlan = DRAVOLIOTooltipLayoutPlan.Create(ctx, viewportPx, DRAVOLIOSize.Default)
            Dim sp = layoutPlan.MetricDpi
            ' A viewport of 1 px or less in either direction can't hold a panel, so layout stops
            ' before any text is measured.
            If viewportPx.Width <= 1S OrElse viewportPx.Height <= 1S Then Return SKRect.Empty

            Dim p = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, SKColors.White)
            If p Is Nothing Then Return SKRect.Empty

            Dim padX = layoutPlan.PaddingXPx
            Dim padY = layoutPlan.PaddingYPx
            Dim gap = layoutPlan.ScreenGapPx
            Dim minW = layoutPlan.MinWidthPx
            Dim maxW = layoutPlan.MaxWidthPx
            ' Text width is limited twice, by the plan's maximum panel width and by the viewport
            ' minus a gap on each side, both less horizontal padding, and never below
            ' MinTextWidthPx. For example, a 400 px viewport with gap 8, MaxWidthPx 320 and
            ' padding 10 gives a viewport bound of 384 and a text limit of min(300, 364) = 300.
            Dim maxAllowedTextWidth = Math.Max(minW, viewportPx.Width - gap * 2S)
            Dim maxTextWidthPx = Math.Max(layoutPlan.MinTextWidthPx, Math.Min(maxW - padX * 2S, maxAllowedTextWidth - padX * 2S))

            Dim lines = BuildWrappedLines(ctx, sp, txt, maxTextWidthPx, layoutPlan.MaxLines)
            If lines.Count = 0 Then Return SKRect.Empty
            ' The wrap width used for this layout is stored on the state before the placement is
            ' decided.
            s.LastTextMaxWidthPx = maxTextWidthPx

            ' The panel hugs the widest wrapped line, not the wrap limit, so short text gives a
            ' narrow panel.
            Dim maxLineW As Single = 0S
            Dim lineMeasureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(p)
            For Each ln In lines
                Dim lineWidth = lineMeasureSession.Measure(ln)
                If lineWidth > maxLineW Then maxLineW = lineWidth
            Next

            ' Every line, including blank lines kept as paragraph gaps, takes one full line
            ' height.
            Dim textH = ResolveLineHeightPx(p) * lines.Count

            Dim w = maxLineW + padX * 2S
            Dim h = textH + padY * 2S

            ' Clamp order matters: the minimum width is applied first and the viewport bound last,
            ' so on a narrow viewport the panel can end up narrower than MinWidthPx.
            w = Math.Max(minW, w)
            w = Math.Min(maxW, w)
            w = Math.Min(w, maxAllowedTextWidth)

            ' The arrow length used for spacing is 14 px scaled by the plan's MetricDpi and is
            ' separate from GetArrowSizePx.
            Dim arrowLen = 14S * sp
            Dim anchor = GetAnchorPx(ctx, s)
            ' ResolveStablePlacement receives arrowLen as its gap and the plan's screen gap as its
            ' edge gap, so a side only fits when it has room for the panel, the arrow and the
            ' margin.
            Dim placement = ResolveStablePlacement(s, viewportPx, anchor, w, h, arrowLen, gap, sp)

            Dim left As Single
            Dim top As Single
            ' Top and Bottom center the panel horizontally on the anchor, and Right and Left
            ' center it vertically, with arrowLen left between anchor and panel; any other
            ' placement value is laid out as Left.
            Select Case placement
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    left = anchor.X - w * 0.5F
                    top = anchor.Y - arrowLen - h
                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    left = anchor.X - w * 0.5F
                    top = anchor.Y + arrowLen
                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    left = anchor.X + arrowLen
                    top = anchor.Y - h * 0.5F
                Case Else
                    left = anchor.X - arrowLen - w
                    top = anchor.Y - h * 0.5F
            End Select

            ' Centering can push the panel past the viewport, so it is clamped inside the gap
            ' margin before the rect is snapped and cached.
            Dim bounded = BoundPanelToViewport(left, top, w, h, viewportPx, gap)
            s.LastPlacement = placement
            s.LastPanelRectPx = PixelSnap.SnapRectHalf(bounded)
            Return s.LastPanelRectPx
        End Function

        ''' <summary>
        ''' Calls GetPanelRectPx, so it also refreshes the cached placement and panel rect on s,
        ''' then insets that panel by the padding of a plan rebuilt for the same viewport.
        ''' </summary>
        Friend Function GetTextRectPx(ctx As DRAVOLIOThemeContext, s As DRAVOLIOTooltipState, ownerPixelBounds As SKRect) As SKRect
            If ctx Is Nothing Then Return SKRect.Empty
            Dim panel = GetPanelRectPx(ctx, s, ownerPixelBounds)
            If panel.IsEmpty Then Return SKRect.Empty
            Dim layoutPlan = DRAVOLIOTooltipLayoutPlan.Create(ctx, ResolveViewportPx(s, ownerPixelBounds), DRAVOLIOSize.Default)
            Return PixelSnap.SnapRectHalf(New SKRect(panel.Left + layoutPlan.PaddingXPx, panel.Top + layoutPlan.PaddingYPx, panel.Right - layoutPlan.PaddingXPx, panel.Bottom - layoutPlan.PaddingYPx))
        End Function

        ''' <summary>
        ''' Wraps text greedily by words within maxTextWidthPx and keeps at most maxLines lines, or
        ''' 8 when maxLines is 0 or less. Explicit line breaks start new lines, and each run of
        ''' blank lines becomes one empty line. Words too wide for a line are split by characters,
        ''' and when text is cut off the last line ends with an ellipsis.
        ''' </summary>
        Friend Function BuildWrappedLines(ctx As DRAVOLIOThemeContext, dpi As Single, text As String, Optional maxTextWidthPx As Single = 0S, Optional maxLines As Integer = 0) As List(Of String)
            Dim txt = New List(Of String)()
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return txt
            If String.IsNullOrWhiteSpace(text) Then Return txt

            dpi = PixelSnap.SafeDpi(dpi)

            Dim p = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, SKColors.White)
            If p Is Nothing Then Return txt

            ' A zero, negative, NaN or infinite width falls back to the larger of 32 px and 300 px
            ' scaled by dpi.
            If maxTextWidthPx <= 1S OrElse Single.IsNaN(maxTextWidthPx) OrElse Single.IsInfinity(maxTextWidthPx) Then
                maxTextWidthPx = Math.Max(32S * dpi, 300S * dpi)
            End If

            Dim lineLimit = If(maxLines > 0, maxLines, 8)

            Dim measureSession = DRAVOLIOTextWidthMeasureSession.ForPaint(p)
            ' CRLF and lone CR are turned into LF first, so every line-break style splits into the
            ' same paragraphs.
            Dim parts = text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New String() {vbLf}, StringSplitOptions.None)
            For Each part In parts
                If txt.Count >= lineLimit Then Exit For
                Dim value = If(part, String.Empty).Trim()
                If value.Length = 0 Then
                    ' An empty line is added only when the previous line isn't already empty, so
                    ' consecutive blank lines collapse into one gap.
                    If txt.Count = 0 OrElse txt(txt.Count - 1) <> String.Empty Then txt.Add(String.Empty)
                    Continue For
                End If

                Dim words = value.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
                If words.Length = 0 Then
                    txt.Add(value)
                    Continue For
                End If

                Dim lineValue = String.Empty
                For Each word In words
                    If txt.Count >= lineLimit Then Exit For

                    ' A word joins the current line with a single space while the measured result
                    ' stays within the width, so tabs and repeated spaces between words are not
                    ' kept.
                    Dim candidate = If(lineValue.Length = 0, word, lineValue & " " & word)
                    If measureSession.Measure(candidate) <= maxTextWidthPx Then
                        lineValue = candidate
                        Continue For
                    End If

                    ' The word didn't fit, so the current line is emitted before the word starts a
                    ' new one; reaching the limit here ends the paragraph.
                    If lineValue.Length > 0 Then
                        txt.Add(lineValue)
                        lineValue = String.Empty
                        If txt.Count >= lineLimit Then Exit For
                    End If

                    If measureSession.Measure(word) <= maxTextWidthPx Then
                        lineValue = word
                        Continue For
                    End If

                    ' Every chunk but the last becomes its own line, and the last chunk stays open
                    ' as lineValue so following words can join it. For example, chunks "abcd",
                    ' "efgh" and "ij" add two lines and leave "ij" open.
                    Dim chunks = BreakLongWord(word, measureSession, maxTextWidthPx)
                    For i = 0 To chunks.Count - 1
                        If txt.Count >= lineLimit Then Exit For
                        If i < chunks.Count - 1 Then
                            txt.Add(chunks(i))
                        Else
                            lineValue = chunks(i)
                        End If
                    Next
                Next

                ' Flushes the partly filled last line of the paragraph if the line limit still
                ' allows it.
                If txt.Count < lineLimit AndAlso lineValue.Length > 0 Then
                    txt.Add(lineValue)
                End If
            Next

            If txt.Count = 0 Then txt.Add(text)
            ' Truncation is detected by comparing non-whitespace character counts of the source
            ' and the result, and only then is the last line shortened to fit with an ellipsis.
            If HasMoreTextThanLines(text, txt) AndAlso txt.Count > 0 Then
                txt(txt.Count - 1) = FitEllipsis(txt(txt.Count - 1), measureSession, maxTextWidthPx)
            End If

            Return txt
        End Function

        ''' <summary>
        ''' Returns 14 px when no context, typography or paint is available, and otherwise the same
        ''' padded line height used for panel sizing.
        ''' </summary>
        Friend Function GetLineHeightPx(ctx As DRAVOLIOThemeContext) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then Return 14S
            Dim p = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Small, SKColors.White)
            If p Is Nothing Then Return 14S
            Return ResolveLineHeightPx(p)
        End Function

        ''' <summary>
        ''' Prefers the viewport stored on the state when it is set and larger than 1 px in both
        ''' directions, and otherwise uses the owner's pixel bounds.
        ''' </summary>
        Private Shared Function ResolveViewportPx(s As DRAVOLIOTooltipState, ownerPixelBounds As SKRect) As SKRect
            If s IsNot Nothing AndAlso s.HasViewportBoundsPx AndAlso Not s.ViewportBoundsPx.IsEmpty AndAlso
               s.ViewportBoundsPx.Width > 1S AndAlso s.ViewportBoundsPx.Height > 1S Then
                Return s.ViewportBoundsPx
            End If

            Return ownerPixelBounds
        End Function

        ''' <summary>
        ''' Keeps the panel inside the viewport inset by edgeGapPx on every side. The size is shrunk
        ''' first, to no less than 1 px. The panel is then pushed right or down off the near edges
        ''' and back left or up from the far edges. For example, in a 0 to 400 viewport with gap 8,
        ''' a 200 px panel at left 300 moves to left 192, so its right edge sits at 392.
        ''' </summary>
        Private Shared Function BoundPanelToViewport(left As Single, top As Single, widthPx As Single, heightPx As Single,
                                                     viewportPx As SKRect, edgeGapPx As Single) As SKRect
            Dim minLeft = viewportPx.Left + edgeGapPx
            Dim minTop = viewportPx.Top + edgeGapPx
            Dim maxRight = viewportPx.Right - edgeGapPx
            Dim maxBottom = viewportPx.Bottom - edgeGapPx

            If widthPx > maxRight - minLeft Then widthPx = Math.Max(1S, maxRight - minLeft)
            If heightPx > maxBottom - minTop Then heightPx = Math.Max(1S, maxBottom - minTop)

            If left < minLeft Then left = minLeft
            If top < minTop Then top = minTop
            If left + widthPx > maxRight Then left = maxRight - widthPx
            If top + heightPx > maxBottom Then top = maxBottom - heightPx

            ' Repeating the near-edge clamp lets the left and top edges win when the inset area is
            ' smaller than the 1 px minimum size.
            If left < minLeft Then left = minLeft
            If top < minTop Then top = minTop

            Return New SKRect(left, top, left + widthPx, top + heightPx)
        End Function

        ''' <summary>
        ''' Chooses a side for the panel. While the tooltip is open, the previous side is kept as
        ''' long as it comes within 18 px scaled by dpi of fitting, so the panel doesn't flip back
        ''' and forth as the anchor moves near a boundary.
        ''' </summary>
        Private Shared Function ResolveStablePlacement(s As DRAVOLIOTooltipState, viewportPx As SKRect, anchorPx As SKPoint,
                                                       widthPx As Single, heightPx As Single, gapPx As Single,
                                                       edgeGapPx As Single, dpi As Single) As DRAVOLIOTooltip.TooltipPlacement
            ' Space is measured from the anchor to each viewport edge. A vertical side needs the
            ' panel height plus both gaps, and a horizontal side needs the panel width plus both
            ' gaps.
            Dim spaceTop = anchorPx.Y - viewportPx.Top
            Dim spaceBottom = viewportPx.Bottom - anchorPx.Y
            Dim spaceRight = viewportPx.Right - anchorPx.X
            Dim spaceLeft = anchorPx.X - viewportPx.Left
            Dim hysteresisPx = 18S * dpi
            Dim requiredVertical = heightPx + gapPx + edgeGapPx
            Dim requiredHorizontal = widthPx + gapPx + edgeGapPx
            Dim keepsCurrentPlacement = False
            Select Case s.LastPlacement
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    keepsCurrentPlacement = spaceTop + hysteresisPx >= requiredVertical
                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    keepsCurrentPlacement = spaceBottom + hysteresisPx >= requiredVertical
                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    keepsCurrentPlacement = spaceRight + hysteresisPx >= requiredHorizontal
                Case DRAVOLIOTooltip.TooltipPlacement.Left
                    keepsCurrentPlacement = spaceLeft + hysteresisPx >= requiredHorizontal
            End Select

            ' A closed tooltip skips the hysteresis and takes the first strictly fitting side
            ' below.
            If s.IsOpen AndAlso keepsCurrentPlacement Then Return s.LastPlacement

            Dim fitsTop = spaceTop >= requiredVertical
            Dim fitsBottom = spaceBottom >= requiredVertical
            Dim fitsRight = spaceRight >= requiredHorizontal
            Dim fitsLeft = spaceLeft >= requiredHorizontal

            ' Candidates are tried as the previous side, its opposite, then Top, Bottom, Right and
            ' Left, and the first one that fits is returned.
            Dim orderedPlacements = New DRAVOLIOTooltip.TooltipPlacement() {
                s.LastPlacement,
                OppositeOf(s.LastPlacement),
                DRAVOLIOTooltip.TooltipPlacement.Top,
                DRAVOLIOTooltip.TooltipPlacement.Bottom,
                DRAVOLIOTooltip.TooltipPlacement.Right,
                DRAVOLIOTooltip.TooltipPlacement.Left}

            For Each placement In orderedPlacements
                Select Case placement
                    Case DRAVOLIOTooltip.TooltipPlacement.Top
                        If fitsTop Then Return DRAVOLIOTooltip.TooltipPlacement.Top
                    Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                        If fitsBottom Then Return DRAVOLIOTooltip.TooltipPlacement.Bottom
                    Case DRAVOLIOTooltip.TooltipPlacement.Right
                        If fitsRight Then Return DRAVOLIOTooltip.TooltipPlacement.Right
                    Case DRAVOLIOTooltip.TooltipPlacement.Left
                        If fitsLeft Then Return DRAVOLIOTooltip.TooltipPlacement.Left
                End Select
            Next

            ' No side fits, so the side with the smallest shortfall wins. The comparisons are
            ' strict, so on a tie the side checked earlier in the order Top, Bottom, Right, Left
            ' is kept. For example, shortfalls of -20, -40, -100 and -5 choose Left.
            Dim best = DRAVOLIOTooltip.TooltipPlacement.Bottom
            Dim bestFreeSpace = Single.MinValue

            Dim overflowTop = spaceTop - requiredVertical
            If overflowTop > bestFreeSpace Then
                bestFreeSpace = overflowTop
                best = DRAVOLIOTooltip.TooltipPlacement.Top
            End If

            Dim overflowBottom = spaceBottom - requiredVertical
            If overflowBottom > bestFreeSpace Then
                bestFreeSpace = overflowBottom
                best = DRAVOLIOTooltip.TooltipPlacement.Bottom
            End If

            Dim overflowRight = spaceRight - requiredHorizontal
            If overflowRight > bestFreeSpace Then
                bestFreeSpace = overflowRight
                best = DRAVOLIOTooltip.TooltipPlacement.Right
            End If

            Dim overflowLeft = spaceLeft - requiredHorizontal
            If overflowLeft > bestFreeSpace Then
                bestFreeSpace = overflowLeft
                best = DRAVOLIOTooltip.TooltipPlacement.Left
            End If

            Return best
        End Function

        ''' <summary>
        ''' Mirrors a side; any value other than Top, Bottom or Right maps to Right.
        ''' </summary>
        Private Shared Function OppositeOf(p As DRAVOLIOTooltip.TooltipPlacement) As DRAVOLIOTooltip.TooltipPlacement
            Select Case p
                Case DRAVOLIOTooltip.TooltipPlacement.Top
                    Return DRAVOLIOTooltip.TooltipPlacement.Bottom
                Case DRAVOLIOTooltip.TooltipPlacement.Bottom
                    Return DRAVOLIOTooltip.TooltipPlacement.Top
                Case DRAVOLIOTooltip.TooltipPlacement.Right
                    Return DRAVOLIOTooltip.TooltipPlacement.Left
                Case Else
                    Return DRAVOLIOTooltip.TooltipPlacement.Right
            End Select
        End Function

        ''' <summary>
        ''' Splits a word into pieces that each measure within maxWidth, adding one character at a
        ''' time. The first character of a piece is accepted even if it alone is too wide, so every
        ''' piece holds at least one character and the loop always advances. Empty input gives an
        ''' empty list.
        ''' </summary>
        Private Shared Function BreakLongWord(word As String, measureSession As DRAVOLIOTextWidthMeasureSession, maxWidth As Single) As List(Of String)
            Dim lines = New List(Of String)()
            If String.IsNullOrEmpty(word) Then Return lines

            Dim current = String.Empty
            For i = 0 To word.Length - 1
                Dim ch = word(i).ToString()
                Dim candidate = current & ch
                If measureSession.Measure(candidate) <= maxWidth OrElse current.Length = 0 Then
                    current = candidate
                Else
                    lines.Add(current)
                    current = ch
                End If
            Next

            If current.Length > 0 Then lines.Add(current)
            Return lines
        End Function

        ''' <summary>
        ''' Removes characters from the end, trimming trailing whitespace each time, until the text
        ''' plus an ellipsis fits maxWidth. If nothing fits, only the ellipsis is returned, even
        ''' when it alone is wider than maxWidth.
        ''' </summary>
        Private Shared Function FitEllipsis(value As String, measureSession As DRAVOLIOTextWidthMeasureSession, maxWidth As Single) As String
            Dim candidate = If(value, String.Empty).TrimEnd()
            If candidate.Length = 0 Then Return ChrW(8230)
            If measureSession.Measure(candidate & ChrW(8230)) <= maxWidth Then Return candidate & ChrW(8230)

            Do While candidate.Length > 0
                candidate = candidate.Substring(0, candidate.Length - 1).TrimEnd()
                If measureSession.Measure(candidate & ChrW(8230)) <= maxWidth Then Return candidate & ChrW(8230)
            Loop

            Return ChrW(8230)
        End Function

        ''' <summary>
        ''' Counts as truncated when the source holds more non-whitespace characters than the
        ''' rendered lines.
        ''' </summary>
        Private Shared Function HasMoreTextThanLines(sourceText As String, lines As List(Of String)) As Boolean
            ' BreakLongWord keeps every character, so only dropped lines or words make the source
            ' count larger. For example, the source "abc def" against the single line "abc" gives
            ' 6 > 3, which counts as truncated.
            If String.IsNullOrWhiteSpace(sourceText) Then Return False
            If lines Is Nothing OrElse lines.Count = 0 Then Return True

            Dim rendered = String.Join(" ", lines).Trim()
            Dim source = sourceText.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
            Return source.Count(Function(c) Not Char.IsWhiteSpace(c)) > rendered.Count(Function(c) Not Char.IsWhiteSpace(c))
        End Function

        ''' <summary>
        ''' Line height is the font's ascent, descent and leading added as absolute values, or 1.2
        ''' times the text size when the metrics give nothing, then multiplied by 1.25. For example,
        ''' ascent -10, descent 3 and leading 1 give 14, so each line takes 17.5 px.
        ''' </summary>
        Private Shared Function ResolveLineHeightPx(p As SkiaSharp.SKPaint) As Single
            Dim fm = p.FontMetrics
            Dim lineH = Math.Abs(fm.Ascent) + Math.Abs(fm.Descent) + Math.Abs(fm.Leading)
            If lineH <= 0S Then lineH = p.TextSize * 1.2F
            Return lineH * 1.25F
        End Function

    End Class
End Namespace
