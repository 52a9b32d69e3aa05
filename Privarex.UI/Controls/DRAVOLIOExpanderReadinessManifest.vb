' Reports whether the expander meets its readiness conditions as a status plus five Boolean flags,
' and IsReady is true only when the status is Ready and every flag is True. The constructor is
' private, so CreateCurrent is the only way to build a manifest here. CreateCurrent takes most
' flags from DRAVOLIOExpanderDisclosurePolicy, so that class is what controls the result.
Namespace Controls

    Friend NotInheritable Class DRAVOLIOExpanderReadinessManifest

        ''' <summary>
        ''' The properties are read-only and set only here, so a manifest does not change after
        ''' construction.
        ''' </summary>
        Private Sub New(
            status As DRAVOLIOExpanderReadinessStatus,
            hasDisclosurePolicy As Boolean,
            hasKeyboardDisclosurePolicy As Boolean,
            hasRtlHeaderPolicy As Boolean,
            animationClockOwnerAbsent As Boolean,
            nativePanelWrapperAbsent As Boolean)

            _Status = status
            _HasDisclosurePolicy = hasDisclosurePolicy
            _HasKeyboardDisclosurePolicy = hasKeyboardDisclosurePolicy
            _HasRtlHeaderPolicy = hasRtlHeaderPolicy
            _AnimationClockOwnerAbsent = animationClockOwnerAbsent
            _NativePanelWrapperAbsent = nativePanelWrapperAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOExpanderReadinessStatus
        Friend ReadOnly Property HasDisclosurePolicy As Boolean
        Friend ReadOnly Property HasKeyboardDisclosurePolicy As Boolean
        Friend ReadOnly Property HasRtlHeaderPolicy As Boolean
        Friend ReadOnly Property AnimationClockOwnerAbsent As Boolean
        Friend ReadOnly Property NativePanelWrapperAbsent As Boolean

        ''' <summary>
        ''' IsReady is worked out again on each read, and any False flag or any status other than
        ''' Ready makes it False.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOExpanderReadinessStatus.Ready AndAlso
                       HasDisclosurePolicy AndAlso
                       HasKeyboardDisclosurePolicy AndAlso
                       HasRtlHeaderPolicy AndAlso
                       AnimationClockOwnerAbsent AndAlso
                       NativePanelWrapperAbsent
            End Get
        End Property

        ''' <summary>
        ''' Disclosure is passed as a literal True. The other flags come from
        ''' DRAVOLIOExpanderDisclosurePolicy, whose properties always return True, so this manifest
        ''' currently reports ready.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOExpanderReadinessManifest
            ' The arguments are positional and five of them are Booleans, so swapping two would
            ' still compile but would put the flags under the wrong properties.
            Return New DRAVOLIOExpanderReadinessManifest(
                DRAVOLIOExpanderReadinessStatus.Ready,
                True,
                DRAVOLIOExpanderDisclosurePolicy.HasKeyboardDisclosurePolicy,
                DRAVOLIOExpanderDisclosurePolicy.HasRtlHeaderPolicy,
                DRAVOLIOExpanderDisclosurePolicy.HasNoAnimationClockOwner,
                DRAVOLIOExpanderDisclosurePolicy.HasNoNativePanelWrapper)
        End Function

    End Class

End Namespace
