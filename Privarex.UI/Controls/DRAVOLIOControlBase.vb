' Holds the per-control state and behaviour shared by every subclass: visibility, enabled state,
' layout placement, clipping, input routing, keyboard focus, invalidation and disposal. Placement
' uses a generation counter, so a cached layout slot is trusted only while no later invalidation
' has happened. Each *Internal input entry point filters on disposed, visible, enabled and focus
' state before calling an overridable hook, and invalidates when the hook reports it handled the
' input. Focus transitions roll back if a hook throws. InvalidateVisual guards against re-entrant
' calls. Dispose marks the control disposed first, then detaches, runs the subclass hook, disposes
' the child layer and unlinks the children without disposing them.
Imports System.ComponentModel
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports SkiaSharp
Imports Privarex.UI.Theming
Imports Privarex.UI.Performance

Namespace Controls

    Partial Public MustInherit Class DRAVOLIOControlBase

        ' Rendering uses the canvas already scoped by the caller/provider
        Protected MustOverride Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)

        ''' <summary>
        ''' Hidden controls are skipped by RenderInternal, hit testing and every input gate that
        ''' checks visibility.
        ''' </summary>
        Private _visible As Boolean = True

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If _disposed Then Return
                If _visible <> value Then
                    _visible = value

                    ' Canonical sizing meaning is State + Measure + Layout + Topology in that order.
                    InvalidateLayoutSlotInternal()

                    If Not _visible AndAlso _hasKeyboardFocus Then
                        SetKeyboardFocusInternal(False)
                    End If

                    RaiseVisibleChangedSafe()
                    OnVisibleChanged()
                    RequestSizeLayoutRefreshInternal("DRAVOLIOControlBase.Visible")
                    InvalidateVisual()
                End If
            End Set
        End Property

        Private _enabled As Boolean = True

        ''' <summary>
        ''' Unlike Visible, this does not touch the layout slot or request a layout refresh, so
        ''' disabling changes input and appearance but not measured size.
        ''' </summary>
        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                If _disposed Then Return
                If _enabled <> value Then
                    _enabled = value

                    If Not _enabled AndAlso _hasKeyboardFocus Then
                        SetKeyboardFocusInternal(False)
                    End If

                    RaiseEnabledChangedSafe()
                    OnEnabledChanged()
                    InvalidateVisual()
                End If
            End Set
        End Property

        ' Layout occurs outside the control class
        Private _boundsL As SKRect
        ''' <summary>
        ''' Nothing means no clipping. A value is stored in logical units and scaled with Dpi when
        ''' culling and hit testing.
        ''' </summary>
        Private _clipBoundsL? As SKRect
        Private _lastLayoutSlot As DRAVOLIOLayoutSlot
        ''' <summary>
        ''' Generation scheme: this counter grows on each invalidation and each placement. A cached
        ''' slot is current only while _lastLayoutSlotGeneration equals it. The initial -1 never
        ''' equals the counter, which starts at 0.
        ''' </summary>
        Private _layoutSlotGeneration As Long
        Private _lastLayoutSlotGeneration As Long = -1

        ' BoundsLogical is the legacy public property consumed by layout execution.
        ' Other local SetLocalLayoutBoundsInternal call sites are compatibility-only and not approved long-term writers.
        Public Property BoundsLogical As SKRect
            Get
                Return _boundsL
            End Get
            Friend Set(value As SKRect)
                SetLocalLayoutBoundsInternal(value)
            End Set
        End Property

        Friend ReadOnly Property LastLayoutSlotInternal As DRAVOLIOLayoutSlot
            Get
                ' Rebuilds the slot on demand from the current bounds, host context and SizeIntent
                ' when it is stale. Reading this property can therefore create a slot, unlike
                ' TryGetCurrentLayoutSlotInternal.
                If _lastLayoutSlot Is Nothing OrElse _lastLayoutSlotGeneration <> _layoutSlotGeneration Then
                    _lastLayoutSlot = DRAVOLIOLayoutSlotFactory.CreateForControl(Me, _boundsL, ResolveSizeLayoutIntegrationContextInternal(), SizeIntent, 0)
                    _lastLayoutSlotGeneration = _layoutSlotGeneration
                End If
                Return _lastLayoutSlot
            End Get
        End Property

        Friend ReadOnly Property LayoutSlotGenerationInternal As Long
            Get
                Return _layoutSlotGeneration
            End Get
        End Property

        ''' <summary>
        ''' Never builds a slot. It succeeds only for the slot stored at the current generation. For
        ''' example, after a placement moves the counter to 5 it returns True; a later SetSize moves
        ''' it to 6 and clears the slot, and it returns False.
        ''' </summary>
        Friend Function TryGetCurrentLayoutSlotInternal(ByRef slot As DRAVOLIOLayoutSlot) As Boolean
            slot = Nothing

            If _disposed Then Return False
            If _lastLayoutSlot Is Nothing Then Return False
            If _lastLayoutSlotGeneration <> _layoutSlotGeneration Then Return False

            slot = _lastLayoutSlot
            Return True
        End Function

        ''' <summary>
        ''' Change detection treats Nothing and a value as different and compares values otherwise.
        ''' A change only repaints, because clipping does not affect the layout slot.
        ''' </summary>
        Friend Property ClipBoundsLogicalInternal As SKRect?
            Get
                Return _clipBoundsL
            End Get
            Set(value As SKRect?)
                If _disposed Then Return
                If _clipBoundsL.HasValue <> value.HasValue OrElse
                   (value.HasValue AndAlso Not _clipBoundsL.Value.Equals(value.Value)) Then
                    _clipBoundsL = value
                    InvalidateVisual()
                End If
            End Set
        End Property

        Private _CompositionLifetimeOwnedInternal As Boolean

        ''' <summary>
        ''' Only stored here. Nothing in these files reads it.
        ''' </summary>
        Friend Property CompositionLifetimeOwnedInternal As Boolean
            Get
                Return _CompositionLifetimeOwnedInternal
            End Get
            Set(value As Boolean)
                _CompositionLifetimeOwnedInternal = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the slot with the current size intent and host context before storing it.
        ''' </summary>
        Friend Sub SetLayoutPlacementInternal(boundsLogical As SKRect, clipBoundsLogical As SKRect?)
            SetLayoutPlacementInternal(CreateLayoutSlotForBoundsInternal(boundsLogical), clipBoundsLogical)
        End Sub

        Friend Sub SetLayoutPlacementInternal(slot As DRAVOLIOLayoutSlot, clipBoundsLogical As SKRect?)
            If _disposed Then Return

            ' A null slot becomes a fallback built from an empty rect, so the control always holds
            ' a non-null current slot afterwards.
            Dim effectiveSlot As DRAVOLIOLayoutSlot = If(slot, DRAVOLIOLayoutSlotFactory.CreateFallbackForOuterBounds(SKRect.Empty, 0))
            Dim boundsLogical As SKRect = effectiveSlot.OuterBounds
            ' The generation is bumped and the new slot recorded as current at once, so it is
            ' valid at that moment, before BoundsChanged handlers run.
            _layoutSlotGeneration += 1
            _lastLayoutSlot = effectiveSlot
            _lastLayoutSlotGeneration = _layoutSlotGeneration

            ' BoundsChanged and OnBoundsChanged fire only for a real change of the outer bounds.
            ' Re-placing at the same rect still replaces the slot.
            If Not _boundsL.Equals(boundsLogical) Then
                _boundsL = boundsLogical
                RaiseBoundsChangedSafe()
                OnBoundsChanged()
            End If

            ' Same-clip test, with Nothing matching Nothing. This method never repaints; callers
            ' such as SetLocalLayoutBoundsInternal do that.
            If _clipBoundsL.HasValue = clipBoundsLogical.HasValue AndAlso
               (Not clipBoundsLogical.HasValue OrElse _clipBoundsL.Value.Equals(clipBoundsLogical.Value)) Then
                Return
            End If

            _clipBoundsL = clipBoundsLogical
        End Sub

        ' Compatibility-only/internal path. Primary layout execution owns placement writes.
        Friend Sub SetLocalLayoutBoundsInternal(boundsLogical As SKRect)
            ' Keeps the existing clip and always repaints, even when the bounds did not change.
            SetLayoutPlacementInternal(boundsLogical, _clipBoundsL)
            InvalidateVisual()
        End Sub

        Friend Function CreateLayoutSlotForBoundsInternal(boundsLogical As SKRect) As DRAVOLIOLayoutSlot
            Return DRAVOLIOLayoutSlotFactory.CreateForControl(Me, boundsLogical, ResolveSizeLayoutIntegrationContextInternal(), SizeIntent, 0)
        End Function

        Friend Function GetLayoutContentBoundsLogicalInternal() As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(Me, DRAVOLIOLayoutSlotBoundsRole.Content)
        End Function

        Friend Function GetLayoutContentBoundsPxInternal(dpiScale As Single) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(Me, DRAVOLIOLayoutSlotBoundsRole.Content, dpiScale)
        End Function

        Friend Function GetLayoutFloatAnchorBoundsPxInternal(dpiScale As Single) As SKRect
            Return DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorPixel(Me, dpiScale)
        End Function

        ''' <summary>
        ''' Without a host, or when reading the host's context or Dpi throws, this returns the Empty
        ''' context and the fault is reported as a diagnostic. Otherwise the gateway gets the host's
        ''' context, the current size profile and the host's Dpi.
        ''' </summary>
        Private Function ResolveSizeLayoutIntegrationContextInternal() As DRAVOLIOSizeLayoutIntegrationContext
            Dim themeCtx As DRAVOLIOThemeContext = Nothing
            Dim dpiScale As Single = 1.0F
            If _host IsNot Nothing Then
                Try
                    themeCtx = _host.TryGetContext()
                    dpiScale = _host.Dpi
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlBase.ResolveSizeLayoutIntegrationContext")
                    themeCtx = Nothing
                    dpiScale = 1.0F
                End Try
            End If

            If themeCtx Is Nothing Then Return DRAVOLIOSizeLayoutIntegrationContext.Empty

            ' SizeIntent -> layout integration is sealed inside the gateway.
            ' Effective MeasureIntent, profile cache, and canvas-backed text measurement provenance stay behind this boundary.
            Return DRAVOLIOSizeLayoutIntegrationGateway.Create(themeCtx, DRAVOLIORuntimeSizeProfileService.Current, dpiScale, Nothing)
        End Function

        Private _hasKeyboardFocus As Boolean
        ''' <summary>
        ''' Re-entrancy guard for InvalidateVisual, set only while the invalidate callback runs.
        ''' </summary>
        Private _invalidatePending As Boolean

        Public ReadOnly Property HasKeyboardFocus As Boolean
            Get
                Return _hasKeyboardFocus
            End Get
        End Property

        Friend Sub MouseMoveInternal(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            ' Move events need a visible, enabled, non-disposed control and a context. The hook's
            ' result is not reported back.
            If _disposed OrElse Not _visible OrElse Not _enabled OrElse ctx Is Nothing Then Return

            OnMouseMove(ctx, ptPx)
        End Sub

        Friend Function MouseDownInternal(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            If ctx Is Nothing Then Return False

            ' Pointer and key handlers repaint only when the hook reports the input handled, and
            ' return that result to the router.
            Dim handled As Boolean = OnMouseDown(ctx, ptPx, button)
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Friend Function MouseUpInternal(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            If ctx Is Nothing Then Return False

            Dim handled As Boolean = OnMouseUp(ctx, ptPx, button)
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Friend Function MouseWheelInternal(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            If ctx Is Nothing Then Return False
            ' The chain stops at the first failing test: zero delta, then WantsPointerWheel, then
            ' CanHandlePointerWheel. Once both pass, the wheel counts as handled even though
            ' OnMouseWheel returns nothing.
            If delta = 0 Then Return False
            If Not WantsPointerWheel(ctx, ptPx) Then Return False
            If Not CanHandlePointerWheel(ctx, delta, ptPx) Then Return False

            OnMouseWheel(ctx, delta, ptPx)
            Return True
        End Function

        Friend Sub MouseLeaveInternal(ctx As DRAVOLIOThemeContext)
            ' Leave and cancel skip the visible and enabled checks, so a control hidden or
            ' disabled mid-gesture still receives them.
            If _disposed OrElse ctx Is Nothing Then Return

            OnMouseLeave(ctx)
        End Sub

        Friend Sub MouseCancelInternal(ctx As DRAVOLIOThemeContext)
            If _disposed OrElse ctx Is Nothing Then Return

            OnMouseCancel(ctx)
            InvalidateVisual()
        End Sub

        Friend Sub HostLostFocusInternal(ctx As DRAVOLIOThemeContext)
            If _disposed OrElse ctx Is Nothing Then Return

            OnHostLostFocus(ctx)
            InvalidateVisual()
        End Sub

        Friend Function KeyDownInternal(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            If ctx Is Nothing Then Return False
            ' Key and text input reach a control only while it holds keyboard focus. Text input
            ' also rejects null or empty strings.
            If Not _hasKeyboardFocus Then Return False

            Dim handled As Boolean = OnKeyDown(ctx, keyCode)
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Friend Function KeyUpInternal(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            If ctx Is Nothing Then Return False
            If Not _hasKeyboardFocus Then Return False

            Dim handled As Boolean = OnKeyUp(ctx, keyCode)
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Friend Function TextInputInternal(ctx As DRAVOLIOThemeContext, text As String) As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False
            If ctx Is Nothing Then Return False
            If Not _hasKeyboardFocus Then Return False
            If String.IsNullOrEmpty(text) Then Return False

            Dim handled As Boolean = OnTextInput(ctx, text)
            If handled Then InvalidateVisual()
            Return handled
        End Function

        Friend Function WantsKeyboardFocusInternal() As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False

            Return WantsKeyboardFocus()
        End Function

        ''' <summary>
        ''' Discards the success flag. Callers that must know whether the transition held use
        ''' TrySetKeyboardFocusInternal.
        ''' </summary>
        Protected Friend Sub SetKeyboardFocusInternal(value As Boolean)
            TrySetKeyboardFocusInternal(value)
        End Sub

        Friend Function TrySetKeyboardFocusInternal(value As Boolean) As Boolean
            ' Returns True when disposed or when nothing changes, so only a failed transition
            ' reports False.
            If _disposed Then Return True
            If _hasKeyboardFocus = value Then Return True

            ' Core owns the single focus-state truth and the GotFocus / LostFocus edge.
            ' Roll the state back on any observer failure so callers cannot strand the
            ' control in a "focused" state that no listener ever observed.
            Dim previous As Boolean = _hasKeyboardFocus
            ' The new value is stored before the hooks run, so OnGotKeyboardFocus and
            ' OnLostKeyboardFocus already see it. The event wrappers and InvalidateVisual swallow
            ' their own faults, so the catch is reached mainly by a throwing On* hook.
            _hasKeyboardFocus = value

            Try
                If value Then
                    OnGotKeyboardFocus()
                    RaiseGotFocusSafe()
                Else
                    OnLostKeyboardFocus()
                    RaiseLostFocusSafe()
                End If
                InvalidateVisual()
                Return True
            Catch ex As Exception
                ' Restore prior state and re-invalidate so the next render converges on truth.
                _hasKeyboardFocus = previous
                Try
                    InvalidateVisual()
                Catch invalidateEx As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(invalidateEx, "DRAVOLIOControlBase.Focus.RollbackInvalidate")
                End Try
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.Focus.Transition", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Sets the flag directly without hooks or GotFocus/LostFocus events, and only repaints.
        ''' </summary>
        Friend Sub RestoreKeyboardFocusStateInternal(value As Boolean)
            If _disposed OrElse _hasKeyboardFocus = value Then Return

            _hasKeyboardFocus = value
            InvalidateVisual()
        End Sub

        Friend Function ExcludeFromPointerRoutingInternal() As Boolean
            ' Disposed or hidden controls are always excluded, whatever the override returns.
            If _disposed OrElse Not _visible Then Return True

            Return ExcludeFromPointerRouting()
        End Function


        ''' <summary>
        ''' Non-positive, NaN or infinite Dpi falls back to 1. For example, bounds (10,20,110,60) at
        ''' Dpi 1.5 give (15,30,165,90) px.
        ''' </summary>
        Protected Function GetPixelBounds(ctx As DRAVOLIOThemeContext) As SKRect
            ' Controls receive pre-scoped canvas, so pixel bounds are derived locally for rendering
            Dim dpiScale As Single = 1.0F
            If ctx IsNot Nothing Then
                dpiScale = ctx.Dpi
                If dpiScale <= 0.0F OrElse Single.IsNaN(dpiScale) OrElse Single.IsInfinity(dpiScale) Then
                    dpiScale = 1.0F
                End If
            End If

            Return New SKRect(
                _boundsL.Left * dpiScale,
                _boundsL.Top * dpiScale,
                _boundsL.Right * dpiScale,
                _boundsL.Bottom * dpiScale)
        End Function

        Protected Overridable Function HitTest(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            ' The default hit test uses the slot's HitBounds, which can differ from BoundsLogical.
            Return GetPixelHitBounds(ctx).Contains(ptPx.X, ptPx.Y)
        End Function


        Friend Function HitTestPx(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If _disposed OrElse Not _visible OrElse ctx Is Nothing Then Return False

            ' The clip is tested first, so a point outside the clip misses even if the control's
            ' own hit test would accept it.
            If _clipBoundsL.HasValue AndAlso
               Not LogicalToPixelRect(_clipBoundsL.Value, ctx).Contains(ptPx.X, ptPx.Y) Then
                Return False
            End If

            Return HitTest(ctx, ptPx)
        End Function

        Protected Function GetPixelHitBounds(ctx As DRAVOLIOThemeContext) As SKRect
            ' Goes through LastLayoutSlotInternal, so hit testing may build a slot. The raw bounds
            ' are used only if no slot comes back.
            Dim slot As DRAVOLIOLayoutSlot = LastLayoutSlotInternal
            If slot Is Nothing Then Return GetPixelBounds(ctx)

            Return LogicalToPixelRect(slot.HitBounds, ctx)
        End Function

        Protected Sub InvalidateVisual()
            If _disposed Then Return
            If _invalidate Is Nothing Then Return
            ' Calls made while the callback is running are dropped, so a callback that re-enters
            ' cannot recurse. The flag is reset in Finally, so a throwing callback does not block
            ' later invalidations. The performance counter is recorded only for calls that reach
            ' the callback.
            If _invalidatePending Then Return
            DRAVOLIOPerformanceSystem.RecordConsumerInvalidation(DRAVOLIOPerformanceConsumerKind.Control, "DRAVOLIOControlBase.InvalidateVisual")
            _invalidatePending = True
            Try
                _invalidate.Invoke()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing)
            Finally
                _invalidatePending = False
            End Try
        End Sub

        Protected Overridable Sub OnAttached()
        End Sub

        Protected Overridable Sub OnDetached()
        End Sub

        Protected Overridable Sub OnBoundsChanged()
        End Sub

        Protected Overridable Sub OnEnabledChanged()
        End Sub

        Protected Overridable Sub OnVisibleChanged()
        End Sub

        Protected Overridable Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
        End Sub

        Protected Overridable Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            Return False
        End Function

        Protected Overridable Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            Return False
        End Function

        Friend Overridable Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            Return False
        End Function

        Friend Overridable Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            ' Defaults to WantsPointerWheel, so overriding only that method is enough to accept
            ' wheel input.
            Return WantsPointerWheel(ctx, ptPx)
        End Function

        Protected Overridable Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
        End Sub


        Protected Overridable Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
        End Sub

        Protected Overridable Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
        End Sub

        Protected Overridable Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
        End Sub

        Protected Overridable Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
            Return False
        End Function

        Protected Overridable Function OnKeyUp(ctx As DRAVOLIOThemeContext, keyCode As System.Windows.Forms.Keys) As Boolean
            Return False
        End Function

        Protected Overridable Function OnTextInput(ctx As DRAVOLIOThemeContext, text As String) As Boolean
            Return False
        End Function


        Protected Overridable Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Friend Function WantsPointerFocusInternal() As Boolean
            If _disposed OrElse Not _visible OrElse Not _enabled Then Return False

            Return WantsPointerFocus()
        End Function

        Protected Overridable Function WantsPointerFocus() As Boolean
            ' By default only controls that want keyboard focus also take focus on pointer input.
            Return WantsKeyboardFocus()
        End Function

        Protected Overridable Function ExcludeFromPointerRouting() As Boolean
            Return False
        End Function

        Protected Overridable Sub OnGotKeyboardFocus()
        End Sub

        Protected Overridable Sub OnLostKeyboardFocus()
        End Sub

        Protected Sub RaiseTextChanged()
            ' Text changes can invalidate auto-size measurement before the next layout pass.
            InvalidateLayoutSlotInternal()
            RaiseTextChangedSafe()
            RequestSizeLayoutRefreshInternal("DRAVOLIOControlBase.TextChanged")
        End Sub

        ''' <summary>
        ''' For subclass state that changes measured size without going through SetSize, Visible or
        ''' text changes.
        ''' </summary>
        Protected Sub RequestSizeLayoutRefreshForSizeAffectingChange(reason As String)
            InvalidateLayoutSlotInternal()
            RequestSizeLayoutRefreshInternal(reason)
        End Sub

        Friend Sub InvalidateLayoutSlotInternal()
            If _disposed Then Return
            ' Bumping the counter and clearing the slot makes TryGetCurrentLayoutSlotInternal fail
            ' and forces LastLayoutSlotInternal to rebuild. It does nothing after dispose.
            _layoutSlotGeneration += 1
            _lastLayoutSlot = Nothing
            _lastLayoutSlotGeneration = -1
        End Sub

        Private Sub RequestSizeLayoutRefreshInternal(reason As String)
            If _disposed Then Return
            ' Without runtime services the refresh request is silently skipped.
            If _runtimeServices Is Nothing Then Return

            _runtimeServices.RequestSizeLayoutRefresh(reason)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return

            ' The flag is set first so most members become no-ops during teardown. DetachCore does
            ' not check it, so detaching still runs.
            _disposed = True

            Try
                DetachForDisposeCleanupInternal()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "DRAVOLIOControlBase.Dispose.Detach")
            End Try

            Try
                ' The subclass hook runs after detach, so OnDetached has already been called and
                ' the host is gone. Its faults are swallowed like the detach faults.
                Dispose(True)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try

            If _childLayer IsNot Nothing Then
                Try
                    _childLayer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
                _childLayer = Nothing
            End If

            ' Caches are reset and every link to host, callbacks and services is dropped, so the
            ' disposed control holds no references into the live tree.
            _childrenSnapshotDirty = True
            _childrenSnapshotCache = Array.Empty(Of DRAVOLIOControlBase)()
            _nativeHostContainmentDirty = True
            _mayContainNativeControlHost = False
            _host = Nothing
            _invalidate = Nothing
            _requestFocus = Nothing
            _runtimeServices = Nothing
            _hasKeyboardFocus = False
            _isAttached = False
            _parentControl = Nothing

            ' Children are unlinked from this parent but not disposed. Their own disposal stays
            ' with whoever owns them.
            For Each child As DRAVOLIOControlBase In _children
                If child IsNot Nothing Then
                    child.SetFocusRequestCallbackInternal(Nothing)
                    child.SetRuntimeServicesInternal(Nothing)
                    If ReferenceEquals(child.ParentControlInternal, Me) Then
                        child.SetParentControlInternal(Nothing)
                    End If
                End If
            Next

            _children.Clear()
        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
        End Sub

        ''' <summary>
        ''' Same Dpi handling and scaling as GetPixelBounds, applied to any logical rect.
        ''' </summary>
        Private Shared Function LogicalToPixelRect(boundsLogical As SKRect, ctx As DRAVOLIOThemeContext) As SKRect
            Dim dpiScale As Single = 1.0F
            If ctx IsNot Nothing Then
                dpiScale = ctx.Dpi
                If dpiScale <= 0.0F OrElse Single.IsNaN(dpiScale) OrElse Single.IsInfinity(dpiScale) Then
                    dpiScale = 1.0F
                End If
            End If

            Return New SKRect(
                boundsLogical.Left * dpiScale,
                boundsLogical.Top * dpiScale,
                boundsLogical.Right * dpiScale,
                boundsLogical.Bottom * dpiScale)
        End Function

        Private Shared Function RectsIntersect(a As SKRect, b As SKRect) As Boolean
            ' Edges that only touch do not count. For example, a.Right = 10 and b.Left = 10 gives
            ' False.
            If a.Right <= b.Left OrElse b.Right <= a.Left Then Return False
            If a.Bottom <= b.Top OrElse b.Bottom <= a.Top Then Return False

            Return True
        End Function

    End Class

End Namespace
