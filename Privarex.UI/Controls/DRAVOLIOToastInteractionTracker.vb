Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Controls

    ''' <summary>
    ''' Hit testing against the last arranged toast layouts, and the hover and press state of each
    ''' toast's buttons. A hovered toast pauses its lifetime.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastInteractionTracker

        ''' <summary>
        ''' Keyed by toast id. It is replaced as a whole by UpdateLayouts, pruned by
        ''' SyncAgainstItems and cleared by Reset. HitAt keeps the last matching entry it
        ''' enumerates, so the order of entries decides which of two overlapping toasts is hit.
        ''' </summary>
        Private _layouts As New Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)()
        ''' <summary>
        ''' The hit recorded by BeginPress. It stays until EndPress, SyncAgainstItems or Reset
        ''' clears it, and Empty means no press is in progress.
        ''' </summary>
        Private _pressed As DRAVOLIOToastHitInfo = DRAVOLIOToastHitInfo.Empty

        ''' <summary>
        ''' Stores the caller's dictionary itself rather than a copy, so later changes to it show up
        ''' in hit tests, and the stale-id pruning below removes entries from it. Nothing becomes a
        ''' new empty dictionary.
        ''' </summary>
        Friend Sub UpdateLayouts(items As IList(Of DRAVOLIOToastItem), layouts As Dictionary(Of Integer, DRAVOLIOToastLayoutInfo))
            _layouts = If(layouts, New Dictionary(Of Integer, DRAVOLIOToastLayoutInfo)())
            SyncAgainstItems(items)
        End Sub

        ''' <summary>
        ''' True when the point lies inside the panel rectangle of any stored layout that has a
        ''' positive size.
        ''' </summary>
        Friend Function HitTest(ptPx As SKPoint) As Boolean
            Return Not HitAt(ptPx).IsEmpty
        End Function

        ''' <summary>
        ''' True when any hover flag changed.
        ''' </summary>
        Friend Function UpdateHover(items As IList(Of DRAVOLIOToastItem), ptPx As SKPoint) As Boolean
            If items Is Nothing Then Return False
            ' One hit test drives all four flags of every item. Example: a point on the undo
            ' button of toast 3 sets IsHovered and IsUndoHovered on item 3, clears its action and
            ' close flags, and clears all four flags on every other item.
            Dim hit = HitAt(ptPx)
            Dim changed = False
            For Each item In items
                If item Is Nothing Then Continue For
                Dim onItem = Not hit.IsEmpty AndAlso hit.ToastId = item.Id
                ' Or evaluates both sides, so every flag is still updated after changed has become
                ' True.
                changed = SetFlag(item.IsHovered, onItem, Sub(v) item.IsHovered = v) Or changed
                changed = SetFlag(item.IsActionHovered, onItem AndAlso hit.Part = DRAVOLIOToastHitPart.ActionButton, Sub(v) item.IsActionHovered = v) Or changed
                changed = SetFlag(item.IsUndoHovered, onItem AndAlso hit.Part = DRAVOLIOToastHitPart.UndoButton, Sub(v) item.IsUndoHovered = v) Or changed
                changed = SetFlag(item.IsCloseHovered, onItem AndAlso hit.Part = DRAVOLIOToastHitPart.CloseButton, Sub(v) item.IsCloseHovered = v) Or changed
            Next
            Return changed
        End Function

        ''' <summary>
        ''' Starts a press on the toast under the point; False when the point is on no toast.
        ''' </summary>
        Friend Function BeginPress(items As IList(Of DRAVOLIOToastItem), ptPx As SKPoint) As Boolean
            Dim hit = HitAt(ptPx)
            If hit.IsEmpty Then Return False
            ' The press is recorded even when no item in the list has this id; EndPress will still
            ' report it.
            _pressed = hit
            Dim item = FindItem(items, hit.ToastId)
            If item IsNot Nothing Then
                ' At most one of the three pressed flags ends up True. A press on the body sets
                ' all three to False.
                item.IsActionPressed = hit.Part = DRAVOLIOToastHitPart.ActionButton
                item.IsUndoPressed = hit.Part = DRAVOLIOToastHitPart.UndoButton
                item.IsClosePressed = hit.Part = DRAVOLIOToastHitPart.CloseButton
            End If
            Return True
        End Function

        ''' <summary>
        ''' Ends the current press and reports where it started and where it ended; False when no
        ''' press was in progress.
        ''' </summary>
        Friend Function EndPress(items As IList(Of DRAVOLIOToastItem),
                                 ptPx As SKPoint,
                                 ByRef pressedHit As DRAVOLIOToastHitInfo,
                                 ByRef releasedHit As DRAVOLIOToastHitInfo) As Boolean
            ' Copied out before ClearPressed resets the field.
            pressedHit = _pressed
            releasedHit = DRAVOLIOToastHitInfo.Empty
            ' Clears the pressed flags on every item, even when no press was in progress.
            ClearPressed(items)
            If pressedHit.IsEmpty Then Return False
            ' Tested against the current layouts, so it can name a different toast or part than
            ' pressedHit, or be Empty when the point is on no toast.
            releasedHit = HitAt(ptPx)
            Return True
        End Function

        ''' <summary>
        ''' Forgets layouts and a press that belong to toasts no longer in the list.
        ''' </summary>
        Friend Sub SyncAgainstItems(items As IList(Of DRAVOLIOToastItem))
            If items Is Nothing Then
                _layouts.Clear()
                _pressed = DRAVOLIOToastHitInfo.Empty
                Return
            End If
            ' Stale ids are collected first because removing entries while enumerating the
            ' dictionary's Keys would throw.
            Dim stale As New List(Of Integer)()
            For Each id In _layouts.Keys
                If FindItem(items, id) Is Nothing Then stale.Add(id)
            Next
            For Each id In stale
                _layouts.Remove(id)
            Next
            ' A press on a toast that has left the list is dropped, so a later EndPress returns
            ' False for it.
            If Not _pressed.IsEmpty AndAlso FindItem(items, _pressed.ToastId) Is Nothing Then
                _pressed = DRAVOLIOToastHitInfo.Empty
            End If
        End Sub

        ''' <summary>
        ''' Unlike SyncAgainstItems, also clears every hover and press flag on the items, and all
        ''' layouts, not only stale ones.
        ''' </summary>
        Friend Sub Reset(items As IList(Of DRAVOLIOToastItem))
            _pressed = DRAVOLIOToastHitInfo.Empty
            _layouts.Clear()
            If items Is Nothing Then Return
            For Each item In items
                If item IsNot Nothing Then item.ClearInteraction()
            Next
        End Sub

        ''' <summary>
        ''' Buttons win over the body; among overlapping toasts the last arranged one wins.
        ''' </summary>
        Private Function HitAt(ptPx As SKPoint) As DRAVOLIOToastHitInfo
            ' Every layout is checked, and each match overwrites result, so the last matching
            ' entry enumerated is returned.
            Dim result = DRAVOLIOToastHitInfo.Empty
            For Each pair In _layouts
                Dim layout = pair.Value
                If Not Contains(layout.PanelRectPx, ptPx) Then Continue For
                Dim part = DRAVOLIOToastHitPart.Body
                ' Close is tested before undo and action, so where button rectangles overlap,
                ' close wins, then undo.
                If Contains(layout.CloseRectPx, ptPx) Then
                    part = DRAVOLIOToastHitPart.CloseButton
                ElseIf Contains(layout.UndoRectPx, ptPx) Then
                    part = DRAVOLIOToastHitPart.UndoButton
                ElseIf Contains(layout.ActionRectPx, ptPx) Then
                    part = DRAVOLIOToastHitPart.ActionButton
                End If
                result = New DRAVOLIOToastHitInfo(pair.Key, part)
            Next
            Return result
        End Function

        Private Sub ClearPressed(items As IList(Of DRAVOLIOToastItem))
            _pressed = DRAVOLIOToastHitInfo.Empty
            If items Is Nothing Then Return
            For Each item In items
                If item Is Nothing Then Continue For
                item.IsActionPressed = False
                item.IsUndoPressed = False
                item.IsClosePressed = False
            Next
        End Sub

        Private Shared Function Contains(rect As SKRect, ptPx As SKPoint) As Boolean
            ' A rectangle with zero or negative width or height never matches, so an unused button
            ' rectangle of zero size can never be hit.
            Return rect.Width > 0.0F AndAlso rect.Height > 0.0F AndAlso rect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Linear search that returns the first item with the id and skips Nothing entries.
        ''' </summary>
        Private Shared Function FindItem(items As IList(Of DRAVOLIOToastItem), toastId As Integer) As DRAVOLIOToastItem
            If items Is Nothing Then Return Nothing
            For Each item In items
                If item IsNot Nothing AndAlso item.Id = toastId Then Return item
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes through the delegate only when the value differs, and returns whether it wrote.
        ''' </summary>
        Private Shared Function SetFlag(current As Boolean, value As Boolean, assign As Action(Of Boolean)) As Boolean
            If current = value Then Return False
            assign(value)
            Return True
        End Function

    End Class

End Namespace
