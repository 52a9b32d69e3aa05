Namespace Components

    ''' <summary>
    ''' Immutable readiness record for the calendar view. A null name is stored as an empty string.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCalendarViewReadinessManifest

        ''' <summary>
        ''' Stores every argument unchanged without checking them against each other. Only
        ''' CreateDefault keeps Status consistent with the three HasNo flags, so a manifest built
        ''' directly here can carry any combination.
        ''' </summary>
        Friend Sub New(name As String,
                       status As DRAVOLIOCalendarViewReadinessStatus,
                       hasArchitectureContract As Boolean,
                       hasApplicationGateway As Boolean,
                       hasThemeSurfaceRoute As Boolean,
                       hasSizeLayoutRoute As Boolean,
                       hasCultureWeekStartRoute As Boolean,
                       hasRtlRoute As Boolean,
                       hasNoAgendaStorePath As Boolean,
                       hasNoSchedulerEnginePath As Boolean,
                       hasNoExternalCalendarProviderPath As Boolean)

            Me.Name = If(name, String.Empty)
            Me.Status = status
            Me.HasArchitectureContract = hasArchitectureContract
            Me.HasApplicationGateway = hasApplicationGateway
            Me.HasThemeSurfaceRoute = hasThemeSurfaceRoute
            Me.HasSizeLayoutRoute = hasSizeLayoutRoute
            Me.HasCultureWeekStartRoute = hasCultureWeekStartRoute
            Me.HasRtlRoute = hasRtlRoute
            Me.HasNoAgendaStorePath = hasNoAgendaStorePath
            Me.HasNoSchedulerEnginePath = hasNoSchedulerEnginePath
            Me.HasNoExternalCalendarProviderPath = hasNoExternalCalendarProviderPath
        End Sub

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property Status As DRAVOLIOCalendarViewReadinessStatus

        Friend ReadOnly Property HasArchitectureContract As Boolean

        Friend ReadOnly Property HasApplicationGateway As Boolean

        Friend ReadOnly Property HasThemeSurfaceRoute As Boolean

        Friend ReadOnly Property HasSizeLayoutRoute As Boolean

        Friend ReadOnly Property HasCultureWeekStartRoute As Boolean

        Friend ReadOnly Property HasRtlRoute As Boolean

        ''' <summary>
        ''' For the three HasNo flags, True means the path is absent, which CreateDefault treats as
        ''' a closed boundary. False on the scheduler or provider flag is what produces a Blocked
        ''' status there.
        ''' </summary>
        Friend ReadOnly Property HasNoAgendaStorePath As Boolean

        Friend ReadOnly Property HasNoSchedulerEnginePath As Boolean

        Friend ReadOnly Property HasNoExternalCalendarProviderPath As Boolean

        ''' <summary>
        ''' Both Ready and ReadyWithAgendaBoundary count as ready; every other status does not.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' The result depends on Status alone, not on the individual flags. A manifest
                ' constructed directly with Ready and every flag False still reports ready.
                Return Status = DRAVOLIOCalendarViewReadinessStatus.Ready OrElse
                       Status = DRAVOLIOCalendarViewReadinessStatus.ReadyWithAgendaBoundary
            End Get
        End Property

        ''' <summary>
        ''' The six contract and route flags are hard-coded True. The name is fixed, and only the
        ''' three boundary flags and the status vary with the policy.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOCalendarViewReadinessManifest
            ' Each policy query runs once, and its value feeds both the status decision and the
            ' stored flag, so the two cannot disagree within one manifest.
            Dim agendaBoundaryClosed As Boolean = DRAVOLIOCalendarViewPolicy.HasNoAgendaStorePath()
            Dim schedulerBoundaryClosed As Boolean = DRAVOLIOCalendarViewPolicy.HasNoSchedulerEnginePath()
            Dim providerBoundaryClosed As Boolean = DRAVOLIOCalendarViewPolicy.HasNoExternalCalendarProviderPath()

            ' Starts at Ready, and the later checks can only overwrite it. Any other final status
            ' therefore means at least one check fired.
            Dim readinessStatus As DRAVOLIOCalendarViewReadinessStatus =
                DRAVOLIOCalendarViewReadinessStatus.Ready

            ' The provider check runs after this one, so when both boundaries are open the status
            ' is BlockedByExternalProvider.
            If Not schedulerBoundaryClosed Then
                readinessStatus = DRAVOLIOCalendarViewReadinessStatus.BlockedBySchedulerEngine
            End If

            ' Example: with the scheduler closed and the provider open, the status becomes
            ' BlockedByExternalProvider. With the scheduler open and the provider closed, it stays
            ' BlockedBySchedulerEngine from the step above.
            If Not providerBoundaryClosed Then
                readinessStatus = DRAVOLIOCalendarViewReadinessStatus.BlockedByExternalProvider
            End If

            ' The agenda label is applied only while the status is still Ready, so it never hides
            ' a blocked state. With the current policy constants the result is
            ' ReadyWithAgendaBoundary.
            If agendaBoundaryClosed AndAlso readinessStatus = DRAVOLIOCalendarViewReadinessStatus.Ready Then
                ' If the agenda boundary is open but the other two are closed, the status stays
                ' plain Ready, which IsReady also accepts.
                readinessStatus = DRAVOLIOCalendarViewReadinessStatus.ReadyWithAgendaBoundary
            End If

            ' The stored boundary flags are the same locals the status was computed from, so a
            ' reader can recompute Status from the manifest's own fields.
            Return New DRAVOLIOCalendarViewReadinessManifest(
                "DRAVOLIOCalendarView",
                readinessStatus,
                hasArchitectureContract:=True,
                hasApplicationGateway:=True,
                hasThemeSurfaceRoute:=True,
                hasSizeLayoutRoute:=True,
                hasCultureWeekStartRoute:=True,
                hasRtlRoute:=True,
                hasNoAgendaStorePath:=agendaBoundaryClosed,
                hasNoSchedulerEnginePath:=schedulerBoundaryClosed,
                hasNoExternalCalendarProviderPath:=providerBoundaryClosed)
        End Function

    End Class

End Namespace
