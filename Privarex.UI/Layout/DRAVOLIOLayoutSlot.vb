Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' The single geometry truth of one placed control, in logical pixels: the outer box the
    ''' parent gave it, and the visual, content, hit, focus and float-anchor boxes derived from it.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSlot

        Friend Sub New(outerBounds As SKRect,
                       visualBounds As SKRect,
                       contentBounds As SKRect,
                       hitBounds As SKRect,
                       focusBounds As SKRect,
                       floatAnchorBounds As SKRect,
                       baseline As Single,
                       navigationOrder As Integer,
                       zOrderHint As Integer)
            Me.OuterBounds = outerBounds
            Me.VisualBounds = visualBounds
            Me.ContentBounds = contentBounds
            Me.HitBounds = hitBounds
            Me.FocusBounds = focusBounds
            Me.FloatAnchorBounds = floatAnchorBounds
            Me.Baseline = baseline
            Me.NavigationOrder = navigationOrder
            Me.ZOrderHint = zOrderHint
        End Sub

        Friend ReadOnly Property OuterBounds As SKRect
        Friend ReadOnly Property VisualBounds As SKRect
        Friend ReadOnly Property ContentBounds As SKRect
        Friend ReadOnly Property HitBounds As SKRect
        Friend ReadOnly Property FocusBounds As SKRect
        Friend ReadOnly Property FloatAnchorBounds As SKRect
        Friend ReadOnly Property Baseline As Single
        Friend ReadOnly Property NavigationOrder As Integer
        Friend ReadOnly Property ZOrderHint As Integer

        ''' <summary>
        ''' Every box equals the outer bounds.
        ''' </summary>
        Friend Shared Function FromOuterBounds(outerBounds As SKRect, navigationOrder As Integer) As DRAVOLIOLayoutSlot
            Return New DRAVOLIOLayoutSlot(outerBounds, outerBounds, outerBounds, outerBounds, outerBounds, outerBounds, 0.0F, navigationOrder, 0)
        End Function

        ''' <summary>
        ''' Content is the outer box minus the content padding (the outer box when the padding
        ''' would consume it); visual and hit grow the outer box by their overflow insets; focus
        ''' follows visual and the float anchor is the outer box. Nothing gives FromOuterBounds.
        ''' </summary>
        Friend Shared Function FromSizeResult(outerBounds As SKRect, sizeResult As DRAVOLIOSizeResult, navigationOrder As Integer) As DRAVOLIOLayoutSlot
            If sizeResult Is Nothing Then Return FromOuterBounds(outerBounds, navigationOrder)

            Dim content As SKRect = DRAVOLIOLayoutInset.ApplyInside(outerBounds, sizeResult.ContentPadding)
            If content.IsEmpty Then content = outerBounds
            Dim visual As SKRect = DRAVOLIOLayoutInset.ApplyOutside(outerBounds, sizeResult.VisualOverflowInset)
            Dim hit As SKRect = DRAVOLIOLayoutInset.ApplyOutside(outerBounds, sizeResult.HitOverflowInset)
            Return New DRAVOLIOLayoutSlot(outerBounds, visual, content, hit, visual, outerBounds, 0.0F, navigationOrder, 0)
        End Function

        ''' <summary>
        ''' The same slot with the semantic boxes a control provider resolved; the outer box,
        ''' baseline and ordering are kept.
        ''' </summary>
        Friend Function WithSemanticBounds(semanticBounds As DRAVOLIOLayoutSemanticBounds) As DRAVOLIOLayoutSlot
            If semanticBounds Is Nothing Then Return Me
            Return New DRAVOLIOLayoutSlot(OuterBounds,
                                          semanticBounds.VisualBounds,
                                          semanticBounds.ContentBounds,
                                          semanticBounds.HitBounds,
                                          semanticBounds.FocusBounds,
                                          semanticBounds.FloatAnchorBounds,
                                          Baseline,
                                          NavigationOrder,
                                          ZOrderHint)
        End Function

        Friend Function GetBounds(role As DRAVOLIOLayoutSlotBoundsRole) As SKRect
            Select Case role
                Case DRAVOLIOLayoutSlotBoundsRole.Visual : Return VisualBounds
                Case DRAVOLIOLayoutSlotBoundsRole.Content : Return ContentBounds
                Case DRAVOLIOLayoutSlotBoundsRole.Hit : Return HitBounds
                Case DRAVOLIOLayoutSlotBoundsRole.Focus : Return FocusBounds
                Case DRAVOLIOLayoutSlotBoundsRole.FloatAnchor : Return FloatAnchorBounds
                Case Else : Return OuterBounds
            End Select
        End Function

    End Class

End Namespace
