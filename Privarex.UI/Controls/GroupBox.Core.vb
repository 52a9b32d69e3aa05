' Declares the group box's public border recipe, border strength, surface source and title plate
' strength, plus Friend readiness outcomes.
Namespace Controls
    Public Enum DRAVOLIOGroupBoxBorderRecipe
        ListSurface
        AcrylicSurface
    End Enum

    Public Enum DRAVOLIOGroupBoxBorderStrength
        ''' <summary>
        ''' Values run 1 to 6, so a default strength of 0 matches no level.
        ''' </summary>
        Level1 = 1
        Level2 = 2
        Level3 = 3
        Level4 = 4
        Level5 = 5
        Level6 = 6
    End Enum

    Friend Enum DRAVOLIOGroupBoxReadinessStatus
        Ready
        MissingSurfacePolicy
        MissingMaterialRoute
        MissingChildSlotPolicy
        BoundaryViolation
    End Enum

    Public Enum DRAVOLIOGroupBoxSurfaceSource
        Acrylic
        Plain
        TransparentFrame
    End Enum

    Public Enum DRAVOLIOGroupBoxTitlePlateStrength
        Soft
        Premium
        Strong
    End Enum
End Namespace
