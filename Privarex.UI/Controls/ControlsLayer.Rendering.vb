' Draws the layer's items in list order, so later items paint over earlier ones. Each control tree
' is culled against the canvas clip and the control's own logical clip, both scaled from logical
' units to pixels. The control is drawn under saved canvas state and followed by its children and
' any child layer. A render exception is swallowed and replaced by a placeholder rectangle, and
' the loop moves on to the remaining controls.
Imports Privarex.UI.Controls.Internals
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls
Partial Friend NotInheritable Class ControlsLayer

#Region "Render"
    Friend Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext)
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return

        ' Pruning before drawing keeps the hot, captured and focused references consistent with
        ' current visibility and enablement.
        ValidateTransientState(ctx)

        Dim snapshot = GetSnapshot

        Dim viewportResolution = ResolveViewportForCulling(canvas)
        ' Only a null canvas or a failure reading the clip aborts the frame; a degenerate clip
        ' does not.
        If viewportResolution.FailClosed Then Return
        Dim viewportPx = viewportResolution.ViewportPx

        For Each ctrl In snapshot
            RenderControlTree(canvas, ctx, ctrl, viewportPx)
        Next
    End Sub

    ''' <summary>
    ''' FailClosed means skip the whole frame. An empty ViewportPx with FailClosed False means
    ''' render with no viewport culling.
    ''' </summary>
    Private Structure DRAVOLIOControlsLayerViewportCullResolution
        Friend ReadOnly ViewportPx As SKRect
        Friend ReadOnly FailClosed As Boolean

        Friend Sub New(viewportPx As SKRect, failClosed As Boolean)
            Me.ViewportPx = viewportPx
            Me.FailClosed = failClosed
        End Sub
    End Structure

    Private Sub RenderControlTree(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, ctrl As DRAVOLIOControlBase, viewportPx As SKRect)
        If ctrl Is Nothing OrElse Not IsRenderable(ctrl) Then Return

        Dim scale As Single = NormalizeDpi(ctx.Dpi)

        Dim lastSlot As DRAVOLIOLayoutSlot = ctrl.LastLayoutSlotInternal
        Dim logicalVisualBounds As SKRect = lastSlot.VisualBounds
        Dim logicalOuterBounds As SKRect = lastSlot.OuterBounds
        Dim visualBoundsPx As New SKRect(logicalVisualBounds.Left * scale,
                                         logicalVisualBounds.Top * scale,
                                         logicalVisualBounds.Right * scale,
                                         logicalVisualBounds.Bottom * scale)
        Dim outerBoundsPx As New SKRect(logicalOuterBounds.Left * scale,
                                        logicalOuterBounds.Top * scale,
                                        logicalOuterBounds.Right * scale,
                                        logicalOuterBounds.Bottom * scale)
        ' Culling applies only when the viewport is wider and taller than half a pixel; with an
        ' empty viewport every renderable control is drawn. Example at scale 1.5: visual bounds
        ' (0, 0, 100, 40) become (0, 0, 150, 60), and the control is skipped if that rectangle
        ' misses the canvas clip.
        If viewportPx.Width > 0.5F AndAlso viewportPx.Height > 0.5F Then
            If visualBoundsPx.Width <= 0.5F OrElse visualBoundsPx.Height <= 0.5F Then Return
            If Not RectsIntersect(visualBoundsPx, viewportPx) Then Return
        End If

        Dim clippedBoundsLogical = ctrl.ClipBoundsLogicalInternal
        Dim clipBoundsPx As SKRect = SKRect.Empty
        If clippedBoundsLogical.HasValue Then
            Dim logicalClipBounds As SKRect = clippedBoundsLogical.Value
            clipBoundsPx = New SKRect(logicalClipBounds.Left * scale,
                                         logicalClipBounds.Top * scale,
                                         logicalClipBounds.Right * scale,
                                         logicalClipBounds.Bottom * scale)
            ' A clip that is degenerate or misses the visual bounds hides the control together
            ' with its whole subtree.
            If clipBoundsPx.Width <= 0.5F OrElse clipBoundsPx.Height <= 0.5F Then Return
            If Not RectsIntersect(visualBoundsPx, clipBoundsPx) Then Return
        End If

        ' -1 records that no clip save happened, so Finally restores only when one did.
        Dim clipSaved As Integer = -1
        Try
            If clippedBoundsLogical.HasValue Then
                clipSaved = canvas.Save()
                canvas.ClipRect(clipBoundsPx, SKClipOperation.Intersect, True)
            End If

            ' A second save isolates RenderInternal, so any transform or clip it leaves behind is
            ' undone before the children draw.
            Dim saved = canvas.Save

            Try
                ctrl.RenderInternal(canvas, ctx, outerBoundsPx)

            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex,
                                                        NameOf(ControlsLayer) & "." & NameOf(RenderControlTree) & "." & NameOf(ctrl.RenderInternal) & ":" & ctrl.GetType().FullName & ":" & If(ctrl.Name, String.Empty))
                ' The placeholder is drawn inside the same saved state, before that state is
                ' restored.
                DrawRenderFaultPlaceholder(canvas, outerBoundsPx, ctrl)

            Finally
                canvas.RestoreToCount(saved)

            End Try

            ' Children render after the parent's own visuals and inside the same logical clip.
            For Each child In ctrl.GetChildrenSnapshotInternal()
                ' Children are culled against the root viewport, not against the parent's clip.
                ' They still render inside that clip because it is restored only in the outer
                ' Finally.
                RenderControlTree(canvas, ctx, child, viewportPx)
            Next

            If ctrl.HasChildLayerInternal() Then
                Try
                    ' The child layer renders with the same context and the parent's clip still
                    ' applied, running its own validation and culling.
                    ctrl.ChildLayerInternal.Render(canvas, ctx)

                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex,
                                                            NameOf(ControlsLayer) & "." & NameOf(RenderControlTree) & ".ChildLayer:" & ctrl.GetType().FullName & ":" & If(ctrl.Name, String.Empty))
                    DrawRenderFaultPlaceholder(canvas, outerBoundsPx, ctrl)

                End Try
            End If
        Finally
            If clipSaved >= 0 Then canvas.RestoreToCount(clipSaved)
        End Try
    End Sub

    Private Shared Sub DrawRenderFaultPlaceholder(canvas As SKCanvas, boundsPx As SKRect, ctrl As DRAVOLIOControlBase)
        ' Bounds of one pixel or less in either direction draw nothing.
        If canvas Is Nothing OrElse boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return
        Try
            Dim snappedBounds = PixelSnap.SnapRectHalf(boundsPx)
            Using fillPaint As New SKPaint()
                Using strokePaint As New SKPaint()
                    Using textPaint As New SKPaint()
                        fillPaint.Style = SKPaintStyle.Fill
                        fillPaint.Color = New SKColor(96, 31, 31, 52)
                        fillPaint.IsAntialias = True
                        strokePaint.Style = SKPaintStyle.Stroke
                        strokePaint.StrokeWidth = 1.0F
                        strokePaint.Color = New SKColor(180, 64, 64, 160)
                        strokePaint.IsAntialias = True
                        canvas.DrawRect(snappedBounds, fillPaint)
                        canvas.DrawRect(snappedBounds, strokePaint)
                        If snappedBounds.Width >= 80 AndAlso snappedBounds.Height >= 24 Then
                            textPaint.Style = SKPaintStyle.Fill
                            textPaint.Color = New SKColor(180, 64, 64, 220)
                            ' Text size is the height divided by 5, clamped to 9..13. Height 40
                            ' gives 8, raised to 9; height 100 gives 20, lowered to 13.
                            textPaint.TextSize = Math.Min(13.0F, Math.Max(9.0F, snappedBounds.Height / 5.0F))
                            textPaint.IsAntialias = True
                            Dim label As String = "DRAVOLIO render fault"
                            If ctrl IsNot Nothing Then
                                Dim typeName = ctrl.GetType().Name
                                If Not String.IsNullOrWhiteSpace(typeName) Then label = label & " · " & typeName
                            End If
                            ' The baseline is min(18, height - 6) below the top, and the 24-pixel
                            ' minimum height guarantees this is always 18.
                            canvas.DrawText(label, snappedBounds.Left + 8.0F, snappedBounds.Top + Math.Min(18.0F, snappedBounds.Height - 6.0F), textPaint)
                        End If
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ' Placeholder failures are swallowed as well, so a fault while drawing the placeholder
            ' cannot end the frame.
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, NameOf(ControlsLayer) & ".RenderFaultPlaceholder")
        End Try
    End Sub

    Private Shared Function ResolveViewportForCulling(canvas As SKCanvas) As DRAVOLIOControlsLayerViewportCullResolution
        If canvas Is Nothing Then Return New DRAVOLIOControlsLayerViewportCullResolution(SKRect.Empty, True)
        Try
            Dim localClipBounds As SKRect = canvas.LocalClipBounds
            If localClipBounds.Width <= 0.5F OrElse localClipBounds.Height <= 0.5F Then
                Return New DRAVOLIOControlsLayerViewportCullResolution(SKRect.Empty, False)
            End If
            Return New DRAVOLIOControlsLayerViewportCullResolution(localClipBounds, False)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowRenderFallback(ex, NameOf(ControlsLayer) & "." & NameOf(ResolveViewportForCulling) & ".ViewportResolveFailedFailClosed")
            Return New DRAVOLIOControlsLayerViewportCullResolution(SKRect.Empty, True)
        End Try
    End Function

    Private Shared Function RectsIntersect(a As SKRect, b As SKRect) As Boolean
        ' Touching edges do not count as overlap: a.Right = 100 with b.Left = 100 returns False.
        If a.Right <= b.Left OrElse b.Right <= a.Left Then Return False
        If a.Bottom <= b.Top OrElse b.Bottom <= a.Top Then Return False
        Return True
    End Function

#End Region

End Class
End Namespace
