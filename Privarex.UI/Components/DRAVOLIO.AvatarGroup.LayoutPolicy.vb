' Lays out a row of overlapping avatars with an optional "+N" overflow chip, and keeps selection,
' keyboard and hit-test indices within the number of avatars. BuildLayoutPlan turns content
' bounds, dpi and direction into a DRAVOLIOAvatarGroupLayoutPlan, and that plan's rect count, not
' the requested maximum, decides how many avatars count as hidden. Hit testing uses the identity
' policy's circle test and lets a pressed or keyboard-active avatar win over overlapping
' neighbours. The overflow popover policy then builds items for avatars from the visible count
' onward, sizes a popup of up to six rows and keeps its scroll offset in range.
' DRAVOLIOAvatarOverflowItem keeps a normalized snapshot of each hidden avatar along with its
' original index.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports SkiaSharp
Imports Privarex.UI.General

Namespace Components
Friend NotInheritable Class DRAVOLIOAvatarGroupLayoutPolicy

    Friend Const MaxVisibleUpperBound As Integer = 12

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Clamps the maximum to the range 1 to 12, so zero or negative requests still show one avatar.
    ''' </summary>
    Friend Shared Function NormalizeMaxVisible(value As Integer) As Integer
        Return Math.Max(1, Math.Min(MaxVisibleUpperBound, value))
    End Function

    ''' <summary>
    ''' Gives at most the normalized maximum and never a negative count. For example, 20 avatars
    ''' with a maximum of 50 gives 12.
    ''' </summary>
    Friend Shared Function ResolveVisibleAvatarCount(avatarCount As Integer, maxVisible As Integer) As Integer
        Return Math.Max(0, Math.Min(Math.Max(0, avatarCount), NormalizeMaxVisible(maxVisible)))
    End Function

    Friend Shared Function ResolveHiddenAvatarCount(avatarCount As Integer, visibleAvatarCount As Integer) As Integer
        Return Math.Max(0, Math.Max(0, avatarCount) - Math.Max(0, visibleAvatarCount))
    End Function

    ''' <summary>
    ''' Works in unscaled units: 12 of padding, plus 44 for the first avatar, plus 32 (44 minus the
    ''' 12 overlap) for each further avatar, plus 32 for the chip. For example, 5 avatars with a
    ''' maximum of 3 give 12+44+64+32 = 152. The result is clamped to the range 132 to 260, so one
    ''' avatar (56) reports 132.
    ''' </summary>
    Friend Shared Function MeasureDesiredWidth(avatarCount As Integer, maxVisible As Integer) As Single
        Dim visibleCount As Integer = ResolveVisibleAvatarCount(avatarCount, maxVisible)
        Dim hiddenCount As Integer = ResolveHiddenAvatarCount(avatarCount, visibleCount)
        Dim itemSize As Single = 44.0F
        Dim overlap As Single = 12.0F
        Dim desired As Single = 12.0F
        If visibleCount > 0 Then
            desired += itemSize + Math.Max(0, visibleCount - 1) * (itemSize - overlap)
        End If
        If hiddenCount > 0 Then
            desired += itemSize - overlap
        End If

        Return Math.Max(132.0F, Math.Min(260.0F, desired))
    End Function

    Friend Shared Function BuildLayoutPlan(content As SKRect, avatarCount As Integer, maxVisible As Integer, dpi As Single, isRtl As Boolean) As DRAVOLIOAvatarGroupLayoutPlan
        Dim resolvedDpi As Single = PixelSnap.SafeDpi(dpi)
        Dim rects As New List(Of SKRect)
        ' A degenerate area or an empty list returns a plan with no rects and no chip, but all
        ' avatars still counted as hidden.
        If content.Width <= 1.0F OrElse content.Height <= 1.0F OrElse avatarCount <= 0 Then
            Return New DRAVOLIOAvatarGroupLayoutPlan(rects.ToArray(), SKRect.Empty, False, 0, Math.Max(0, avatarCount), 0.0F, isRtl)
        End If

        ' The item is 44 dpi-scaled pixels, shrunk to the content height when that is smaller.
        ' Each next item starts one step later, so neighbours overlap by 12 scaled pixels.
        Dim itemSize As Single = ResolveItemSizePx(content, resolvedDpi)
        Dim [step] As Single = ResolveStepSizePx(itemSize, resolvedDpi)
        Dim visibleCount As Integer = ResolveVisibleAvatarCount(avatarCount, maxVisible)
        ' LTR starts at the left edge and moves right; RTL starts one item in from the right edge
        ' and moves left, so index 0 is always nearest the leading edge.
        Dim x As Single = If(isRtl, content.Right - itemSize, content.Left)
        Dim y As Single = content.MidY - (itemSize / 2.0F)
        For i As Integer = 0 To visibleCount - 1
            ' Placement stops as soon as the next item would cross the far edge, so a narrow area
            ' can hold fewer than visibleCount rects.
            If Not CanDrawItem(content, x, itemSize, isRtl) Then Exit For
            rects.Add(PixelSnap.SnapRect(New SKRect(x, y, x + itemSize, y + itemSize), resolvedDpi))
            x = If(isRtl, x - [step], x + [step])
        Next

        ' Hidden avatars are counted from the rects actually placed. For example, content 180 wide
        ' and 44 high at dpi 1, with 6 avatars and a maximum of 3, places x = 0, 32 and 64, then
        ' hides 3 and puts the chip at 96 to 140.
        Dim hiddenCount As Integer = ResolveHiddenAvatarCount(avatarCount, rects.Count)
        Dim overflowRect As SKRect = SKRect.Empty
        Dim hasOverflow As Boolean = False
        ' The chip takes the next slot only when it fits as well. When it does not, HasOverflow
        ' stays False even though the hidden count is above zero.
        If hiddenCount > 0 AndAlso CanDrawItem(content, x, itemSize, isRtl) Then
            overflowRect = PixelSnap.SnapRect(New SKRect(x, y, x + itemSize, y + itemSize), resolvedDpi)
            hasOverflow = True
        End If

        Return New DRAVOLIOAvatarGroupLayoutPlan(rects.ToArray(), overflowRect, hasOverflow, rects.Count, hiddenCount, itemSize, isRtl)
    End Function

    ''' <summary>
    ''' -1 means no selection. Anything past the end clamps to the last index instead of wrapping.
    ''' </summary>
    Friend Shared Function NormalizeSelectionIndex(value As Integer, avatarCount As Integer) As Integer
        If avatarCount <= 0 Then Return -1
        If value < 0 Then Return -1
        If value >= avatarCount Then Return avatarCount - 1
        Return value
    End Function

    ''' <summary>
    ''' Keeps a selection valid after avatars are added or removed: a selection beyond the new end
    ''' moves to the last avatar, and an empty collection clears it.
    ''' </summary>
    Friend Shared Function NormalizeSelectionAfterCollectionChange(currentIndex As Integer, avatarCount As Integer) As Integer
        If avatarCount <= 0 Then Return -1
        If currentIndex < 0 Then Return -1
        If currentIndex >= avatarCount Then Return avatarCount - 1
        Return currentIndex
    End Function

    ''' <summary>
    ''' With no current selection, forward movement starts from -1 and backward from avatarCount. So
    ''' from nothing, +1 selects 0 and -1 selects the last avatar. For example, with 5 avatars, -1
    ''' gives 4.
    ''' </summary>
    Friend Shared Function ResolveKeyboardSelectionIndex(currentIndex As Integer, delta As Integer, avatarCount As Integer) As Integer
        If avatarCount <= 0 Then Return -1
        Dim baseIndex As Integer = If(currentIndex < 0, If(delta >= 0, -1, avatarCount), currentIndex)
        Return NormalizeSelectionIndex(baseIndex + delta, avatarCount)
    End Function

    ''' <summary>
    ''' A pressed index wins over the keyboard-active one. Either is used only when it names a
    ''' visible avatar; otherwise there is no preferred top layer (-1).
    ''' </summary>
    Friend Shared Function ResolvePreferredPointerTopLayerIndex(hoverIndex As Integer, pressedIndex As Integer, keyboardActiveIndex As Integer, visibleAvatarCount As Integer) As Integer
        If visibleAvatarCount <= 0 Then Return -1
        If pressedIndex >= 0 AndAlso pressedIndex < visibleAvatarCount Then Return pressedIndex
        If keyboardActiveIndex >= 0 AndAlso keyboardActiveIndex < visibleAvatarCount Then Return keyboardActiveIndex
        Return -1
    End Function

    ''' <summary>
    ''' The preferred index is tested first, so a pressed or focused avatar captures points in the
    ''' areas it shares with its neighbours.
    ''' </summary>
    Friend Shared Function ResolveHitIndex(rects As SKRect(), ptPx As SKPoint, Optional preferredTopLayerIndex As Integer = -1, Optional dpi As Single = 1.0F) As Integer
        If rects Is Nothing Then Return -1
        If preferredTopLayerIndex >= 0 AndAlso preferredTopLayerIndex < rects.Length AndAlso DRAVOLIOAvatarIdentityPolicy.ContainsAvatarVisualPoint(rects(preferredTopLayerIndex), ptPx, dpi) Then
            Return preferredTopLayerIndex
        End If

        ' The rest are scanned from last to first, so where two circles overlap, the higher index
        ' wins. The preferred index is skipped because it was already tested.
        For i As Integer = rects.Length - 1 To 0 Step -1
            If i <> preferredTopLayerIndex AndAlso DRAVOLIOAvatarIdentityPolicy.ContainsAvatarVisualPoint(rects(i), ptPx, dpi) Then Return i
        Next
        Return -1
    End Function

    Friend Shared Function ResolveOverflowText(count As Integer) As String
        ' Uses the invariant culture, so the count always uses plain ASCII digits. Negative counts
        ' show as "+0".
        Return "+" & Math.Max(0, count).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' These policy queries return fixed answers. Some of them forward to the identity or popover
    ''' policy so the group reports the same value they do.
    ''' </summary>
    Friend Shared Function HasOverflowCounterPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasRtlOrderingPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasDisplayFirstSelectionPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasPointerTopLayerPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasHoverTopLayerSuppressedPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasCircularVisualHitTestingPolicy() As Boolean
        Return DRAVOLIOAvatarIdentityPolicy.HasCircularVisualHitTestingPolicy()
    End Function

    Friend Shared Function HasActionableOverflowPopoverPolicy() As Boolean
        Return DRAVOLIOAvatarOverflowPopoverPolicy.HasActionableOverflowPopoverPolicy()
    End Function

    Friend Shared Function HasNoProfileEditorRoute() As Boolean
        Return DRAVOLIOAvatarOverflowPopoverPolicy.HasNoProfileEditorRoute()
    End Function

    Friend Shared Function HasNoPeopleDirectoryRoute() As Boolean
        Return True
    End Function

    Private Shared Function ResolveItemSizePx(content As SKRect, dpi As Single) As Single
        ' The height has a floor of 1 pixel, so a very flat area still gives an item of positive
        ' size.
        Return Math.Min(44.0F * PixelSnap.SafeDpi(dpi), Math.Max(1.0F, content.Height))
    End Function

    Private Shared Function ResolveStepSizePx(itemSizePx As Single, dpi As Single) As Single
        ' The floor of 1 pixel guarantees x moves on every pass, even when a shrunk item is
        ' smaller than the overlap. For example, at dpi 1.5 with a tall area, the item is 66 and
        ' the step is 48.
        Return Math.Max(1.0F, itemSizePx - (12.0F * PixelSnap.SafeDpi(dpi)))
    End Function

    ''' <summary>
    ''' RTL checks the left edge and LTR the right edge. The 0.5-pixel allowance stops rounding
    ''' error from dropping an item that fits exactly.
    ''' </summary>
    Private Shared Function CanDrawItem(content As SKRect, x As Single, itemSize As Single, isRtl As Boolean) As Boolean
        If isRtl Then Return x >= content.Left - 0.5F
        Return x + itemSize <= content.Right + 0.5F
    End Function

End Class

''' <summary>
''' An immutable result of BuildLayoutPlan. Its constructor turns a null rect array into an empty
''' one and negative counts and sizes into zero, so readers need no checks.
''' </summary>
Friend NotInheritable Class DRAVOLIOAvatarGroupLayoutPlan

    Private ReadOnly _AvatarRects As SKRect()
    Private ReadOnly _OverflowRect As SKRect
    Private ReadOnly _HasOverflow As Boolean
    Private ReadOnly _VisibleAvatarCount As Integer
    Private ReadOnly _HiddenAvatarCount As Integer
    Private ReadOnly _ItemSizePx As Single
    Private ReadOnly _IsRtl As Boolean

    Friend Sub New(avatarRects As SKRect(), overflowRect As SKRect, hasOverflow As Boolean, visibleAvatarCount As Integer, hiddenAvatarCount As Integer, itemSizePx As Single, isRtl As Boolean)
        _AvatarRects = If(avatarRects, Array.Empty(Of SKRect)())
        _OverflowRect = overflowRect
        _HasOverflow = hasOverflow
        _VisibleAvatarCount = Math.Max(0, visibleAvatarCount)
        _HiddenAvatarCount = Math.Max(0, hiddenAvatarCount)
        _ItemSizePx = Math.Max(0.0F, itemSizePx)
        _IsRtl = isRtl
    End Sub

    Friend ReadOnly Property AvatarRects As SKRect()
        Get
            Return _AvatarRects
        End Get
    End Property

    Friend ReadOnly Property OverflowRect As SKRect
        Get
            Return _OverflowRect
        End Get
    End Property

    Friend ReadOnly Property HasOverflow As Boolean
        Get
            Return _HasOverflow
        End Get
    End Property

    Friend ReadOnly Property VisibleAvatarCount As Integer
        Get
            Return _VisibleAvatarCount
        End Get
    End Property

    Friend ReadOnly Property HiddenAvatarCount As Integer
        Get
            Return _HiddenAvatarCount
        End Get
    End Property

    Friend ReadOnly Property ItemSizePx As Single
        Get
            Return _ItemSizePx
        End Get
    End Property

    Friend ReadOnly Property IsRtl As Boolean
        Get
            Return _IsRtl
        End Get
    End Property

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return True
    End Function

End Class

Friend NotInheritable Class DRAVOLIOAvatarOverflowPopoverPolicy

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The hidden avatars start right after the visible ones. The start index is clamped into the
    ''' range 0 to avatarCount, so a stale visible count larger than the list gives no items rather
    ''' than a bad index.
    ''' </summary>
    Friend Shared Function NormalizeHiddenStartIndex(visibleAvatarCount As Integer, avatarCount As Integer) As Integer
        Dim normalizedCount As Integer = Math.Max(0, avatarCount)
        If normalizedCount <= 0 Then Return 0
        Return Math.Max(0, Math.Min(visibleAvatarCount, normalizedCount))
    End Function

    ''' <summary>
    ''' Null entries are skipped, but each item keeps its index in the full list, so choosing an
    ''' item can refer back to the right avatar.
    ''' </summary>
    Friend Shared Function CreateOverflowItems(avatars As System.Collections.Generic.IReadOnlyList(Of DRAVOLIOAvatar), visibleAvatarCount As Integer) As List(Of DRAVOLIOAvatarOverflowItem)
        Dim items As New List(Of DRAVOLIOAvatarOverflowItem)
        If avatars Is Nothing Then Return items

        Dim start As Integer = NormalizeHiddenStartIndex(visibleAvatarCount, avatars.Count)
        For i As Integer = start To avatars.Count - 1
            Dim avatar As DRAVOLIOAvatar = avatars(i)
            If avatar Is Nothing Then Continue For
            items.Add(DRAVOLIOAvatarOverflowItem.FromAvatar(i, avatar))
        Next

        Return items
    End Function

    ''' <summary>
    ''' The popup is 248 scaled pixels wide. Its height is 46 plus 42 for each visible row. For
    ''' example, 10 items at dpi 1 show 6 rows, so the height is 46+252 = 298.
    ''' </summary>
    Friend Shared Function MeasurePopupSizePx(itemCount As Integer, dpi As Single) As SKSize
        dpi = PixelSnap.SafeDpi(dpi)
        Dim visibleRows As Integer = ResolveVisibleRows(Math.Max(0, itemCount))
        Dim width As Single = 248.0F * dpi
        Dim height As Single = (46.0F + (Math.Max(1, visibleRows) * 42.0F)) * dpi
        Return New SKSize(Math.Max(1.0F, width), Math.Max(1.0F, height))
    End Function

    Friend Shared Function ResolvePopupBoundsPx(anchorPx As SKRect, itemCount As Integer, dpi As Single, surfaceSizeProvider As Func(Of SKSizeI)) As SKRect
        dpi = PixelSnap.SafeDpi(dpi)
        Dim popupSize As SKSize = MeasurePopupSizePx(itemCount, dpi)
        ' The position comes from the drop-down positioning policy, which gets the anchor, the
        ' size, dpi, a spacing value of 8 scaled pixels and the surface size provider.
        Return ListPopup.DropDownPositionPolicy.Calculate(anchorPx, popupSize, dpi, 8.0F * dpi, surfaceSizeProvider)
    End Function

    ''' <summary>
    ''' Even zero items reserve one row, so the popup never has zero height. More than six items
    ''' scroll.
    ''' </summary>
    Friend Shared Function ResolveVisibleRows(itemCount As Integer) As Integer
        If itemCount <= 0 Then Return 1
        Return Math.Max(1, Math.Min(itemCount, 6))
    End Function

    ''' <summary>
    ''' The largest offset leaves a full page of rows visible. For example, 10 items give 10 − 6 =
    ''' 4, and 6 or fewer give 0.
    ''' </summary>
    Friend Shared Function ResolveMaxScrollOffset(itemCount As Integer) As Integer
        Return Math.Max(0, itemCount - ResolveVisibleRows(itemCount))
    End Function

    Friend Shared Function NormalizeScrollOffset(value As Integer, itemCount As Integer) As Integer
        Dim maxOffset As Integer = ResolveMaxScrollOffset(itemCount)
        If value < 0 Then Return 0
        If value > maxOffset Then Return maxOffset
        Return value
    End Function

    ''' <summary>
    ''' The chip uses the same circular hit test as an avatar, so its corners miss too.
    ''' </summary>
    Friend Shared Function ContainsOverflowVisualPoint(overflowRectPx As SKRect, ptPx As SKPoint, dpi As Single) As Boolean
        Return DRAVOLIOAvatarIdentityPolicy.ContainsAvatarVisualPoint(overflowRectPx, ptPx, dpi)
    End Function

    Friend Shared Function HasActionableOverflowPopoverPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoProfileEditorRoute() As Boolean
        Return True
    End Function

End Class

''' <summary>
''' An immutable snapshot of one hidden avatar, normalized the same way as the avatar's own fields.
''' </summary>
Friend NotInheritable Class DRAVOLIOAvatarOverflowItem

    Private ReadOnly _SourceIndex As Integer
    Private ReadOnly _DisplayName As String
    Private ReadOnly _Initials As String
    Private ReadOnly _AccentColor As SKColor
    Private ReadOnly _PresenceText As String
    Private ReadOnly _ShowPresence As Boolean

    Friend Sub New(sourceIndex As Integer, displayName As String, initials As String, accentColor As SKColor, presenceText As String, showPresence As Boolean)
        ' A negative index is stored as 0.
        _SourceIndex = Math.Max(0, sourceIndex)
        _DisplayName = DRAVOLIOAvatarIdentityPolicy.NormalizeDisplayName(displayName)
        ' Initials are worked out from the display name just stored, which is why _DisplayName
        ' must be set on the line before.
        _Initials = DRAVOLIOAvatarIdentityPolicy.ResolveInitials(Me.DisplayName, initials)
        _AccentColor = accentColor
        _PresenceText = DRAVOLIOAvatarIdentityPolicy.NormalizePresence(presenceText)
        _ShowPresence = showPresence
    End Sub

    Friend ReadOnly Property SourceIndex As Integer
        Get
            Return _SourceIndex
        End Get
    End Property

    Friend ReadOnly Property DisplayName As String
        Get
            Return _DisplayName
        End Get
    End Property

    Friend ReadOnly Property Initials As String
        Get
            Return _Initials
        End Get
    End Property

    Friend ReadOnly Property AccentColor As SKColor
        Get
            Return _AccentColor
        End Get
    End Property

    Friend ReadOnly Property PresenceText As String
        Get
            Return _PresenceText
        End Get
    End Property

    Friend ReadOnly Property ShowPresence As Boolean
        Get
            Return _ShowPresence
        End Get
    End Property

    Friend Shared Function FromAvatar(sourceIndex As Integer, avatar As DRAVOLIOAvatar) As DRAVOLIOAvatarOverflowItem
        ' A null avatar still gives a placeholder item with "?" initials and no presence dot, so
        ' callers always get an object back.
        If avatar Is Nothing Then Return New DRAVOLIOAvatarOverflowItem(sourceIndex, String.Empty, "?", New SKColor(54, 104, 224), String.Empty, False)
        Return New DRAVOLIOAvatarOverflowItem(sourceIndex, avatar.DisplayName, avatar.Initials, avatar.AccentColor, avatar.PresenceText, avatar.ShowPresence)
    End Function

End Class
End Namespace
