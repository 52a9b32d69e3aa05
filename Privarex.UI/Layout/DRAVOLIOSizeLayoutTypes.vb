' Declares the value sets for size layout code. These are the public size profiles plus
' friend-only lists of source contract surfaces and statuses, weak path kinds and statuses, and
' runtime verification findings with three severities. Every member takes an implicit value
' counted from 0 in declaration order, so inserting a member renumbers each later one.
Namespace Layout

    ''' <summary>
    ''' Named layout size profiles resolved to DPI-independent logical pixels.
    ''' </summary>
    Public Enum DRAVOLIOSizeProfileKind
        Compact
        ''' <summary>
        ''' Default is bracketed because it is a Visual Basic keyword; its value is 1.
        ''' </summary>
        [Default]
        Comfortable
        Large
        TouchFriendly
    End Enum

    Friend Enum DRAVOLIOSizeLayoutSourceContractSurface
        SizeTokens
        LayoutEngine
        ApplicationConsumer
        ComponentContract
        FloatSurface
        RuntimePresentation
        CompatibilityApi
        Documentation
    End Enum

    Friend Enum DRAVOLIOSizeLayoutSourceContractStatus
        ''' <summary>
        ''' Closed 0, EngineOwned 1 and PendingReview 3 match the weak path status values, but slot
        ''' 2 is CompatibilityAllowed here and CompatibilityOnly there.
        ''' </summary>
        Closed
        EngineOwned
        CompatibilityAllowed
        PendingReview
    End Enum

    Friend Enum DRAVOLIOSizeLayoutWeakPathKind
        CompositionParticipantFallback
        IntrinsicFallbackRegistry
        FloatSurfaceFallback
        PopupAnchorFallback
        LocalPlacementContext
        SourceAuditCoverage
    End Enum

    Friend Enum DRAVOLIOSizeLayoutWeakPathStatus
        Closed
        EngineOwned
        CompatibilityOnly
        PendingReview
    End Enum

    Friend Enum DRAVOLIOSizeLayoutRuntimeVerificationFindingKind
        ResponsiveModeTransition
        RuntimeSizeProfilePropagation
        DpiBoundsConversion
        ScaledFactsFinite
        TinyBoundsProtection
        HitVisualOverflowContract
        ResponsiveConsumptionClosure

        ''' <summary>
        ''' The blank line does not restart numbering, so BypassClosure is 7.
        ''' </summary>
        BypassClosure
        WeakPathClosure
        BehavioralLockdownClosure
        SourceContractClosure
        MigrationClosure
        SurfaceBoundaryClosure
        SellabilityLockdownClosure
        CompositionRuntimeStressClosure
        DirectControlsScalabilityClosure
    End Enum

    Friend Enum DRAVOLIOSizeLayoutRuntimeVerificationFindingSeverity
        Info
        Warning
        [Error]
    End Enum

End Namespace
