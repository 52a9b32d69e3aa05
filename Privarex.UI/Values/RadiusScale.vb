' Seven radius size steps; Ss, at zero, is what an unset RadiusProfile field holds.
Namespace Values
Friend Enum RadiusScale
    Ss
    Sm
    Sl
    Mm
    Ml
    Ll
    Lx
End Enum
End Namespace
