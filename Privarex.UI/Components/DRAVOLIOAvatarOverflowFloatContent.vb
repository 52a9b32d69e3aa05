' Draws and drives a floating card that lists avatar overflow items. The card has a header with a
' title and the item count, a clipped and scrollable window of rows, a scrollbar thumb when items
' overflow, and a brief fading highlight on the row that last gained hover or press. Each
' RenderFloat call recomputes _rowsAreaPx, and the pointer handlers hit-test against the value
' from the last paint, so input that arrives before the first render finds no row. Pointer, wheel
' and key handlers update _hoverRow, _pressedRow and _scrollOffset, restart the row motion and ask
' the session to repaint. Choosing a row passes the item's SourceIndex to the callback and then
' closes the session as Accepted.
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
    ''' <summary>
    ''' Internal float card used by the avatar group overflow pill.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAvatarOverflowFloatContent
        Implements IMASFloatContent,
                   IMASFloatInputPolicy,
                   IMASFloatRenderableContent,
                   IMASFloatRoutedInputContent

        ''' <summary>
        ''' Non-null items in input order. _hoverRow, _pressedRow, _scrollOffset and
        ''' _avatarOverflowContentRow are all positions in this list, and the list is never changed
        ''' after construction.
        ''' </summary>
        Private ReadOnly _items As List(Of DRAVOLIOAvatarOverflowItem)
        ''' <summary>
        ''' Receives the chosen item's SourceIndex rather than its position in _items, because
        ''' dropping null entries can shift positions.
        ''' </summary>
        Private ReadOnly _onItemInvoked As Action(Of Integer)

        ''' <summary>
        ''' Set by AttachSession and cleared by DetachSession. While it is Nothing, Close and
        ''' RequestInvalidate do nothing.
        ''' </summary>
        Private _session As IMASFloatSession
        Private _boundsPx As SKRect = SKRect.Empty
        ''' <summary>
        ''' Pixel rectangle of the visible rows from the last paint. HitRow, the wheel handler, the
        ''' scroll hint and the motion overlay all read it. It stays Empty until the first render,
        ''' so no point hits a row before then.
        ''' </summary>
        Private _rowsAreaPx As SKRect = SKRect.Empty

        ''' <summary>
        ''' Position in _items of the first visible row. It is only changed through
        ''' NormalizeScrollOffset, so it stays within the policy's range.
        ''' </summary>
        Private _scrollOffset As Integer
        ''' <summary>
        ''' -1 means no row. Like _pressedRow, this is an absolute item position, not a position
        ''' within the visible window.
        ''' </summary>
        Private _hoverRow As Integer = -1
        Private _pressedRow As Integer = -1
        Private _avatarOverflowContentRunner As Privarex.UI.Motion.DRAVOLIOMotionTimelineRunner
        ''' <summary>
        ''' Row carrying the current highlight pulse, with its eased progress and a flag. Row -1,
        ''' progress 1 and False make up the idle state that StopAvatarOverflowContentMotion(True)
        ''' restores.
        ''' </summary>
        Private _avatarOverflowContentRow As Integer = -1
        Private _avatarOverflowContentProgress As Single = 1.0F
        Private _hasAvatarOverflowContentMotion As Boolean

        ''' <summary>
        ''' A Nothing enumerable or a list of only Nothing entries gives an empty card: the header
        ''' count reads 0 and no rows are drawn.
        ''' </summary>
        Friend Sub New(items As IEnumerable(Of DRAVOLIOAvatarOverflowItem), onItemInvoked As Action(Of Integer))
            _items = New List(Of DRAVOLIOAvatarOverflowItem)()
            If items IsNot Nothing Then
                For Each item As DRAVOLIOAvatarOverflowItem In items
                    If item IsNot Nothing Then
                        _items.Add(item)
                    End If
                Next
            End If
            _onItemInvoked = onItemInvoked
        End Sub

        Public ReadOnly Property Name As String _
            Implements IMASFloatContent.Name
            Get
                Return "DRAVOLIO.AvatarGroup.Overflow"
            End Get
        End Property

        Public ReadOnly Property AcceptsPointerInput As Boolean _
            Implements IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean _
            Implements IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Text input is declined, which matches TextInputFloat and Win32ImeMessageFloat both
        ''' returning False.
        ''' </summary>
        Public ReadOnly Property AcceptsTextInput As Boolean _
            Implements IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean _
            Implements IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean _
            Implements IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' KeyDownFloat also handles Escape itself, closing with the EscapeKey reason.
        ''' </summary>
        Public ReadOnly Property CloseOnEscape As Boolean _
            Implements IMASFloatInputPolicy.CloseOnEscape
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Only stores the session; no repaint is requested here.
        ''' </summary>
        Public Sub AttachSession(session As IMASFloatSession) _
            Implements IMASFloatContent.AttachSession
            _session = session
        End Sub

        Public Sub DetachSession() _
            Implements IMASFloatContent.DetachSession
            ' Disposes any running motion before the session goes away, so no later frame callback
            ' acts on the card. _scrollOffset is kept, so the list keeps its position if a session
            ' is attached again.
            StopAvatarOverflowContentMotion(True)
            _session = Nothing
            _hoverRow = -1
            _pressedRow = -1
        End Sub


        Public Sub RenderFloat(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        boundsPx As SKRect
    ) _
        Implements IMASFloatRenderableContent.RenderFloat

            ' Degenerate bounds of 1 px or less skip the paint entirely. In that case _rowsAreaPx
            ' keeps its value from the previous paint, and input is hit-tested against that.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            Dim dpi As Single = Privarex.UI.General.PixelSnap.SafeDpi(ctx.Dpi)
            _boundsPx = Privarex.UI.General.PixelSnap.SnapRect(boundsPx, dpi)

            ' Corner radius of 16 logical px, for example 24 px at dpi 1.5. The draw order puts
            ' the surface first and the header and rows on top, and DrawRows refreshes _rowsAreaPx
            ' as it draws.
            Dim radius As Single = 16.0F * dpi
            DrawSurface(canvas, ctx, _boundsPx, radius, dpi)
            DrawHeader(canvas, ctx, _boundsPx, dpi)
            DrawRows(canvas, ctx, _boundsPx, dpi)
        End Sub

        Private Sub DrawSurface(canvas As SKCanvas,
                            ctx As DRAVOLIOThemeContext,
                            bounds As SKRect,
                            radius As Single,
                            dpi As Single)
            ' The fill is nearly opaque at alpha 246. The border uses the ring colour at alpha 116
            ' and is never thinner than 1 px.
            Dim surface As SKColor = DRAVOLIOAvatarIdentityPolicy.ResolveSurfaceColor(ctx)
            Using fill As SKPaint = New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Fill,
            .Color = surface.WithAlpha(246)
        }
                canvas.DrawRoundRect(bounds, radius, radius, fill)
            End Using

            Using border As SKPaint = New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = System.Math.Max(1.0F, 1.0F * dpi),
            .Color = DRAVOLIOAvatarIdentityPolicy.ResolveRingColor(ctx).WithAlpha(116)
        }
                canvas.DrawRoundRect(bounds, radius, radius, border)
            End Using
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                           ctx As DRAVOLIOThemeContext,
                           bounds As SKRect,
                           dpi As Single)
            ' DrawRows repeats this 10 px padding and 22 px header height to place the rows, so
            ' any change here must be made there as well.
            Dim pad As Single = 10.0F * dpi
            Dim headerH As Single = 22.0F * dpi
            Dim headerRect As SKRect = New SKRect(bounds.Left + pad,
                                              bounds.Top + pad,
                                              bounds.Right - pad,
                                              bounds.Top + pad + headerH)
            ' Title and count share one rectangle with opposite alignment; right-to-left layout
            ' swaps which side each takes.
            Dim rtl As Boolean = ResolveRightToLeft()

            Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas, ctx, "People", headerRect, dpi,
            Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
            ResolveTextColorWithAlpha(ctx, 235),
            If(rtl, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Right, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Left),
            False, Nothing, 0.6F, 18, 0, 0.75F)

            ' The count is formatted with the invariant culture, so its digits do not vary with
            ' the current culture. It counts only the non-null items.
            Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas, ctx, _items.Count.ToString(System.Globalization.CultureInfo.InvariantCulture), headerRect, dpi,
            Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
            DRAVOLIOAvatarIdentityPolicy.ResolveMutedColor(ctx).WithAlpha(185),
            If(rtl, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Left, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Right),
            False, Nothing, 0.6F, 18, 0, 0.75F)
        End Sub

        Private Sub DrawRows(canvas As SKCanvas,
                         ctx As DRAVOLIOThemeContext,
                         bounds As SKRect,
                         dpi As Single)
            ' Rows start 36 logical px below the card top (10 padding + 22 header + 4 gap) and are
            ' 42 px each. At dpi 1 with the top at 0 and three visible rows, the row area spans 36
            ' to 162.
            Dim pad As Single = 10.0F * dpi
            Dim headerH As Single = 22.0F * dpi
            Dim gap As Single = 4.0F * dpi
            Dim rowH As Single = 42.0F * dpi
            ' The row area's height comes from this policy count, not from the height of the
            ' bounds passed in.
            Dim visibleRows As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveVisibleRows(_items.Count)

            _rowsAreaPx = Privarex.UI.General.PixelSnap.SnapRect(New SKRect(bounds.Left + pad,
                                                           bounds.Top + pad + headerH + gap,
                                                           bounds.Right - pad,
                                                           bounds.Top + pad + headerH + gap + visibleRows * rowH), dpi)

            ' Rows and the overlay are clipped to the row area. The clip is restored before the
            ' scroll hint because the hint's track sits in the right padding, outside the clip.
            Dim saveCount As Integer = canvas.Save()
            canvas.ClipRect(_rowsAreaPx, SKClipOperation.Intersect, True)

            For row As Integer = 0 To visibleRows - 1
                ' Absolute index into _items. The loop ends early when fewer items remain than
                ' there are visible rows.
                Dim itemIndex As Integer = _scrollOffset + row
                If itemIndex < 0 OrElse itemIndex >= _items.Count Then Exit For

                Dim rowRect As SKRect = New SKRect(_rowsAreaPx.Left,
                                               _rowsAreaPx.Top + row * rowH,
                                               _rowsAreaPx.Right,
                                               _rowsAreaPx.Top + (row + 1) * rowH)
                DrawRow(canvas, ctx, rowRect, dpi, itemIndex)
            Next

            ' Drawn after the rows so it sits above their highlights, and before the restore so it
            ' stays inside the clip.
            DrawAvatarOverflowContentMotionOverlay(canvas, ctx, dpi)
            canvas.RestoreToCount(saveCount)

            ' Scroll hint
            If DRAVOLIOAvatarOverflowPopoverPolicy.ResolveMaxScrollOffset(_items.Count) > 0 Then
                ' Drawn only when the policy reports a positive maximum scroll offset, meaning the
                ' items do not all fit.
                DrawScrollHint(canvas, ctx, bounds, dpi)
            End If
        End Sub

        Private Sub DrawRow(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        row As SKRect,
        dpi As Single,
        sourceRow As Integer
    )

            ' sourceRow is already the absolute index after scroll offset.
            If sourceRow < 0 OrElse sourceRow >= _items.Count Then Return

            ' The caller already passes the scrolled absolute index, so no offset is added here.
            Dim item As DRAVOLIOAvatarOverflowItem = _items(sourceRow)

            Dim pad As Single = 12.0F * dpi

            ' A pressed row gets alpha 64 and wins over hover's 38. After a press both flags
            ' usually match the same row, because PointerDownFloat sets _hoverRow to the pressed
            ' row.
            Dim pressed As Boolean = (sourceRow = _pressedRow)
            Dim hovered As Boolean = (sourceRow = _hoverRow)

            If pressed OrElse hovered Then
                Dim alpha As Byte = If(pressed, CByte(64), CByte(38))
                Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                    fill.Color = DRAVOLIOAvatarIdentityPolicy.ResolveAccentColor(ctx).WithAlpha(alpha)
                    ' The 12 logical px padding value doubles as the highlight's corner radius.
                    canvas.DrawRoundRect(Privarex.UI.General.PixelSnap.SnapRect(row, dpi), pad, pad, fill)
                End Using
            End If

            ' Mini avatar
            Dim rtl As Boolean = ResolveRightToLeft()
            ' The avatar is 30 px with an 8 px inset from the leading edge. For a row from 0 to
            ' 200 at dpi 1, left-to-right layout puts the avatar at 8–38 and the text at 48–192;
            ' right-to-left puts the avatar at 162–192 and the text at 8–152.
            Dim avatarSize As Single = 30.0F * dpi
            Dim avatarLeft As Single = If(rtl,
                                      row.Right - 8.0F * dpi - avatarSize,
                                      row.Left + 8.0F * dpi)

            Dim avatarTop As Single = row.MidY - avatarSize / 2.0F
            Dim avatarRect As SKRect = New SKRect(avatarLeft, avatarTop, avatarLeft + avatarSize, avatarTop + avatarSize)
            DrawMiniAvatar(canvas, ctx, avatarRect, dpi, item)

            ' Text
            Dim textLeft As Single = If(rtl, row.Left + 8.0F * dpi, avatarRect.Right + 10.0F * dpi)
            Dim textRight As Single = If(rtl, avatarRect.Left - 10.0F * dpi, row.Right - 8.0F * dpi)

            Dim cursorY As Single = row.Top + 4.0F * dpi

            ' The name and detail rectangles overlap by 2 px around the row middle. For a 42 px
            ' row at top 0, the name spans 4–22 and the detail spans 20–39.
            Dim nameRect As SKRect = New SKRect(textLeft, cursorY, textRight, row.MidY + 1.0F * dpi)
            Dim detailRect As SKRect = New SKRect(textLeft, row.MidY - 1.0F * dpi, textRight, row.Bottom - 3.0F * dpi)

            ' Falls back to the initials when the display name is empty or whitespace.
            Dim displayText As String = If(String.IsNullOrWhiteSpace(item.DisplayName), item.Initials, item.DisplayName)
            Dim detailText As String = ResolveDetailText(item)

            Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(
                    canvas, ctx, displayText, nameRect, dpi,
                    Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                    ResolveTextColorWithAlpha(ctx, 235),
                    If(rtl, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Right, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Left),
                    False, Nothing, 0.6F, 18, 0, 0.75F)

            Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(
                    canvas, ctx, detailText, detailRect, dpi,
                    Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
                    DRAVOLIOAvatarIdentityPolicy.ResolveMutedColor(ctx).WithAlpha(185),
                    If(rtl, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Right, Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Left),
                    False, Nothing, 0.6F, 18, 0, 0.75F)
        End Sub


        Private Sub DrawMiniAvatar(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        bounds As SKRect,
        dpi As Single,
        item As DRAVOLIOAvatarOverflowItem
    )

            Dim rect As SKRect = Privarex.UI.General.PixelSnap.SnapRect(bounds, dpi)
            Dim c1 As SKColor
            Dim c2 As SKColor

            ' Gradient fill
            c1 = Privarex.UI.Values.ColorMath.Mix(item.AccentColor, SKColors.White, 0.28F).WithAlpha(235)
            c2 = Privarex.UI.Values.ColorMath.Mix(item.AccentColor, SKColors.Black, 0.18F).WithAlpha(215)

            ' Vertical gradient from a lighter top (the accent mixed 28% toward white, alpha 235)
            ' to a darker bottom (18% toward black, alpha 215). The initials are drawn centred
            ' afterwards, above both the fill and the ring.
            Using shader As SKShader = SKShader.CreateLinearGradient(
            New SKPoint(rect.Left, rect.Top),
            New SKPoint(rect.Left, rect.Bottom),
            New SKColor() {c1, c2},
            Nothing,
            SKShaderTileMode.Clamp)

                Using fill As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Shader = shader
            }
                    canvas.DrawOval(rect, fill)
                End Using
            End Using

            ' Ring
            Using ring As New SKPaint() With {
            .IsAntialias = True,
            .Style = SKPaintStyle.Stroke,
            .StrokeWidth = System.Math.Max(1.0F, 1.5F * dpi)
        }
                ' The ring uses alpha 128 and a stroke of at least 1 px.
                ring.Color = DRAVOLIOAvatarIdentityPolicy.ResolveRingColor(ctx).WithAlpha(128)
                canvas.DrawOval(rect, ring)
            End Using

            ' Initials
            Privarex.UI.Values.TypographyTextPrimitives.DrawSingleLineText(
            canvas, ctx, item.Initials, rect, dpi,
            Privarex.UI.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Caption,
            ResolveTextColorWithAlpha(ctx, 235),
            Privarex.UI.Values.TypographyTextPrimitives.TextAlign.Center,
            False, Nothing, 0.6F, 18, 0, 0.75F)

            ' Presence dot
            If item.ShowPresence Then
                ' The dot is the larger of 6 logical px and 28% of the avatar width; for a 30 px
                ' avatar at dpi 1 that is 8.4 px. Its centre is inset 0.45 of its size from the
                ' bottom-right corner.
                Dim dotSize As Single = System.Math.Max(6.0F * dpi, rect.Width * 0.28F)
                Dim dotCenter As SKPoint = New SKPoint(rect.Right - dotSize * 0.45F, rect.Bottom - dotSize * 0.45F)

                ' A slightly larger disc in the surface colour is drawn first, 2 logical px wider
                ' in radius. It cuts a gap that separates the dot from the avatar circle.
                Using cut As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                    cut.Color = DRAVOLIOAvatarIdentityPolicy.ResolveSurfaceColor(ctx)
                    canvas.DrawCircle(dotCenter, dotSize / 2.0F + 2.0F * dpi, cut)
                End Using

                Using dot As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                    dot.Color = DRAVOLIOAvatarIdentityPolicy.ResolvePresenceColor(ctx, item.PresenceText)
                    canvas.DrawCircle(dotCenter, dotSize / 2.0F, dot)
                End Using
            End If
        End Sub
        Private Sub DrawScrollHint(
        canvas As SKCanvas,
        ctx As DRAVOLIOThemeContext,
        bounds As SKRect,
        dpi As Single
    )

            ' The thumb is at least 2 px wide and sits 5 logical px in from the card's right edge,
            ' running the full height of the row area.
            Dim barWidth As Single = System.Math.Max(2.0F, 3.0F * dpi)
            Dim rightPad As Single = 10.0F * dpi

            Dim trackRect As SKRect = New SKRect(bounds.Right - rightPad * 0.5F - barWidth,
                                             _rowsAreaPx.Top,
                                             bounds.Right - rightPad * 0.5F,
                                             _rowsAreaPx.Bottom)

            ' Max(1, …) keeps the ratio below free of division by zero for an empty list.
            Dim totalItems As Integer = System.Math.Max(1, _items.Count)
            Dim visibleRows As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveVisibleRows(_items.Count)
            ' The thumb height is proportional to visible rows over total items, with an 18
            ' logical px minimum. A 126 px track with 3 of 9 items visible gives a 42 px thumb.
            Dim thumbHeight As Single = System.Math.Max(18.0F * dpi, trackRect.Height * (CSng(visibleRows) / CSng(totalItems)))

            Dim maxScroll As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveMaxScrollOffset(_items.Count)
            Dim thumbTravel As Single = System.Math.Max(0.0F, trackRect.Height - thumbHeight)
            ' The thumb's travel is spread by offset over max offset. Continuing the example, if
            ' the policy's maximum offset were 6, offset 3 would move the thumb 42 px down its 84
            ' px of travel.
            Dim thumbTop As Single = trackRect.Top + (If(maxScroll <= 0, 0.0F, thumbTravel * (CSng(_scrollOffset) / CSng(maxScroll))))

            Dim thumbRect As SKRect = New SKRect(trackRect.Left, thumbTop, trackRect.Right, thumbTop + thumbHeight)

            Using paint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = DRAVOLIOAvatarIdentityPolicy.ResolveMutedColor(ctx).WithAlpha(92)}
                canvas.DrawRoundRect(thumbRect, barWidth / 2.0F, barWidth / 2.0F, paint)
            End Using
        End Sub

        Public Function HitTestFloat(ctx As DRAVOLIOThemeContext, boundsPx As SKRect, ptPx As SKPoint) As Boolean _
        Implements IMASFloatRoutedInputContent.HitTestFloat

            ' Any point inside the bounds passed in counts as a hit, including the header and
            ' padding.
            Return boundsPx.Contains(ptPx.X, ptPx.Y)
        End Function

        Public Sub PointerMoveFloat(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) _
        Implements IMASFloatRoutedInputContent.PointerMoveFloat

            ' Work happens only when the hovered row changes. Leaving the row area yields -1,
            ' which clears the motion through StartAvatarOverflowContentMotion.
            Dim row As Integer = HitRow(ptPx)
            If row <> _hoverRow Then
                _hoverRow = row
                StartAvatarOverflowContentMotion(row)
                RequestInvalidate()
            End If
        End Sub

        Public Function PointerDownFloat(ctx As DRAVOLIOThemeContext,
                                         ptPx As SKPoint,
                                         button As MouseButtons) As Boolean _
        Implements IMASFloatRoutedInputContent.PointerDownFloat

            ' Only the left button is handled. The press is reported as handled only when it lands
            ' on an item row.
            If button <> MouseButtons.Left Then Return False

            _pressedRow = HitRow(ptPx)
            _hoverRow = _pressedRow
            StartAvatarOverflowContentMotion(_pressedRow)
            RequestInvalidate()

            Return _pressedRow >= 0
        End Function

        Public Function PointerUpFloat(ctx As DRAVOLIOThemeContext,
                                       ptPx As SKPoint,
                                       button As MouseButtons) As Boolean _
        Implements IMASFloatRoutedInputContent.PointerUpFloat

            If button <> MouseButtons.Left Then Return False

            ' Captured before _pressedRow is cleared. An item is invoked only when the release
            ' lands on the same row as the press, so dragging off a row cancels the choice.
            Dim pressedRow As Integer = _pressedRow
            Dim releaseRow As Integer = HitRow(ptPx)
            _pressedRow = -1
            _hoverRow = releaseRow
            StartAvatarOverflowContentMotion(releaseRow)

            If pressedRow >= 0 AndAlso pressedRow = releaseRow AndAlso pressedRow < _items.Count Then
                InvokeItem(_items(pressedRow).SourceIndex)
                Return True
            End If

            RequestInvalidate()
            ' Otherwise the event is reported as handled if either the press or the release
            ' touched a row.
            Return pressedRow >= 0 OrElse releaseRow >= 0
        End Function

        Public Function PointerWheelFloat(ctx As DRAVOLIOThemeContext,
                                          ptPx As SKPoint,
                                          delta As Integer) As Boolean _
        Implements IMASFloatRoutedInputContent.PointerWheelFloat

            ' Scrolls one item per call whatever the delta's size: a negative delta moves down and
            ' a positive one moves up. At either limit nothing changes and False is returned.
            If Not _rowsAreaPx.Contains(ptPx.X, ptPx.Y) Then Return False

            Dim direction As Integer = If(delta < 0, 1, -1)
            Dim nextOffset As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.NormalizeScrollOffset(_scrollOffset + direction, _items.Count)

            If nextOffset = _scrollOffset Then Return False

            _scrollOffset = nextOffset
            ' The hovered row is recomputed because different content now lies under the pointer.
            _hoverRow = HitRow(ptPx)
            StartAvatarOverflowContentMotion(_hoverRow)
            RequestInvalidate()
            Return True
        End Function

        Public Function KeyDownFloat(ctx As DRAVOLIOThemeContext,
                                     keyCode As Keys) As Boolean _
        Implements IMASFloatRoutedInputContent.KeyDownFloat

            ' Down and Up return True even when the list is empty or the hover is already at an
            ' end; only Enter and Space can decline.
            Select Case keyCode
                Case Keys.Escape
                    Close(DRAVOLIOFloatCloseReason.EscapeKey)
                    Return True

                Case Keys.Down
                    MoveHover(1)
                    Return True

                Case Keys.Up
                    MoveHover(-1)
                    Return True

                Case Keys.Home
                    SetHoverRow(0)
                    Return True

                Case Keys.End
                    SetHoverRow(_items.Count - 1)
                    Return True

                Case Keys.Enter, Keys.Space
                    ' With nothing hovered, Enter and Space pick the first item. On an empty list
                    ' the range check fails and the key is reported unhandled.
                    Dim row As Integer = If(_hoverRow >= 0, _hoverRow, 0)
                    If row < 0 OrElse row >= _items.Count Then Return False
                    InvokeItem(_items(row).SourceIndex)
                    Return True

                Case Else
                    Return False
            End Select
        End Function

        Public Function KeyUpFloat(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean _
    Implements IMASFloatRoutedInputContent.KeyUpFloat

            ' Key-up, text and IME messages are never consumed by this card.
            Return False
        End Function

        Public Function TextInputFloat(ctx As DRAVOLIOThemeContext, text As String) As Boolean _
            Implements IMASFloatRoutedInputContent.TextInputFloat

            Return False
        End Function

        Public Function Win32ImeMessageFloat(
            ctx As DRAVOLIOThemeContext,
            hwnd As IntPtr,
            message As Integer,
            wParam As IntPtr,
            lParam As IntPtr) As Boolean _
            Implements IMASFloatRoutedInputContent.Win32ImeMessageFloat

            Return False
        End Function


        Private Function ResolveTextColorWithAlpha(ctx As DRAVOLIOThemeContext, alpha As Byte) As SKColor
            Return DRAVOLIOAvatarIdentityPolicy.ResolveTextColor(ctx).WithAlpha(alpha)
        End Function

        Private Function HitRow(ptPx As SKPoint) As Integer
            If Not _rowsAreaPx.Contains(ptPx.X, ptPx.Y) Then Return -1

            ' Dpi is not stored, so the row height is rebuilt from the row area's height. At dpi
            ' 1.5 with three visible rows the area is 189 px and the row height is 63 px, so a
            ' point 100 px below the top maps to floor(100/63) = 1 plus _scrollOffset.
            Dim rowH As Single = System.Math.Max(1.0F, 42.0F * ResolveDpiFromBounds())
            Dim localIndex As Integer = CInt(System.Math.Floor((ptPx.Y - _rowsAreaPx.Top) / rowH))
            Dim actualIndex As Integer = _scrollOffset + localIndex

            If actualIndex < 0 OrElse actualIndex >= _items.Count Then Return -1
            Return actualIndex
        End Function

        Private Function ResolveDpiFromBounds() As Single
            Dim rows As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveVisibleRows(_items.Count)
            Dim totalH As Single = System.Math.Max(1.0F, rows * 42.0F)
            ' Before any paint the row area is empty, so this falls back to 1.0.
            If _rowsAreaPx.Height <= 0F Then Return 1.0F
            Return Privarex.UI.General.PixelSnap.SafeDpi(_rowsAreaPx.Height / totalH)
        End Function

        Private Sub MoveHover(delta As Integer)
            If _items.Count <= 0 Then Return
            ' With no hover, Down starts from -1 to reach the first item and Up starts from Count
            ' to reach the last. SetHoverRow clamps the result, so moving past either end does not
            ' wrap.
            Dim baseRow As Integer = If(_hoverRow < 0, If(delta >= 0, -1, _items.Count), _hoverRow)
            SetHoverRow(baseRow + delta)
        End Sub

        Private Sub SetHoverRow(value As Integer)
            If _items.Count <= 0 Then Return
            ' The value is clamped into the list. An unchanged row returns early, with no scroll,
            ' motion or repaint.
            Dim row As Integer = System.Math.Max(0, System.Math.Min(value, _items.Count - 1))
            If row = _hoverRow Then Return

            _hoverRow = row
            ' The scroll is adjusted before the motion starts and the repaint is requested, so
            ' that paint already shows the hovered row in view.
            EnsureHoverVisible()
            StartAvatarOverflowContentMotion(row)
            RequestInvalidate()
        End Sub

        Private Sub EnsureHoverVisible()
            If _hoverRow < 0 Then Return

            Dim visibleRows As Integer = DRAVOLIOAvatarOverflowPopoverPolicy.ResolveVisibleRows(_items.Count)
            ' Scrolls as little as needed. With three visible rows and offset 0, moving the hover
            ' to item 4 sets the offset to 4 - 3 + 1 = 2, showing items 2 to 4. Moving above the
            ' window puts the hovered row at the top.
            If _hoverRow < _scrollOffset Then
                _scrollOffset = DRAVOLIOAvatarOverflowPopoverPolicy.NormalizeScrollOffset(_hoverRow, _items.Count)
                Return
            End If

            If _hoverRow >= _scrollOffset + visibleRows Then
                _scrollOffset = DRAVOLIOAvatarOverflowPopoverPolicy.NormalizeScrollOffset(_hoverRow - visibleRows + 1, _items.Count)
            End If
        End Sub

        Private Sub InvokeItem(sourceIndex As Integer)
            Try
                ' An exception from the callback is swallowed, and the card still closes as
                ' Accepted.
                If _onItemInvoked IsNot Nothing Then _onItemInvoked(sourceIndex)
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatarOverflowFloatContent.ItemInvoked", "InvokeItem")
            End Try

            Close(DRAVOLIOFloatCloseReason.Accepted)
        End Sub

        Private Sub Close(reason As DRAVOLIOFloatCloseReason)
            If _session Is Nothing Then Return

            Try
                _session.Close(reason)
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatarOverflowFloatContent.Close", "Close")
            End Try
        End Sub

        Private Sub RequestInvalidate()
            If _session Is Nothing Then Return

            Try
                _session.RequestInvalidate()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatarOverflowFloatContent.RequestInvalidate", "RequestInvalidate")
            End Try
        End Sub

        Private Shared Function ResolveDetailText(item As DRAVOLIOAvatarOverflowItem) As String
            ' Presence text is shown only when presence is on and the text is not blank; otherwise
            ' the fixed "Participant" label is used.
            If item IsNot Nothing AndAlso item.ShowPresence AndAlso Not String.IsNullOrWhiteSpace(item.PresenceText) Then
                Return item.PresenceText
            End If

            Return "Participant"
        End Function

        Private Shared Function ResolveRightToLeft() As Boolean
            ' Read on every draw, so a change of direction shows on the next paint.
            Return Privarex.UI.Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Private Sub StartAvatarOverflowContentMotion(rowIndex As Integer)
            ' A row outside the list resets the motion to idle, so no overlay is drawn.
            If rowIndex < 0 OrElse rowIndex >= _items.Count Then
                StopAvatarOverflowContentMotion(True)
                Return
            End If

            ' The previous runner is disposed without resetting, then the pulse starts again at
            ' progress 0 for the new row.
            StopAvatarOverflowContentMotion(False)
            _avatarOverflowContentRow = rowIndex
            _avatarOverflowContentProgress = 0.0F
            _hasAvatarOverflowContentMotion = True

            Dim plan As Privarex.UI.Motion.DRAVOLIOMotionTransitionPlan = Privarex.UI.Motion.DRAVOLIOMotionSystem.CreateTransitionPlan(Privarex.UI.Motion.DRAVOLIOMotionTokenId.HoverEnter, 0.0F, 1.0F)

            ' When the plan does not animate, completion runs at once. That resets the state, so
            ' the overlay never appears.
            If Not plan.ShouldAnimate Then
                CompleteAvatarOverflowContentMotionFrame(Nothing)
                Return
            End If

            ' The runner repaints through RequestInvalidate, reports each frame to Apply and
            ' finishes through Complete.
            _avatarOverflowContentRunner = Privarex.UI.Motion.DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIOAvatarOverflowFloatContent.RowPulse", plan, AddressOf RequestInvalidate, AddressOf ApplyAvatarOverflowContentMotionFrame, AddressOf CompleteAvatarOverflowContentMotionFrame, Nothing)

            _avatarOverflowContentRunner.Start()
            RequestInvalidate()
        End Sub

        Private Sub ApplyAvatarOverflowContentMotionFrame(frame As Privarex.UI.Motion.DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            ' Eased progress is clamped before storing because the overlay's inset and alpha
            ' assume a 0 to 1 range.
            _avatarOverflowContentProgress = Privarex.UI.Motion.DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
            _hasAvatarOverflowContentMotion = True
            RequestInvalidate()
        End Sub

        Private Sub CompleteAvatarOverflowContentMotionFrame(frame As Privarex.UI.Motion.DRAVOLIOMotionFrame)
            ' Completion returns to idle, which hides the overlay on the repaint that follows.
            StopAvatarOverflowContentMotion(True)
            RequestInvalidate()
        End Sub

        Private Sub StopAvatarOverflowContentMotion(resetState As Boolean)
            If _avatarOverflowContentRunner IsNot Nothing Then
                _avatarOverflowContentRunner.Dispose()
                _avatarOverflowContentRunner = Nothing
            End If

            ' With resetState False the row and progress are kept, for a caller that immediately
            ' sets them again.
            If resetState Then
                _avatarOverflowContentRow = -1
                _avatarOverflowContentProgress = 1.0F
                _hasAvatarOverflowContentMotion = False
            End If
        End Sub

        Private Sub DrawAvatarOverflowContentMotionOverlay(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If Not _hasAvatarOverflowContentMotion Then Return
            If _avatarOverflowContentRow < 0 OrElse _avatarOverflowContentRow >= _items.Count Then Return
            If _rowsAreaPx.IsEmpty OrElse _rowsAreaPx.Width <= 1.0F OrElse _rowsAreaPx.Height <= 1.0F Then Return

            Dim rowH As Single = System.Math.Max(1.0F, 42.0F * dpi)
            ' The row is made relative to the scroll window. Rows above the window are skipped,
            ' and rows below it fail the bounds test or are clipped.
            Dim localRow As Integer = _avatarOverflowContentRow - _scrollOffset
            If localRow < 0 Then Return

            Dim rowTop As Single = _rowsAreaPx.Top + localRow * rowH
            Dim rowBottom As Single = rowTop + rowH
            If rowBottom < _rowsAreaPx.Top OrElse rowTop > _rowsAreaPx.Bottom Then Return

            Dim progress As Single = Privarex.UI.Motion.DRAVOLIOMotionSystem.ClampProgress(_avatarOverflowContentProgress)
            If progress >= 1.0F Then Return

            ' As progress goes from 0 to 1, the inset grows from 2 to 5 logical px and the alpha
            ' falls from 52 to 0. At progress 0.5 and dpi 1 the inset is 3.5 px and the alpha is
            ' 26.
            Dim inset As Single = (2.0F + progress * 3.0F) * dpi
            ' The top and bottom are clamped into the row area so a partly scrolled row stays
            ' inside it.
            Dim ringRect As SKRect = Privarex.UI.General.PixelSnap.SnapRectHalf(New SKRect(_rowsAreaPx.Left + inset,
                                             System.Math.Max(_rowsAreaPx.Top, rowTop + inset),
                                             _rowsAreaPx.Right - inset,
                                             System.Math.Min(_rowsAreaPx.Bottom, rowBottom - inset)))
            If ringRect.Width <= 1.0F OrElse ringRect.Height <= 1.0F Then Return

            Dim alphaMix As Single = 1.0F - progress
            Dim alpha As Byte = CByte(System.Math.Max(0, System.Math.Min(68, CInt(52.0 * alphaMix))))
            If alpha <= 0 Then Return

            ' The corner radius is 38% of the ring height, held between 4 and 12 logical px. A 42
            ' px row at dpi 1 with a 2 px inset is 38 px tall, giving 14.44, which is held to 12.
            Dim radius As Single = System.Math.Max(4.0F * dpi, System.Math.Min(ringRect.Height * 0.38F, 12.0F * dpi))
            Using paint As SKPaint = New SKPaint() With {.IsAntialias = True, .IsDither = True, .Style = SKPaintStyle.Fill, .Color = DRAVOLIOAvatarIdentityPolicy.ResolveAccentColor(ctx).WithAlpha(alpha), .BlendMode = SKBlendMode.SrcOver}
                canvas.DrawRoundRect(ringRect, radius, radius, paint)
            End Using
        End Sub

    End Class
End Namespace
