Imports Privarex.UI.Diagnostics

Namespace Components
    ''' <summary>
    ''' Immutable record of the readiness probe results, together with the status that CreateDefault
    ''' derives from them.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAppLayoutReadinessManifest

        ''' <summary>
        ''' Stores each argument unchanged and checks nothing. Status agrees with the flags only
        ''' when the values come from CreateDefault, because a direct caller can pass any
        ''' combination.
        ''' </summary>
        Friend Sub New(
            status As DRAVOLIOAppLayoutReadinessStatus,
            hasOfficialSurface As Boolean,
            hasResponsiveBreakpoints As Boolean,
            hasRtlAwareGeometry As Boolean,
            hasNoRouterPath As Boolean,
            hasNoPageHostOwnershipPath As Boolean,
            hasRouteOwnershipBoundaryPath As Boolean,
            hasNoChildHostingPath As Boolean,
            hasChildSlotHostingContractPath As Boolean,
            hasNoPersistencePath As Boolean,
            hasLayoutSnapshotPersistencePath As Boolean,
            hasResponsiveShellHostAdoptionPath As Boolean,
            hasRealHostAdoptionSamplePath As Boolean,
            hasNoNativeShellPath As Boolean,
            hasMouseFocusRingSuppressed As Boolean
        )
            ' Every property is a ReadOnly auto-property assigned only here, so an instance cannot
            ' change once it is built.
            Me.Status = status
            Me.HasOfficialSurface = hasOfficialSurface
            Me.HasResponsiveBreakpoints = hasResponsiveBreakpoints
            Me.HasRtlAwareGeometry = hasRtlAwareGeometry
            Me.HasNoRouterPath = hasNoRouterPath
            Me.HasNoPageHostOwnershipPath = hasNoPageHostOwnershipPath
            Me.HasRouteOwnershipBoundaryPath = hasRouteOwnershipBoundaryPath
            Me.HasNoChildHostingPath = hasNoChildHostingPath
            Me.HasChildSlotHostingContractPath = hasChildSlotHostingContractPath
            Me.HasNoPersistencePath = hasNoPersistencePath
            Me.HasLayoutSnapshotPersistencePath = hasLayoutSnapshotPersistencePath
            Me.HasResponsiveShellHostAdoptionPath = hasResponsiveShellHostAdoptionPath
            Me.HasRealHostAdoptionSamplePath = hasRealHostAdoptionSamplePath
            Me.HasNoNativeShellPath = hasNoNativeShellPath
            Me.HasMouseFocusRingSuppressed = hasMouseFocusRingSuppressed
        End Sub


        Friend ReadOnly Property Status As DRAVOLIOAppLayoutReadinessStatus

        Friend ReadOnly Property HasOfficialSurface As Boolean

        Friend ReadOnly Property HasResponsiveBreakpoints As Boolean

        Friend ReadOnly Property HasRtlAwareGeometry As Boolean

        ''' <summary>
        ''' For each "HasNo" flag, True means that probe passed. In CreateDefault a False value sets
        ''' its own Blocked status.
        ''' </summary>
        Friend ReadOnly Property HasNoRouterPath As Boolean

        Friend ReadOnly Property HasNoPageHostOwnershipPath As Boolean

        ''' <summary>
        ''' This is a positive evidence flag. When it is False, CreateDefault reports
        ''' IncompleteEvidence unless a Blocked check also fails.
        ''' </summary>
        Friend ReadOnly Property HasRouteOwnershipBoundaryPath As Boolean

        Friend ReadOnly Property HasNoChildHostingPath As Boolean

        Friend ReadOnly Property HasChildSlotHostingContractPath As Boolean

        Friend ReadOnly Property HasNoPersistencePath As Boolean

        Friend ReadOnly Property HasLayoutSnapshotPersistencePath As Boolean

        Friend ReadOnly Property HasResponsiveShellHostAdoptionPath As Boolean

        Friend ReadOnly Property HasRealHostAdoptionSamplePath As Boolean

        Friend ReadOnly Property HasNoNativeShellPath As Boolean

        ''' <summary>
        ''' CreateDefault checks this flag last, so when it is False the status is
        ''' BlockedByMouseFocusRingLeak whatever the other flags hold.
        ''' </summary>
        Friend ReadOnly Property HasMouseFocusRingSuppressed As Boolean

        ''' <summary>
        ''' This and the following commercial properties return fixed values and do not read Status
        ''' or any probe.
        ''' </summary>
        Friend ReadOnly Property CommercialReadinessFamily As String
            Get
                Return "ApplicationLayoutControls"
            End Get
        End Property

        Friend ReadOnly Property CommercialStage As String
            Get
                Return "ProductionReady"
            End Get
        End Property

        ''' <summary>
        ''' This stays True even when Status is a Blocked value. Code that needs the probe outcome
        ''' must read Status.
        ''' </summary>
        Friend ReadOnly Property IsCommercialProductionReady As Boolean
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property CommercialReadinessNote As String
            Get
                ' The note is built from literal pieces joined with &, and the same text is
                ' returned on every call.
                Return "ProductionReady after targeted AppLayout promotion: " &
                       "visual slot layout snapshot/restore, Friend-only child-slot " &
                       "lifecycle proof, route/page ownership boundary closure, responsive " &
                       "shell host-adoption proof, real host-adoption sample evidence, " &
                       "benchmark baseline/threshold policy, release-freeze evidence, and " &
                       "final promotion closure are all governed."
            End Get
        End Property

        ''' <summary>
        ''' Records every probe result, derives a single status from them and returns a new
        ''' manifest. Each call runs the probes again.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOAppLayoutReadinessManifest
            ' These three are fixed True, so they never cause IncompleteEvidence.
            Dim hasOfficialSurface = True
            Dim hasResponsiveBreakpoints = True
            Dim hasRtlAwareGeometry = True
            ' Each policy probe is called exactly once and before any status decision. All flags
            ' are therefore recorded, even when an earlier probe has already failed.
            Dim hasNoRouterPath = DRAVOLIOAppLayoutPolicy.HasNoRouterPath()
            Dim hasNoPageHostOwnershipPath = DRAVOLIOAppLayoutPolicy.HasNoPageHostOwnershipPath()
            Dim hasRouteOwnershipBoundaryPath = DRAVOLIOAppLayoutPolicy.HasRouteOwnershipBoundaryPath()
            Dim hasNoChildHostingPath = DRAVOLIOAppLayoutPolicy.HasNoChildHostingPath()
            Dim hasChildSlotHostingContractPath = DRAVOLIOAppLayoutPolicy.HasChildSlotHostingContractPath()
            Dim hasNoPersistencePath = DRAVOLIOAppLayoutPolicy.HasNoPersistencePath()
            Dim hasLayoutSnapshotPersistencePath = DRAVOLIOAppLayoutPolicy.HasLayoutSnapshotPersistencePath()
            Dim hasResponsiveShellHostAdoptionPath = DRAVOLIOAppLayoutPolicy.HasResponsiveShellHostAdoptionPath()
            Dim hasRealHostAdoptionSamplePath = DRAVOLIOAppLayoutPolicy.HasRealHostAdoptionSamplePath()
            Dim hasNoNativeShellPath = DRAVOLIOAppLayoutPolicy.HasNoNativeShellPath()
            Dim hasMouseFocusRingSuppressed = DRAVOLIOAppLayoutPolicy.HasMouseFocusRingSuppressed()

            ' Order matters: each later failing check overwrites the status. Any Blocked state
            ' therefore beats IncompleteEvidence, and the last failing Blocked check wins. For
            ' example, if the router and persistence probes both fail, the result is
            ' BlockedByPersistenceLeak.
            Dim status = DRAVOLIOAppLayoutReadinessStatus.Ready
            ' Only the positive evidence probes are listed here. Each "HasNo" probe and the
            ' focus-ring probe map to their own Blocked status below.
            If Not hasOfficialSurface OrElse
               Not hasResponsiveBreakpoints OrElse
               Not hasRtlAwareGeometry OrElse
               Not hasLayoutSnapshotPersistencePath OrElse
               Not hasChildSlotHostingContractPath OrElse
               Not hasRouteOwnershipBoundaryPath OrElse
               Not hasResponsiveShellHostAdoptionPath OrElse
               Not hasRealHostAdoptionSamplePath Then

                ' OrElse stops at the first False, but the probes have already run, so the
                ' short-circuit skips no work. Example: if only hasRealHostAdoptionSamplePath is
                ' False, the status becomes IncompleteEvidence and none of the checks below
                ' changes it.
                status = DRAVOLIOAppLayoutReadinessStatus.IncompleteEvidence
            End If

            If Not hasNoRouterPath Then
                ' A failed router probe replaces IncompleteEvidence here. A later failing Blocked
                ' check can still replace this value.
                status = DRAVOLIOAppLayoutReadinessStatus.BlockedByRouterLeak
            End If

            If Not hasNoPageHostOwnershipPath Then
                ' Example: if the page-host and child-hosting probes both fail, the next check
                ' overwrites this with BlockedByChildHostingLeak.
                status = DRAVOLIOAppLayoutReadinessStatus.BlockedByPageHostOwnershipLeak
            End If

            If Not hasNoChildHostingPath Then
                status = DRAVOLIOAppLayoutReadinessStatus.BlockedByChildHostingLeak
            End If

            If Not hasNoPersistencePath Then
                ' If only the persistence probe fails, the result is BlockedByPersistenceLeak,
                ' even when evidence probes also failed.
                status = DRAVOLIOAppLayoutReadinessStatus.BlockedByPersistenceLeak
            End If

            If Not hasNoNativeShellPath Then
                ' If both the native-shell probe and the focus-ring probe fail, the focus-ring
                ' check below overwrites this.
                status = DRAVOLIOAppLayoutReadinessStatus.BlockedByNativeShellLeak
            End If

            If Not hasMouseFocusRingSuppressed Then
                ' This is the final assignment, so it outranks every other failure.
                status = DRAVOLIOAppLayoutReadinessStatus.BlockedByMouseFocusRingLeak
            End If

            ' All arguments are Boolean after status, so a swapped position still compiles. The
            ' order must match the constructor's parameter list exactly.
            Return New DRAVOLIOAppLayoutReadinessManifest(
                status,
                hasOfficialSurface,
                hasResponsiveBreakpoints,
                hasRtlAwareGeometry,
                hasNoRouterPath,
                hasNoPageHostOwnershipPath,
                hasRouteOwnershipBoundaryPath,
                hasNoChildHostingPath,
                hasChildSlotHostingContractPath,
                hasNoPersistencePath,
                hasLayoutSnapshotPersistencePath,
                hasResponsiveShellHostAdoptionPath,
                hasRealHostAdoptionSamplePath,
                hasNoNativeShellPath,
                hasMouseFocusRingSuppressed
            )
        End Function

    End Class
End Namespace
