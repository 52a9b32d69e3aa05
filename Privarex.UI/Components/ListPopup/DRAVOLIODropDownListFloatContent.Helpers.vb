' Helpers shared by the input, motion and rendering partials. They clamp indices, reveal the
' selected row, configure the virtualization coordinator and resolve hits through it, create the
' theme context and scroll adapter, convert coordinates, and compute scrollbar hit geometry. The
' layout rectangles read here (_rowsHost, _itemsArea, _scrollTrack) are filled only during
' rendering, so hit tests and scroll requests depend on a prior render. Failures from the context
' provider, the scroll factory and session invalidation are reported to diagnostics fallbacks
' instead of propagating.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.Performance
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.Scroll
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime

Namespace Components.ListPopup
    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        ''' <summary>
        ''' Clamps an index into the list, with -1 meaning no selection. With 5 items, -3 gives -1,
        ''' 7 gives 4 and 2 stays 2; an empty list gives -1 for any input.
        ''' </summary>
        Private Function NormalizeSelectedIndex(ByVal index As Integer) As Integer
            Dim count As Integer = ItemCount()
            If count <= 0 Then Return -1
            If index < 0 Then Return -1
            If index >= count Then Return count - 1
            Return index
        End Function

        Private Sub EnsureSelectedRowVisible(ByVal rowH As Single)
            If _scroll Is Nothing Then Return
            ' The selection is checked against the current count because the item list is held by
            ' reference and can shrink after the selection was set.
            If _selectedIndex < 0 OrElse _selectedIndex >= ItemCount() Then Return

            ' Reconfigures first so the coordinator's item count and row height match the list
            ' before it computes the target offset.
            EnsureLinearVirtualizationConfigured(ItemCount(), Math.Max(1.0F, rowH))
            ' Uses the rows host height as the viewport, or one row height before the host has
            ' been laid out; both values are floored at 1 px. The Nearest alignment is requested,
            ' and the target offset is applied directly.
            Dim req = _virtualization.CreateScrollToIndexRequest(_selectedIndex,
                                                                 _scroll.Offset,
                                                                 If(_rowsHost.IsEmpty, Math.Max(1.0F, rowH), Math.Max(1.0F, _rowsHost.Height)),
                                                                 Virtualization.DRAVOLIOVirtualizationAlignment.Nearest)
            _scroll.ScrollToOffset(req.TargetOffsetPx)
        End Sub

        ''' <summary>
        ''' Negative counts become 0 and row heights below 1 px become 1 before they reach the
        ''' coordinator; rows are treated as vertical, with estimated heights that measured values
        ''' may override.
        ''' </summary>
        Private Sub EnsureLinearVirtualizationConfigured(ByVal itemCount As Integer, ByVal rowHeightPx As Single)
            _virtualization.Configure(Math.Max(0, itemCount),
                                      Math.Max(1.0F, rowHeightPx),
                                      2,
                  Virtualization.DRAVOLIOVirtualizationAxis.Vertical,
                  Virtualization.DRAVOLIOVirtualizationExtentStrategy.EstimatedWithMeasuredOverrides)
        End Sub

        ''' <summary>
        ''' Maps a local Y to an item index from the items area bounds and the current scroll offset
        ''' (0 when there is no adapter); returns -1 when the items area has not been laid out.
        ''' Callers still range-check the result.
        ''' </summary>
        Private Function ResolveVirtualizedHitIndex(ByVal localPt As SKPoint) As Integer
            If _itemsArea.IsEmpty Then Return -1
            Return _virtualization.ResolveIndexAtPointY(localPt.Y,
                                                        _itemsArea.Top,
                                                        _itemsArea.Bottom,
                                                        If(_scroll Is Nothing, 0.0F, _scroll.Offset))
        End Function

        ''' <summary>
        ''' Bumps the revision only when the count changes, so replacing the items with the same
        ''' number of entries leaves it unchanged. At Integer.MaxValue it wraps to 1 instead of
        ''' incrementing.
        ''' </summary>
        Private Sub RefreshItemCollectionRevision(ByVal totalItems As Integer)
            Dim safeCount = Math.Max(0, totalItems)
            If safeCount <> _knownItemCount Then
                _knownItemCount = safeCount
                If _itemCollectionRevision = Integer.MaxValue Then
                    _itemCollectionRevision = 1
                Else
                    _itemCollectionRevision += 1
                End If
            End If
        End Sub

        Private Function ItemCount() As Integer
            If _items IsNot Nothing Then Return _items.Count
            Return 0
        End Function

        ''' <summary>
        ''' The provider's result wins; a null result or a thrown exception falls back to the
        ''' constructor context, which the constructor requires to be non-null.
        ''' </summary>
        Private Function ResolveContext() As DRAVOLIOThemeContext
            If _contextProvider IsNot Nothing Then
                Try
                    Dim resolved = _contextProvider.Invoke()
                    If resolved IsNot Nothing Then Return resolved
                Catch ex As Exception
                    Virtualization.DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowRecoverable(ex, Virtualization.DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownContextProviderFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.ResolveContext")
                End Try
            End If
            Return _fallbackCtx
        End Function

        ''' <summary>
        ''' Returns Nothing for a null context or a factory failure and clears _scrollCtx in the
        ''' latter case. EnsureScrollForContext then retries creation on later renders.
        ''' </summary>
        Private Function CreateScroll(ByVal ctx As DRAVOLIOThemeContext) As SkiaScrollAdapter
            If ctx Is Nothing Then Return Nothing
            Try
                _scrollCtx = ctx
                Return ScrollFactory.Create(ctx, AddressOf RequestInvalidate, 10.0F, 36.0F, AddressOf PostDropDownScrollRepeatToUiThread)
            Catch ex As Exception
                Virtualization.DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowInputBoundary(ex, Virtualization.DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownScrollFactoryFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.CreateScroll")
                _scrollCtx = Nothing
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Scroll repeat ticks are posted through the session. The method returns False when
        ''' disposed or detached, so no repeat is scheduled without a host.
        ''' </summary>
        Private Function PostDropDownScrollRepeatToUiThread(ByVal action As Action) As Boolean
            If action Is Nothing OrElse _disposed Then Return False
            Dim session = _session
            If session Is Nothing Then Return False
            Return session.PostToUiThread(action, "DRAVOLIODropDownListFloatContent.ScrollRepeatClock")
        End Function

        ''' <summary>
        ''' Reuses an existing adapter and pushes the new theme to it; it creates an adapter only
        ''' when none exists, for example after construction failed.
        ''' </summary>
        Private Sub EnsureScrollForContext(ByVal ctx As DRAVOLIOThemeContext)
            If ctx Is Nothing Then Return
            If _scroll IsNot Nothing Then
                _scroll.UpdateThemeContext(ctx)
                _scrollCtx = ctx
            Else
                _scroll = CreateScroll(ctx)
            End If
        End Sub

        ''' <summary>
        ''' Null items, out-of-range indices and null entries all read as an empty string, so the
        ''' row renderer can pass any index.
        ''' </summary>
        Private Function GetItemTextSafe(ByVal index As Integer) As String
            If _items Is Nothing Then Return ""
            If index < 0 OrElse index >= _items.Count Then Return ""
            Return If(_items(index), "")
        End Function

        ''' <summary>
        ''' Subtracts the bounds from the last render. With bounds left 100 and top 50, host point
        ''' (130, 70) becomes local (30, 20).
        ''' </summary>
        Private Function ToLocalPoint(ByVal ptPx As SKPoint) As SKPoint
            Return New SKPoint(ptPx.X - _lastBounds.Left, ptPx.Y - _lastBounds.Top)
        End Function

        ''' <summary>
        ''' Widens the track on both sides by 4 times the safe DPI value, with a minimum of 1 px,
        ''' and leaves its height unchanged. With DPI 1.5 an 8 px track grows by 6 px per side to 20
        ''' px.
        ''' </summary>
        Private Function GetScrollbarHitRect() As SKRect
            If _scrollTrack.IsEmpty Then Return SKRect.Empty
            Dim hit = _scrollTrack
            Dim inflateX = Math.Max(1.0F, 4.0F * PixelSnap.SafeDpi(_metrics.Dpi))
            hit.Inflate(inflateX, 0.0F)
            Return PixelSnap.SnapRectHalf(hit)
        End Function

        ''' <summary>
        ''' Uses the scrollbar track as the scroll host when layout reserved one, otherwise the rows
        ''' host.
        ''' </summary>
        Private Function ResolveScrollHostRect() As SKRect
            If Not _scrollTrack.IsEmpty Then Return _scrollTrack
            Return _rowsHost
        End Function

        ''' <summary>
        ''' Clamps X inside the track with a 0.5 px margin, so a press or drag beside the track
        ''' still reads as being on it. For a track from 100 to 108, X 90 becomes 100.5 and X 120
        ''' becomes 107.5; tracks 1 px wide or narrower use their midline.
        ''' </summary>
        Private Function ProjectScrollbarInputPoint(ByVal localPt As SKPoint) As SKPoint
            If _scrollTrack.IsEmpty Then Return localPt
            If _scrollTrack.Width <= 1.0F Then Return New SKPoint(_scrollTrack.MidX, localPt.Y)

            Dim safeLeft = _scrollTrack.Left + 0.5F
            Dim safeRight = _scrollTrack.Right - 0.5F
            If safeRight < safeLeft Then Return New SKPoint(_scrollTrack.MidX, localPt.Y)

            Dim projectedX = localPt.X
            If projectedX < safeLeft Then
                projectedX = safeLeft
            ElseIf projectedX > safeRight Then
                projectedX = safeRight
            End If

            Return New SKPoint(projectedX, localPt.Y)
        End Function

        ''' <summary>
        ''' Does nothing once disposed or detached; invalidation failures are reported instead of
        ''' thrown back into motion or scroll callbacks.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _disposed Then Return
            Dim session = _session
            If session IsNot Nothing Then
                Try
                    session.RequestInvalidate()
                Catch ex As Exception
                    Virtualization.DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowInputBoundary(ex, Virtualization.DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownInvalidateFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.RequestInvalidate")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Used when the list is empty, so stale rectangles and a stale plan from an earlier render
        ''' cannot produce hits.
        ''' </summary>
        Private Sub ClearRuntimeRects()
            _rowsHost = SKRect.Empty
            _itemsArea = SKRect.Empty
            _scrollTrack = SKRect.Empty
            _lastVirtualizationPlan = Nothing
        End Sub

    End Class
End Namespace
