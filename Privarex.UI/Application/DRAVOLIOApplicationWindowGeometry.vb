' Wraps a root host and answers geometry questions for application code: physical surface size,
' DPI, the viewport with an optional top inset, conversions between logical and pixel rectangles,
' and per-role bounds of a control's layout slot. Every host access goes through the RootHost
' property, which checks disposal first, so a call made after the host is disposed throws instead
' of reading stale state. Control bounds are delegated to the layout slot resolver. The pixel
' variants pass the host's current DPI, so they scale the same way as canvas and input.
Imports SkiaSharp
Imports Privarex.UI.Host

Namespace Application

    ''' <summary>
    ''' Stable application-facing geometry boundary above <c>DRAVOLIOSkiaRootHost</c>.
    ''' It exposes DPI-owner, physical-pixel viewport and logical control-slot geometry without exposing
    ''' private host controllers, layout internals or rendering engines.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowGeometry

        ''' <summary>
        ''' Never Nothing after construction, because the constructor rejects a null host.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Private ReadOnly Property RootHost() As DRAVOLIOSkiaRootHost
            Get
                ' Checked on every read, so each public member fails fast once the host is
                ' disposed.
                Me._rootHost.ThrowIfDisposedCore()
                Return Me._rootHost
            End Get
        End Property

        Friend Sub New(ByVal rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            Me._rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Physical surface size in pixels. Falls back to the DPI-owner viewport while the surface is not created yet.
        ''' </summary>
        Public ReadOnly Property SurfaceSizePx() As SKSizeI
            Get
                ' The real surface size is preferred; the fallback is used only when either
                ' dimension is zero or negative.
                Dim sizePx = Me.RootHost.SurfaceSizePx

                If sizePx.Width > 0 AndAlso sizePx.Height > 0 Then
                    Return sizePx
                End If

                ' A zero inset asks for the full viewport. Fractional sizes round up, so 800.4 x
                ' 600 gives 801 x 600 and the fallback never undersizes the surface.
                Dim viewportPx = Me.RootHost.GetSurfaceViewportPx(0F)

                If Not viewportPx.IsEmpty AndAlso viewportPx.Width > 0F AndAlso viewportPx.Height > 0F Then
                    Return New SKSizeI(CInt(Math.Ceiling(viewportPx.Width)),
                                       CInt(Math.Ceiling(viewportPx.Height)))
                End If

                ' Neither the surface nor the viewport has a positive size, so callers get an
                ' empty size rather than a guess.
                Return SKSizeI.Empty
            End Get
        End Property

        ''' <summary>
        ''' Current DPI owner value.
        ''' </summary>
        Public ReadOnly Property Dpi() As Single
            Get
                Return Me.RootHost.GetDpi()
            End Get
        End Property

        ''' <summary>
        ''' Physical content viewport after the optional logical top inset, e.g. the UI-layer menu height.
        ''' </summary>
        Public Function SurfaceViewportPx(Optional ByVal topInsetLogical As Single = 0F) As SKRect
            Return Me.RootHost.GetSurfaceViewportPx(topInsetLogical)
        End Function

        ''' <summary>
        ''' Converts a logical layout slot to physical pixels using the same DPI owner as Skia canvas/input.
        ''' </summary>
        Public Function LogicalToPx(ByVal boundsLogical As SKRect) As SKRect
            Return Me.RootHost.LogicalToPx(boundsLogical)
        End Function

        Public Function PxToLogical(ByVal boundsPx As SKRect) As SKRect
            Return Me.RootHost.PxToLogical(boundsPx)
        End Function

        ''' <summary>
        ''' Performs the same conversion as LogicalToPx under a name meant for anchor rectangles.
        ''' </summary>
        Public Function AnchorLogicalToPx(ByVal anchorRectLogical As SKRect) As SKRect
            Return Me.LogicalToPx(anchorRectLogical)
        End Function

        ''' <summary>
        ''' The logical variants need no DPI; the role argument selects which of the slot's
        ''' rectangles the resolver returns.
        ''' </summary>
        Public Function ControlOuterBoundsLogical(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, Layout.DRAVOLIOLayoutSlotBoundsRole.Outer)
        End Function

        Public Function ControlVisualBoundsLogical(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, Layout.DRAVOLIOLayoutSlotBoundsRole.Visual)
        End Function

        Public Function ControlContentBoundsLogical(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, Layout.DRAVOLIOLayoutSlotBoundsRole.Content)
        End Function

        Public Function ControlHitBoundsLogical(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, Layout.DRAVOLIOLayoutSlotBoundsRole.Hit)
        End Function

        Public Function ControlFocusBoundsLogical(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveLogical(control, Layout.DRAVOLIOLayoutSlotBoundsRole.Focus)
        End Function

        Public Function ControlFloatAnchorBoundsLogical(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            ' Float anchor bounds use their own resolver entry point rather than a role value.
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical(control)
        End Function

        Public Function ControlOuterBoundsPx(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            ' Me.Dpi is read on each call, so results follow DPI changes of the host without
            ' caching.
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(
                    control,
                    Layout.DRAVOLIOLayoutSlotBoundsRole.Outer,
                    Me.Dpi)
        End Function

        Public Function ControlVisualBoundsPx(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(
                    control,
                    Layout.DRAVOLIOLayoutSlotBoundsRole.Visual,
                    Me.Dpi)
        End Function

        Public Function ControlContentBoundsPx(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(
                    control,
                    Layout.DRAVOLIOLayoutSlotBoundsRole.Content,
                    Me.Dpi)
        End Function

        Public Function ControlHitBoundsPx(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(
                    control,
                    Layout.DRAVOLIOLayoutSlotBoundsRole.Hit,
                    Me.Dpi)
        End Function

        Public Function ControlFocusBoundsPx(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(
                    control,
                    Layout.DRAVOLIOLayoutSlotBoundsRole.Focus,
                    Me.Dpi)
        End Function

        Public Function ControlFloatAnchorBoundsPx(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorPixel(
                    control,
                    Me.Dpi)
        End Function

        Public Function ControlAnchorPx(ByVal control As Controls.DRAVOLIOControlBase) As SKRect
            Return Me.ControlFloatAnchorBoundsPx(control)
        End Function

        ''' <summary>
        ''' Always assigns viewportPx, even when returning False, so callers must check the result
        ''' before using the rectangle.
        ''' </summary>
        Public Function TryGetSurfaceViewportPx(ByRef viewportPx As SKRect,
                                                Optional ByVal topInsetLogical As Single = 0F) As Boolean
            viewportPx = Me.SurfaceViewportPx(topInsetLogical)

            ' Usable here means at least 1 x 1 pixel, the same thresholds as IsUsable's defaults.
            Return Me.IsUsable(
                   viewportPx, 1.0F, 1.0F)
        End Function

        Public Function IsUsable(ByVal bounds As SKRect,
                                 Optional ByVal minWidth As Single = 1F,
                                 Optional ByVal minHeight As Single = 1F) As Boolean
            ' Uses the shared viewport test, so this class and the host judge rectangles the same
            ' way.
            Return Host.DRAVOLIOSkiaViewportTools.IsUsable(bounds, minWidth, minHeight)
        End Function

    End Class

End Namespace
