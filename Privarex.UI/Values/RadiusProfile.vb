' A radius scale for each layer plus a capsule flag; unset fields hold Ss and False.
Namespace Values
Friend Structure RadiusProfile
    Friend Surface As RadiusScale
    Friend Interaction As RadiusScale
    Friend Shadow As RadiusScale
    Friend IsCapsule As Boolean
End Structure
End Namespace
