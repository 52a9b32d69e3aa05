' Layers a radius applies to, the same three that RadiusProfile gives scales for.
Namespace Values
Friend Enum RadiusLayer
    Surface
    Interaction
    Shadow
End Enum
End Namespace
