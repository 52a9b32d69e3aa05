' Draws a pill-shaped row of avatar chips with a trailing +N chip for avatars that do not fit, and
' handles pointer, keyboard and popover input for them. Each render asks
' DRAVOLIOAvatarGroupLayoutPolicy for a layout plan, then caches the avatar rectangles, the chip
' rectangle, the visible count, the DPI and the direction. Hit testing and keyboard navigation
' read those cached values, so input always reflects the last painted frame. Selection lives in
' _selectedIndex and changes through SetSelectedIndexInternal, which normalizes the index and
' raises SelectedIndexChanged. The +N chip opens a popup through the float runtime from the bound
' runtime services, and CloseOverflowSafe drops it when the collection or MaxVisible changes, on
' rebinding, and when the control is disabled, hidden, detached or disposed.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Composition
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.General
Imports Privarex.UI.Localization
Imports Privarex.UI.Theming
Imports Privarex.UI.Values

Namespace Components
    Public NotInheritable Class DRAVOLIOAvatarGroup
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract
        Implements IMASControlRuntimeServicesConsumer

        ''' <summary>
        ''' Resolved once for the type and shared by all instances. WantsKeyboardFocus and
        ''' WantsPointerFocus pass it to the focus policy.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOAvatarGroup))

        ''' <summary>
        ''' List order is display order before right-to-left mirroring. Indices 0 to visibleCount-1
        ''' get rectangles, and the rest are counted in the +N chip.
        ''' </summary>
        Private ReadOnly _avatars As New List(Of DRAVOLIOAvatar)
        ''' <summary>
        ''' -1 means no selection. Otherwise it is kept inside 0..AvatarCount-1 by NormalizeIndex
        ''' and NormalizeSelectionAfterCollectionChange.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Same value as DRAVOLIOAvatarGroupLayoutPolicy.DefaultMaxVisible, but not tied to it.
        ''' </summary>
        Private _maxVisible As Integer = 5
        ''' <summary>
        ''' Indices into the cached avatar rectangles, -1 when none, and cleared together by
        ''' ResetPointerState. A pressed avatar outranks a hovered one for the top drawing layer.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _pressedIndex As Integer = -1
        Private _hoverOverflow As Boolean
        Private _pressedOverflow As Boolean
        ''' <summary>
        ''' True while the keyboard cursor sits on the +N chip rather than on an avatar. Enter and
        ''' Space then toggle the popover, and the selection index is left as it was.
        ''' </summary>
        Private _keyboardOverflowActive As Boolean
        ''' <summary>
        ''' Geometry from the last Render, in pixels. Until the first paint the array is empty, so
        ''' HitIndex finds no avatar.
        ''' </summary>
        Private _lastAvatarRects() As SKRect = Array.Empty(Of SKRect)()
        Private _lastOverflowRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Stays 0 until a frame shows an avatar. ResolveVisibleKeyboardAvatarCount then falls back
        ''' to MaxVisible.
        ''' </summary>
        Private _lastVisibleAvatarCount As Integer
        Private _lastRenderDpi As Single = 1.0F
        ''' <summary>
        ''' Read by OnKeyDown so that arrow keys follow the mirrored row.
        ''' </summary>
        Private _lastRenderedRtl As Boolean
        Private _runtimeServices As DRAVOLIOControlRuntimeServices
        ''' <summary>
        ''' Handle and content of the open overflow popup, both Nothing while closed. They are
        ''' cleared by CloseOverflowSafe and by the popup's OnClosed callback.
        ''' </summary>
        Private _overflowHandle As DRAVOLIOFloatHandle
        Private _overflowContent As DRAVOLIOAvatarOverflowFloatContent
        ''' <summary>
        ''' Set at the start of Dispose, so an OnClosed callback that runs during or after disposal
        ''' skips InvalidateVisual.
        ''' </summary>
        Private _disposedLocal As Boolean

        Public Event SelectedIndexChanged As EventHandler
        Public Event AvatarClicked As EventHandler

        ''' <summary>
        ''' Null entries are skipped by AddAvatar. Each added avatar requests its own layout
        ''' refresh.
        ''' </summary>
        Public Shared Function Create(Optional avatars As IEnumerable(Of DRAVOLIOAvatar) = Nothing) As DRAVOLIOAvatarGroup
            Dim group As New DRAVOLIOAvatarGroup()
            If avatars IsNot Nothing Then
                For Each avatar As DRAVOLIOAvatar In avatars
                    group.AddAvatar(avatar)
                Next
            End If
            Return group
        End Function

        Public ReadOnly Property AvatarCount As Integer
            Get
                Return _avatars.Count
            End Get
        End Property

        Public Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
            Set(value As Integer)
                SetSelectedIndexInternal(value, True)
            End Set
        End Property

        Public Property MaxVisible As Integer
            Get
                Return _maxVisible
            End Get
            Set(value As Integer)
                ' Values below 1 become 1, so 0 or -3 both store 1. No change means no popup close
                ' and no relayout.
                Dim normalized As Integer = DRAVOLIOAvatarGroupLayoutPolicy.NormalizeMaxVisible(value)
                If _maxVisible <> normalized Then
                    _maxVisible = normalized
                    ' The popup's item list was built from the previous visible count, so it is
                    ' closed rather than left stale.
                    CloseOverflowSafe()
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatarGroup.MaxVisible")
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Function AddAvatar(avatar As DRAVOLIOAvatar) As DRAVOLIOAvatarGroup
            ' A null avatar is ignored. The group is still returned so calls can be chained.
            If avatar Is Nothing Then Return Me
            _avatars.Add(avatar)
            CloseOverflowSafe()
            NormalizeSelectionAfterCollectionChange()
            ' MeasureDesiredWidth depends on the avatar count, so the group must be measured
            ' again.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatarGroup.AddAvatar")
            InvalidateVisual()
            Return Me
        End Function

        Public Function AddAvatar(displayName As String,
                                  Optional initials As String = Nothing) As DRAVOLIOAvatarGroup
            Return AddAvatar(DRAVOLIOAvatar.Create(displayName, initials))
        End Function

        ''' <summary>
        ''' Later items shift down and so does the selection index, so removing an item before the
        ''' selection keeps the same avatar selected. SelectedIndexChanged is raised even when the
        ''' index is unchanged.
        ''' </summary>
        Public Function RemoveAvatarAt(index As Integer) As DRAVOLIOAvatarGroup
            If index < 0 OrElse index >= _avatars.Count Then Return Me
            _avatars.RemoveAt(index)
            If index < _selectedIndex Then _selectedIndex -= 1
            CloseOverflowSafe()
            ' When the last item was the selected one, the selection clamps to the new last index.
            ' With 3 avatars and index 2 selected, removing index 2 leaves count 2 and selection
            ' 1. Removing the selected item at index 0 keeps index 0, which now names the next
            ' avatar.
            NormalizeSelectionAfterCollectionChange()
            ' Hover and press indices could now name a different avatar or none, so pointer state
            ' starts fresh.
            ResetPointerState()
            _keyboardOverflowActive = False
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatarGroup.RemoveAvatarAt")
            RaiseSelectedIndexChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function ClearAvatars() As DRAVOLIOAvatarGroup
            ' Clearing an empty group does nothing and raises no event.
            If _avatars.Count = 0 Then Return Me
            _avatars.Clear()
            CloseOverflowSafe()
            ' Set directly instead of through SetSelectedIndexInternal, so the event below is
            ' raised even if the selection was already -1.
            _selectedIndex = -1
            ResetPointerState()
            _keyboardOverflowActive = False
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOAvatarGroup.ClearAvatars")
            RaiseSelectedIndexChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function GetAvatar(index As Integer) As DRAVOLIOAvatar
            ' An out-of-range index returns Nothing instead of throwing.
            If index < 0 OrElse index >= _avatars.Count Then Return Nothing
            Return _avatars(index)
        End Function

        Public Function WithSelectedIndex(index As Integer) As DRAVOLIOAvatarGroup
            ' Goes through the property, so an index outside the list becomes -1 and raises
            ' SelectedIndexChanged only if that differs from the current value.
            SelectedIndex = index
            Return Me
        End Function

        Public Function WithMaxVisible(value As Integer) As DRAVOLIOAvatarGroup
            MaxVisible = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOAvatarGroup
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            ' Rebinding the same services is a no-op. CloseOverflowSafe runs before the swap, so
            ' the popup is closed through the float runtime of the old services.
            If ReferenceEquals(_runtimeServices, services) Then Return
            CloseOverflowSafe()
            _runtimeServices = services
            InvalidateVisual()
        End Sub

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Both layout queries run the full intrinsic measurement and take one part of its
            ' result.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Height is fixed at 52. With 7 avatars and MaxVisible 5, the width is 5 avatars plus
            ' the chip: 12 + 30 × 5 + 24 = 186.
            Dim desired As New SKSize(DRAVOLIOAvatarGroupLayoutPolicy.MeasureDesiredWidth(_avatars.Count, _maxVisible), 52.0F)
            ' The group never asks for less than 132 wide, whatever the avatar count.
            Dim minimum As New SKSize(132.0F, 52.0F)
            Dim maximum As New SKSize(Single.PositiveInfinity, 52.0F)
            ' The 6 and 4 insets match the content inset that Render applies before drawing
            ' avatars.
            Return DRAVOLIOSizeResolver.FromMeasured(desired, minimum, maximum, intent, sizeContext, True, False, New DRAVOLIOLayoutInset(6.0F, 4.0F, 6.0F, 4.0F), DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A null layout context falls back to the default size context from EnsureContext.
            Return If(context Is Nothing, DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing), context.ToSizeContext())
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            ' Nothing is drawn or cached for a missing canvas or theme, or for bounds of 1 pixel
            ' or less. Hit testing then keeps using the previous frame's geometry.
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Kept for HitIndex and HitOverflow, which scale their tolerance by it.
            _lastRenderDpi = dpi
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            DrawGroupSurface(canvas, ctx, bounds, dpi)
            ' Insets are 6 horizontally and 4 vertically, in logical units scaled by DPI. At DPI
            ' 1.5 that is 9 px and 6 px.
            Dim contentRect As New SKRect(bounds.Left + (6.0F * dpi), bounds.Top + (4.0F * dpi), bounds.Right - (6.0F * dpi), bounds.Bottom - (4.0F * dpi))
            DrawAvatars(canvas, ctx, contentRect, dpi)
        End Sub

        Private Sub DrawGroupSurface(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single)
            ' Half the height as corner radius gives a pill shape. It is at least 1 so tiny bounds
            ' still draw.
            Dim radius As Single = Math.Max(1.0F, bounds.Height / 2.0F)
            Using fillPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                fillPaint.Color = ResolveSurfaceColor(ctx).WithAlpha(If(Enabled, CByte(30), CByte(88)))
                canvas.DrawRoundRect(bounds, radius, radius, fillPaint)
            End Using
        End Sub

        Private Sub DrawAvatars(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, content As SKRect, dpi As Single)
            ' The direction is read every frame. Storing it lets arrow keys match what the user
            ' last saw.
            Dim rightToLeft As Boolean = ResolveRightToLeft()
            _lastRenderedRtl = rightToLeft
            Dim plan As DRAVOLIOAvatarGroupLayoutPlan = DRAVOLIOAvatarGroupLayoutPolicy.BuildLayoutPlan(content, _avatars.Count, _maxVisible, dpi, rightToLeft)
            ' Guards against a plan that reports more visible avatars than the list holds.
            Dim visibleCount As Integer = Math.Min(plan.VisibleAvatarCount, _avatars.Count)
            ' The top-layer avatar is pressed first, then hovered, then keyboard-selected. It is
            ' skipped in the loop and drawn after the chip, so it paints over everything else in
            ' the group.
            Dim topLayerIndex As Integer = ResolveActiveTopLayerIndex(visibleCount)
            For i As Integer = 0 To visibleCount - 1
                If i = topLayerIndex Then Continue For
                DrawAvatarItem(canvas, ctx, plan.AvatarRects(i), dpi, i)
            Next
            If plan.HasOverflow Then
                DrawExtraCount(canvas, ctx, plan.OverflowRect, plan.HiddenAvatarCount, dpi, _hoverOverflow OrElse IsKeyboardOverflowActive(), _pressedOverflow)
            Else
                ' No chip in this frame, so a keyboard cursor left on the chip falls back to
                ' avatar navigation.
                _keyboardOverflowActive = False
            End If
            If topLayerIndex >= 0 Then DrawAvatarItem(canvas, ctx, plan.AvatarRects(topLayerIndex), dpi, topLayerIndex)
            ' Cached only after drawing, so hit testing and keyboard slots match this frame.
            _lastAvatarRects = plan.AvatarRects
            _lastOverflowRect = If(plan.HasOverflow, plan.OverflowRect, SKRect.Empty)
            _lastVisibleAvatarCount = visibleCount
        End Sub

        Private Sub DrawAvatarItem(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single, index As Integer)
            If index < 0 OrElse index >= _avatars.Count Then Return
            Dim avatar As DRAVOLIOAvatar = _avatars(index)
            ' The keyboard selection is highlighted only while the group has keyboard focus. It
            ' shares the hover highlight argument.
            Dim keyboardSelectionActive As Boolean = HasKeyboardFocus AndAlso index = _selectedIndex
            avatar.RenderAvatarGlyph(canvas, ctx, bounds, False, index = _hoverIndex OrElse keyboardSelectionActive, index = _pressedIndex)
        End Sub

        Private Function ResolveActiveTopLayerIndex(visibleCount As Integer) As Integer
            Dim keyboardSelectionIndex As Integer = If(HasKeyboardFocus, _selectedIndex, -1)
            Return DRAVOLIOAvatarGroupLayoutPolicy.ResolvePreferredPointerTopLayerIndex(_hoverIndex, _pressedIndex, keyboardSelectionIndex, visibleCount)
        End Function

        Private Sub DrawExtraCount(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, count As Integer, dpi As Single, hovered As Boolean, pressed As Boolean)
            Dim chipRect As SKRect = PixelSnap.SnapRect(bounds, dpi)
            Dim radius As Single = Math.Max(1.0F, Math.Min(chipRect.Width, chipRect.Height) / 2.0F)
            Dim alpha As Byte = &H60
            ' Pressed wins over hovered. When disabled, a fixed alpha of 88 replaces all three
            ' states.
            If pressed Then
                alpha = CByte(Math.Min(255, &HA0))
            ElseIf hovered Then
                alpha = CByte(Math.Min(255, &H86))
            End If
            Using fillPaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                fillPaint.Color = ResolveAccentColor(ctx).WithAlpha(If(Enabled, alpha, CByte(88)))
                canvas.DrawOval(chipRect, fillPaint)
            End Using
            ' The outline is 1.5 logical units wide and never thinner than 1 pixel.
            Using strokePaint As New SKPaint With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.5F * dpi)}
                strokePaint.Color = ResolveSurfaceColor(ctx).WithAlpha(CByte(&H80))
                canvas.DrawOval(chipRect, strokePaint)
            End Using
            ' The label comes from ResolveOverflowText, so 3 hidden avatars read "+3".
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        DRAVOLIOAvatarGroupLayoutPolicy.ResolveOverflowText(count),
                                                        chipRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.CaptionMedium,
                                                        ResolveTextColor(ctx).WithAlpha(If(Enabled, CByte(235), CByte(88))),
                                                        TypographyTextPrimitives.TextAlign.Center,
                                                        False,
                                                        Nothing,
                                                        0.6F,
                                                        CByte(18),
                                                        CByte(0),
                                                        0.75F,
                                                        Nothing,
                                                        Nothing)
        End Sub

        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim index As Integer = HitIndex(ptPx)
            Dim overflow As Boolean = HitOverflow(ptPx)
            ' Repaints only when the hover target changes. While over the chip the avatar hover
            ' index is forced to -1, so an avatar and the chip are never hovered together.
            If index <> _hoverIndex OrElse overflow <> _hoverOverflow Then
                _hoverIndex = If(overflow, -1, index)
                _hoverOverflow = overflow
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button is handled. Other buttons return False.
            If button <> CInt(MouseButtons.Left) Then Return False
            If HitOverflow(ptPx) Then
                _pressedIndex = -1
                _hoverIndex = -1
                _pressedOverflow = True
                _hoverOverflow = True
                ' Pressing the chip also puts the keyboard cursor on it, so a later Enter toggles
                ' the popover.
                _keyboardOverflowActive = True
                InvalidateVisual()
                Return True
            End If
            Dim index As Integer = HitIndex(ptPx)
            _pressedIndex = index
            _hoverIndex = index
            _keyboardOverflowActive = False
            _pressedOverflow = False
            _hoverOverflow = False
            InvalidateVisual()
            ' The press is reported handled only when it landed on an avatar. Presses on empty
            ' space return False.
            Return index >= 0
        End Function

        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            ' The press state is copied and cleared before acting, so any handler that runs below
            ' sees no press in progress.
            Dim pressedOverflow As Boolean = _pressedOverflow
            Dim pressedIndex As Integer = _pressedIndex
            _pressedIndex = -1
            _pressedOverflow = False
            Dim overflow As Boolean = HitOverflow(ptPx)
            If pressedOverflow Then
                _hoverOverflow = overflow
                ' The popover toggles only if the release is still over the chip. Releasing
                ' elsewhere just cancels the press.
                If overflow Then ToggleOverflowPopover(ctx)
                InvalidateVisual()
                Return True
            End If

            Dim index As Integer = HitIndex(ptPx)
            ' A click needs the release on the same avatar as the press. HitIndex allows 6 logical
            ' units of slack around each rectangle, so small drift still counts.
            If pressedIndex >= 0 AndAlso pressedIndex = index AndAlso pressedIndex < _avatars.Count Then
                InvokeAvatarAtIndex(pressedIndex)
                InvalidateVisual()
                Return True
            End If

            InvalidateVisual()
            ' Reported handled whenever the press or the release involved an avatar, even if no
            ' click resulted.
            Return pressedIndex >= 0 OrElse index >= 0
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            ' Skips the repaint when no hover or press state is set.
            If _hoverIndex = -1 AndAlso _pressedIndex = -1 AndAlso Not _hoverOverflow AndAlso Not _pressedOverflow Then Return
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ResetPointerState()
            ' Losing host focus also drops the keyboard cursor from the chip.
            _keyboardOverflowActive = False
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            Select Case keyCode
                Case Keys.Left
                    ' In right-to-left the row is mirrored, so Left moves to the next index and
                    ' Right to the previous one.
                    MoveKeyboardFocus(If(_lastRenderedRtl, 1, -1))
                Case Keys.Right
                    MoveKeyboardFocus(If(_lastRenderedRtl, -1, 1))
                Case Keys.Home
                    MoveKeyboardFocusToStart()
                Case Keys.End
                    MoveKeyboardFocusToEnd()
                Case Keys.Enter, Keys.Space
                    ' On the chip, Enter or Space toggles the popup. On a selected avatar it
                    ' raises AvatarClicked without changing the selection. With no selection
                    ' nothing happens, but the key is still consumed.
                    If _keyboardOverflowActive Then
                        ToggleOverflowPopover(ctx)
                    ElseIf _selectedIndex >= 0 Then
                        RaiseAvatarClickedSafe()
                    End If
                Case Keys.Escape
                    ' Escape is consumed even when no popup is open.
                    CloseOverflowSafe()
                Case Else
                    ' Any other key is reported unhandled.
                    Return False
            End Select
            Return True
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        Private Function HitIndex(ptPx As SKPoint) As Integer
            ' Passing the pressed index lets a dragged pointer stay on the avatar it pressed.
            ' Otherwise later rectangles are checked first.
            Return DRAVOLIOAvatarGroupLayoutPolicy.ResolveHitIndex(_lastAvatarRects, ptPx, _pressedIndex, _lastRenderDpi)
        End Function

        Private Function HitOverflow(ptPx As SKPoint) As Boolean
            Return DRAVOLIOAvatarOverflowPopoverPolicy.ContainsOverflowVisualPoint(_lastOverflowRect, ptPx, _lastRenderDpi)
        End Function

        Private Sub MoveKeyboardFocus(delta As Integer)
            If _avatars.Count <= 0 Then Return
            Dim visibleCount As Integer = ResolveVisibleKeyboardAvatarCount()
            Dim hasOverflow As Boolean = HasVisibleOverflowChip()
            ' Slots are the visible avatars followed by the chip. With 7 avatars and 5 visible,
            ' slots 0–4 are avatars and slot 5 is the chip.
            Dim slotCount As Integer = visibleCount + If(hasOverflow, 1, 0)
            If slotCount <= 0 Then Return
            Dim targetSlot As Integer = ResolveCurrentKeyboardSlot(visibleCount, hasOverflow) + delta
            ' Navigation wraps. Left from slot 0 goes to the last slot, and Right from the last
            ' slot goes to slot 0.
            If targetSlot < 0 Then targetSlot = slotCount - 1
            If targetSlot >= slotCount Then targetSlot = 0
            ApplyKeyboardSlot(targetSlot, visibleCount, hasOverflow)
        End Sub

        Private Sub MoveKeyboardFocusToStart()
            If _avatars.Count <= 0 Then Return
            _keyboardOverflowActive = False
            ' Home always selects index 0 and leaves the chip. The event is raised only if the
            ' index changes.
            SetSelectedIndexInternal(0, True)
        End Sub

        Private Sub MoveKeyboardFocusToEnd()
            If _avatars.Count <= 0 Then Return
            Dim visibleCount As Integer = ResolveVisibleKeyboardAvatarCount()
            ' End goes to the chip when there is one and leaves the selection unchanged. Otherwise
            ' it selects the last visible avatar.
            If HasVisibleOverflowChip() Then
                _keyboardOverflowActive = True
                InvalidateVisual()
                Return
            End If

            _keyboardOverflowActive = False
            SetSelectedIndexInternal(Math.Max(0, visibleCount - 1), True)
        End Sub

        Private Function ResolveVisibleKeyboardAvatarCount() As Integer
            ' Uses the last rendered count, capped by the current list size. Before any frame
            ' showed an avatar it falls back to min(MaxVisible, count), for example min(5, 3) = 3.
            If _lastVisibleAvatarCount > 0 Then Return Math.Min(_lastVisibleAvatarCount, _avatars.Count)
            Return Math.Min(DRAVOLIOAvatarGroupLayoutPolicy.NormalizeMaxVisible(_maxVisible), _avatars.Count)
        End Function

        Private Function HasVisibleOverflowChip() As Boolean
            ' A chip exists exactly when more avatars exist than are shown.
            Return _avatars.Count > ResolveVisibleKeyboardAvatarCount()
        End Function

        Private Function ResolveCurrentKeyboardSlot(visibleCount As Integer, hasOverflow As Boolean) As Integer
            ' The chip wins while the cursor is on it. A visible selection is next, and a hidden
            ' or absent selection maps to the chip when there is one.
            If hasOverflow AndAlso _keyboardOverflowActive Then Return visibleCount
            If _selectedIndex >= 0 AndAlso _selectedIndex < visibleCount Then Return _selectedIndex
            If hasOverflow Then Return visibleCount
            ' With no selection and no chip this resolves to slot 0, so the first Right press
            ' lands on slot 1.
            Return Math.Max(0, Math.Min(_selectedIndex, Math.Max(0, visibleCount - 1)))
        End Function

        Private Sub ApplyKeyboardSlot(slot As Integer, visibleCount As Integer, hasOverflow As Boolean)
            ' A slot past the visible avatars puts the cursor on the chip and keeps the selection.
            ' Any other slot is clamped into 0..visibleCount-1 and selected.
            If hasOverflow AndAlso slot >= visibleCount Then
                _keyboardOverflowActive = True
                InvalidateVisual()
                Return
            End If
            _keyboardOverflowActive = False
            SetSelectedIndexInternal(Math.Max(0, Math.Min(slot, Math.Max(0, visibleCount - 1))), True)
        End Sub

        Private Function IsKeyboardOverflowActive() As Boolean
            ' The chip shows keyboard highlight only while focused and while the chip still
            ' exists.
            Return HasKeyboardFocus AndAlso _keyboardOverflowActive AndAlso HasVisibleOverflowChip()
        End Function

        Private Sub InvokeAvatarAtIndex(index As Integer)
            If index < 0 OrElse index >= _avatars.Count Then Return
            ' The selection is set before AvatarClicked is raised, so handlers read the clicked
            ' avatar from SelectedIndex.
            _keyboardOverflowActive = False
            SetSelectedIndexInternal(index, True)
            RaiseAvatarClickedSafe()
        End Sub

        Private Sub ToggleOverflowPopover(ctx As DRAVOLIOThemeContext)
            ' IsOverflowOpen asks the runtime, so a popup closed elsewhere counts as closed even
            ' while a handle is still held.
            If IsOverflowOpen() Then
                CloseOverflowSafe()
                Return
            End If
            OpenOverflowPopover(ctx)
        End Sub

        Private Sub OpenOverflowPopover(ctx As DRAVOLIOThemeContext)
            ' The popup silently does not open when there is no theme, no avatars, no float
            ' runtime or host, a chip from the last frame of 1 pixel or less, or no items.
            If ctx Is Nothing OrElse _avatars.Count <= 0 Then Return
            Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
            If runtime Is Nothing OrElse Host Is Nothing OrElse _lastOverflowRect.Width <= 1.0F OrElse _lastOverflowRect.Height <= 1.0F Then Return
            Dim items As List(Of DRAVOLIOAvatarOverflowItem) = DRAVOLIOAvatarOverflowPopoverPolicy.CreateOverflowItems(_avatars, _lastVisibleAvatarCount)
            If items.Count <= 0 Then Return

            ' Any earlier popup is closed before the new request is built.
            CloseOverflowSafe()
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Passing ResolveSurfaceSizePx as a delegate lets the policy read the surface size
            ' when it needs it.
            Dim popupBounds As SKRect = DRAVOLIOAvatarOverflowPopoverPolicy.ResolvePopupBoundsPx(_lastOverflowRect,
                                                                                           items.Count,
                                                                                           dpi,
                                                                                           AddressOf ResolveSurfaceSizePx)
            If popupBounds.Width <= 1.0F OrElse popupBounds.Height <= 1.0F Then Return

            ' The content calls back with an index that InvokeAvatarAtIndex treats as an index
            ' into _avatars.
            Dim content As New DRAVOLIOAvatarOverflowFloatContent(items, AddressOf InvokeAvatarFromOverflow)
            ' The request is anchored to the chip's cached rectangle, keyed per instance by
            ' BuildOverflowOwnerKey, and limited to the area from ResolveAvailableBoundsPx.
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.DropDownMenu",
                .OwnerKey = BuildOverflowOwnerKey(),
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .AnchorRectPx = _lastOverflowRect,
                .InitialBoundsPx = popupBounds,
                .AvailableBoundsPx = ResolveAvailableBoundsPx(popupBounds),
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
                .OnOpened = Sub(handle As DRAVOLIOFloatHandle)
                                ' A null handle from the callback does not overwrite one already
                                ' stored.
                                If handle IsNot Nothing Then _overflowHandle = handle
                            End Sub,
                .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                ' State is cleared whatever the close reason. The repaint is
                                ' skipped once the control is disposed.
                                _overflowHandle = Nothing
                                _overflowContent = Nothing
                                _pressedOverflow = False
                                If Not _disposedLocal Then InvalidateVisual()
                            End Sub
            }

            Try
                ' Content is stored before Show, and the handle returned by Show replaces any
                ' handle the OnOpened callback set.
                _overflowContent = content
                _overflowHandle = runtime.Show(request)
            Catch ex As Exception
                ' A failed Show leaves no popup state. The exception goes to SwallowInputBoundary
                ' and is not rethrown here.
                _overflowHandle = Nothing
                _overflowContent = Nothing
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatarGroup.OpenOverflowPopover", "OpenOverflowPopover", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb", 592)
            End Try
        End Sub

        Private Sub InvokeAvatarFromOverflow(index As Integer)
            ' Selection and AvatarClicked come first, then the popup closes.
            InvokeAvatarAtIndex(index)
            CloseOverflowSafe()
        End Sub

        Private Sub CloseOverflowSafe()
            ' Fields are cleared before Close, so a second call or an OnClosed callback finds
            ' nothing to close. Without a runtime the handle is dropped without a close call.
            Dim handle As DRAVOLIOFloatHandle = _overflowHandle
            _overflowHandle = Nothing
            _overflowContent = Nothing
            If handle Is Nothing Then Return
            Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
            If runtime Is Nothing Then Return
            Try
                runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatarGroup.CloseOverflow", "CloseOverflowSafe", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb", 613)
            End Try
        End Sub

        Private Function IsOverflowOpen() As Boolean
            Dim handle As DRAVOLIOFloatHandle = _overflowHandle
            If handle Is Nothing Then Return False
            Dim runtime As DRAVOLIOFloatRuntime = ResolveFloatRuntime()
            If runtime Is Nothing Then Return False
            Try
                ' Any failure in the query counts as closed.
                Return runtime.IsOpen(handle)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOAvatarGroup.IsOverflowOpen", "IsOverflowOpen", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb", 625)
                Return False
            End Try
        End Function

        Private Function ResolveFloatRuntime() As DRAVOLIOFloatRuntime
            ' Unbound services mean no float runtime, which keeps the popover from opening.
            Return If(_runtimeServices Is Nothing, Nothing, _runtimeServices.TryGetFloatRuntime())
        End Function

        Private Function ResolveSurfaceSizePx() As SKSizeI
            Return If(_runtimeServices Is Nothing, SKSizeI.Empty, _runtimeServices.TryGetSurfaceSizePx())
        End Function

        Private Function ResolveAvailableBoundsPx(fallbackBounds As SKRect) As SKRect
            Dim surfaceSize As SKSizeI = ResolveSurfaceSizePx()
            ' Uses the whole surface when its size is known. Otherwise it uses a rectangle from
            ' the origin to the farther right and bottom edges of the popup and the chip.
            If surfaceSize.Width > 0 AndAlso surfaceSize.Height > 0 Then Return New SKRect(0.0F, 0.0F, CSng(surfaceSize.Width), CSng(surfaceSize.Height))
            Return New SKRect(0.0F, 0.0F, Math.Max(fallbackBounds.Right, _lastOverflowRect.Right), Math.Max(fallbackBounds.Bottom, _lastOverflowRect.Bottom))
        End Function

        Private Function BuildOverflowOwnerKey() As String
            ' RuntimeHelpers.GetHashCode gives the identity hash regardless of any GetHashCode
            ' override, so each instance gets its own key.
            Return String.Format(CultureInfo.InvariantCulture, "DRAVOLIO.AvatarGroup.Overflow@{0}", RuntimeHelpers.GetHashCode(Me))
        End Function

        Private Sub SetSelectedIndexInternal(value As Integer, raiseChanged As Boolean)
            ' Indices outside the list become -1. With 3 avatars, setting 5 stores -1. An
            ' unchanged value raises no event and causes no repaint.
            Dim normalized As Integer = NormalizeIndex(value)
            If _selectedIndex = normalized Then Return
            _selectedIndex = normalized
            If raiseChanged Then
                RaiseSelectedIndexChangedSafe()
            End If
            InvalidateVisual()
        End Sub

        Private Function NormalizeIndex(value As Integer) As Integer
            Return DRAVOLIOAvatarGroupLayoutPolicy.NormalizeSelectionIndex(value, _avatars.Count)
        End Function

        Private Sub NormalizeSelectionAfterCollectionChange()
            ' Only pulls an index that is now too large down to the last item. An empty list
            ' forces -1.
            _selectedIndex = DRAVOLIOAvatarGroupLayoutPolicy.NormalizeSelectionAfterCollectionChange(_selectedIndex, _avatars.Count)
        End Sub

        Private Sub ResetPointerState()
            _hoverIndex = -1
            _pressedIndex = -1
            _hoverOverflow = False
            _pressedOverflow = False
        End Sub

        ''' <summary>
        ''' Exceptions from SelectedIndexChanged handlers are caught and handed to the silencer, so
        ''' they do not reach the caller.
        ''' </summary>
        Private Sub RaiseSelectedIndexChangedSafe()
            Try
                RaiseEvent SelectedIndexChanged(Me, EventArgs.Empty)
            Catch unhandledException As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(unhandledException, "DRAVOLIOAvatarGroup.SelectedIndexChanged", "RaiseSelectedIndexChangedSafe", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb", 680)
            End Try
        End Sub

        ''' <summary>
        ''' Same containment for AvatarClicked handlers.
        ''' </summary>
        Private Sub RaiseAvatarClickedSafe()
            Try
                RaiseEvent AvatarClicked(Me, EventArgs.Empty)
            Catch unhandledException As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(unhandledException, "DRAVOLIOAvatarGroup.AvatarClicked", "RaiseAvatarClickedSafe", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Feedback\Avatar\DRAVOLIOAvatarGroup.vb", 688)
            End Try
        End Sub

        Private Shared Function ResolveRightToLeft() As Boolean
            ' Read on every call, so each render picks up the current culture's direction.
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        Private Shared Function ResolveSurfaceColor(ctx As DRAVOLIOThemeContext) As SKColor
            ' Without a surface theme the surface falls back to white.
            Return If(ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing, ctx.SurfaceTheme.SurfaceMid, New SKColor(CByte(255), CByte(255), CByte(255)))
        End Function

        Private Shared Function ResolveTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            Return If(ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing, ctx.TextColorTheme.PrimaryText, Color.Text.Primary)
        End Function

        Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            ' Accent order is brand primary, then semantic Info, then DodgerBlue.
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            Return If(ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing, ctx.SemanticTheme.Info, SKColors.DodgerBlue)
        End Function

        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            ' The popup closes only when the control becomes disabled. Re-enabling does not reopen
            ' it.
            If Not Enabled Then CloseOverflowSafe()
        End Sub

        Protected Overrides Sub OnVisibleChanged()
            MyBase.OnVisibleChanged()
            ' The popup closes only when the control becomes hidden.
            If Not Visible Then CloseOverflowSafe()
        End Sub

        Protected Overrides Sub OnDetached()
            ' The popup is closed before the base detach handling runs.
            CloseOverflowSafe()
            MyBase.OnDetached()
        End Sub

        Friend Function CreateAvatarGroupReadinessManifest() As DRAVOLIOAvatarGroupReadinessManifest
            ' A new manifest is built on every call.
            Return DRAVOLIOAvatarGroupReadinessManifest.CreateCurrent()
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' A second Dispose returns at once. The popup is closed only when disposing managed
            ' state.
            If _disposedLocal Then Return
            _disposedLocal = True
            If disposing Then CloseOverflowSafe()
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
