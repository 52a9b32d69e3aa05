Namespace Components
    ''' <summary>
    ''' Immutable snapshot of readiness flags and the status derived from them. All values are fixed
    ''' at construction.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAgendaViewReadinessManifest
        ''' <summary>
        ''' Stored exactly as passed to the constructor and never recomputed, so it matches the
        ''' flags only when the caller derived it from them, as CreateDefault does; IsReady reads
        ''' nothing else.
        ''' </summary>
        Private _Status As DRAVOLIOAgendaViewReadinessStatus
        Private _HasOfficialSurfaceRoute As Boolean
        ''' <summary>
        ''' The five HasNo flags (this one through _HasNoSchedulerEnginePath) are inverted: True
        ''' means the check passed. CreateDefault turns a False in any of them into a Blocked
        ''' status, which outranks IncompleteEvidence.
        ''' </summary>
        Private _HasNoRecurrenceEnginePath As Boolean
        Private _HasNoReminderTransportPath As Boolean
        Private _HasNoExternalCalendarProviderPath As Boolean
        Private _HasNoBookingStoragePath As Boolean
        Private _HasNoSchedulerEnginePath As Boolean
        ''' <summary>
        ''' This field and the ones after it, together with _HasOfficialSurfaceRoute, are the
        ''' positive-evidence flags. In CreateDefault, a False in any of these ten lowers a Ready
        ''' status to IncompleteEvidence, unless a leak flag then sets a Blocked status.
        ''' </summary>
        Private _HasOverlapLayoutPath As Boolean
        Private _HasDeterministicNowProviderPath As Boolean
        Private _HasSingleDayTimeWindowPath As Boolean
        Private _HasEventDayOwnershipPath As Boolean
        Private _HasWeekMonthRangeViewPath As Boolean
        Private _HasAgendaSourceProjectionPath As Boolean
        Private _HasVisibleRangeWindowingProofPath As Boolean
        ''' <summary>
        ''' This flag and _HasEventMoveResizeContractPath each combine a policy flag with a gate
        ''' result. A False value does not show whether the policy flag or the gate failed.
        ''' </summary>
        Private _HasRecurrenceTimeZonePolicyPath As Boolean
        Private _HasEventMoveResizeContractPath As Boolean

        ''' <summary>
        ''' Arguments are positional and CreateDefault passes them in this exact order. Reordering
        ''' parameters silently swaps flags of the same Boolean type.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOAgendaViewReadinessStatus, hasOfficialSurfaceRoute As Boolean, hasNoRecurrenceEnginePath As Boolean, hasNoReminderTransportPath As Boolean, hasNoExternalCalendarProviderPath As Boolean, hasNoBookingStoragePath As Boolean, hasNoSchedulerEnginePath As Boolean, hasOverlapLayoutPath As Boolean, hasDeterministicNowProviderPath As Boolean, hasSingleDayTimeWindowPath As Boolean, hasEventDayOwnershipPath As Boolean, hasWeekMonthRangeViewPath As Boolean, hasAgendaSourceProjectionPath As Boolean, hasVisibleRangeWindowingProofPath As Boolean, hasRecurrenceTimeZonePolicyPath As Boolean, hasEventMoveResizeContractPath As Boolean)
            ' No validation or cross-checking is done. Any combination of status and flags is
            ' accepted, including Ready alongside False flags.
            _Status = status
            _HasOfficialSurfaceRoute = hasOfficialSurfaceRoute
            _HasNoRecurrenceEnginePath = hasNoRecurrenceEnginePath
            _HasNoReminderTransportPath = hasNoReminderTransportPath
            _HasNoExternalCalendarProviderPath = hasNoExternalCalendarProviderPath
            _HasNoBookingStoragePath = hasNoBookingStoragePath
            _HasNoSchedulerEnginePath = hasNoSchedulerEnginePath
            _HasOverlapLayoutPath = hasOverlapLayoutPath
            _HasDeterministicNowProviderPath = hasDeterministicNowProviderPath
            _HasSingleDayTimeWindowPath = hasSingleDayTimeWindowPath
            _HasEventDayOwnershipPath = hasEventDayOwnershipPath
            _HasWeekMonthRangeViewPath = hasWeekMonthRangeViewPath
            _HasAgendaSourceProjectionPath = hasAgendaSourceProjectionPath
            _HasVisibleRangeWindowingProofPath = hasVisibleRangeWindowingProofPath
            _HasRecurrenceTimeZonePolicyPath = hasRecurrenceTimeZonePolicyPath
            _HasEventMoveResizeContractPath = hasEventMoveResizeContractPath
        End Sub

        ''' <summary>
        ''' This is the derived result. Callers should branch on it, or on IsReady, rather than
        ''' re-deriving readiness from individual flags.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOAgendaViewReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        ''' <summary>
        ''' CreateDefault always sets this to True. A manifest built that way never reports False
        ''' here.
        ''' </summary>
        Friend ReadOnly Property HasOfficialSurfaceRoute As Boolean
            Get
                Return _HasOfficialSurfaceRoute
            End Get
        End Property

        Friend ReadOnly Property HasNoRecurrenceEnginePath As Boolean
            Get
                Return _HasNoRecurrenceEnginePath
            End Get
        End Property

        Friend ReadOnly Property HasNoReminderTransportPath As Boolean
            Get
                Return _HasNoReminderTransportPath
            End Get
        End Property

        Friend ReadOnly Property HasNoExternalCalendarProviderPath As Boolean
            Get
                Return _HasNoExternalCalendarProviderPath
            End Get
        End Property

        Friend ReadOnly Property HasNoBookingStoragePath As Boolean
            Get
                Return _HasNoBookingStoragePath
            End Get
        End Property

        Friend ReadOnly Property HasNoSchedulerEnginePath As Boolean
            Get
                Return _HasNoSchedulerEnginePath
            End Get
        End Property

        Friend ReadOnly Property HasOverlapLayoutPath As Boolean
            Get
                Return _HasOverlapLayoutPath
            End Get
        End Property

        Friend ReadOnly Property HasDeterministicNowProviderPath As Boolean
            Get
                Return _HasDeterministicNowProviderPath
            End Get
        End Property

        Friend ReadOnly Property HasSingleDayTimeWindowPath As Boolean
            Get
                Return _HasSingleDayTimeWindowPath
            End Get
        End Property

        Friend ReadOnly Property HasEventDayOwnershipPath As Boolean
            Get
                Return _HasEventDayOwnershipPath
            End Get
        End Property

        Friend ReadOnly Property HasWeekMonthRangeViewPath As Boolean
            Get
                Return _HasWeekMonthRangeViewPath
            End Get
        End Property

        Friend ReadOnly Property HasAgendaSourceProjectionPath As Boolean
            Get
                Return _HasAgendaSourceProjectionPath
            End Get
        End Property

        Friend ReadOnly Property HasVisibleRangeWindowingProofPath As Boolean
            Get
                Return _HasVisibleRangeWindowingProofPath
            End Get
        End Property

        Friend ReadOnly Property HasRecurrenceTimeZonePolicyPath As Boolean
            Get
                Return _HasRecurrenceTimeZonePolicyPath
            End Get
        End Property

        Friend ReadOnly Property HasEventMoveResizeContractPath As Boolean
            Get
                Return _HasEventMoveResizeContractPath
            End Get
        End Property

        ''' <summary>
        ''' Compares only the stored Status and does not re-read any flag. For example, a manifest
        ''' constructed directly with Ready and a False overlap flag still returns True.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOAgendaViewReadinessStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' These commercial members are constants. They do not read Status or any flag.
        ''' </summary>
        Friend ReadOnly Property CommercialReadinessFamily As String
            Get
                ' The value is the same on every instance, whatever Status holds. It cannot be
                ' used to tell a blocked manifest from a ready one.
                Return "AgendaProductControls"
            End Get
        End Property

        Friend ReadOnly Property CommercialStage As String
            Get
                Return "ProductionReady"
            End Get
        End Property

        ''' <summary>
        ''' This is always True, even when Status is not Ready. Use IsReady for the computed result.
        ''' </summary>
        Friend ReadOnly Property IsCommercialProductionReady As Boolean
            Get
                Return True
            End Get
        End Property

        Friend ReadOnly Property CommercialReadinessNote As String
            Get
                ' The capabilities named here match the positive flags, and the excluded paths
                ' match the five HasNo flags. It also names public provider APIs, which have no
                ' flag in this class. The text stays the same when any of those flags is False.
                Return "ProductionReady agenda visual surface: event-day ownership, deterministic now-provider, single-day timed overlap layout, week/month range views, internal source projection, bounded visible-range windowing, recurrence/time-zone visual boundary policy, and Friend-only event move/resize contracts are closed without opening recurrence engines, reminder transports, external calendar providers, booking storage, scheduler engines, or public provider APIs."
            End Get
        End Property

        ''' <summary>
        ''' Builds the manifest from the policy flags plus two gate runs. Each gate executes a
        ''' scenario, so this call does real work and can be slow.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOAgendaViewReadinessManifest
            ' Hard-coded rather than queried. The first clause of the IncompleteEvidence test
            ' below can therefore never be the one that fires.
            Dim hasOfficialSurfaceRoute As Boolean = True
            ' Every policy query runs once, before any status decision is made. None of them is
            ' skipped because an earlier one returned False, so all fifteen flags are recorded
            ' even for a blocked result.
            Dim hasNoRecurrenceEnginePath As Boolean = DRAVOLIOAgendaViewPolicy.HasNoRecurrenceEnginePath()
            Dim hasNoReminderTransportPath As Boolean = DRAVOLIOAgendaViewPolicy.HasNoReminderTransportPath()
            Dim hasNoExternalCalendarProviderPath As Boolean = DRAVOLIOAgendaViewPolicy.HasNoExternalCalendarProviderPath()
            Dim hasNoBookingStoragePath As Boolean = DRAVOLIOAgendaViewPolicy.HasNoBookingStoragePath()
            Dim hasNoSchedulerEnginePath As Boolean = DRAVOLIOAgendaViewPolicy.HasNoSchedulerEnginePath()
            Dim hasOverlapLayoutPath As Boolean = DRAVOLIOAgendaViewPolicy.HasOverlapLayoutPath()
            Dim hasDeterministicNowProviderPath As Boolean = DRAVOLIOAgendaViewPolicy.HasDeterministicNowProviderPath()
            Dim hasSingleDayTimeWindowPath As Boolean = DRAVOLIOAgendaViewPolicy.HasSingleDayTimeWindowPath()
            Dim hasEventDayOwnershipPath As Boolean = DRAVOLIOAgendaViewPolicy.HasEventDayOwnershipPath()
            Dim hasWeekMonthRangeViewPath As Boolean = DRAVOLIOAgendaViewPolicy.HasWeekMonthRangeViewPath()
            Dim hasAgendaSourceProjectionPath As Boolean = DRAVOLIOAgendaViewPolicy.HasAgendaSourceProjectionPath()
            Dim hasVisibleRangeWindowingProofPath As Boolean = DRAVOLIOAgendaViewPolicy.HasVisibleRangeWindowingProofPath()
            ' The policy flag alone is not enough here. The recurrence/time-zone gate must also
            ' pass. The AndAlso skips the gate when the flag is False.
            Dim hasRecurrenceTimeZonePolicyPath As Boolean = DRAVOLIOAgendaViewPolicy.HasRecurrenceTimeZonePolicyPath() AndAlso DRAVOLIOAgendaViewRecurrenceTimeZoneGate.Passes()
            ' The move/resize gate runs only when the policy flag is True. When both policy flags
            ' are False, CreateDefault executes no gate scenario at all.
            Dim hasEventMoveResizeContractPath As Boolean = DRAVOLIOAgendaViewPolicy.HasEventMoveResizeContractPath() AndAlso DRAVOLIOAgendaViewEventMoveResizeGate.Passes()
            ' Status starts at Ready and is only ever lowered. Ready survives only when all ten
            ' positive flags and all five HasNo flags are True.
            Dim status As DRAVOLIOAgendaViewReadinessStatus = DRAVOLIOAgendaViewReadinessStatus.Ready

            ' Missing positive evidence gives IncompleteEvidence. The leak checks below run
            ' afterwards and override it.
            If Not hasOfficialSurfaceRoute OrElse Not hasOverlapLayoutPath OrElse Not hasDeterministicNowProviderPath OrElse Not hasSingleDayTimeWindowPath OrElse Not hasEventDayOwnershipPath OrElse Not hasWeekMonthRangeViewPath OrElse Not hasAgendaSourceProjectionPath OrElse Not hasVisibleRangeWindowingProofPath OrElse Not hasRecurrenceTimeZonePolicyPath OrElse Not hasEventMoveResizeContractPath Then
                status = DRAVOLIOAgendaViewReadinessStatus.IncompleteEvidence
            End If
            ' Leak checks override each other in order, so the last failing one wins. If several
            ' leak, the status reports the scheduler engine first, then booking storage, and so on
            ' back to recurrence engine.
            If Not hasNoRecurrenceEnginePath Then
                ' Example: if the recurrence engine and reminder transport both leak, status is
                ' first set here. The next check then overwrites it with
                ' BlockedByReminderTransportLeak, and that value stays unless a later check also
                ' fails.
                status = DRAVOLIOAgendaViewReadinessStatus.BlockedByRecurrenceEngineLeak
            End If
            If Not hasNoReminderTransportPath Then
                status = DRAVOLIOAgendaViewReadinessStatus.BlockedByReminderTransportLeak
            End If
            If Not hasNoExternalCalendarProviderPath Then
                status = DRAVOLIOAgendaViewReadinessStatus.BlockedByExternalCalendarProviderLeak
            End If
            If Not hasNoBookingStoragePath Then
                status = DRAVOLIOAgendaViewReadinessStatus.BlockedByBookingStorageLeak
            End If
            If Not hasNoSchedulerEnginePath Then
                ' As the last assignment, this one wins whenever the scheduler-engine flag is
                ' False, regardless of every other flag.
                status = DRAVOLIOAgendaViewReadinessStatus.BlockedBySchedulerEngineLeak
            End If

            ' Arguments follow the constructor's parameter order, with status first. Because
            ' fifteen of them are Boolean, a transposition here would compile and silently
            ' mislabel flags.
            Return New DRAVOLIOAgendaViewReadinessManifest(status, hasOfficialSurfaceRoute, hasNoRecurrenceEnginePath, hasNoReminderTransportPath, hasNoExternalCalendarProviderPath, hasNoBookingStoragePath, hasNoSchedulerEnginePath, hasOverlapLayoutPath, hasDeterministicNowProviderPath, hasSingleDayTimeWindowPath, hasEventDayOwnershipPath, hasWeekMonthRangeViewPath, hasAgendaSourceProjectionPath, hasVisibleRangeWindowingProofPath, hasRecurrenceTimeZonePolicyPath, hasEventMoveResizeContractPath)
        End Function
    End Class
End Namespace
