' Finds the control under a surface pixel point that should receive pointer input. Roots and
' children are searched in reverse order, so the highest-index item that claims the point wins. A
' subtree is pruned when the point lies outside its clip or its layout hit bounds, both scaled
' from logical units to pixels by the theme DPI, or when the routing predicate rejects its root. A
' control's nested child layer is searched before its own children, and the control itself is
' returned only when nothing inside it claims the point.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Controls

    Friend NotInheritable Class DRAVOLIOControlsHitTestService

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns Nothing for a null list or when no subtree claims the point.
        ''' </summary>
        Friend Shared Function HitTestTopPointerEnabled(items As IList(Of DRAVOLIOControlBase),
                                                        ctx As DRAVOLIOThemeContext,
                                                        ptSurfacePx As SKPoint,
                                                        canRoutePointerTo As Func(Of DRAVOLIOControlBase, Boolean)) As DRAVOLIOControlBase
            If items Is Nothing Then Return Nothing

            For index As Integer = items.Count - 1 To 0 Step -1
                Dim hit = HitTestWithinSubtree(items(index), ctx, ptSurfacePx, canRoutePointerTo)
                If hit IsNot Nothing Then Return hit
            Next

            Return Nothing
        End Function

        Private Shared Function HitTestWithinSubtree(root As DRAVOLIOControlBase,
                                                     ctx As DRAVOLIOThemeContext,
                                                     ptSurfacePx As SKPoint,
                                                     canRoutePointerTo As Func(Of DRAVOLIOControlBase, Boolean)) As DRAVOLIOControlBase
            If root Is Nothing Then Return Nothing
            If Not PointCanReachSubtree(root, ctx, ptSurfacePx) Then Return Nothing
            ' Without a predicate nothing is routable; a rejected root hides its whole subtree,
            ' even children that would accept.
            If canRoutePointerTo Is Nothing OrElse Not canRoutePointerTo(root) Then Return Nothing

            If root.HasChildLayerInternal() Then
                ' The nested layer runs its own hit test and does not receive the
                ' canRoutePointerTo passed here.
                Dim nestedHit = root.ChildLayerInternal.HitTestTopPointerEnabledForService(ctx, ptSurfacePx)
                If nestedHit IsNot Nothing Then Return nestedHit
            End If

            Dim childrenSnapshot = root.GetChildrenSnapshotInternal()
            For index As Integer = childrenSnapshot.Length - 1 To 0 Step -1
                Dim childHit = HitTestWithinSubtree(childrenSnapshot(index), ctx, ptSurfacePx, canRoutePointerTo)
                If childHit IsNot Nothing Then Return childHit
            Next

            ' The root's own shape test comes last, so any hit descendant takes precedence over
            ' its parent.
            If root.HitTestPx(ctx, ptSurfacePx) Then Return root
            Return Nothing
        End Function

        Private Shared Function PointCanReachSubtree(root As DRAVOLIOControlBase,
                                                     ctx As DRAVOLIOThemeContext,
                                                     ptSurfacePx As SKPoint) As Boolean
            If root Is Nothing OrElse ctx Is Nothing Then Return False

            ' The clip is optional; when it is present, the point must lie inside both the clip
            ' and the slot.
            If root.ClipBoundsLogicalInternal.HasValue Then
                Dim clipPx = LogicalToPixelRect(root.ClipBoundsLogicalInternal.Value, ctx)
                ' A rectangle of half a pixel or less in either dimension is unhittable; logical
                ' width 0.25 at Dpi 2 gives 0.5 px and is rejected.
                If clipPx.Width <= 0.5F OrElse clipPx.Height <= 0.5F Then Return False
                If Not clipPx.Contains(ptSurfacePx.X, ptSurfacePx.Y) Then Return False
            End If

            Dim slotPx = LogicalToPixelRect(root.LastLayoutSlotInternal.HitBounds, ctx)
            If slotPx.Width <= 0.5F OrElse slotPx.Height <= 0.5F Then Return False
            Return slotPx.Contains(ptSurfacePx.X, ptSurfacePx.Y)
        End Function

        Private Shared Function LogicalToPixelRect(boundsLogical As SKRect, ctx As DRAVOLIOThemeContext) As SKRect
            Dim dpi As Single = 1.0F
            If ctx IsNot Nothing Then
                dpi = ctx.Dpi
                ' Zero, negative, NaN or infinite DPI falls back to 1, leaving the rectangle in
                ' logical units; Left 10 at Dpi 1.5 becomes 15.
                If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then dpi = 1.0F
            End If

            Return New SKRect(
                boundsLogical.Left * dpi,
                boundsLogical.Top * dpi,
                boundsLogical.Right * dpi,
                boundsLogical.Bottom * dpi)
        End Function

    End Class

End Namespace
