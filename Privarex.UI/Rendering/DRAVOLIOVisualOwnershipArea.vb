Namespace Rendering
    ''' <summary>
    ''' Internal visual ownership areas used while the theme foundation is
    ''' migrated away from broad shared render boundaries.
    ''' </summary>
    Friend Enum DRAVOLIOVisualOwnershipArea
        ''' <summary>
        ''' Unknown is member zero, the value of an area left unassigned.
        ''' </summary>
        Unknown
        Surface
        Shadow
        Effects
        Interaction
        ComponentChrome
        VisualPrimitives
        SharedTokens
        ThemeBoundary
    End Enum
End Namespace
