' Records whether the navigation rail meets a fixed list of conditions and condenses them into one
' status. CreateDefault gathers the flags from DRAVOLIONavigationRailPolicy, setting the
' control-surface flag to True directly. The constructor only stores the values, so a manifest's
' flags and status are fixed once it is created.
Option Strict On
Option Explicit On

Namespace Components
    Friend NotInheritable Class DRAVOLIONavigationRailReadinessManifest
        ''' <summary>
        ''' Stores the values as given and does not check that the status agrees with the flags, so
        ''' anyone building a manifest directly must keep them consistent.
        ''' </summary>
        Friend Sub New(status As DRAVOLIONavigationRailReadinessStatus, hasOfficialControlSurface As Boolean, hasNoAppRouterPath As Boolean, hasNoPageHostOwnershipPath As Boolean, hasNoDrawerReplacementPath As Boolean, hasNoContentHostingPath As Boolean, hasNoNativeMenuPath As Boolean, hasMouseFocusRingSuppressed As Boolean)
            _Status = status
            _HasOfficialControlSurface = hasOfficialControlSurface
            _HasNoAppRouterPath = hasNoAppRouterPath
            _HasNoPageHostOwnershipPath = hasNoPageHostOwnershipPath
            _HasNoDrawerReplacementPath = hasNoDrawerReplacementPath
            _HasNoContentHostingPath = hasNoContentHostingPath
            _HasNoNativeMenuPath = hasNoNativeMenuPath
            _HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
        End Sub

        Friend ReadOnly Property Status As DRAVOLIONavigationRailReadinessStatus
        Friend ReadOnly Property HasOfficialControlSurface As Boolean
        Friend ReadOnly Property HasNoAppRouterPath As Boolean
        Friend ReadOnly Property HasNoPageHostOwnershipPath As Boolean
        Friend ReadOnly Property HasNoDrawerReplacementPath As Boolean
        Friend ReadOnly Property HasNoContentHostingPath As Boolean
        Friend ReadOnly Property HasNoNativeMenuPath As Boolean
        Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean

        ''' <summary>
        ''' With the policy checks all returning True, this yields Ready.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIONavigationRailReadinessManifest
            Dim hasOfficialControlSurface = True
            Dim hasNoAppRouterPath = DRAVOLIONavigationRailPolicy.HasNoAppRouterPath()
            Dim hasNoPageHostOwnershipPath = DRAVOLIONavigationRailPolicy.HasNoPageHostOwnershipPath()
            Dim hasNoDrawerReplacementPath = DRAVOLIONavigationRailPolicy.HasNoDrawerReplacementPath()
            Dim hasNoContentHostingPath = DRAVOLIONavigationRailPolicy.HasNoContentHostingPath()
            Dim hasNoNativeMenuPath = DRAVOLIONavigationRailPolicy.HasNoNativeMenuPath()
            Dim hasMouseFocusRingSuppressed = DRAVOLIONavigationRailPolicy.HasMouseFocusRingSuppressed()

            ' Status starts at Ready and each failed check overwrites it, so the last failing
            ' check in this order wins. If both the app router and native menu checks fail, the
            ' result is BlockedByNativeMenuLeak, and a missing control surface is reported only
            ' when every other check passes. Reordering these lines changes which problem is
            ' reported.
            Dim status = DRAVOLIONavigationRailReadinessStatus.Ready
            If Not hasOfficialControlSurface Then status = DRAVOLIONavigationRailReadinessStatus.IncompleteEvidence
            If Not hasNoAppRouterPath Then status = DRAVOLIONavigationRailReadinessStatus.BlockedByAppRouterLeak
            If Not hasNoPageHostOwnershipPath Then status = DRAVOLIONavigationRailReadinessStatus.BlockedByPageHostOwnershipLeak
            If Not hasNoDrawerReplacementPath Then status = DRAVOLIONavigationRailReadinessStatus.BlockedByDrawerReplacementLeak
            If Not hasNoContentHostingPath Then status = DRAVOLIONavigationRailReadinessStatus.BlockedByContentHostingLeak
            If Not hasNoNativeMenuPath Then status = DRAVOLIONavigationRailReadinessStatus.BlockedByNativeMenuLeak
            If Not hasMouseFocusRingSuppressed Then status = DRAVOLIONavigationRailReadinessStatus.BlockedByMouseFocusRingLeak

            Return New DRAVOLIONavigationRailReadinessManifest(
                status:=status,
                hasOfficialControlSurface:=hasOfficialControlSurface,
                hasNoAppRouterPath:=hasNoAppRouterPath,
                hasNoPageHostOwnershipPath:=hasNoPageHostOwnershipPath,
                hasNoDrawerReplacementPath:=hasNoDrawerReplacementPath,
                hasNoContentHostingPath:=hasNoContentHostingPath,
                hasNoNativeMenuPath:=hasNoNativeMenuPath,
                hasMouseFocusRingSuppressed:=hasMouseFocusRingSuppressed
            )
        End Function
    End Class
End Namespace
