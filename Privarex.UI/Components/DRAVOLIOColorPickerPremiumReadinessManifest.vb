Namespace Components
''' <summary>
''' Immutable readiness flags. Status reports the first failing check.
''' </summary>
Friend NotInheritable Class DRAVOLIOColorPickerPremiumReadinessManifest

    ''' <summary>
    ''' Each field is written only by the constructor and exposed through a read-only property, so
    ''' an instance's flags and its Status cannot change after construction.
    ''' </summary>
    Private _HasCircularWheelComposition As Boolean
    Private _HasDedicatedPreviewComposition As Boolean
    Private _HasRoleArcIdentity As Boolean
    Private _HasApplyPreviewConnector As Boolean
    Private _HasPointerHoverPressedEvidence As Boolean
    ''' <summary>
    ''' Polarity differs from the Has flags: True here is the passing value, while for
    ''' PublicApiExpanded on the next line True is the failing value.
    ''' </summary>
    Private _ParallelColorRouteAbsent As Boolean
    Private _PublicApiExpanded As Boolean

    ''' <summary>
    ''' All seven parameters are Boolean and taken by position in field order, so swapping two
    ''' arguments still compiles; named arguments, as CreateDefault uses for the last four, guard
    ''' against that.
    ''' </summary>
    Friend Sub New(hasCircularWheelComposition As Boolean,
                   hasDedicatedPreviewComposition As Boolean,
                   hasRoleArcIdentity As Boolean,
                   hasApplyPreviewConnector As Boolean,
                   hasPointerHoverPressedEvidence As Boolean,
                   parallelColorRouteAbsent As Boolean,
                   publicApiExpanded As Boolean)
        ' Assignments map each parameter to its field one to one, with no validation or combining
        ' here, so every rule about which flags pass lives only in Status.
        _HasCircularWheelComposition = hasCircularWheelComposition
        _HasDedicatedPreviewComposition = hasDedicatedPreviewComposition
        _HasRoleArcIdentity = hasRoleArcIdentity
        _HasApplyPreviewConnector = hasApplyPreviewConnector
        _HasPointerHoverPressedEvidence = hasPointerHoverPressedEvidence
        _ParallelColorRouteAbsent = parallelColorRouteAbsent
        _PublicApiExpanded = publicApiExpanded
    End Sub

    Friend ReadOnly Property HasCircularWheelComposition As Boolean
        Get
            Return _HasCircularWheelComposition
        End Get
    End Property

    Friend ReadOnly Property HasDedicatedPreviewComposition As Boolean
        Get
            Return _HasDedicatedPreviewComposition
        End Get
    End Property

    Friend ReadOnly Property HasRoleArcIdentity As Boolean
        Get
            Return _HasRoleArcIdentity
        End Get
    End Property

    Friend ReadOnly Property HasApplyPreviewConnector As Boolean
        Get
            Return _HasApplyPreviewConnector
        End Get
    End Property

    Friend ReadOnly Property HasPointerHoverPressedEvidence As Boolean
        Get
            Return _HasPointerHoverPressedEvidence
        End Get
    End Property

    Friend ReadOnly Property ParallelColorRouteAbsent As Boolean
        Get
            Return _ParallelColorRouteAbsent
        End Get
    End Property

    Friend ReadOnly Property PublicApiExpanded As Boolean
        Get
            Return _PublicApiExpanded
        End Get
    End Property

    ''' <summary>
    ''' Recomputed on every read from the stored flags. Example: with every flag passing except
    ''' HasRoleArcIdentity and HasApplyPreviewConnector both False, the result is
    ''' MissingRoleArcIdentity; the connector gap surfaces only once the role arc flag is True.
    ''' </summary>
    Friend ReadOnly Property Status As DRAVOLIOColorPickerPremiumReadinessStatus
        Get
            ' The checks are ordered by priority. An expanded public API or a parallel route
            ' blocks regardless of the other flags.
            If PublicApiExpanded OrElse Not ParallelColorRouteAbsent Then
                ' An expanded public API and a present parallel route both map to this one status,
                ' so callers cannot tell the two causes apart from Status alone.
                Return DRAVOLIOColorPickerPremiumReadinessStatus.BlockedByParallelColorRoute
            End If
            ' A missing preview composition is also reported as MissingCircularWheelComposition.
            If Not HasCircularWheelComposition OrElse Not HasDedicatedPreviewComposition Then
                Return DRAVOLIOColorPickerPremiumReadinessStatus.MissingCircularWheelComposition
            End If
            If Not HasRoleArcIdentity Then
                Return DRAVOLIOColorPickerPremiumReadinessStatus.MissingRoleArcIdentity
            End If
            If Not HasApplyPreviewConnector Then
                Return DRAVOLIOColorPickerPremiumReadinessStatus.MissingApplyPreviewConnector
            End If
            If Not HasPointerHoverPressedEvidence Then
                Return DRAVOLIOColorPickerPremiumReadinessStatus.MissingPointerHoverPressedEvidence
            End If

            ' Reached only when all five Has flags are True, ParallelColorRouteAbsent is True and
            ' PublicApiExpanded is False.
            Return DRAVOLIOColorPickerPremiumReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' The policy flags are constant True and the literals pass every check, so the default Status
    ''' is Ready.
    ''' </summary>
    Friend Shared Function CreateDefault() As DRAVOLIOColorPickerPremiumReadinessManifest
        ' Setting any literal here to its failing value changes the default outcome; for example,
        ' publicApiExpanded:=True makes CreateDefault().Status return BlockedByParallelColorRoute
        ' before any other check runs.
        Return New DRAVOLIOColorPickerPremiumReadinessManifest(
            DRAVOLIOColorPickerPremiumVisualPolicy.HasCircularWheelComposition(),
            DRAVOLIOColorPickerPremiumVisualPolicy.HasDedicatedPreviewComposition(),
            DRAVOLIOColorPickerPremiumVisualPolicy.HasRoleArcIdentity(),
            hasApplyPreviewConnector:=True,
            hasPointerHoverPressedEvidence:=True,
            parallelColorRouteAbsent:=True,
            publicApiExpanded:=False)
    End Function

End Class
End Namespace
