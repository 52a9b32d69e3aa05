Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' The one place where layout slots for controls are built: measure through the intrinsic
    ''' registry, derive the slot from the size result, then let the control refine the semantic
    ''' boxes when it implements IMASLayoutSemanticBoundsProvider.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOLayoutSlotFactory

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Measures the control against the size of its bounds in the given integration context.
        ''' </summary>
        Friend Shared Function CreateForControl(control As Controls.DRAVOLIOControlBase, outerBounds As SKRect, integrationContext As DRAVOLIOSizeLayoutIntegrationContext, intent As DRAVOLIOSize, navigationOrder As Integer) As DRAVOLIOLayoutSlot
            If control Is Nothing Then Return CreateFallbackForOuterBounds(outerBounds, navigationOrder)
            Dim sizeContext As New DRAVOLIOSizeContext(New SKSize(Math.Max(0.0F, outerBounds.Width), Math.Max(0.0F, outerBounds.Height)), integrationContext, Nothing)
            Dim sizeResult As DRAVOLIOSizeResult = DRAVOLIOIntrinsicSizeRegistry.Resolve(control, intent, sizeContext)
            Return CreateForResolvedSize(control, outerBounds, sizeResult, navigationOrder)
        End Function

        Friend Shared Function CreateForResolvedSize(control As Controls.DRAVOLIOControlBase, outerBounds As SKRect, sizeResult As DRAVOLIOSizeResult, navigationOrder As Integer) As DRAVOLIOLayoutSlot
            Dim slot As DRAVOLIOLayoutSlot = DRAVOLIOLayoutSlot.FromSizeResult(outerBounds, sizeResult, navigationOrder)
            Dim provider As IMASLayoutSemanticBoundsProvider = TryCast(control, IMASLayoutSemanticBoundsProvider)
            If provider Is Nothing Then Return slot
            Return slot.WithSemanticBounds(provider.ResolveLayoutSemanticBounds(outerBounds, sizeResult, slot))
        End Function

        Friend Shared Function CreateFallbackForOuterBounds(outerBounds As SKRect, navigationOrder As Integer) As DRAVOLIOLayoutSlot
            Return DRAVOLIOLayoutSlot.FromOuterBounds(outerBounds, navigationOrder)
        End Function

    End Class

End Namespace
