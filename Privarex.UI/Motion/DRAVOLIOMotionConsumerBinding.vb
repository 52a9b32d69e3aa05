' Describes one motion consumer by its type, kind, primary token and description, and records how
' its motion use is proven. The constructor settles on a single proof kind, then derives the two
' flag properties from that result so the flags and the proof kind always agree. The three Is*
' properties read only that proof kind.
Namespace Motion
    Friend NotInheritable Class DRAVOLIOMotionConsumerBinding

        Friend Sub New(consumerType As Type,
                       consumerKind As DRAVOLIOMotionConsumerKind,
                       primaryToken As DRAVOLIOMotionTokenId,
                       description As String,
                       Optional consumesFrameClock As Boolean = False,
                       Optional usesTimelineRunner As Boolean = False,
                       Optional proofKind As DRAVOLIOMotionConsumerProofKind = DRAVOLIOMotionConsumerProofKind.DeclaredContract)
            If consumerType Is Nothing Then Throw New ArgumentNullException(NameOf(consumerType))

            Me.ConsumerType = consumerType
            Me.ConsumerKind = consumerKind
            Me.PrimaryToken = primaryToken
            Me.Description = If(description, String.Empty)

            ' Order of precedence: usesTimelineRunner beats consumesFrameClock, which beats the
            ' proofKind argument. For example, usesTimelineRunner=True with
            ' proofKind=FloatRuntimeInherited resolves to TimelineRunner.
            Dim resolvedProofKind As DRAVOLIOMotionConsumerProofKind = proofKind
            If usesTimelineRunner Then
                resolvedProofKind = DRAVOLIOMotionConsumerProofKind.TimelineRunner
            ElseIf consumesFrameClock Then
                resolvedProofKind = DRAVOLIOMotionConsumerProofKind.FrameConsumer
            End If

            Me.ProofKind = resolvedProofKind
            Me.UsesTimelineRunner = resolvedProofKind = DRAVOLIOMotionConsumerProofKind.TimelineRunner
            ' Every runtime-proven kind implies a frame clock, so this is True whenever
            ' IsRuntimeProven is. Passing proofKind=FrameConsumer with both flags False still
            ' yields ConsumesFrameClock=True.
            Me.ConsumesFrameClock = consumesFrameClock OrElse Me.UsesTimelineRunner OrElse resolvedProofKind = DRAVOLIOMotionConsumerProofKind.FrameConsumer
        End Sub

        Friend ReadOnly Property ConsumerType As Type
        Friend ReadOnly Property ConsumerKind As DRAVOLIOMotionConsumerKind
        Friend ReadOnly Property PrimaryToken As DRAVOLIOMotionTokenId
        Friend ReadOnly Property Description As String
        Friend ReadOnly Property ConsumesFrameClock As Boolean
        Friend ReadOnly Property UsesTimelineRunner As Boolean
        Friend ReadOnly Property ProofKind As DRAVOLIOMotionConsumerProofKind

        ''' <summary>
        ''' Each of the three Is* checks tests a different enum value, so at most one of them is
        ''' True for a binding.
        ''' </summary>
        Friend ReadOnly Property IsRuntimeProven As Boolean
            Get
                Return ProofKind = DRAVOLIOMotionConsumerProofKind.FrameConsumer OrElse
                       ProofKind = DRAVOLIOMotionConsumerProofKind.TimelineRunner
            End Get
        End Property

        Friend ReadOnly Property IsDeclaredOnly As Boolean
            Get
                Return ProofKind = DRAVOLIOMotionConsumerProofKind.DeclaredContract
            End Get
        End Property

        Friend ReadOnly Property IsFloatRuntimeInherited As Boolean
            Get
                Return ProofKind = DRAVOLIOMotionConsumerProofKind.FloatRuntimeInherited
            End Get
        End Property
    End Class
End Namespace
