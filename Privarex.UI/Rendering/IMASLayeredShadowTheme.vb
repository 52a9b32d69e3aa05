' Exposes the idle sigma, the offset in DIPs and the alpha that a layered shadow theme supplies.
Namespace Rendering
    Friend Interface IMASLayeredShadowTheme
        ReadOnly Property SigmaDipIdle As Single
        ReadOnly Property OffsetDipIdle As Single
        ReadOnly Property AlphaIdle As Byte
    End Interface
End Namespace
