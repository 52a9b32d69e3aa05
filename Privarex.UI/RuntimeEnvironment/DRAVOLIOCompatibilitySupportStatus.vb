Namespace RuntimeEnvironment
    ''' <summary>
    ''' Describes the support level declared for a compatibility target.
    ''' </summary>
    Friend Enum DRAVOLIOCompatibilitySupportStatus
        ''' <summary>
        ''' Supported is member zero, so an unassigned target reads as Supported.
        ''' </summary>
        Supported
        SupportedWithKnownBoundary
        Unsupported
    End Enum
End Namespace
