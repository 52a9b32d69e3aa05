' Keeps an ordered list of notification records and paints them with SkiaSharp as a card: a title
' band with a count pill built from the total and unread counts, then stacked rounded rows, or an
' empty-state block when the list is empty. Public mutators change the list, start a short add or
' remove motion, request layout and a repaint, and raise NotificationsChanged, whose handler
' exceptions the panel catches. Render clears and refills the row hit rectangles in _hits on each
' full paint, and the mouse handlers read them back, so hover, press and click-to-mark-read work
' only on rows already painted. Intrinsic size depends only on the item count, while Render fits
' rows into whatever content height the layout plan gives it.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.ComponentModel
Imports SkiaSharp
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Theming
Imports Privarex.UI.Rendering
Imports Privarex.UI.Composition
Imports Privarex.UI.Architecture
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports Privarex.UI.Values.TypographyTextPrimitives

Namespace Controls

''' <summary>
''' In-app notification panel that lists notifications with unread state, timestamps and action labels.
''' </summary>
Public NotInheritable Class DRAVOLIONotificationPanel
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements Privarex.UI.Layout.IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once by the shared initializer and shared by every panel instance; Render asserts
    ''' it is consumable before each paint and passes it to the card-surface painter.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIONotificationPanel))

    ''' <summary>
    ''' Notification records in display order. A record's list position is the index every public
    ''' accessor takes, and removing an entry shifts every later index down by one.
    ''' </summary>
    Private ReadOnly _items As New List(Of NotificationInfo)()
    ''' <summary>
    ''' Row rectangles from the most recent paint, in drawing order, each tagged with the item index
    ''' it was drawn for. Render clears it and DrawRow appends to it; HitTestRow searches it.
    ''' </summary>
    Private ReadOnly _hits As New List(Of NotificationRowHit)()
    ''' <summary>
    ''' Owned by this panel and disposed in Dispose after the motion runner is stopped.
    ''' </summary>
    Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

    Private _title As String = "Notifications"
    ''' <summary>
    ''' -1 means no row. Otherwise it is an item index taken from a hit rectangle, which DrawRow
    ''' compares with each row's index to pick the hover fill and frame.
    ''' </summary>
    Private _hoverIndex As Integer = -1
    ''' <summary>
    ''' Set by a left press over a row and reset to -1 on mouse up, mouse leave, cancel or host
    ''' focus loss.
    ''' </summary>
    Private _pressedIndex As Integer = -1
    Private _emptyTitle As String = "All clear"
    Private _emptyMessage As String = "No notifications to show"
    Private _showTimestamps As Boolean = True
    ''' <summary>
    ''' Set at the start of Dispose so that later mutations no longer start a motion runner.
    ''' </summary>
    Private _disposedLocal As Boolean
    ''' <summary>
    ''' At most one runner exists at a time, because starting a motion first stops and disposes the
    ''' previous one.
    ''' </summary>
    Private _mutationMotionRunner As DRAVOLIOMotionTimelineRunner
    ''' <summary>
    ''' Add/remove motion progress in 0..1. A value of 1 together with _hasMutationMotion False is
    ''' the resting state, in which rows are drawn exactly at their layout position.
    ''' </summary>
    Private _mutationProgress As Single = 1.0F
    Private _hasMutationMotion As Boolean

    ''' <summary>
    ''' Raised after the notification collection changes.
    ''' </summary>
    Public Event NotificationsChanged As EventHandler

    ''' <summary>
    ''' Creates one notification panel instance.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates one notification panel with an optional title.
    ''' </summary>
    Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIONotificationPanel
        ' Writes the field directly, so the new instance raises no TextChanged and requests no
        ' layout or repaint while it is being built.
        Return New DRAVOLIONotificationPanel() With {
            ._title = DRAVOLIONotificationPanelContentPolicy.NormalizeTitle(title, "Notifications")
        }
    End Function

    ''' <summary>
    ''' Gets or sets the visible panel title.
    ''' </summary>
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' The value is normalized before the comparison, so assigning anything that normalizes
            ' to the current title is a no-op: no event, no layout request, no repaint.
            Dim normalized As String = NormalizeText(value, "Notifications")
            If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                _title = normalized
                RaiseTextChanged()
                ' A title change is treated as size-affecting, so layout is asked to remeasure
                ' before the repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIONotificationPanel) & "." & NameOf(Title))
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the visible empty-state title.
    ''' </summary>
    Public Property EmptyTitle As String
        Get
            Return _emptyTitle
        End Get
        Set(value As String)
            ' Unlike Title, this setter and EmptyMessage only raise TextChanged and repaint; they
            ' request no layout refresh.
            Dim normalized As String = NormalizeText(value, "All clear")
            If Not String.Equals(_emptyTitle, normalized, StringComparison.Ordinal) Then
                _emptyTitle = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the visible empty-state message.
    ''' </summary>
    Public Property EmptyMessage As String
        Get
            Return _emptyMessage
        End Get
        Set(value As String)
            Dim normalized As String = NormalizeText(value, "No notifications to show")
            If Not String.Equals(_emptyMessage, normalized, StringComparison.Ordinal) Then
                _emptyMessage = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether timestamps can be painted when present.
    ''' </summary>
    Public Property ShowTimestamps As Boolean
        Get
            Return _showTimestamps
        End Get
        Set(value As Boolean)
            ' Only a repaint is needed: measurement ignores timestamps, and DrawRow and
            ' DrawRowMeta read the flag at paint time.
            If _showTimestamps <> value Then
                _showTimestamps = value
                InvalidateVisual()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets total notification count.
    ''' </summary>
    Public ReadOnly Property NotificationCount As Integer
        Get
            Return _items.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets unread notification count.
    ''' </summary>
    Public ReadOnly Property UnreadCount As Integer
        Get
            ' Walks the whole list on each call and skips null entries. The header calls it on
            ' every paint through ResolveCountText, so the cost grows with list length.
            Dim count As Integer = 0
            For Each item As NotificationInfo In _items
                If item IsNot Nothing AndAlso item.IsUnread Then
                    count += 1
                End If
            Next

            Return count
        End Get
    End Property

    ''' <summary>
    ''' Adds one notification to the panel.
    ''' </summary>
    Public Function AddNotification(title As String,
                                    message As String,
                                    Optional tone As DRAVOLIOToastTone = DRAVOLIOToastTone.Info,
                                    Optional timestampText As String = Nothing,
                                    Optional actionText As String = Nothing,
                                    Optional isUnread As Boolean = True) As Integer
        ' The record constructor normalizes every text field and the tone, so the stored values
        ' can differ from the arguments; the Get accessors return the normalized values.
        Dim item As New NotificationInfo(title, message, tone, timestampText, actionText, isUnread)
        _items.Add(item)
        ' The motion starts before the layout request and repaint. The event is raised last, so
        ' handlers already see the new item in the list.
        StartNotificationPanelMutationMotion(DRAVOLIOMotionTokenId.ItemAdd)
        RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIONotificationPanel) & "." & NameOf(AddNotification))
        InvalidateVisual()
        RaiseNotificationsChangedSafe()
        ' The new item's position, because items are only appended. It stays valid until an
        ' earlier item is removed or the list is cleared.
        Return _items.Count - 1
    End Function

    ''' <summary>
    ''' Removes one notification row by index.
    ''' </summary>
    Public Function RemoveNotification(index As Integer) As DRAVOLIONotificationPanel
        ' An out-of-range index throws before anything changes, leaving the list, the motion and
        ' the event untouched.
        ValidateIndex(index)
        _items.RemoveAt(index)
        ' The ItemRemove motion plays over the rows that remain after the removal.
        StartNotificationPanelMutationMotion(DRAVOLIOMotionTokenId.ItemRemove)
        RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIONotificationPanel) & "." & NameOf(RemoveNotification))
        InvalidateVisual()
        RaiseNotificationsChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Clears all notifications.
    ''' </summary>
    Public Function ClearNotifications() As DRAVOLIONotificationPanel
        ' Clearing an empty list returns at once, with no motion, layout request or event.
        If _items.Count = 0 Then Return Me
        _items.Clear()
        ' Clearing uses the same ItemRemove token. With zero items Render paints the empty state,
        ' which does not read the mutation progress.
        StartNotificationPanelMutationMotion(DRAVOLIOMotionTokenId.ItemRemove)
        RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIONotificationPanel) & "." & NameOf(ClearNotifications))
        InvalidateVisual()
        RaiseNotificationsChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Marks all notifications as read.
    ''' </summary>
    Public Function MarkAllRead() As DRAVOLIONotificationPanel
        ' Flips every unread record but starts no motion and requests no layout. The event is
        ' raised once for the whole batch, and only if at least one record changed.
        Dim changed As Boolean = False
        For Each item As NotificationInfo In _items
            If item IsNot Nothing AndAlso item.IsUnread Then
                item.IsUnread = False
                changed = True
            End If
        Next

        If changed Then
            InvalidateVisual()
            RaiseNotificationsChangedSafe()
        End If

        Return Me
    End Function

    ''' <summary>
    ''' Marks one notification row as read.
    ''' </summary>
    Public Function MarkRead(index As Integer) As DRAVOLIONotificationPanel
        ' Thin wrapper that always passes read = True.
        Return SetNotificationRead(index, True)
    End Function

    ''' <summary>
    ''' Sets one notification row read state.
    ''' </summary>
    Public Function SetNotificationRead(index As Integer, [read] As Boolean) As DRAVOLIONotificationPanel
        ValidateIndex(index)
        ' Records store unread rather than read, so the flag is inverted. When the record already
        ' has the requested state, the method returns early with no repaint and no event.
        Dim unread As Boolean = Not read
        If _items(index).IsUnread = unread Then Return Me
        _items(index).IsUnread = unread
        InvalidateVisual()
        RaiseNotificationsChangedSafe()
        Return Me
    End Function

    ''' <summary>
    ''' Gets one notification title.
    ''' </summary>
    Public Function GetNotificationTitle(index As Integer) As String
        ' Every Get accessor validates the index first and returns the value as normalized at
        ' construction.
        ValidateIndex(index)
        Return _items(index).Title
    End Function

    ''' <summary>
    ''' Gets one notification message.
    ''' </summary>
    Public Function GetNotificationMessage(index As Integer) As String
        ValidateIndex(index)
        Return _items(index).Message
    End Function

    ''' <summary>
    ''' Gets one notification tone.
    ''' </summary>
    Public Function GetNotificationTone(index As Integer) As DRAVOLIOToastTone
        ValidateIndex(index)
        Return _items(index).Tone
    End Function

    ''' <summary>
    ''' Gets one notification timestamp text.
    ''' </summary>
    Public Function GetNotificationTimestampText(index As Integer) As String
        ValidateIndex(index)
        Return _items(index).TimestampText
    End Function

    ''' <summary>
    ''' Gets one notification action text.
    ''' </summary>
    Public Function GetNotificationActionText(index As Integer) As String
        ValidateIndex(index)
        Return _items(index).ActionText
    End Function

    ''' <summary>
    ''' Gets whether one notification row is unread.
    ''' </summary>
    Public Function GetNotificationIsUnread(index As Integer) As Boolean
        ValidateIndex(index)
        Return _items(index).IsUnread
    End Function

    ''' <summary>
    ''' These fluent helpers go through the property setters, so they keep the same normalization
    ''' and change-only notification, and they return Me for chaining.
    ''' </summary>
    Public Function WithTitle(value As String) As DRAVOLIONotificationPanel
        Me.Title = value
        Return Me
    End Function

    Public Function WithEmptyText(title As String, message As String) As DRAVOLIONotificationPanel
        Me.EmptyTitle = title
        Me.EmptyMessage = message
        Return Me
    End Function

    Public Function WithTimestamps(Optional value As Boolean = True) As DRAVOLIONotificationPanel
        Me.ShowTimestamps = value
        Return Me
    End Function

    ''' <summary>
    ''' Forwards the size intent to SetSize and returns Me for chaining.
    ''' </summary>
    Public Function WithSize(sizeIntent As Privarex.UI.Layout.DRAVOLIOSize) As DRAVOLIONotificationPanel
        Me.SetSize(sizeIntent)
        Return Me
    End Function

    ''' <summary>
    ''' Both layout callbacks run the full intrinsic measurement and keep one field of its result,
    ''' so the preferred and minimum sizes always come from MeasureIntrinsicSize.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As Privarex.UI.Layout.DRAVOLIOSize) As DRAVOLIOSizeResult Implements Privarex.UI.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' The rows counted for the preferred height are the item count clamped to 2..4. One item
        ' still reserves two rows, and a long list stops growing at four. Example: 0 items gives a
        ' list height of 150 and 58+150+16 = 224; 1 item gives 2*74+8 = 156 and 230; 6 items give
        ' 4*74+3*8 = 320 and 394.
        Dim visibleRows As Integer = System.Math.Max(2, System.Math.Min(_items.Count, 4))
        Dim listHeight As Single = If(_items.Count = 0,
                                      150.0F,
                                      visibleRows * 74.0F + Math.Max(0, visibleRows - 1) * 8.0F)
        ' Width is fixed at 430 and the header takes 58 of the height. The minimum is 320x220
        ' whatever the count, and the maximum passed on is unbounded. The 74 and 8 match the row
        ' height and gap in DrawRows.
        Dim preferred As New SKSize(430.0F, 58.0F + listHeight + 16.0F)
        Dim minimum As New SKSize(320.0F, 220.0F)
        Dim padding As New DRAVOLIOLayoutInset(16.0F, 14.0F, 16.0F, 16.0F)
        Return DRAVOLIOSizeResolver.FromMeasured(preferred, minimum, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), Privarex.UI.Layout.DRAVOLIOSize.Normalize(intent), sizeContext, padding:=padding)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        ' A null measure context falls back to EnsureContext(Nothing) rather than being
        ' dereferenced.
        If context Is Nothing Then
            Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        End If
        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
        ' These guards return before _hits is cleared, so a skipped paint leaves the previous hit
        ' rectangles in place.
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

        _contract.AssertConsumable()

        ' The card surface is painted with the snapped pixel dpi, while the header and rows use
        ' the layout plan's MetricDpi.
        Dim dpi As Single = General.PixelSnap.SafeDpi(ctx.Dpi)
        Dim snappedBounds As SKRect = General.PixelSnap.SnapRect(pixelBounds, dpi)
        If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then Return

        Dim layoutPlan As DRAVOLIONotificationPanelLayoutPlan = DRAVOLIONotificationPanelLayoutPlan.Create(ctx, snappedBounds, Me.SizeIntent)
        Dim metricDpi As Single = layoutPlan.MetricDpi
        _primitives.DrawCardSurface(canvas, ctx, snappedBounds, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
        DrawHeader(canvas, ctx, snappedBounds, metricDpi)

        Dim contentBounds As SKRect = layoutPlan.ContentRectPx
        If contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then Return

        ' Hits are cleared just before the content is painted, so each DrawRow appends a fresh
        ' rectangle. The empty state adds none, which leaves the mouse handlers nothing to hit.
        _hits.Clear()
        If _items.Count = 0 Then
            DrawEmptyState(canvas, ctx, contentBounds, metricDpi)
        Else
            DrawRows(canvas, ctx, contentBounds, metricDpi)
        End If
    End Sub

    Private Sub DrawHeader(canvas As SKCanvas,
                           ctx As DRAVOLIOThemeContext,
                           bounds As SKRect,
                           dpi As Single)
        ' The header is inset 16 left and right and 14 from the top, with a 34-tall title band;
        ' all values are scaled by dpi.
        Dim left As Single = bounds.Left + 16.0F * dpi
        Dim top As Single = bounds.Top + 14.0F * dpi
        Dim right As Single = bounds.Right - 16.0F * dpi
        Dim titleRect As New SKRect(left, top, right, top + 34.0F * dpi)
        If titleRect.Width <= 1.0F OrElse titleRect.Height <= 1.0F Then Return

        ' The title text spans the whole band. The pill is drawn afterwards, so it sits on top of
        ' the right end of the band where the two overlap.
        DrawSingleLineText(canvas, ctx, ResolveTitleText(), titleRect, dpi, DRAVOLIOTextStyle.Title, ResolveTitleColor(ctx), TextAlign.Left, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

        Dim countText As String = ResolveCountText()
        If Not String.IsNullOrWhiteSpace(countText) Then
            ' Worked example at dpi 1 with a 5-character count text: max(54, 5*8+22 = 62) = 62,
            ' then capped at 42% of the title band (398 wide in a 430 panel, about 167), giving
            ' 62. The pill is 24 tall and centered vertically in the band.
            Dim pillWidth As Single = System.Math.Min(titleRect.Width * 0.42F, System.Math.Max(54.0F * dpi, countText.Length * 8.0F * dpi + 22.0F * dpi))
            Dim pillHeight As Single = 24.0F * dpi
            Dim pillRect As New SKRect(titleRect.Right - pillWidth,
                                       titleRect.MidY - pillHeight / 2.0F,
                                       titleRect.Right,
                                       titleRect.MidY + pillHeight / 2.0F)
            DrawCountPill(canvas, ctx, pillRect, countText, dpi)
        End If
    End Sub

    Private Sub DrawCountPill(canvas As SKCanvas,
                              ctx As DRAVOLIOThemeContext,
                              bounds As SKRect,
                              text As String,
                              dpi As Single)
        Dim accent As SKColor = ResolveAccentColor(ctx)
        ' A radius of half the height gives fully rounded capsule ends, with a floor of 2.
        Dim radius As Single = System.Math.Max(2.0F, bounds.Height / 2.0F)

        ' The pill is a faint accent fill (alpha 34) under a stronger accent outline (alpha 88),
        ' with the count text centered on top.
        Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(34)}
            canvas.DrawRoundRect(bounds, radius, radius, fillPaint)
        End Using

        Using framePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = 1.0F * dpi, .Color = accent.WithAlpha(88)}
            canvas.DrawRoundRect(bounds, radius, radius, framePaint)
        End Using

        DrawSingleLineText(canvas, ctx, text, bounds, dpi, DRAVOLIOTextStyle.Micro, ResolveTitleColor(ctx), TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawEmptyState(canvas As SKCanvas,
                               ctx As DRAVOLIOThemeContext,
                               bounds As SKRect,
                               dpi As Single)
        Dim accent As SKColor = ResolveAccentColor(ctx)
        ' The 38-unit icon circle is centered horizontally, 16 below the content top. Its stroke
        ' width is 6.5% of the icon size with a floor of 1, about 2.47 at dpi 1.
        Dim iconSize As Single = 38.0F * dpi
        Dim iconRect As New SKRect(bounds.MidX - iconSize / 2.0F,
                                   bounds.Top + 16.0F * dpi,
                                   bounds.MidX + iconSize / 2.0F,
                                   bounds.Top + 16.0F * dpi + iconSize)

        Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(28)}
            canvas.DrawOval(iconRect, fillPaint)
        End Using

        Using strokePaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, iconSize * 0.065F), .Color = accent.WithAlpha(160)}
            ' SkiaSharp measures angles clockwise from the positive x axis, so the arc starts at
            ' 205° and sweeps 130°. The vertical line covers the middle 44% of the icon's height.
            canvas.DrawArc(iconRect, 205.0F, 130.0F, False, strokePaint)
            canvas.DrawLine(iconRect.MidX, iconRect.Top + iconRect.Height * 0.28F, iconRect.MidX, iconRect.Bottom - iconRect.Height * 0.28F, strokePaint)
        End Using

        ' The title band is 22 tall and sits 12 below the icon; the message band is 24 tall and
        ' sits 4 below the title. Both are centered across the full content width.
        Dim titleRect As New SKRect(bounds.Left, iconRect.Bottom + 12.0F * dpi, bounds.Right, iconRect.Bottom + 34.0F * dpi)
        Dim messageRect As New SKRect(bounds.Left, titleRect.Bottom + 4.0F * dpi, bounds.Right, titleRect.Bottom + 28.0F * dpi)
        DrawSingleLineText(canvas, ctx, ResolveEmptyTitleText(), titleRect, dpi, DRAVOLIOTextStyle.Small, ResolveTitleColor(ctx), TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        DrawSingleLineText(canvas, ctx, ResolveEmptyMessageText(), messageRect, dpi, DRAVOLIOTextStyle.Body, ResolveMessageColor(ctx), TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    Private Sub DrawRows(canvas As SKCanvas,
                         ctx As DRAVOLIOThemeContext,
                         bounds As SKRect,
                         dpi As Single)
        Dim rowHeight As Single = 74.0F * dpi
        Dim gap As Single = 8.0F * dpi
        ' Counts how many row-plus-gap pitches fit. Adding one gap to the height accounts for n
        ' rows needing only n-1 gaps. At dpi 1, a height of 320 gives floor(328/82) = 4 and a
        ' height of 300 gives floor(308/82) = 3. The result is at least 1 even when the bounds are
        ' shorter than one row.
        Dim visibleRowCapacity As Integer = Math.Max(1, CInt(System.Math.Floor((bounds.Height + gap) / Math.Max(1.0F, rowHeight + gap))))
        ' The loop index doubles as the item index, so the painted rows start at item 0 in list
        ' order. How many are painted comes from NormalizeVisibleRows given the item count and the
        ' capacity.
        For i As Integer = 0 To DRAVOLIONotificationPanelContentPolicy.NormalizeVisibleRows(_items.Count, visibleRowCapacity) - 1
            Dim top As Single = bounds.Top + i * (rowHeight + gap)
            Dim rowRect As New SKRect(bounds.Left, top, bounds.Right, top + rowHeight)
            ' The motion is applied after the slot is laid out, so it changes only the painted
            ' geometry, not the row pitch. The hit rectangle comes from this moved rect.
            rowRect = ResolveNotificationPanelMutationRowRect(rowRect, dpi, i)
            DrawRow(canvas, ctx, rowRect, dpi, _items(i), i)
        Next
    End Sub

    Private Sub StartNotificationPanelMutationMotion(tokenId As DRAVOLIOMotionTokenId)
        ' After disposal no new runner is created.
        If _disposedLocal Then Return

        ' The old runner is stopped without a reset, and progress is then forced to 0, so a
        ' mutation during a running motion restarts it from the beginning instead of continuing.
        StopNotificationPanelMutationMotion(False)
        _mutationProgress = 0.0F
        _hasMutationMotion = True

        ' The plan runs from 0 to 1. The runner is named after the panel and token and gets three
        ' callbacks: invalidate, apply frame and complete.
        Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(tokenId, 0.0F, 1.0F)
        _mutationMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me,
                                                                     NameOf(DRAVOLIONotificationPanel) & "." & tokenId.ToString(),
                                                                     plan,
                                                                     AddressOf InvalidateVisual,
                                                                     AddressOf ApplyNotificationPanelMutationMotionFrame,
                                                                     AddressOf CompleteNotificationPanelMutationMotionFrame,
                                                                     Nothing)
        _mutationMotionRunner.Start()
        ' At progress 0 the sine impulse is 0, so this first repaint still shows rows at their
        ' resting geometry.
        InvalidateVisual()
    End Sub

    Private Sub ApplyNotificationPanelMutationMotionFrame(frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then Return
        ' Stores the clamped eased progress and keeps the motion flag set, so the next paint
        ' reshapes the rows.
        _mutationProgress = DRAVOLIOMotionSystem.ClampProgress(frame.EasedProgress)
        _hasMutationMotion = True
        InvalidateVisual()
    End Sub

    Private Sub CompleteNotificationPanelMutationMotionFrame(frame As DRAVOLIOMotionFrame)
        ' Disposes the runner and restores the resting state (progress 1, no motion), so rows snap
        ' back to their exact layout before the final repaint.
        StopNotificationPanelMutationMotion(True)
        InvalidateVisual()
    End Sub

    Private Sub StopNotificationPanelMutationMotion(resetMutation As Boolean)
        ' With resetMutation False the progress and flag are left unchanged, so the caller can set
        ' its own starting state.
        If _mutationMotionRunner IsNot Nothing Then
            _mutationMotionRunner.Dispose()
            _mutationMotionRunner = Nothing
        End If

        If resetMutation Then
            _mutationProgress = 1.0F
            _hasMutationMotion = False
        End If
    End Sub

    Private Function ResolveNotificationPanelMutationRowRect(rect As SKRect, dpi As Single, rowIndex As Integer) As SKRect
        ' In the resting state the layout rect is returned unchanged.
        If Not _hasMutationMotion Then Return rect
        If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return rect

        Dim progress As Single = DRAVOLIOMotionSystem.ClampProgress(_mutationProgress)
        ' sin(progress*π) is 0 at both ends and 1 at the midpoint, so the effect swells and then
        ' fades. Near either end the rect is returned unchanged.
        Dim impulse As Single = CSng(System.Math.Sin(progress * System.Math.PI))
        If impulse <= 0.0001F Then Return rect

        Dim safeDpi As Single = General.PixelSnap.SafeDpi(dpi)
        ' Each row index takes 0.08 off the impulse. At progress 0.5 (impulse 1), row 0 scales by
        ' 1.012 and row 5 by 1+0.012*0.6 = 1.0072; from row 13 the stagger clamps to 1, so those
        ' rows do not grow.
        Dim staggerRatio As Single = System.Math.Min(1.0F, System.Math.Max(0.0F, rowIndex * 0.08F))
        Dim staggeredImpulse As Single = System.Math.Max(0.0F, impulse - staggerRatio)
        ' The rightward drift applies to every row whatever its stagger. It shrinks from 3*dpi
        ' toward 0 as progress rises; at progress 0.25 it is 2.25*dpi.
        Dim horizontalOffset As Single = (1.0F - progress) * 3.0F * safeDpi
        Dim sizeScale As Single = 1.0F + 0.012F * staggeredImpulse
        Dim centerX As Single = rect.MidX + horizontalOffset
        Dim centerY As Single = rect.MidY
        Dim halfWidth As Single = rect.Width * sizeScale * 0.5F
        Dim halfHeight As Single = rect.Height * sizeScale * 0.5F

        ' Scaling around the shifted center keeps the row centered vertically in its slot. For a
        ' 74-tall row at 1.012, each edge moves out by about 0.44, which is well inside the 8-unit
        ' gap.
        Return New SKRect(centerX - halfWidth, centerY - halfHeight, centerX + halfWidth, centerY + halfHeight)
    End Function

    Private Function ResolveNotificationPanelMutationAlphaBoost(rowIndex As Integer) As Integer
        If Not _hasMutationMotion Then Return 0

        ' Uses the same impulse and stagger as the geometry, scaled to at most 14. Example at the
        ' midpoint: row 0 gets 14, and row 2 gets 14*0.84 = 11.76, which CInt rounds to 12. The
        ' result is 0 when no motion runs.
        Dim impulse As Single = CSng(System.Math.Sin(DRAVOLIOMotionSystem.ClampProgress(_mutationProgress) * System.Math.PI))
        Dim staggerRatio As Single = System.Math.Min(1.0F, System.Math.Max(0.0F, rowIndex * 0.08F))
        Dim staggeredImpulse As Single = System.Math.Max(0.0F, impulse - staggerRatio)
        Return System.Math.Max(0, CInt(14.0 * staggeredImpulse))
    End Function

    Private Sub DrawRow(canvas As SKCanvas,
                        ctx As DRAVOLIOThemeContext,
                        row As SKRect,
                        dpi As Single,
                        item As NotificationInfo,
                        index As Integer)
        ' Null records and degenerate rows are skipped and add no hit rectangle, so they can never
        ' be hovered or clicked.
        If item Is Nothing OrElse row.Width <= 1.0F OrElse row.Height <= 1.0F Then Return

        ' The surface geometry snaps the row once, and every layer after it uses the snapped
        ' bounds and the geometry's dpi.
        Dim rowSurface As NotificationRowSurfaceGeometry = ResolveNotificationRowSurfaceGeometry(row, dpi)
        If Not rowSurface.HasValue Then Return

        Dim toneColor As SKColor = ResolveToneColor(ctx, item.Tone)
        Dim hovered As Boolean = index = _hoverIndex
        Dim pressed As Boolean = index = _pressedIndex
        ' Layers are painted in this order: fill, tone accent strip, frame, mutation outline,
        ' unread dot, text, then meta. Each later layer paints over the earlier ones.
        DrawRowMaterial(canvas, ctx, rowSurface, item.IsUnread, hovered, pressed)
        DrawIntegratedRowAccent(canvas, rowSurface, toneColor)
        ' The frame's unread parameter gets unread OrElse hovered, so hovering also strengthens a
        ' read row's outline.
        DrawRowFrame(canvas, rowSurface, toneColor, item.IsUnread OrElse hovered)
        DrawRowMutationOverlay(canvas, rowSurface, toneColor, ResolveNotificationPanelMutationAlphaBoost(index))
        ' Unread rows get a larger, more opaque dot: radius 4.2 against 2.8 times dpi, and alpha
        ' 236 against 138. The dot is centered 18 from the left edge and 25 from the top.
        Dim indicatorRadius As Single = If(item.IsUnread, 4.2F * rowSurface.Dpi, 2.8F * rowSurface.Dpi)

        Using dotPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = toneColor.WithAlpha(If(item.IsUnread, CByte(236), CByte(138)))}
            canvas.DrawCircle(rowSurface.Bounds.Left + 18.0F * rowSurface.Dpi, rowSurface.Bounds.Top + 25.0F * rowSurface.Dpi, indicatorRadius, dotPaint)
        End Using

        ' The text column starts 50 from the left, past the dot and accent strip. Its right edge
        ' is pulled in by 74 for a timestamp and 82 for an action, the same widths DrawRowMeta
        ' uses; Math.Max keeps the column at least 4 wide.
        Dim textLeft As Single = rowSurface.Bounds.Left + 50.0F * rowSurface.Dpi
        Dim textRight As Single = rowSurface.Bounds.Right - 12.0F * rowSurface.Dpi
        If _showTimestamps AndAlso Not String.IsNullOrWhiteSpace(item.TimestampText) Then
            textRight -= 74.0F * rowSurface.Dpi
        End If

        If Not String.IsNullOrWhiteSpace(item.ActionText) Then
            textRight -= 82.0F * rowSurface.Dpi
        End If

        ' The title band is 19 tall and starts 12 below the row top; the message band is 23 tall
        ' and starts 4 below the title.
        Dim titleRect As New SKRect(textLeft, rowSurface.Bounds.Top + 12.0F * rowSurface.Dpi, Math.Max(textLeft + 4.0F * rowSurface.Dpi, textRight), rowSurface.Bounds.Top + 31.0F * rowSurface.Dpi)
        Dim messageRect As New SKRect(textLeft, titleRect.Bottom + 4.0F * rowSurface.Dpi, Math.Max(textLeft + 4.0F * rowSurface.Dpi, textRight), titleRect.Bottom + 27.0F * rowSurface.Dpi)
        ' One alignment is chosen from the combined title and message text, so both lines of a row
        ' align the same way.
        Dim rowAlign As TextAlign = If(DRAVOLIONotificationPanelContentPolicy.ResolveTextIsRtl(item.Title & " " & item.Message), TextAlign.Right, TextAlign.Left)
        DrawSingleLineText(canvas, ctx, item.Title, titleRect, rowSurface.Dpi, DRAVOLIOTextStyle.Small, ResolveTitleColor(ctx), rowAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        DrawSingleLineText(canvas, ctx, item.Message, messageRect, rowSurface.Dpi, DRAVOLIOTextStyle.Body, ResolveMessageColor(ctx), rowAlign, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

        DrawRowMeta(canvas, ctx, rowSurface.Bounds, rowSurface.Dpi, item, toneColor)
        ' The hit rectangle is the snapped bounds after the motion is applied, tagged with the
        ' item index. It is appended only after the row is painted, so only rows that reach this
        ' line can be hit.
        _hits.Add(New NotificationRowHit(index, rowSurface.Bounds))
    End Sub

    Private Shared Function ResolveNotificationRowSurfaceGeometry(row As SKRect, dpi As Single) As NotificationRowSurfaceGeometry
        Dim geometry As New NotificationRowSurfaceGeometry() With {
            .Bounds = SKRect.Empty,
            .Radius = 0.0F,
            .Dpi = General.PixelSnap.SafeDpi(dpi),
            .HasValue = False
        }

        ' A row that is too small, or that becomes too small after snapping, returns with HasValue
        ' False, and every row layer then skips drawing.
        If row.Width <= 1.0F OrElse row.Height <= 1.0F Then Return geometry

        Dim snappedBounds As SKRect = General.PixelSnap.SnapRect(row, geometry.Dpi)
        If snappedBounds.Width <= 1.0F OrElse snappedBounds.Height <= 1.0F Then Return geometry

        geometry.Bounds = snappedBounds
        ' The radius is min(14*dpi, half the shorter side); a 398x74 row at dpi 1 gets 14.
        ' HasValue is set only when the radius is positive.
        geometry.Radius = General.PixelSnap.SafeRadius(System.Math.Min(14.0F * geometry.Dpi, System.Math.Min(snappedBounds.Width, snappedBounds.Height) / 2.0F))
        geometry.HasValue = geometry.Radius > 0.0F

        Return geometry
    End Function

    Private Shared Sub DrawRowMaterial(canvas As SKCanvas,
                                       ctx As DRAVOLIOThemeContext,
                                       surface As NotificationRowSurfaceGeometry,
                                       unread As Boolean,
                                       hovered As Boolean,
                                       pressed As Boolean)
        If canvas Is Nothing OrElse Not surface.HasValue Then Return

        Using shapePath As SKPath = BuildNotificationRowPath(surface.Bounds, surface.Radius)
            Using fillPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = ResolveRowFillColor(ctx, unread, hovered, pressed)
            }
                canvas.DrawPath(shapePath, fillPaint)
            End Using
        End Using
    End Sub

    Private Shared Sub DrawIntegratedRowAccent(canvas As SKCanvas,
                                               surface As NotificationRowSurfaceGeometry,
                                               toneColor As SKColor)
        If canvas Is Nothing OrElse Not surface.HasValue Then Return

        ' The accent strip is 30*dpi wide, capped at the row width, and is snapped before use;
        ' strips of half a unit or less are skipped.
        Dim requestedAccentWidth As Single = System.Math.Min(30.0F * surface.Dpi, surface.Bounds.Width)
        If requestedAccentWidth <= 0.5F Then Return

        Dim accentRect As New SKRect(surface.Bounds.Left,
                                     surface.Bounds.Top,
                                     surface.Bounds.Left + requestedAccentWidth,
                                     surface.Bounds.Bottom)
        accentRect = General.PixelSnap.SnapRect(accentRect, surface.Dpi)
        If accentRect.Width <= 0.5F OrElse accentRect.Height <= 0.5F Then Return

        ' Clipping to the rounded row path makes the strip's left corners follow the row radius.
        ' RestoreToCount in Finally keeps the clip from leaking into later layers even if drawing
        ' throws.
        Dim saveCount As Integer = canvas.Save()
        Try
            Using shapePath As SKPath = BuildNotificationRowPath(surface.Bounds, surface.Radius)
                canvas.ClipPath(shapePath, SKClipOperation.Intersect, True)
            End Using

            ' The gradient runs left to right, from the tone mixed 8% toward white at alpha 106 to
            ' the tone at alpha 28. Clamp mode holds the end colors beyond the two points.
            Using shader As SKShader = SKShader.CreateLinearGradient(
                New SKPoint(accentRect.Left, accentRect.MidY),
                New SKPoint(accentRect.Right, accentRect.MidY),
                New SKColor() {
                    Privarex.UI.Values.ColorMath.Mix(toneColor, SKColors.White, 0.08F).WithAlpha(106),
                    toneColor.WithAlpha(28)
                },
                Nothing,
                SKShaderTileMode.Clamp)
                Using gradientPaint As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Fill,
                    .Shader = shader
                }
                    canvas.DrawRect(accentRect, gradientPaint)
                End Using
            End Using
        Finally
            canvas.RestoreToCount(saveCount)
        End Try
    End Sub

    Private Shared Sub DrawRowFrame(canvas As SKCanvas,
                                    surface As NotificationRowSurfaceGeometry,
                                    toneColor As SKColor,
                                    unread As Boolean)
        If canvas Is Nothing OrElse Not surface.HasValue Then Return

        Using shapePath As SKPath = BuildNotificationRowPath(surface.Bounds, surface.Radius)
            ' The stroke is at least 1 wide. Its alpha is 126 for an emphasized row and 54
            ' otherwise.
            Using framePaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = System.Math.Max(1.0F, surface.Dpi),
                .Color = toneColor.WithAlpha(If(unread, CByte(126), CByte(54)))
            }
                canvas.DrawPath(shapePath, framePaint)
            End Using
        End Using
    End Sub

    Private Shared Sub DrawRowMutationOverlay(canvas As SKCanvas,
                                              surface As NotificationRowSurfaceGeometry,
                                              toneColor As SKColor,
                                              alphaBoost As Integer)
        If canvas Is Nothing OrElse Not surface.HasValue OrElse alphaBoost <= 0 Then Return

        ' The boost is clamped to the byte range; with the current alpha boost it is at most 14.
        Dim overlayAlpha As Byte = CByte(Math.Max(0, Math.Min(255, alphaBoost)))
        Using shapePath As SKPath = BuildNotificationRowPath(surface.Bounds, surface.Radius)
            Using overlayPaint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = System.Math.Max(1.0F, 1.4F * surface.Dpi),
                .Color = toneColor.WithAlpha(overlayAlpha)
            }
                canvas.DrawPath(shapePath, overlayPaint)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds a new path on each call; every caller owns the path and disposes it through Using.
    ''' </summary>
    Private Shared Function BuildNotificationRowPath(bounds As SKRect, radius As Single) As SKPath
        Dim path As New SKPath()
        path.AddRoundRect(bounds, radius, radius, SKPathDirection.Clockwise)
        Return path
    End Function

    Private Sub DrawRowMeta(canvas As SKCanvas,
                            ctx As DRAVOLIOThemeContext,
                            row As SKRect,
                            dpi As Single,
                            item As NotificationInfo,
                            toneColor As SKColor)
        ' The meta area ends 12 from the right edge. The timestamp is right-aligned in a muted
        ' color in the top band (11..28). The limit then moves left by its width plus 8, so the
        ' action pill sits to its left even though the pill is drawn in the bottom band.
        Dim rightLimit As Single = row.Right - 12.0F * dpi
        If _showTimestamps AndAlso Not String.IsNullOrWhiteSpace(item.TimestampText) Then
            Dim timeRect As New SKRect(Math.Max(row.Left, rightLimit - 74.0F * dpi), row.Top + 11.0F * dpi, rightLimit, row.Top + 28.0F * dpi)
            DrawSingleLineText(canvas, ctx, item.TimestampText, timeRect, dpi, DRAVOLIOTextStyle.Micro, ResolveMutedColor(ctx), TextAlign.Right, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            rightLimit = timeRect.Left - 8.0F * dpi
        End If

        If String.IsNullOrWhiteSpace(item.ActionText) Then Return

        ' The action pill is up to 82 wide and 23 tall and sits 10 above the row bottom. Math.Max
        ' stops it from starting left of the row.
        Dim actionRect As New SKRect(Math.Max(row.Left, rightLimit - 82.0F * dpi), row.Bottom - 33.0F * dpi, rightLimit, row.Bottom - 10.0F * dpi)
        Dim radius As Single = System.Math.Max(2.0F, actionRect.Height / 2.0F)
        Using fillPaint As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = toneColor.WithAlpha(42)}
            canvas.DrawRoundRect(actionRect, radius, radius, fillPaint)
        End Using

        DrawSingleLineText(canvas, ctx, item.ActionText, actionRect, dpi, DRAVOLIOTextStyle.Micro, ResolveTitleColor(ctx), TextAlign.Center, False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A null context gives gray. For a known tone without a semantic theme, control falls out of
    ''' the Select to the Info fallback and then to gray. Case Else prefers the brand primary, then
    ''' falls back the same way.
    ''' </summary>
    Private Shared Function ResolveToneColor(ctx As DRAVOLIOThemeContext, tone As DRAVOLIOToastTone) As SKColor
        If ctx Is Nothing Then Return SKColors.Gray

        Select Case NormalizeTone(tone)
            Case DRAVOLIOToastTone.Success
                If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Success
            Case DRAVOLIOToastTone.Warning
                If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Warning
            Case DRAVOLIOToastTone.Danger
                If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Danger
            Case DRAVOLIOToastTone.Info
                If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Case Else
                If ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
        End Select

        If ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
        Return SKColors.Gray
    End Function

    ''' <summary>
    ''' Uses the brand primary, then the semantic info color, then gray.
    ''' </summary>
    Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        End If

        If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        End If

        Return SKColors.Gray
    End Function

    Private Shared Function ResolveTitleColor(ctx As DRAVOLIOThemeContext) As SKColor
        ' Each text color comes from the theme when there is one, or from the static default
        ' otherwise, with the same fixed alpha either way: 246 for titles, 212 for messages and
        ' 176 for muted text.
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(246)
        End If

        Return Privarex.UI.Values.Color.Text.Primary.WithAlpha(246)
    End Function

    Private Shared Function ResolveMessageColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(212)
        End If

        Return Privarex.UI.Values.Color.Text.Secondary.WithAlpha(212)
    End Function

    Private Shared Function ResolveMutedColor(ctx As DRAVOLIOThemeContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.MutedText.WithAlpha(176)
        End If

        Return Privarex.UI.Values.Color.Text.Muted.WithAlpha(176)
    End Function

    Private Shared Function ResolveRowFillColor(ctx As DRAVOLIOThemeContext,
                                                unread As Boolean,
                                                hovered As Boolean,
                                                pressed As Boolean) As SKColor
        ' The base color is the surface mid color, or white without a surface theme. Alpha is 82
        ' for unread and 42 for read, plus 18 when hovered and 32 when pressed. The highest total
        ' is 82+18+32 = 132, so the 255 cap never applies here; a hovered read row gets 60.
        Dim fill As SKColor = SKColors.White
        If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
            fill = ctx.SurfaceTheme.SurfaceMid
        End If

        Dim alpha As Integer = If(unread, 82, 42)
        If hovered Then
            alpha += 18
        End If

        If pressed Then
            alpha += 32
        End If

        Return fill.WithAlpha(CByte(System.Math.Min(255, alpha)))
    End Function

    Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        ' A pointer over no painted row gives -1. The panel repaints only when the hover index
        ' actually changes.
        Dim hit As NotificationRowHit = HitTestRow(ptPx)
        Dim hoverIndex As Integer = If(hit Is Nothing, -1, hit.Index)
        If hoverIndex = _hoverIndex Then Return
        _hoverIndex = hoverIndex
        InvalidateVisual()
    End Sub

    Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        ' Only the left button is handled; any other button returns False and is left for others.
        If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then Return False

        Dim hit As NotificationRowHit = HitTestRow(ptPx)
        If hit Is Nothing Then Return False

        ' The pressed row gets the extra pressed fill, and returning True claims the event.
        _pressedIndex = hit.Index
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
        If button <> CInt(System.Windows.Forms.MouseButtons.Left) Then Return False

        ' The press is captured and then cleared first, so every return path leaves no press
        ' behind.
        Dim pressedIndex As Integer = _pressedIndex
        _pressedIndex = -1

        Dim hit As NotificationRowHit = HitTestRow(ptPx)
        ' A click counts only when the release lands on the same row as the press. The bounds
        ' check covers hit rectangles that refer to items removed since the last paint. Marking
        ' read raises the event only if the row was unread, and starts no motion or layout.
        If hit IsNot Nothing AndAlso hit.Index = pressedIndex Then
            If hit.Index >= 0 AndAlso hit.Index < _items.Count AndAlso _items(hit.Index).IsUnread Then
                _items(hit.Index).IsUnread = False
                RaiseNotificationsChangedSafe()
            End If

            InvalidateVisual()
            Return True
        End If

        ' A release away from the pressed row only clears the press and reports the event as
        ' unhandled.
        InvalidateVisual()
        Return False
    End Function

    Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        ' Leaving clears both hover and press. The early return avoids a repaint when neither was
        ' set.
        If _hoverIndex < 0 AndAlso _pressedIndex < 0 Then Return
        _hoverIndex = -1
        _pressedIndex = -1
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        ' Cancel and host focus loss clear only the press; the hover index is kept.
        If _pressedIndex < 0 Then Return
        _pressedIndex = -1
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        If _pressedIndex < 0 Then Return
        _pressedIndex = -1
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Display texts are normalized again at paint time through the same policy the setters use.
    ''' </summary>
    Private Function ResolveTitleText() As String
        Return NormalizeText(_title, "Notifications")
    End Function

    Private Function ResolveEmptyTitleText() As String
        Return NormalizeText(_emptyTitle, "All clear")
    End Function

    Private Function ResolveEmptyMessageText() As String
        Return NormalizeText(_emptyMessage, "No notifications to show")
    End Function

    ''' <summary>
    ''' Builds the pill text from the total and unread counts; UnreadCount walks the whole list on
    ''' each call.
    ''' </summary>
    Private Function ResolveCountText() As String
        Return DRAVOLIONotificationPanelContentPolicy.ResolveCountText(_items.Count, UnreadCount)
    End Function

    Private Function HitTestRow(point As SKPoint) As NotificationRowHit
        ' Returns the first rectangle in drawing order that contains the point. The rectangles
        ' reflect the last paint, not the current list.
        For Each hit As NotificationRowHit In _hits
            If hit.Rect.Contains(point.X, point.Y) Then Return hit
        Next

        Return Nothing
    End Function

    Friend Shared Function CreateNotificationPanelReadinessManifest() As DRAVOLIONotificationPanelReadinessManifest
        Return DRAVOLIONotificationPanelReadinessManifest.CreateCurrent()
    End Function

    Private Sub ValidateIndex(index As Integer)
        ' Checks both ends, so on an empty list every index throws.
        If index < 0 OrElse index >= _items.Count Then
            Throw New ArgumentOutOfRangeException(NameOf(index))
        End If
    End Sub

    ''' <summary>
    ''' All panel-level texts share the NormalizeMessage policy, each with its own fallback.
    ''' </summary>
    Private Shared Function NormalizeText(value As String, fallback As String) As String
        Return DRAVOLIONotificationPanelContentPolicy.NormalizeMessage(value, fallback)
    End Function

    Private Shared Function NormalizeTone(value As DRAVOLIOToastTone) As DRAVOLIOToastTone
        Return DRAVOLIONotificationPanelContentPolicy.NormalizeTone(value)
    End Function

    ''' <summary>
    ''' Runs after the state change is complete. A handler exception is caught here and passed to
    ''' SwallowBoundary as DiagnosticOnly, so the caller's mutation still stands; handlers later in
    ''' the invocation list are not called once one throws.
    ''' </summary>
    Private Sub RaiseNotificationsChangedSafe()
        Try
            RaiseEvent NotificationsChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                 NameOf(DRAVOLIONotificationPanel) & ".NotificationsChanged",
                                                 DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                 NameOf(RaiseNotificationsChangedSafe))
        End Try
    End Sub

    ''' <summary>
    ''' Text and tone are normalized once, in the constructor. After that the panel changes only
    ''' IsUnread, through MarkRead, SetNotificationRead, MarkAllRead and mouse up.
    ''' </summary>
    Private NotInheritable Class NotificationInfo
        Friend Property Title As String
        Friend Property Message As String
        Friend Property Tone As DRAVOLIOToastTone
        Friend Property TimestampText As String
        Friend Property ActionText As String
        Friend Property IsUnread As Boolean

        Friend Sub New(title As String, message As String, tone As DRAVOLIOToastTone, timestampText As String, actionText As String, isUnread As Boolean)
            Me.Title = DRAVOLIONotificationPanelContentPolicy.NormalizeTitle(title, "Notification")
            Me.Message = DRAVOLIONotificationPanelContentPolicy.NormalizeMessage(message, "Notification message")
            Me.Tone = DRAVOLIONotificationPanelContentPolicy.NormalizeTone(tone)
            Me.TimestampText = DRAVOLIONotificationPanelContentPolicy.NormalizeTimestampText(timestampText)
            Me.ActionText = DRAVOLIONotificationPanelContentPolicy.NormalizeActionText(actionText)
            Me.IsUnread = isUnread
        End Sub
    End Class

    ''' <summary>
    ''' Pairs an item index with the rectangle it was painted in during the last paint.
    ''' </summary>
    Private NotInheritable Class NotificationRowHit
        Friend ReadOnly Property Index As Integer
        Friend ReadOnly Property Rect As SKRect

        Friend Sub New(index As Integer, rect As SKRect)
            Me.Index = index
            Me.Rect = rect
        End Sub
    End Class

    ''' <summary>
    ''' A value type filled by ResolveNotificationRowSurfaceGeometry. When HasValue is False, every
    ''' row layer draws nothing.
    ''' </summary>
    Private Structure NotificationRowSurfaceGeometry
        Friend Bounds As SKRect
        Friend Radius As Single
        Friend Dpi As Single
        Friend HasValue As Boolean
    End Structure

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Repeat calls return at once. The flag is set before cleanup so a running motion cannot
        ' be restarted. The runner is stopped and reset before the painter is disposed, cleanup
        ' exceptions go to SwallowDisposeCleanup, and the base Dispose runs on each first call.
        If _disposedLocal Then
            Return
        End If

        _disposedLocal = True
        If disposing Then
            Try
                StopNotificationPanelMutationMotion(True)
                _primitives.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

End Class

End Namespace
