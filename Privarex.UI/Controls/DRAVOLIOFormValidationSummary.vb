' A Skia-drawn card lists up to 24 validation messages, each with a field label, a message and an
' error or warning state. The card shows a title, a count badge, three count chips, a scrolling
' window of at most four rows and a footer. AddMessage, ApplyFormValidationSummaryInternal and
' ClearMessages change the list; each change resets or normalizes the scroll state, updates the
' reveal animation, requests a layout refresh, repaints and raises FormValidationSummaryChanged.
' Render stacks the sections vertically, and DrawMessages records how many rows fit, which the
' wheel, keyboard, footer and scroll rules all use. In Navigable mode a selected row moves and
' pulls the window along; in Passive mode there is no selection and the wheel moves only the
' window.
Imports System.Globalization
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.TextInput
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports SkiaSharp

Namespace Controls

    Partial Public NotInheritable Class DRAVOLIOFormValidationSummary
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and passed to the card surface painter on every render.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFormValidationSummary))

        ''' <summary>
        ''' Owned by this control and disposed in Dispose.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Order is insertion order. Indices into this list are what _topMessageIndex and
        ''' _selectedMessageIndex refer to.
        ''' </summary>
        Private ReadOnly _messages As New List(Of SummaryMessageState)()

        Private _title As String = "Validation summary"
        Private _interactionMode As DRAVOLIOFormValidationSummaryInteractionMode = DRAVOLIOFormValidationSummaryInteractionMode.Navigable
        ''' <summary>
        ''' Index of the message drawn in the first visible row. NormalizeScrollState keeps it
        ''' within range.
        ''' </summary>
        Private _topMessageIndex As Integer
        ''' <summary>
        ''' Rows that fit in the message list at the last render, from 1 to 4.
        ''' </summary>
        Private _visibleMessageCapacity As Integer = 4
        ''' <summary>
        ''' -1 means no selection. After normalization it is non-negative only in Navigable mode
        ''' with at least one message.
        ''' </summary>
        Private _selectedMessageIndex As Integer = -1

        ''' <summary>
        ''' Immutable row record. Callers normalize the values through the policy before
        ''' constructing it.
        ''' </summary>
        Private NotInheritable Class SummaryMessageState
            Friend Sub New(fieldLabel As String, message As String, state As DRAVOLIOTextValidationState)
                Me.FieldLabel = fieldLabel
                Me.Message = message
                Me.State = state
            End Sub

            Friend ReadOnly Property FieldLabel As String
            Friend ReadOnly Property Message As String
            Friend ReadOnly Property State As DRAVOLIOTextValidationState
        End Class

        ''' <summary>
        ''' The title is set through the field rather than the property, so creation triggers no
        ''' layout refresh, repaint or change event.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOFormValidationSummary
            Return New DRAVOLIOFormValidationSummary() With {
                ._title = DRAVOLIOFormValidationSummaryPolicy.NormalizeTitle(title)
            }
        End Function

        Public Event FormValidationSummaryChanged As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized = DRAVOLIOFormValidationSummaryPolicy.NormalizeTitle(value)
                ' An ordinal match after normalization is a no-op and raises no event.
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                ' A new title is reported as a size-affecting change, then repainted and
                ' announced.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFormValidationSummary) & "." & NameOf(Title))
                InvalidateVisual()
                RaiseFormValidationSummaryChangedSafe()
            End Set
        End Property

        Public ReadOnly Property MessageCount As Integer
            Get
                Return _messages.Count
            End Get
        End Property

        ''' <summary>
        ''' Scans the list on each read. A message whose state is neither Error nor Warning counts
        ''' only toward MessageCount.
        ''' </summary>
        Public ReadOnly Property ErrorCount As Integer
            Get
                Dim count As Integer = 0
                For Each item In _messages
                    If item.State = DRAVOLIOTextValidationState.Error Then count += 1
                Next

                Return count
            End Get
        End Property

        Public ReadOnly Property WarningCount As Integer
            Get
                Dim count As Integer = 0
                For Each item In _messages
                    If item.State = DRAVOLIOTextValidationState.Warning Then count += 1
                Next

                Return count
            End Get
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' Recounts all three totals on every read, and the header badge reads it on each
                ' render.
                Return DRAVOLIOFormValidationSummaryPolicy.BuildSummary(MessageCount, ErrorCount, WarningCount)
            End Get
        End Property

        Public Property InteractionMode As DRAVOLIOFormValidationSummaryInteractionMode
            Get
                Return _interactionMode
            End Get
            Set(value As DRAVOLIOFormValidationSummaryInteractionMode)
                ' Any value other than Navigable is treated as Passive.
                Dim normalized = NormalizeInteractionMode(value)
                If _interactionMode = normalized Then Return

                _interactionMode = normalized
                ' Passive mode drops the selection before normalization so the window is clamped
                ' without it.
                If _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Passive Then _selectedMessageIndex = -1
                NormalizeScrollState()
                InvalidateVisual()
                RaiseFormValidationSummaryChangedSafe()
            End Set
        End Property

        Friend ReadOnly Property SelectedMessageIndex As Integer
            Get
                ' Reading this property normalizes the scroll state as a side effect.
                NormalizeScrollState()
                Return _selectedMessageIndex
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when the selected index actually changed. Even when it did not, the
        ''' window is re-aligned around the selection and a repaint is requested. The window size is
        ''' the visible row capacity used everywhere else in this class.
        ''' </summary>
        Friend Function ScrollToMessage(index As Integer) As Boolean
            If _messages.Count = 0 Then Return False

            ' A negative result from the policy clamp aborts without changing anything.
            Dim targetIndex = DRAVOLIOFormValidationSummaryPolicy.ClampIndex(index, _messages.Count)
            If targetIndex < 0 Then Return False

            Dim previousIndex = _selectedMessageIndex
            Dim changed = targetIndex <> previousIndex
            _selectedMessageIndex = targetIndex
            ' The window is moved to contain the new selection, using the capacity recorded at the
            ' last render.
            _topMessageIndex = DRAVOLIOFormValidationSummaryPolicy.EnsureVisibleIndex(_selectedMessageIndex, _topMessageIndex, _messages.Count, _visibleMessageCapacity)
            ' With no prior selection, previousIndex is -1 and the Start call cancels any move
            ' instead of animating.
            If changed Then StartFormValidationSummarySelectionMotion(previousIndex, _selectedMessageIndex)
            InvalidateVisual()
            Return changed
        End Function

        Friend Function ScrollNext() As Boolean
            ' Normalizing first makes the +1 apply to a clamped selection, so a stale index is not
            ' stepped from.
            NormalizeScrollState()
            Return ScrollToMessage(_selectedMessageIndex + 1)
        End Function

        Friend Function ScrollPrevious() As Boolean
            NormalizeScrollState()
            Return ScrollToMessage(_selectedMessageIndex - 1)
        End Function

        Public Function AddMessage(
            fieldLabel As String,
            message As String,
            Optional state As DRAVOLIOTextValidationState = DRAVOLIOTextValidationState.Error) As DRAVOLIOFormValidationSummary

            ' Messages beyond 24 are dropped silently, with no repaint or event.
            If _messages.Count >= 24 Then Return Me

            _messages.Add(New SummaryMessageState(
                DRAVOLIOFormValidationSummaryPolicy.NormalizeFieldLabel(fieldLabel),
                DRAVOLIOFormValidationSummaryPolicy.NormalizeMessage(message),
                DRAVOLIOFormValidationSummaryPolicy.NormalizeState(state)))

            ' The first message becomes selected. In Passive mode the next normalization clears it
            ' again.
            If _selectedMessageIndex < 0 Then _selectedMessageIndex = 0
            NormalizeScrollState()
            StartFormValidationSummaryMutationMotion()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFormValidationSummary) & "." & NameOf(AddMessage))
            InvalidateVisual()
            RaiseFormValidationSummaryChangedSafe()
            Return Me
        End Function

        Public Function ClearMessages() As DRAVOLIOFormValidationSummary
            ' Clearing an empty list is a no-op and raises no event.
            If _messages.Count = 0 Then Return Me

            _messages.Clear()
            ' Both animations are reset so nothing refers to indices that no longer exist.
            StopFormValidationSummarySelectionMotion(True)
            StopFormValidationSummaryMutationMotion(True)
            _topMessageIndex = 0
            _selectedMessageIndex = -1
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFormValidationSummary) & "." & NameOf(ClearMessages))
            InvalidateVisual()
            RaiseFormValidationSummaryChangedSafe()
            Return Me
        End Function

        Friend Function ApplyFormValidationSummaryInternal(summary As Privarex.UI.FormValidation.DRAVOLIOFormValidationSummary) As DRAVOLIOFormValidationSummary
            ' The whole list is always replaced. A null summary still clears the list, restarts
            ' the reveal and raises the change event.
            _messages.Clear()
            StopFormValidationSummarySelectionMotion(True)
            StopFormValidationSummaryMutationMotion(True)
            _topMessageIndex = 0
            _selectedMessageIndex = -1

            If summary IsNot Nothing Then
                For Each item In summary.Messages
                    If item Is Nothing Then Continue For
                    If _messages.Count >= 24 Then Exit For

                    ' IsError maps to Error; every other item becomes a Warning.
                    Dim state As DRAVOLIOTextValidationState = If(item.IsError, DRAVOLIOTextValidationState.Error, DRAVOLIOTextValidationState.Warning)
                    _messages.Add(New SummaryMessageState(
                        DRAVOLIOFormValidationSummaryPolicy.NormalizeFieldLabel(item.FieldLabel),
                        DRAVOLIOFormValidationSummaryPolicy.NormalizeMessage(item.Message),
                        state))
                Next
            End If

            ' The selection is placed before normalization, which clamps it or clears it in
            ' Passive mode.
            If _messages.Count > 0 Then _selectedMessageIndex = 0
            NormalizeScrollState()
            StartFormValidationSummaryMutationMotion()
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOFormValidationSummary) & ".ApplyFormValidationSummary")
            InvalidateVisual()
            RaiseFormValidationSummaryChangedSafe()
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIOFormValidationSummary
            Title = value
            Return Me
        End Function

        Public Function WithInteractionMode(mode As DRAVOLIOFormValidationSummaryInteractionMode) As DRAVOLIOFormValidationSummary
            InteractionMode = mode
            Return Me
        End Function

        Public Function AsPassiveInformation() As DRAVOLIOFormValidationSummary
            Return WithInteractionMode(DRAVOLIOFormValidationSummaryInteractionMode.Passive)
        End Function

        Public Function AsNavigableSummary() As DRAVOLIOFormValidationSummary
            Return WithInteractionMode(DRAVOLIOFormValidationSummaryInteractionMode.Navigable)
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFormValidationSummary
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Preferred and minimum sizes both come from one intrinsic measurement based on the
            ' current message count.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim measureContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' The desired height follows the message count and is at least 180. The minimum uses
            ' the zero-message height, at least 136. Widths are 560 desired and 320 minimum; the
            ' maximum is 900 wide with unbounded height and a 12 inset.
            Dim desiredHeight = FormValidationSummaryTokens.ResolveDesiredHeightDip(MessageCount)
            Dim compactHeight = Math.Max(136.0F, FormValidationSummaryTokens.ResolveDesiredHeightDip(0))
            Dim desired = New SKSize(560.0F, Math.Max(180.0F, desiredHeight))
            Dim min = New SKSize(320.0F, compactHeight)

            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                min,
                New SKSize(900.0F, Single.PositiveInfinity),
                intent,
                measureContext,
                True,
                False,
                New DRAVOLIOLayoutInset(12.0F, 12.0F, 12.0F, 12.0F))
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A missing layout context falls back to the default size context.
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Bounds of one pixel or less in either direction draw nothing.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim rect = PixelSnap.SnapRect(pixelBounds, dpi)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            _primitives.DrawCardSurface(canvas, ctx, rect, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)

            ' Content sits 12 dip inside the card. Vertically it holds a 34 dip header, a 32 dip
            ' metrics band, a 6 dip gap, the messages area, an 8 dip gap and a 20 dip footer at
            ' the bottom.
            Dim content = PixelSnap.SnapRect(Inset(rect, 12.0F * dpi), dpi)
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return

            ' Direction comes from the policy, not from the theme context. It mirrors every
            ' horizontal placement below.
            Dim isRtl = DRAVOLIOFormValidationSummaryPolicy.ResolveRightToLeft()
            DrawHeader(canvas, ctx, content, dpi, isRtl)
            DrawMetrics(canvas, ctx, content, dpi, isRtl)
            DrawMessages(canvas, ctx, content, dpi, isRtl)
            DrawFooter(canvas, ctx, content, dpi, isRtl)
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, isRtl As Boolean)
            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + 34.0F * dpi)

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                _title,
                headerRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                DRAVOLIOFormValidationSummaryPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))

            ' The badge is capped at 230 dip or 48% of the header and sits at the end opposite the
            ' title's alignment.
            Dim badgeWidth = Math.Min(230.0F * dpi, headerRect.Width * 0.48F)
            Dim badgeRect As SKRect = If(
                isRtl,
                New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + badgeWidth, headerRect.Bottom),
                New SKRect(headerRect.Right - badgeWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                SummaryText,
                badgeRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOFormValidationSummaryPolicy.ResolveMutedTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right))
        End Sub

        Private Sub DrawMetrics(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, isRtl As Boolean)
            Dim top = content.Top + 34.0F * dpi
            Dim band As New SKRect(content.Left, top, content.Right, top + 32.0F * dpi)
            ' Each chip is a third of the band minus an 8 dip gap, clamped to 72..140 dip. Example
            ' at dpi 1 with a 536 band: 536/3-8 ≈ 170.7, clamped to 140.
            Dim chipWidth = Math.Min(140.0F * dpi, Math.Max(72.0F * dpi, band.Width / 3.0F - 8.0F * dpi))
            Dim x = If(isRtl, band.Right - chipWidth, band.Left)

            DrawMetricChip(canvas, ctx, New SKRect(x, band.Top + 4.0F * dpi, x + chipWidth, band.Bottom - 4.0F * dpi), "Messages", MessageCount.ToString(CultureInfo.CurrentCulture), DRAVOLIOFormValidationSummaryPolicy.ResolveAccentColor(ctx), dpi, isRtl)
            ' The next chip starts one chip width plus 8 dip further on, going leftward in
            ' right-to-left layout.
            x = If(isRtl, x - (chipWidth + 8.0F * dpi), x + (chipWidth + 8.0F * dpi))
            DrawMetricChip(canvas, ctx, New SKRect(x, band.Top + 4.0F * dpi, x + chipWidth, band.Bottom - 4.0F * dpi), "Errors", ErrorCount.ToString(CultureInfo.CurrentCulture), DRAVOLIOFormValidationSummaryPolicy.ResolveStateColor(ctx, DRAVOLIOTextValidationState.Error), dpi, isRtl)
            x = If(isRtl, x - (chipWidth + 8.0F * dpi), x + (chipWidth + 8.0F * dpi))
            DrawMetricChip(canvas, ctx, New SKRect(x, band.Top + 4.0F * dpi, x + chipWidth, band.Bottom - 4.0F * dpi), "Warnings", WarningCount.ToString(CultureInfo.CurrentCulture), DRAVOLIOFormValidationSummaryPolicy.ResolveStateColor(ctx, DRAVOLIOTextValidationState.Warning), dpi, isRtl)
        End Sub

        Private Sub DrawMetricChip(
            canvas As SKCanvas,
            ctx As DRAVOLIOThemeContext,
            rect As SKRect,
            label As String,
            value As String,
            color As SKColor,
            dpi As Single,
            isRtl As Boolean)

            Dim pixel = PixelSnap.SnapRect(rect, dpi)
            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color.WithAlpha(34)}
                canvas.DrawRoundRect(pixel, 9.0F * dpi, 9.0F * dpi, paint)
            End Using

            ' The value takes a 34 dip slot 8 dip from the trailing edge (the left edge when
            ' right-to-left). The label fills the space between it and the leading padding.
            Dim valueRect As SKRect = If(
                isRtl,
                New SKRect(pixel.Left + 8.0F * dpi, pixel.Top, pixel.Left + 42.0F * dpi, pixel.Bottom),
                New SKRect(pixel.Right - 42.0F * dpi, pixel.Top, pixel.Right - 8.0F * dpi, pixel.Bottom))

            Dim labelRect As SKRect = If(
                isRtl,
                New SKRect(valueRect.Right, pixel.Top, pixel.Right - 8.0F * dpi, pixel.Bottom),
                New SKRect(pixel.Left + 8.0F * dpi, pixel.Top, valueRect.Left, pixel.Bottom))

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                label,
                labelRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOFormValidationSummaryPolicy.ResolveMutedTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                value,
                valueRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                color.WithAlpha(232),
                If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right))
        End Sub

        Private Sub DrawMessages(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, isRtl As Boolean)
            ' The messages area starts 72 dip below the content top (header, metrics and a gap)
            ' and ends 28 dip above the bottom (footer and a gap).
            Dim top = content.Top + 66.0F * dpi + 6.0F * dpi
            Dim bottom = content.Bottom - 20.0F * dpi - 8.0F * dpi
            Dim messagesRect = PixelSnap.SnapRect(New SKRect(content.Left, top, content.Right, bottom), dpi)
            If messagesRect.Width <= 1.0F OrElse messagesRect.Height <= 1.0F Then Return

            If _messages.Count = 0 Then
                TypographyTextPrimitives.DrawSingleLineText(
                    canvas,
                    ctx,
                    "No validation messages",
                    messagesRect,
                    dpi,
                    DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                    DRAVOLIOFormValidationSummaryPolicy.ResolveMutedTextColor(ctx).WithAlpha(132),
                    TypographyTextPrimitives.TextAlign.Center)
                Return
            End If

            Dim rowHeight = 28.0F * dpi
            Dim gap = 5.0F * dpi
            Dim visibleRows = ResolveVisibleMessageCapacity(messagesRect.Height, dpi)
            If visibleRows <= 0 Then Return
            ' The capacity is recorded only here, so input handling and the footer use the value
            ' from the latest render; it stays 4 until the first one.
            _visibleMessageCapacity = visibleRows
            ' Normalizing after the capacity update re-fits the window if the area grew or shrank.
            NormalizeScrollState()
            ' Fewer rows are drawn when the window reaches the end of the list.
            Dim drawCount = Math.Min(visibleRows, _messages.Count - _topMessageIndex)

            For row = 0 To drawCount - 1
                Dim messageIndex = _topMessageIndex + row
                Dim y = messagesRect.Top + row * (rowHeight + gap)
                Dim itemRect = PixelSnap.SnapRect(New SKRect(messagesRect.Left, y, messagesRect.Right, y + rowHeight), dpi)
                Dim navigable = _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Navigable
                ' While the selection overlay is moving, no row gets the static selected border,
                ' so the moving highlight is the only one shown.
                Dim selected = navigable AndAlso messageIndex = _selectedMessageIndex AndAlso Not HasActiveFormValidationSummarySelectionMotion()
                ' Each row is offset by the reveal animation according to its visible position,
                ' not its message index.
                Dim animatedRect = ResolveFormValidationSummaryMutationRowRect(itemRect, dpi, row)
                DrawMessageRow(canvas, ctx, animatedRect, _messages(messageIndex), selected, navigable, dpi, isRtl)
            Next

            ' The overlay is drawn after the rows so it sits on top of them.
            DrawFormValidationSummarySelectionMotionOverlay(canvas, ctx, messagesRect, dpi, isRtl, visibleRows)

            DrawScrollIndicator(canvas, messagesRect, dpi, DRAVOLIOFormValidationSummaryPolicy.ResolveAccentColor(ctx), isRtl, visibleRows)
        End Sub

        ''' <summary>
        ''' n rows with gaps need 33n-5 dip, so the count is floor((h+5)/33), capped at 4. Example
        ''' at dpi 1: height 100 gives 105/33 ≈ 3.18, so 3. A height below one row gives 0.
        ''' </summary>
        Private Shared Function ResolveVisibleMessageCapacity(messagesHeightPx As Single, dpi As Single) As Integer
            Dim safeDpi = Math.Max(0.01F, dpi)
            Dim rowHeight = 28.0F * safeDpi
            Dim gap = 5.0F * safeDpi
            If messagesHeightPx < rowHeight Then Return 0

            Dim rows = CInt(Math.Floor((messagesHeightPx + gap) / (rowHeight + gap)))
            Return Math.Max(0, Math.Min(4, rows))
        End Function

        Private Sub DrawMessageRow(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, item As SummaryMessageState, selected As Boolean, navigable As Boolean, dpi As Single, isRtl As Boolean)
            Dim stateColor = DRAVOLIOFormValidationSummaryPolicy.ResolveStateColor(ctx, item.State)

            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = stateColor.WithAlpha(24)}
                canvas.DrawRoundRect(rect, 10.0F * dpi, 10.0F * dpi, fill)
            End Using

            If navigable Then
                ' Only navigable rows get the faint outline that marks them as selectable.
                Using border As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = stateColor.WithAlpha(42)}
                    canvas.DrawRoundRect(rect, 10.0F * dpi, 10.0F * dpi, border)
                End Using
            End If

            If selected Then
                Using border As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.4F * dpi), .Color = stateColor.WithAlpha(150)}
                    canvas.DrawRoundRect(rect, 10.0F * dpi, 10.0F * dpi, border)
                End Using
            End If

            Dim stripeWidth = 3.0F * dpi
            ' The 3 dip stripe is inset 8 dip from the leading edge and from the top and bottom.
            Dim stripeRect As SKRect = If(
                isRtl,
                New SKRect(rect.Right - stripeWidth - 8.0F * dpi, rect.Top + 8.0F * dpi, rect.Right - 8.0F * dpi, rect.Bottom - 8.0F * dpi),
                New SKRect(rect.Left + 8.0F * dpi, rect.Top + 8.0F * dpi, rect.Left + 8.0F * dpi + stripeWidth, rect.Bottom - 8.0F * dpi))

            Using stripe As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = stateColor.WithAlpha(78)}
                canvas.DrawRoundRect(stripeRect, stripeWidth, stripeWidth, stripe)
            End Using

            ' The label is up to 150 dip or 36% of the row, starting 18 dip plus the stripe width
            ' from the leading edge. The message fills from 8 dip past the label to 12 dip short
            ' of the trailing edge.
            Dim labelWidth = Math.Min(150.0F * dpi, rect.Width * 0.36F)
            Dim labelRect As SKRect = If(
                isRtl,
                New SKRect(rect.Right - labelWidth - 18.0F * dpi, rect.Top, rect.Right - 18.0F * dpi - stripeWidth, rect.Bottom),
                New SKRect(rect.Left + 18.0F * dpi + stripeWidth, rect.Top, rect.Left + 18.0F * dpi + stripeWidth + labelWidth, rect.Bottom))

            Dim messageRect As SKRect = If(
                isRtl,
                New SKRect(rect.Left + 12.0F * dpi, rect.Top, labelRect.Left - 8.0F * dpi, rect.Bottom),
                New SKRect(labelRect.Right + 8.0F * dpi, rect.Top, rect.Right - 12.0F * dpi, rect.Bottom))

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                item.FieldLabel,
                labelRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                stateColor.WithAlpha(232),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                item.Message,
                messageRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                DRAVOLIOFormValidationSummaryPolicy.ResolvePrimaryTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Private Sub DrawFooter(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single, isRtl As Boolean)
            Dim rect As New SKRect(content.Left, content.Bottom - 20.0F * dpi, content.Right, content.Bottom)
            ' Shown when every message fits in the visible rows.
            Dim text = "Visual summary only • FormValidationSystem owns rules and submit state"

            ' The range text uses the row capacity from the last render. For example, top 2 of 10
            ' with 4 rows gives "Showing 3-6 of 10".
            If _messages.Count > _visibleMessageCapacity Then
                NormalizeScrollState()
                Dim firstVisible = Math.Min(_messages.Count, _topMessageIndex + 1)
                Dim lastVisible = Math.Min(_messages.Count, _topMessageIndex + _visibleMessageCapacity)
                Dim direction = If(_interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Navigable,
                                   "Wheel / keyboard navigates messages",
                                   "Wheel scrolls messages")
                text = "Showing " & firstVisible.ToString(CultureInfo.CurrentCulture) & "-" & lastVisible.ToString(CultureInfo.CurrentCulture) &
                    " of " & _messages.Count.ToString(CultureInfo.CurrentCulture) & " • " & direction
            End If

            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                rect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOFormValidationSummaryPolicy.ResolveMutedTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left))
        End Sub

        Private Sub DrawScrollIndicator(canvas As SKCanvas, messagesRect As SKRect, dpi As Single, accent As SKColor, isRtl As Boolean, visibleRows As Integer)
            ' Page size is clamped to 1..4. No indicator is drawn when every message fits.
            Dim pageSize = Math.Max(1, Math.Min(4, visibleRows))
            If _messages.Count <= pageSize Then Return

            Dim width = 4.0F * dpi
            Dim x = If(isRtl, messagesRect.Left + 1.0F * dpi, messagesRect.Right - width - 1.0F * dpi)
            Dim track = PixelSnap.SnapRect(New SKRect(x, messagesRect.Top, x + width, messagesRect.Bottom), dpi)

            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(38)}
                canvas.DrawRoundRect(track, width * 0.5F, width * 0.5F, paint)
            End Using

            ' Thumb height is proportional to the visible share, at least 18 dip. Position is top
            ' / (count - page). Example: 10 messages, 4 visible and top 3 give a 0.4-high thumb
            ' placed halfway, since 3/6 = 0.5.
            Dim visibleRatio = CSng(pageSize) / CSng(Math.Max(1, _messages.Count))
            Dim thumbHeight = Math.Max(18.0F * dpi, track.Height * visibleRatio)
            Dim scrollableRows = Math.Max(1, _messages.Count - pageSize)
            Dim thumbRatio = CSng(Math.Max(0, _topMessageIndex)) / CSng(scrollableRows)
            Dim thumbY = track.Top + (track.Height - thumbHeight) * thumbRatio
            Dim thumb = PixelSnap.SnapRect(New SKRect(track.Left, thumbY, track.Right, thumbY + thumbHeight), dpi)

            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(132)}
                canvas.DrawRoundRect(thumb, width * 0.5F, width * 0.5F, paint)
            End Using
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            ' The wheel is claimed only while visible, enabled, overflowing the last-render
            ' capacity and with the point inside the hit bounds.
            If Not Visible OrElse Not Enabled OrElse _messages.Count <= _visibleMessageCapacity Then Return False
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            ' Declines when already at the limit in the wheel's direction, which lets the wheel
            ' pass on to something else.
            Return CanScrollMessages(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollMessages(delta) Then Return

            ' A negative delta moves down. Passive mode shifts only the window; Navigable moves
            ' the selection, and the window follows it.
            If _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Passive Then
                ScrollPassive(delta)
            ElseIf delta < 0 Then
                ScrollNext()
            ElseIf delta > 0 Then
                ScrollPrevious()
            End If
        End Sub

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            ' Returns True only when the selection changed, so a key pressed at either end reports
            ' unhandled.
            If _interactionMode <> DRAVOLIOFormValidationSummaryInteractionMode.Navigable Then Return False
            If Not Enabled OrElse _messages.Count = 0 Then Return False

            NormalizeScrollState()
            Select Case keyCode
                Case Keys.Up
                    Return ScrollPrevious()
                Case Keys.Down
                    Return ScrollNext()
                ' Page keys move by the visible page size.
                Case Keys.PageUp
                    ' Out-of-range targets are clamped by ScrollToMessage, so paging past either
                    ' end lands on the first or last message.
                    Return ScrollToMessage(_selectedMessageIndex - _visibleMessageCapacity)
                Case Keys.PageDown
                    Return ScrollToMessage(_selectedMessageIndex + _visibleMessageCapacity)
                Case Keys.Home
                    Return ScrollToMessage(0)
                Case Keys.End
                    Return ScrollToMessage(_messages.Count - 1)
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Keyboard focus is wanted only when the list overflows the visible rows and is navigable.
        ''' OnKeyDown itself still handles keys for shorter lists.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Navigable AndAlso Visible AndAlso Enabled AndAlso _messages.Count > _visibleMessageCapacity
        End Function

        Private Function CanScrollMessages(delta As Integer) As Boolean
            NormalizeScrollState()
            ' When everything fits there is nothing to scroll, whatever the mode.
            If _messages.Count <= _visibleMessageCapacity Then Return False

            If _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Passive Then
                ' Passive checks the window against its limits 0..Count-capacity; Navigable checks
                ' the selection against 0..Count-1.
                If delta < 0 Then Return _topMessageIndex < Math.Max(0, _messages.Count - _visibleMessageCapacity)
                If delta > 0 Then Return _topMessageIndex > 0
                Return False
            End If

            If delta < 0 Then Return _selectedMessageIndex < _messages.Count - 1
            If delta > 0 Then Return _selectedMessageIndex > 0
            Return False
        End Function

        Private Sub ScrollPassive(delta As Integer)
            ' One wheel event moves exactly one row, whatever the size of delta.
            If delta = 0 Then Return

            NormalizeScrollState()
            Dim maxTop = Math.Max(0, _messages.Count - _visibleMessageCapacity)
            Dim nextTop = _topMessageIndex

            If delta < 0 Then
                nextTop += 1
            ElseIf delta > 0 Then
                nextTop -= 1
            End If

            ' The new top is clamped to 0..maxTop. An unchanged result skips the repaint.
            nextTop = Math.Max(0, Math.Min(nextTop, maxTop))
            If nextTop = _topMessageIndex Then Return

            _topMessageIndex = nextTop
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Rules kept here: with no messages, top is 0 and selection is -1. In Passive mode
        ''' selection is always -1 and top stays within 0..Count-capacity. In Navigable mode
        ''' selection is clamped, and top is forced to 0 when everything fits in the visible rows;
        ''' otherwise it is moved so the selection is inside the visible window.
        ''' </summary>
        Private Sub NormalizeScrollState()
            If _messages.Count <= 0 Then
                _topMessageIndex = 0
                _selectedMessageIndex = -1
                Return
            End If

            If _interactionMode = DRAVOLIOFormValidationSummaryInteractionMode.Passive Then
                _selectedMessageIndex = -1
                ' Example: 10 messages with capacity 4 keep top within 0..6.
                _topMessageIndex = Math.Max(0, Math.Min(_topMessageIndex, Math.Max(0, _messages.Count - _visibleMessageCapacity)))
                Return
            End If

            _selectedMessageIndex = DRAVOLIOFormValidationSummaryPolicy.ClampIndex(_selectedMessageIndex, _messages.Count)
            If _messages.Count <= _visibleMessageCapacity Then
                _topMessageIndex = 0
                Return
            End If

            ' The policy moves the window just enough to keep the selection visible with the given
            ' capacity.
            _topMessageIndex = DRAVOLIOFormValidationSummaryPolicy.EnsureVisibleIndex(_selectedMessageIndex, _topMessageIndex, _messages.Count, _visibleMessageCapacity)
        End Sub

        Private Shared Function NormalizeInteractionMode(value As DRAVOLIOFormValidationSummaryInteractionMode) As DRAVOLIOFormValidationSummaryInteractionMode
            Select Case value
                Case DRAVOLIOFormValidationSummaryInteractionMode.Navigable
                    Return DRAVOLIOFormValidationSummaryInteractionMode.Navigable
                Case Else
                    Return DRAVOLIOFormValidationSummaryInteractionMode.Passive
            End Select
        End Function

        ''' <summary>
        ''' Shrinks every side by the same amount. Callers check the resulting width and height
        ''' before drawing.
        ''' </summary>
        Private Shared Function Inset(rect As SKRect, amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            ' Pointer presses never move focus to this control.
            Return False
        End Function

        Private Sub RaiseFormValidationSummaryChangedSafe()
            ' A failing subscriber is swallowed so it cannot break the list change or title change
            ' that raised the event.
            Try
                RaiseEvent FormValidationSummaryChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOFormValidationSummary) & "." & NameOf(FormValidationSummaryChanged), NameOf(RaiseFormValidationSummaryChangedSafe))
            End Try

        End Sub

        Friend Function CreateFormValidationSummaryReadinessManifest() As DRAVOLIOFormValidationSummaryReadinessManifest
            ' Always returns the default manifest, whatever the control's current state.
            Return DRAVOLIOFormValidationSummaryReadinessManifest.CreateDefault()
        End Function

    End Class

End Namespace
