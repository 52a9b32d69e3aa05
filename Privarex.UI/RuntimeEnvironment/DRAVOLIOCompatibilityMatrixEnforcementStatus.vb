Namespace RuntimeEnvironment
    ''' <summary>
    ''' Describes whether two sides of the compatibility baseline agree.
    ''' </summary>
    Friend Enum DRAVOLIOCompatibilityMatrixEnforcementStatus
        ''' <summary>
        ''' Aligned is member zero, so an unassigned status reads as Aligned.
        ''' </summary>
        Aligned
        AlignedWithKnownBoundary
        MissingEvidence
        Blocked
    End Enum
End Namespace
