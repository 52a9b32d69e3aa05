' Places a drop-down popup next to an anchor inside a host surface, lays out its rows and
' scrollbar, and tracks the one popup float currently shown. DropDownPositionPolicy.Calculate
' cleans up the size and gap, gets the host size from a provider (scaling it when it looks like
' DIPs) or else builds a fallback box, then puts the popup below or above the anchor and clamps
' and snaps it. ListPopupLayout.Build turns a surface size and dpi into nested card, inner, rows,
' items and scroll-track rectangles; hit-testing and row rectangles read that Metrics together
' with a scroll row clamped to MaxScroll. EstimatePreferredHeightPx repeats Build's inset
' arithmetic so a height can be chosen before any surface exists. DropDownService records the
' owner, key, content and handle of the float it showed; ShowOwned closes the previous float
' first, and CloseIfOwnedBy closes only for the same owner reference.
Option Strict Off

Imports System.Runtime.CompilerServices
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Values

Namespace Components.ListPopup
    Friend NotInheritable Class DropDownPositionPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns popup bounds in the host's pixel space, and the anchor must be in that same
        ''' space; width and height are at least 1 and the gap is at least 0 before any placement
        ''' happens.
        ''' </summary>
        Friend Shared Function Calculate(anchor As SKRect,
                                         overlaySize As SKSize,
                                         dpi As Single,
                                         gapPx As Single,
                                         surfaceSizeProvider As Func(Of SKSizeI)) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)

            ' Math.Max passes NaN through, so a NaN, infinite or sub-pixel size is forced to 1
            ' here rather than relying on later Max calls.
            If Single.IsNaN(overlaySize.Width) OrElse
               Single.IsInfinity(overlaySize.Width) OrElse
               overlaySize.Width < 1.0F Then
                overlaySize.Width = 1.0F
            End If

            If Single.IsNaN(overlaySize.Height) OrElse
               Single.IsInfinity(overlaySize.Height) OrElse
               overlaySize.Height < 1.0F Then
                overlaySize.Height = 1.0F
            End If

            ' A negative gap would put the popup's top inside the anchor, so it becomes 0; a
            ' non-finite gap also becomes 0.
            If Single.IsNaN(gapPx) OrElse
               Single.IsInfinity(gapPx) OrElse
               gapPx < 0.0F Then
                gapPx = 0.0F
            End If

            Dim hostBounds As SKRect
            ' A host size of 0 means there is no usable host, and the fallback box is chosen
            ' further down.
            Dim hostW As Integer = 0
            Dim hostH As Integer = 0

            If surfaceSizeProvider IsNot Nothing Then
                Try
                    Dim dimensions As SKSizeI = surfaceSizeProvider.Invoke()
                    hostW = dimensions.Width
                    hostH = dimensions.Height

                    If hostW > 0 AndAlso hostH > 0 Then
                        ' If the reported surface is smaller than the anchor's far corner,
                        ' the provider is taken to report DIPs and is scaled to pixels. For
                        ' example, 800x600 at dpi 1.5 with anchor.Right 1000 gives 800 < 1000, so
                        ' the host becomes 1200x900.
                        If hostW < CInt(Math.Floor(anchor.Right)) OrElse
                           hostH < CInt(Math.Floor(anchor.Bottom)) Then
                            hostW = CInt(hostW * dpi)
                            hostH = CInt(hostH * dpi)
                        End If

                        ' After any scaling, a host under 64 px in either direction counts as
                        ' unusable and drops to the fallback box.
                        If hostW < 64 OrElse hostH < 64 Then
                            hostW = 0
                            hostH = 0
                        End If
                    End If
                Catch ex As Exception
                    ' A throwing provider is logged through the silencer and treated as giving no
                    ' size, so placement still succeeds with the fallback box.
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DropDownPositionPolicy) & ".SurfaceSizeProvider")
                    hostW = 0
                    hostH = 0
                End Try
            End If

            If hostW > 0 AndAlso hostH > 0 Then
                hostBounds = New SKRect(0.0F, 0.0F, CSng(hostW), CSng(hostH))
            Else
                ' The fallback box is just big enough to hold the popup below the anchor, which
                ' leaves availableBelow equal to gapPx; for an anchor with a non-negative bottom,
                ' the popup therefore opens below. Example: anchor (100,40,300,70), popup 200x150
                ' and gap 4 give a host of 508x228 and a popup at (100,74,300,224).
                hostBounds = New SKRect(0.0F,
                                        0.0F,
                                        anchor.Right + overlaySize.Width + (gapPx * 2.0F),
                                        anchor.Bottom + overlaySize.Height + (gapPx * 2.0F))
            End If

            Return PixelSnap.SnapRectHalf(
                CalculatePopupBounds(anchor, overlaySize, hostBounds, gapPx)
            )
        End Function

        ''' <summary>
        ''' Fits the popup inside hostBounds: the size is capped to the host, the left edge starts
        ''' at the anchor's left and is pushed back inside, the side above or below is chosen by the
        ''' room available, and the result is then clamped vertically.
        ''' </summary>
        Private Shared Function CalculatePopupBounds(anchor As SKRect,
                                                     popupSize As SKSize,
                                                     hostBounds As SKRect,
                                                     gapPx As Single) As SKRect
            Dim width As Single = Math.Max(1.0F, popupSize.Width)
            Dim height As Single = Math.Max(1.0F, popupSize.Height)

            Dim availableWidth As Single = Math.Max(1.0F, hostBounds.Width)
            Dim availableHeight As Single = Math.Max(1.0F, hostBounds.Height)

            ' Capping the size to the host first means the left and right clamps below, and the
            ' top and bottom clamps, can both hold at once.
            If width > availableWidth Then
                width = availableWidth
            End If

            If height > availableHeight Then
                height = availableHeight
            End If

            Dim left As Single = anchor.Left
            If left < hostBounds.Left Then
                left = hostBounds.Left
            End If

            ' The right-edge clamp runs after the left one and wins any conflict. Example: host
            ' width 800, anchor.Left 700 and width 200 give left 600.
            If left + width > hostBounds.Right Then
                left = hostBounds.Right - width
            End If

            ' These are the top edges for the two candidate placements: just below the anchor, or
            ' ending just above it.
            Dim bottomTop As Single = anchor.Bottom + gapPx
            Dim topTop As Single = anchor.Top - gapPx - height

            Dim availableBelow As Single = hostBounds.Bottom - (bottomTop + height)
            Dim availableAbove As Single = topTop - hostBounds.Top

            Dim top As Single

            ' Below is used when it fits fully, or when it overflows no more than above does;
            ' above is used only when below overflows and above has more room. Example: host
            ' bottom 600, anchor 500..530, gap 4 and height 200 give availableBelow -134 and
            ' availableAbove 296, so top becomes 296.
            If availableBelow >= 0.0F OrElse availableBelow >= availableAbove Then
                top = bottomTop
            Else
                top = topTop
            End If

            ' Because height never exceeds the host height, these clamps keep the popup fully
            ' inside the host, even if it then covers the anchor.
            If top < hostBounds.Top Then
                top = hostBounds.Top
            End If

            If top + height > hostBounds.Bottom Then
                top = hostBounds.Bottom - height
            End If

            Return New SKRect(left,
                              top,
                              left + width,
                              top + height)
        End Function
    End Class
End Namespace

Namespace Components.ListPopup
    Friend NotInheritable Class ListPopupLayout
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A pixel-space layout produced by Build and read by ClampScrollRow, HitTestRow and
        ''' GetRowRect; the fields are meant to be used together as one Build result.
        ''' </summary>
        Friend Structure Metrics
            Friend Dpi As Single
            Friend TotalItems As Integer
            Friend VisibleRows As Integer
            ''' <summary>
            ''' The largest allowed first-visible row; it is 0 when every item fits.
            ''' </summary>
            Friend MaxScroll As Integer
            Friend OuterPad As Single
            Friend InnerPad As Single
            ''' <summary>
            ''' Build always sets this to 0, so GetRowRect adds no horizontal inset to rows built
            ''' from Build's output.
            ''' </summary>
            Friend ItemInset As Single
            Friend RowH As Single
            Friend Radius As Single
            ''' <summary>
            ''' Card is the whole surface, Inner is the card trimmed at top and bottom, RowsArea is
            ''' Inner trimmed for rows, and ItemsArea is RowsArea minus the scroll-track column.
            ''' </summary>
            Friend Card As SKRect
            Friend Inner As SKRect
            Friend RowsArea As SKRect
            Friend ItemsArea As SKRect
            Friend HasScroll As Boolean
            Friend ScrollTrack As SKRect
            ''' <summary>
            ''' The card height needed to show exactly VisibleRows rows with the same top and bottom
            ''' insets.
            ''' </summary>
            Friend PreferredHeight As Single
        End Structure

        ''' <summary>
        ''' Lays out a surface of surfaceW x surfaceH pixels; negative sizes and a negative item
        ''' count are treated as 0, and a missing contract throws.
        ''' </summary>
        Friend Shared Function Build(contract As DRAVOLIOResolvedComponentContract,
                                     surfaceW As Integer,
                                     surfaceH As Integer,
                                     dpi As Single,
                                     totalItems As Integer) As Metrics
            If contract Is Nothing Then
                Throw New ArgumentNullException(NameOf(contract))
            End If

            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            Dim layout As Metrics = Nothing
            layout.Dpi = dpi
            layout.TotalItems = Math.Max(0, totalItems)

            ' Both pads are 8 DIPs scaled to pixels; itemInset is at least 4 px (4.4 at dpi 1),
            ' and the two scroll gaps are at least 1 px.
            Dim padding As Single = 8.0F * dpi
            Dim innerPad As Single = 8.0F * dpi
            Dim rowH As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium) * dpi
            Dim itemInset As Single = Math.Max(4.0F, innerPad * 0.55F)
            Dim scrollGap As Single = Math.Max(1.0F, innerPad * 0.14F)
            Dim scrollCardGap As Single = Math.Max(1.0F, innerPad * 0.08F)

            layout.OuterPad = padding
            layout.InnerPad = innerPad
            layout.RowH = rowH
            ' The local itemInset is applied to RowsArea's edges below, while this field stays 0,
            ' so GetRowRect does not inset rows again.
            layout.ItemInset = 0.0F

            Dim canvasWidth As Single = Math.Max(0.0F, CSng(surfaceW))
            Dim canvasHeight As Single = Math.Max(0.0F, CSng(surfaceH))

            layout.Card = PixelSnap.SnapRectHalf(New SKRect(0.0F, 0.0F, canvasWidth, canvasHeight))

            ' The corner radius comes from the contract for the snapped card and then goes through
            ' SafeRadius.
            layout.Radius = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, layout.Card, dpi)
            layout.Radius = PixelSnap.SafeRadius(layout.Radius)

            ' Inner keeps the card's left and right edges; only top and bottom shrink, by 2 and
            ' 4.4 px at dpi 1.
            layout.Inner = layout.Card
            layout.Inner.Left = layout.Card.Left
            layout.Inner.Right = layout.Card.Right
            layout.Inner.Top += Math.Max(1.0F, padding * 0.25F)
            layout.Inner.Bottom -= Math.Max(1.0F, padding * 0.55F)

            layout.Inner = PixelSnap.SnapRectHalf(layout.Inner)

            layout.RowsArea = layout.Inner

            ' The shaft is 3 DIPs but never wider than innerPad, and it is reserved at the bottom
            ' of RowsArea.
            Dim scrollShaftWidth As Single = Math.Max(0.0F, 3.0F * dpi)
            scrollShaftWidth = Math.Min(scrollShaftWidth, innerPad)

            ' At dpi 1 the rows area moves in 6 px at the top, 7.4 at the bottom (4.4 plus the 3
            ' px shaft), 4.4 on the left and 2 on the right.
            layout.RowsArea.Top += Math.Max(6.0F, innerPad * 0.75F)
            layout.RowsArea.Bottom -= Math.Max(0.0F, innerPad * 0.55F + scrollShaftWidth)
            layout.RowsArea.Left += itemInset
            layout.RowsArea.Right -= Math.Max(2.0F, itemInset * 0.42F)

            Dim rowHeightDip As Single = Math.Max(1.0F, layout.RowH)
            ' Counts the whole rows that fit in RowsArea. Example: a 200 px area with 32 px rows
            ' gives 6.
            Dim visibleRows As Integer = CInt(
                Math.Floor(
                    Math.Max(0.0F, layout.RowsArea.Height) / rowHeightDip
                )
            )

            ' At least one row is kept even when the area is shorter than a row or has no height.
            visibleRows = Math.Max(1, visibleRows)

            ' Visible rows are capped at nine; EstimatePreferredHeightPx uses the same cap, so its
            ' estimate matches Build.
            Dim maxVisibleRows As Integer = 9

            If maxVisibleRows <= 0 Then
                maxVisibleRows = visibleRows
            End If

            visibleRows = Math.Min(visibleRows, maxVisibleRows)

            ' With no items the count stays at least 1, so PreferredHeight still reserves one row.
            If layout.TotalItems > 0 Then
                visibleRows = Math.Min(visibleRows, layout.TotalItems)
            End If

            layout.VisibleRows = visibleRows

            ' The insets are measured from the unsnapped rectangles, so PreferredHeight matches
            ' the formula in EstimatePreferredHeightPx.
            Dim rowsHeight As Single = layout.VisibleRows * rowHeightDip
            Dim topInset As Single = layout.RowsArea.Top - layout.Card.Top
            Dim bottomInset As Single = layout.Card.Bottom - layout.RowsArea.Bottom

            layout.PreferredHeight = rowsHeight + topInset + bottomInset

            ' Example: 20 items with 9 visible give MaxScroll 11 and a scrollbar.
            layout.MaxScroll = Math.Max(0, layout.TotalItems - layout.VisibleRows)
            layout.HasScroll = layout.MaxScroll > 0

            layout.ItemsArea = layout.RowsArea

            If layout.HasScroll Then
                ' The track is 10 DIPs wide, and its right edge sits 7 DIPs plus scrollGap inside
                ' RowsArea.Right; at dpi 1 that spans Right-18.12 to Right-8.12, over the full
                ' RowsArea height.
                Dim scrollWidth As Single = 10.0F * dpi
                Dim scrollInset As Single = 7.0F * dpi
                Dim scrollRight As Single = layout.RowsArea.Right - scrollInset - scrollGap
                Dim scrollLeft As Single = scrollRight - scrollWidth

                layout.ScrollTrack = New SKRect(scrollLeft, layout.RowsArea.Top, scrollRight, layout.RowsArea.Bottom)

                ' Items end scrollCardGap to the left of the track (1 px at dpi 1) but are never
                ' narrower than 10 px.
                layout.ItemsArea.Right = Math.Max(layout.ItemsArea.Left + 10.0F, scrollLeft - scrollCardGap)
            Else
                layout.ScrollTrack = SKRect.Empty
            End If

            ' Snapping happens last, so the track and items edges come from unsnapped geometry; an
            ' empty track is left as SKRect.Empty.
            layout.RowsArea = PixelSnap.SnapRectHalf(layout.RowsArea)
            layout.ItemsArea = PixelSnap.SnapRectHalf(layout.ItemsArea)

            If Not layout.ScrollTrack.IsEmpty Then
                layout.ScrollTrack = PixelSnap.SnapRectHalf(layout.ScrollTrack)
            End If

            Return layout
        End Function

        ''' <summary>
        ''' Estimates the popup height without a surface, using Build's 8-DIP pads, medium row
        ''' height, nine-row cap and inset formulas. The result is raised to 80 DIPs and then capped
        ''' at maxHeightPx, so the cap wins when the two conflict. Example at dpi 1 with 32 px rows
        ''' and 3 items: 96 + 8 + 11.8 = 115.8.
        ''' </summary>
        Friend Shared Function EstimatePreferredHeightPx(dpi As Single,
                                                         totalItems As Integer,
                                                         maxHeightPx As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)

            Dim maxHeight As Single = Math.Max(1.0F, maxHeightPx)
            Dim minHeight As Single = Math.Max(1.0F, 80.0F * dpi)
            Dim count As Integer = Math.Max(0, totalItems)

            ' With no items no row is reserved, unlike Build, and the minimum height (still
            ' capped) is returned.
            If count <= 0 Then
                Return Math.Min(maxHeight, minHeight)
            End If

            Dim visibleItemsCount As Integer = count

            ' To incorporate scrollbar for large amounts of items
            visibleItemsCount = Math.Min(visibleItemsCount, 9)
            visibleItemsCount = Math.Max(1, visibleItemsCount)

            Dim outerPad As Single = 8.0F * dpi
            Dim innerPad As Single = 8.0F * dpi
            Dim rowH As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium) * dpi

            Dim scrollShaftWidth As Single = Math.Max(0.0F, 3.0F * dpi)
            scrollShaftWidth = Math.Min(scrollShaftWidth, innerPad)

            Dim topInset As Single = Math.Max(1.0F, outerPad * 0.25F) + Math.Max(6.0F, innerPad * 0.75F)
            Dim bottomInset As Single = Math.Max(1.0F, outerPad * 0.55F) + Math.Max(0.0F, innerPad * 0.55F + scrollShaftWidth)

            Dim value As Single = (visibleItemsCount * Math.Max(1.0F, rowH)) + topInset + bottomInset

            value = Math.Max(minHeight, value)
            value = Math.Min(maxHeight, value)

            Return PixelSnap.SnapHalf(value)
        End Function

        ''' <summary>
        ''' Same estimate as the overload above, but pads, shaft and row height scale by metricDpi
        ''' instead of dpi, and the caller supplies the minimum height instead of 80 DIPs.
        ''' </summary>
        Friend Shared Function EstimatePreferredHeightPx(dpi As Single,
                                                         totalItems As Integer,
                                                         maxHeightPx As Single,
                                                         minHeightPx As Single,
                                                         metricDpi As Single) As Single
            dpi = PixelSnap.SafeDpi(dpi)

            Dim metricScale As Single = PixelSnap.SafeDpi(metricDpi)
            Dim maxHeight As Single = Math.Max(1.0F, maxHeightPx)
            Dim minHeight As Single = Math.Max(1.0F, minHeightPx)
            Dim count As Integer = Math.Max(0, totalItems)

            If count <= 0 Then
                Return Math.Min(maxHeight, minHeight)
            End If

            Dim visibleItemsCount As Integer = count

            visibleItemsCount = Math.Min(visibleItemsCount, 9)
            visibleItemsCount = Math.Max(1, visibleItemsCount)

            Dim outerPad As Single = 8.0F * metricScale
            Dim innerPad As Single = 8.0F * metricScale
            Dim rowH As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium) * metricScale

            Dim scrollShaftWidth As Single = Math.Max(0.0F, 3.0F * metricScale)
            scrollShaftWidth = Math.Min(scrollShaftWidth, innerPad)

            Dim topInset As Single = Math.Max(1.0F, outerPad * 0.25F) + Math.Max(6.0F, innerPad * 0.75F)
            Dim bottomInset As Single = Math.Max(1.0F, outerPad * 0.55F) + Math.Max(0.0F, innerPad * 0.55F + scrollShaftWidth)

            Dim value As Single = (visibleItemsCount * Math.Max(1.0F, rowH)) + topInset + bottomInset

            value = Math.Max(minHeight, value)
            value = Math.Min(maxHeight, value)

            Return PixelSnap.SnapHalf(value)
        End Function

        ''' <summary>
        ''' Keeps a scroll row within 0..MaxScroll, and returns 0 whenever the list cannot scroll.
        ''' </summary>
        Friend Shared Function ClampScrollRow(scrollRow As Integer,
                                              m As Metrics) As Integer
            If m.MaxScroll <= 0 Then Return 0
            If scrollRow < 0 Then Return 0
            If scrollRow > m.MaxScroll Then Return m.MaxScroll
            Return scrollRow
        End Function

        ''' <summary>
        ''' Maps a surface point to an absolute item index, or -1. Example: ItemsArea.Top 10, 32 px
        ''' rows, sy 80 and scroll row 5 give local row 2 and item 7, provided 7 is below
        ''' TotalItems.
        ''' </summary>
        Friend Shared Function HitTestRow(sx As Single,
                                          sy As Single,
                                          scrollRow As Integer,
                                          m As Metrics) As Integer
            If Not m.ItemsArea.Contains(sx, sy) Then
                Return -1
            End If

            Dim rowHeight As Single = Math.Max(1.0F, m.RowH)
            Dim localRow As Integer = CInt(Math.Floor((sy - m.ItemsArea.Top) / rowHeight))

            ' This rejects the leftover strip under the last whole visible row.
            If localRow < 0 OrElse localRow >= m.VisibleRows Then
                Return -1
            End If

            Dim totalRow As Integer = ClampScrollRow(scrollRow, m) + localRow

            ' On a short last page, points over empty rows map to no item.
            If totalRow < 0 OrElse totalRow >= m.TotalItems Then
                Return -1
            End If

            Return totalRow
        End Function

        ''' <summary>
        ''' localRow counts from the top of ItemsArea, so it is a visible position and not an item
        ''' index; out-of-range values are not checked and give rectangles outside the area.
        ''' </summary>
        Friend Shared Function GetRowRect(localRow As Integer,
                                          m As Metrics) As SKRect
            Dim rowHeight As Single = Math.Max(1.0F, m.RowH)
            Dim y As Single = m.ItemsArea.Top + (localRow * rowHeight)
            Dim r As New SKRect(m.ItemsArea.Left, y, m.ItemsArea.Right, y + rowHeight)

            r.Left += m.ItemInset
            r.Right -= m.ItemInset

            Return PixelSnap.SnapRectHalf(r)
        End Function
    End Class
End Namespace

Namespace Components.ListPopup
    Friend NotInheritable Class DropDownService
        ''' <summary>
        ''' These three delegates stand between the service and the float runtime; the second
        ''' constructor lets them be supplied directly.
        ''' </summary>
        Private ReadOnly _hasOwnedFloat As Func(Of DRAVOLIOFloatHandle, Boolean)
        Private ReadOnly _closeOwnedFloat As Func(Of DRAVOLIOFloatHandle, Boolean)
        Private ReadOnly _showFloat As Func(Of String, IMASFloatContent, SKRect, DRAVOLIOFloatHandle)

        ''' <summary>
        ''' Compared by reference in CloseIfOwnedBy.
        ''' </summary>
        Private _owner As Object = Nothing
        Private _ownerKey As String = String.Empty
        Private _content As IMASFloatContent = Nothing
        Private _handle As DRAVOLIOFloatHandle = Nothing
        ''' <summary>
        ''' Set while CloseAny calls the delegates, so a nested CloseAny returns at once.
        ''' </summary>
        Private _closing As Boolean = False

        ''' <summary>
        ''' Binds the delegates to a float runtime; a blank key falls back to the default drop-down
        ''' key.
        ''' </summary>
        Friend Sub New(runtime As DRAVOLIOFloatRuntime,
                       Optional floatKey As String = "DRAVOLIO.DropDownList")
            If runtime Is Nothing Then
                Throw New ArgumentNullException(NameOf(runtime))
            End If

            If String.IsNullOrWhiteSpace(floatKey) Then
                floatKey = "DRAVOLIO.DropDownList"
            End If

            ' Runtime failures are logged and reported as "not open" or "not closed" instead of
            ' being thrown.
            _hasOwnedFloat =
                Function(h As DRAVOLIOFloatHandle) As Boolean
                    If h Is Nothing Then Return False
                    Try
                        Return runtime.IsOpen(h)
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
                        Return False
                    End Try
                End Function

            _closeOwnedFloat =
                Function(h As DRAVOLIOFloatHandle) As Boolean
                    If h Is Nothing Then Return False
                    Try
                        Return runtime.Close(h, DRAVOLIOFloatCloseReason.Programmatic)
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
                        Return False
                    End Try
                End Function

            ' Each show requests an owner-scoped interactive popup with CloseSameOwnerThenShow,
            ' using boundsPx as both anchor and initial bounds; exceptions from Show are left to
            ' ShowOwned.
            _showFloat =
                Function(ownerKeyString As String,
                         content As IMASFloatContent,
                         boundsPx As SKRect) As DRAVOLIOFloatHandle

                    Dim request As New DRAVOLIOFloatRequest With {
                        .FloatKey = floatKey,
                        .Content = content,
                        .OwnerKey = ownerKeyString,
                        .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                        .RequestedScope = DRAVOLIOFloatScope.Owner,
                        .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                        .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                        .AnchorRectPx = boundsPx,
                        .InitialBoundsPx = boundsPx,
                        .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList()
                    }

                    Return runtime.Show(request)
                End Function
        End Sub

        ''' <summary>
        ''' Missing delegates become no-ops: nothing is ever open, closing does nothing, and show
        ''' returns Nothing.
        ''' </summary>
        Friend Sub New(hasOwnedFloat As Func(Of DRAVOLIOFloatHandle, Boolean),
                       closeOwnedFloat As Func(Of DRAVOLIOFloatHandle, Boolean),
                       showFloat As Func(Of String, IMASFloatContent, SKRect, DRAVOLIOFloatHandle))
            _hasOwnedFloat = If(hasOwnedFloat, Function(h) False)
            _closeOwnedFloat = If(closeOwnedFloat, Function(h) False)
            _showFloat = If(showFloat, Function(ownerKeyString, content, boundsPx) Nothing)
        End Sub

        Friend ReadOnly Property CurrentHandle As DRAVOLIOFloatHandle
            Get
                Return _handle
            End Get
        End Property

        Friend ReadOnly Property CurrentContent As IMASFloatContent
            Get
                Return _content
            End Get
        End Property

        ''' <summary>
        ''' State is cleared before any delegate runs, so it is already empty if a delegate throws
        ''' or re-enters; the float is closed only if it is still reported open.
        ''' </summary>
        Friend Sub CloseAny()
            If _closing Then Exit Sub
            Dim handle As DRAVOLIOFloatHandle = _handle
            _owner = Nothing
            _ownerKey = String.Empty
            _content = Nothing
            _handle = Nothing
            ' When no handle was recorded, clearing the state is all that is needed.
            If handle Is Nothing Then Exit Sub

            _closing = True
            Try
                Dim stillOpen As Boolean = False
                Try
                    stillOpen = _hasOwnedFloat.Invoke(handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(CloseAny))
                    stillOpen = False
                End Try

                ' A float that has already closed elsewhere is not closed a second time.
                If Not stillOpen Then Exit Sub

                Try
                    _closeOwnedFloat.Invoke(handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(CloseAny))
                End Try
            Finally
                _closing = False
            End Try
        End Sub

        ''' <summary>
        ''' Uses identity only: Nothing, or any other owner object, leaves the current float open.
        ''' </summary>
        Friend Sub CloseIfOwnedBy(ownerKey As Object)
            If ownerKey IsNot Nothing AndAlso
               _owner IsNot Nothing AndAlso
               ReferenceEquals(_owner, ownerKey) Then
                CloseAny()
            End If
        End Sub

        Friend Sub ShowOwned(ownerKey As Object,
                             content As IMASFloatContent,
                             boundsPx As SKRect)
            ' Degenerate bounds or missing content are ignored before CloseAny runs, so any
            ' current float stays open.
            If boundsPx.Width <= 1.0F OrElse
               boundsPx.Height <= 1.0F OrElse
               content Is Nothing Then
                Exit Sub
            End If

            ' Without an owner, the service itself is recorded, so CloseIfOwnedBy closes it only
            ' when given this service instance.
            If ownerKey Is Nothing Then
                ownerKey = Me
            End If

            ' The previous float is closed first, so at most one float is tracked at a time.
            CloseAny()

            Dim ownerKeyString As String = BuildOwnerKey(ownerKey)

            Try
                ' State is recorded only once show returns; a Nothing handle is stored as is, and
                ' CloseAny then has nothing to close.
                Dim handle As DRAVOLIOFloatHandle = _showFloat.Invoke(ownerKeyString, content, boundsPx)
                _owner = ownerKey
                _ownerKey = ownerKeyString
                _content = content
                _handle = handle
            Catch ex As Exception
                ' On failure the tracking is cleared and the exception is rethrown after logging,
                ' so callers still see the error.
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, NameOf(ShowOwned))
                _owner = Nothing
                _ownerKey = String.Empty
                _content = Nothing
                _handle = Nothing
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' A non-blank string owner is used verbatim; any other owner becomes
        ''' "TypeFullName@identityHash". That hash ignores overridden GetHashCode, so two distinct
        ''' objects that are equal by value still usually get different keys.
        ''' </summary>
        Private Shared Function BuildOwnerKey(ownerKey As Object) As String
            ' ShowOwned replaces a null owner with the service before calling this, so this branch
            ' is reached only by other callers.
            If ownerKey Is Nothing Then
                Return "DRAVOLIO.DropDownList.Owner.Null"
            End If

            Dim s As String = TryCast(ownerKey, String)
            If Not String.IsNullOrWhiteSpace(s) Then
                Return s
            End If

            Dim typeName As String = ownerKey.GetType().FullName
            If String.IsNullOrWhiteSpace(typeName) Then
                typeName = ownerKey.GetType().Name
            End If
            Dim h As Integer = RuntimeHelpers.GetHashCode(ownerKey)
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}@{1}", typeName, h)
        End Function
    End Class
End Namespace

Namespace Components.ListPopup
    ''' <summary>
    ''' A marker type implementing IMASArchitecturalComponent, with no members and a private
    ''' constructor, so only the class itself could create an instance.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODropDownListFloatContract
        Implements IMASArchitecturalComponent

        Private Sub New()
        End Sub
    End Class
End Namespace
