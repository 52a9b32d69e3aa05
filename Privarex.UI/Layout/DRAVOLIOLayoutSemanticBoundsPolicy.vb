Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Shared semantic bounds rules for control families, derived from the default slot.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSemanticBoundsPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Buttons and similar: the hit box covers at least the painted visual box, the focus ring
        ''' follows the visual box and floats anchor to the outer box. Nothing gives Nothing, which
        ''' keeps the default slot.
        ''' </summary>
        Friend Shared Function ForInteractiveControlSurface(defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds
            If defaultSlot Is Nothing Then Return Nothing
            Return New DRAVOLIOLayoutSemanticBounds(defaultSlot.VisualBounds,
                                                    defaultSlot.ContentBounds,
                                                    Union(defaultSlot.HitBounds, defaultSlot.VisualBounds),
                                                    defaultSlot.VisualBounds,
                                                    defaultSlot.OuterBounds)
        End Function

        ''' <summary>
        ''' Fields that open a popup (combo box, date and time pickers): like an interactive
        ''' surface, but the popup anchors to the painted field box so it lines up with its edge.
        ''' </summary>
        Friend Shared Function ForInputPopupTriggerSurface(defaultSlot As DRAVOLIOLayoutSlot) As DRAVOLIOLayoutSemanticBounds
            If defaultSlot Is Nothing Then Return Nothing
            Return New DRAVOLIOLayoutSemanticBounds(defaultSlot.VisualBounds,
                                                    defaultSlot.ContentBounds,
                                                    Union(defaultSlot.HitBounds, defaultSlot.VisualBounds),
                                                    defaultSlot.VisualBounds,
                                                    defaultSlot.VisualBounds)
        End Function

        Private Shared Function Union(a As SKRect, b As SKRect) As SKRect
            If a.IsEmpty Then Return b
            If b.IsEmpty Then Return a
            Return New SKRect(Math.Min(a.Left, b.Left), Math.Min(a.Top, b.Top), Math.Max(a.Right, b.Right), Math.Max(a.Bottom, b.Bottom))
        End Function

    End Class

End Namespace
