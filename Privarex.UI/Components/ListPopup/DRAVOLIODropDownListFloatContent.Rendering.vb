' Renders the popup each frame and performs the layout that input handling reads. RenderFloat
' stores the bounds, makes sure a scroll adapter exists for the context, builds metrics with the
' injected layout builder, and draws the shadow and frame surface in host coordinates. It then
' translates to popup-local space and clips to the rounded interior. Inside that clip it copies
' the layout rectangles into fields, feeds the virtualization coordinator and scroll adapter,
' applies pending reveals, and draws the rows, the scrollbar and the hover highlight in that
' order.
Imports Privarex.UI.Architecture
Imports Privarex.UI.General
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Virtualization
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime

Namespace Components.ListPopup
    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent

        ' --- Render orchestration ---
        Friend Sub RenderFloat(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal boundsPx As SKRect) Implements IMASFloatRenderableContent.RenderFloat
            If _disposed Then Return
            If canvas Is Nothing Then Return
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return

            ' A host-supplied context wins; otherwise the provider or the constructor fallback is
            ' used.
            Dim effectiveCtx = If(ctx, ResolveContext())
            If effectiveCtx Is Nothing Then Return

            Dim dpi = PixelSnap.SafeDpi(effectiveCtx.Dpi)
            ' Stored before the later early returns, so input conversion uses these bounds even
            ' when drawing stops below.
            _lastBounds = boundsPx
            EnsureScrollForContext(effectiveCtx)
            If _scroll Is Nothing Then Return

            Dim totalItems = ItemCount()
            ' An empty list draws nothing, not even the surface, and clears the rectangles so
            ' neither rows nor the scrollbar can be hit.
            If totalItems <= 0 Then
                ClearRuntimeRects()
                Return
            End If

            Dim theme = effectiveCtx.Theme
            If theme Is Nothing Then Return
            Dim surfaceTheme = DRAVOLIOAppThemeContracts.Families(theme).FrameSurface
            If surfaceTheme Is Nothing Then Return

            ' Must run before AssignRuntimeRects and UpdateScrollHost, which both read _metrics.
            PrepareLayout(boundsPx, dpi, totalItems)

            Dim surfaceMetrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
            Dim baseRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(boundsPx, surfaceMetrics)
            If baseRect.Width <= 1.0F OrElse baseRect.Height <= 1.0F Then Return
            ' The radius comes from the component contract and the snapped base rect and is then
            ' passed through SafeRadius.
            Dim radiusPx = DRAVOLIORadiusResolver.ResolveSurfacePx(_contract, baseRect, dpi)
            radiusPx = PixelSnap.SafeRadius(radiusPx)

            ' Drawn in host coordinates, before the canvas is translated.
            DrawFloatSurface(canvas, effectiveCtx, baseRect, radiusPx, dpi, surfaceTheme)

            'localize canvas to bounds
            Dim local = canvas.Save()
            ' The save count taken above is restored at the end, so the translation and clip do
            ' not leak into later host drawing.
            canvas.Translate(boundsPx.Left, boundsPx.Top)

            ApplyInteriorClip(canvas, boundsPx.Width, boundsPx.Height, radiusPx, dpi)

            ' The order matters: the rectangles feed the scroll host, the scroll host produces the
            ' realization plan the rows use, and the motion overlay is painted on top.
            AssignRuntimeRects()
            UpdateScrollHost(effectiveCtx, dpi, totalItems)
            RenderScrollableListContent(canvas, effectiveCtx, dpi, totalItems)
            DrawDropDownListContentMotionOverlay(canvas, effectiveCtx, dpi)

            canvas.RestoreToCount(local)
        End Sub

        ''' <summary>
        ''' CInt rounds to the nearest integer with ties to even, so a width of 200.7 becomes 201
        ''' and 200.5 becomes 200.
        ''' </summary>
        Private Sub PrepareLayout(ByVal boundsPx As SKRect, ByVal dpi As Single, ByVal totalItems As Integer)
            _metrics = _layoutBuilder(_contract,
                                      CInt(boundsPx.Width),
                                      CInt(boundsPx.Height),
                                      dpi,
                                      totalItems)
        End Sub

        Private Sub DrawFloatSurface(ByVal canvas As SKCanvas,
                                     ByVal ctx As DRAVOLIOThemeContext,
                                     ByVal baseRectPx As SKRect,
                                     ByVal radiusPx As Single,
                                     ByVal dpi As Single,
                                     ByVal surfaceTheme As IMASFrameSurfaceTheme)
            _shadowPainter.DrawLayeredShadow(canvas,
                                             baseRectPx,
                                             _contract,
                                             dpi,
                                             surfaceTheme.ShadowBase,
                                             DRAVOLIOShadowResolver.ResolveLayered(_contract))

            ' Falls back to the plain frame painter at Level5 strength when the switchable
            ' floating surface does not draw.
            If Not _frameSurface.TryDrawSwitchableFloatingPopupSurface(canvas, ctx, baseRectPx, radiusPx, dpi, 1.0F) Then
                _frameSurface.Draw(canvas, baseRectPx, radiusPx, dpi, surfaceTheme,
                           DRAVOLIOSurfaceFrameStrength.Level5,
                           DRAVOLIOSurfaceFrameStrength.Level5)
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the base rect in local coordinates with the same snapping, insets it by the
        ''' ring path inset (at least 1 px), and shrinks the radius to match. No clip is applied
        ''' when the interior is 2 px or smaller.
        ''' </summary>
        Private Sub ApplyInteriorClip(ByVal canvas As SKCanvas,
                                       ByVal localWidth As Single,
                                       ByVal localHeight As Single,
                                       ByVal radiusPx As Single,
                                       ByVal dpi As Single)
            Dim metrics = DRAVOLIOSurfaceInteractionRing.GetMetrics(dpi)
            Dim localRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(New SKRect(0.0F, 0.0F, localWidth, localHeight), metrics)
            Dim inset = Math.Max(1.0F, metrics.RingPathInsetPx)
            Dim clipRect = localRect
            clipRect.Inflate(-inset, -inset)
            clipRect = DRAVOLIOSurfaceInteractionRing.SnapBaseRect(clipRect, metrics)
            Dim clipRadius = CornerRadii.ResolveInsetRadiusPx(radiusPx, inset)
            If clipRect.Width > 2.0F AndAlso clipRect.Height > 2.0F Then
                Using clipPath As New SKPath()
                    clipPath.AddRoundRect(clipRect, clipRadius, clipRadius)
                    canvas.ClipPath(clipPath, SKClipOperation.Intersect, True)
                End Using
            End If
        End Sub

        Private Sub AssignRuntimeRects()
            _rowsHost = _metrics.RowsArea
            _itemsArea = _metrics.ItemsArea
            _scrollTrack = _metrics.ScrollTrack
        End Sub

        ''' <summary>
        ''' Order matters. The count revision and coordinator configuration come first, then the
        ''' environment stamp and total extent that size the adapter, then one-shot scroll restores,
        ''' and finally the viewport plan computed from the settled offset.
        ''' </summary>
        Private Sub UpdateScrollHost(ByVal ctx As DRAVOLIOThemeContext, ByVal dpi As Single, ByVal totalItems As Integer)
            Dim rowH = Math.Max(1.0F, _metrics.RowH)

            If _scroll IsNot Nothing Then
                RefreshItemCollectionRevision(totalItems)
                EnsureLinearVirtualizationConfigured(totalItems, rowH)
                ' The stamp combines the context, the item-count revision, a size revision derived
                ' from the rows host, and the viewport height.
                Dim stamp = DRAVOLIOLinearVirtualizationConsumerCoordinator.CreateEnvironmentStamp(
                    ctx,
                    _itemCollectionRevision,
                    DRAVOLIOLinearVirtualizationConsumerCoordinator.ResolveControlSizeRevision(_rowsHost.Width, _rowsHost.Height),
                    _rowsHost.Height)
                _virtualization.EvaluateEnvironment(stamp)
                Dim totalPx = _virtualization.ResolveTotalExtent()
                _scroll.Update(ResolveScrollHostRect(), dpi, totalPx)
                ' NaN means no pending restore. The request is consumed in Finally, so a failing
                ' restore is not retried every frame.
                If Not Single.IsNaN(_pendingScrollOffset) Then
                    Try
                        _scroll.EnsureVisible(_pendingScrollOffset, _pendingScrollOffset + 1.0F)
                    Catch ex As Exception
                        DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowInputBoundary(ex, DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownRestoreScrollOffsetFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.RestoreScrollOffset")
                    Finally
                        _pendingScrollOffset = Single.NaN
                    End Try
                End If

                ' A selection reveal, requested at construction or by the owner, runs once after
                ' the adapter has been sized for the current extent.
                If _pendingEnsureSelectedVisible Then
                    Try
                        EnsureSelectedRowVisible(rowH)
                    Catch ex As Exception
                        DRAVOLIOVirtualizationConsumerFaultBoundary.SwallowInputBoundary(ex, DRAVOLIOVirtualizationConsumerDiagnosticCode.DropDownEnsureSelectedVisibleFallback, "DRAVOLIODropDownListFloatContent", "DRAVOLIODropDownListFloatContent.EnsureSelectedVisible")
                    Finally
                        _pendingEnsureSelectedVisible = False
                    End Try
                End If
                ' Computed after any restore or reveal, so rows render at the final offset of this
                ' frame.
                _lastVirtualizationPlan = _virtualization.UpdateViewport(_scroll.Offset, Math.Max(0.0F, _rowsHost.Height))
            End If
        End Sub

        Private Sub RenderScrollableListContent(ByVal canvas As SKCanvas,
                                                ByVal ctx As DRAVOLIOThemeContext,
                                                ByVal dpi As Single,
                                                ByVal totalItems As Integer)
            If _scroll Is Nothing Then Return

            Dim rowH = Math.Max(1.0F, _metrics.RowH)

            ' Row text is read through GetItemTextSafe; the rows drawn follow the plan computed
            ' above, with hover and selection passed in.
            ListRenderEngine.RenderRows(_contract,
                                        canvas,
                                        ctx,
                                        ItemCount(),
                                        AddressOf GetItemTextSafe,
                                        _itemsArea,
                                        _rowPainter,
                                        _scroll,
                                        dpi,
                                        rowH,
                                        _hoverIndex,
                                        _selectedIndex,
                                        -1,
                                        _lastVirtualizationPlan)

            ' The scrollbar is drawn only when layout reserved a track, and it receives the
            ' scrollbar hover state.
            If Not _scrollTrack.IsEmpty Then
                _scroll.Draw(canvas, _isOverScrollbar)
            End If
        End Sub

    End Class
End Namespace
