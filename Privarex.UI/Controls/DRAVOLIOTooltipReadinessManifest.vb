Imports Privarex.UI.Values

Namespace Controls

    ''' <summary>
    ''' Fixed snapshot of tooltip feature flags. Fields are set only in the constructor.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOTooltipReadinessManifest

#Region "Fields"

        ''' <summary>
        ''' Status is stored exactly as passed, and nothing here checks it against the six flags, so
        ''' a Ready status can sit beside any mix of flag values.
        ''' </summary>
        Private _Status As DRAVOLIOTooltipReadinessStatus
        Private _HasVisualPolicy As Boolean
        Private _HasDelayGracePolicy As Boolean
        Private _HasRtlTextPolicy As Boolean
        Private _HasFloatRuntimeBoundary As Boolean
        ''' <summary>
        ''' The *Absent flags are True when the route does not exist, the opposite polarity of the
        ''' Has* flags.
        ''' </summary>
        Private _PublicTooltipContentRouteAbsent As Boolean
        ''' <summary>
        ''' It has the same polarity as PublicTooltipContentRouteAbsent: True means no parallel
        ''' tooltip service route exists, as HasNoParallelTooltipServiceRoute reports in
        ''' DRAVOLIOTooltipVisualPolicy.
        ''' </summary>
        Private _ParallelTooltipServiceAbsent As Boolean

#End Region

#Region "Properties"

        ''' <summary>
        ''' Each property returns its field unchanged, and none combines Status with the flags, so
        ''' any overall readiness check has to read them together.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOTooltipReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property HasVisualPolicy As Boolean
            Get
                Return _HasVisualPolicy
            End Get
        End Property

        Friend ReadOnly Property HasDelayGracePolicy As Boolean
            Get
                Return _HasDelayGracePolicy
            End Get
        End Property

        Friend ReadOnly Property HasRtlTextPolicy As Boolean
            Get
                Return _HasRtlTextPolicy
            End Get
        End Property

        Friend ReadOnly Property HasFloatRuntimeBoundary As Boolean
            Get
                Return _HasFloatRuntimeBoundary
            End Get
        End Property

        ''' <summary>
        ''' For this flag and ParallelTooltipServiceAbsent, True is the value CreateCurrent sets. So
        ''' a test that every flag is True holds for the current snapshot despite the mixed
        ''' polarity.
        ''' </summary>
        Friend ReadOnly Property PublicTooltipContentRouteAbsent As Boolean
            Get
                Return _PublicTooltipContentRouteAbsent
            End Get
        End Property

        Friend ReadOnly Property ParallelTooltipServiceAbsent As Boolean
            Get
                Return _ParallelTooltipServiceAbsent
            End Get
        End Property

#End Region

#Region "Construction"

        ''' <summary>
        ''' Arguments map to fields one for one, in declaration order. Six Booleans in a row can be
        ''' swapped silently in a positional call, and CreateCurrent passes each one by name to
        ''' avoid this.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOTooltipReadinessStatus,
                       hasVisualPolicy As Boolean,
                       hasDelayGracePolicy As Boolean,
                       hasRtlTextPolicy As Boolean,
                       hasFloatRuntimeBoundary As Boolean,
                       publicTooltipContentRouteAbsent As Boolean,
                       parallelTooltipServiceAbsent As Boolean)

            _Status = status
            _HasVisualPolicy = hasVisualPolicy
            _HasDelayGracePolicy = hasDelayGracePolicy
            _HasRtlTextPolicy = hasRtlTextPolicy
            _HasFloatRuntimeBoundary = hasFloatRuntimeBoundary
            _PublicTooltipContentRouteAbsent = publicTooltipContentRouteAbsent
            _ParallelTooltipServiceAbsent = parallelTooltipServiceAbsent
        End Sub

        ''' <summary>
        ''' Every value here is a literal and is not read from DRAVOLIOTooltipVisualPolicy's Has*
        ''' functions, so change both together to keep them in agreement.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOTooltipReadinessManifest
            ' The two *Absent arguments match HasNoPublicTooltipContentRoute and
            ' HasNoParallelTooltipServiceRoute, and hasFloatRuntimeBoundary matches
            ' HasFloatRuntimeBoundary. All three of those return True today, and so do the
            ' literals here.
            Return New DRAVOLIOTooltipReadinessManifest(
                DRAVOLIOTooltipReadinessStatus.Ready,
                hasVisualPolicy:=True,
                hasDelayGracePolicy:=True,
                hasRtlTextPolicy:=True,
                hasFloatRuntimeBoundary:=True,
                publicTooltipContentRouteAbsent:=True,
                parallelTooltipServiceAbsent:=True)
        End Function

#End Region

    End Class

End Namespace
