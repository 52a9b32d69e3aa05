Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Reads one role's box from a control's current layout slot, in logical or device pixels.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSlotBoundsResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing control gives SKRect.Empty.
        ''' </summary>
        Friend Shared Function ResolveLogical(control As Controls.DRAVOLIOControlBase, role As DRAVOLIOLayoutSlotBoundsRole) As SKRect
            If control Is Nothing Then Return SKRect.Empty
            Dim slot As DRAVOLIOLayoutSlot = control.LastLayoutSlotInternal
            If slot Is Nothing Then Return control.BoundsLogical
            Return slot.GetBounds(role)
        End Function

        Friend Shared Function ResolvePixel(control As Controls.DRAVOLIOControlBase, role As DRAVOLIOLayoutSlotBoundsRole, dpiScale As Single) As SKRect
            Return DRAVOLIOLayoutDpiResolver.LogicalToPixel(ResolveLogical(control, role), dpiScale)
        End Function

        ''' <summary>
        ''' The slot's float anchor; when that is empty, the control's logical bounds.
        ''' </summary>
        Friend Shared Function ResolveFloatAnchorLogical(control As Controls.DRAVOLIOControlBase) As SKRect
            If control Is Nothing Then Return SKRect.Empty
            Dim anchor As SKRect = ResolveLogical(control, DRAVOLIOLayoutSlotBoundsRole.FloatAnchor)
            If anchor.IsEmpty Then Return control.BoundsLogical
            Return anchor
        End Function

        Friend Shared Function ResolveFloatAnchorPixel(control As Controls.DRAVOLIOControlBase, dpiScale As Single) As SKRect
            Return DRAVOLIOLayoutDpiResolver.LogicalToPixel(ResolveFloatAnchorLogical(control), dpiScale)
        End Function

    End Class

End Namespace
