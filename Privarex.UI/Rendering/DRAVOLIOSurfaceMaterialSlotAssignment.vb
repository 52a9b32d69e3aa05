Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' One slot of a material slot profile: the material and frame keys, frame strength and
    ''' surface strength level (1 to 6) the slot is drawn with.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialSlotAssignment

        Friend Sub New(slot As DRAVOLIOSurfaceSlot,
                       materialKey As String,
                       frameKey As String,
                       frameStrength As DRAVOLIOSurfaceFrameStrength,
                       surfaceStrengthLevel As Integer)
            Me.Slot = slot
            Me.MaterialKey = If(materialKey, String.Empty).Trim()
            Me.FrameKey = If(frameKey, String.Empty).Trim()
            Me.FrameStrength = frameStrength
            Me.SurfaceStrengthLevel = Math.Max(1, Math.Min(6, surfaceStrengthLevel))
        End Sub

        Friend ReadOnly Property Slot As DRAVOLIOSurfaceSlot
        Friend ReadOnly Property MaterialKey As String
        Friend ReadOnly Property FrameKey As String
        Friend ReadOnly Property FrameStrength As DRAVOLIOSurfaceFrameStrength
        Friend ReadOnly Property SurfaceStrengthLevel As Integer

    End Class

End Namespace
