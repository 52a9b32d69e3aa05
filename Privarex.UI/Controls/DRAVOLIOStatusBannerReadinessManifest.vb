' Holds a readiness status plus seven boolean policy flags for the status banner, all set once in
' the constructor and exposed read-only. CreateCurrent is the only factory here and returns a
' manifest with Ready status and every flag True.
Namespace Controls

    Friend NotInheritable Class DRAVOLIOStatusBannerReadinessManifest

        Friend Sub New(status As DRAVOLIOStatusBannerReadinessStatus,
                       hasVisualPolicy As Boolean,
                       hasSemanticTonePolicy As Boolean,
                       hasOfficialIconPolicy As Boolean,
                       hasWrappingPolicy As Boolean,
                       hasRtlTextPolicy As Boolean,
                       hasIntegratedAccentShapePolicy As Boolean,
                       parallelNotificationRouteAbsent As Boolean)
            Me.Status = status
            Me.HasVisualPolicy = hasVisualPolicy
            Me.HasSemanticTonePolicy = hasSemanticTonePolicy
            Me.HasOfficialIconPolicy = hasOfficialIconPolicy
            Me.HasWrappingPolicy = hasWrappingPolicy
            Me.HasRtlTextPolicy = hasRtlTextPolicy
            Me.HasIntegratedAccentShapePolicy = hasIntegratedAccentShapePolicy
            ' Unlike the other flags, this one is phrased as an absence, so True means no parallel
            ' route is reported.
            Me.ParallelNotificationRouteAbsent = parallelNotificationRouteAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOStatusBannerReadinessStatus

        Friend ReadOnly Property HasVisualPolicy As Boolean

        Friend ReadOnly Property HasSemanticTonePolicy As Boolean

        Friend ReadOnly Property HasOfficialIconPolicy As Boolean

        Friend ReadOnly Property HasWrappingPolicy As Boolean

        Friend ReadOnly Property HasRtlTextPolicy As Boolean

        Friend ReadOnly Property HasIntegratedAccentShapePolicy As Boolean

        Friend ReadOnly Property ParallelNotificationRouteAbsent As Boolean

        ''' <summary>
        ''' Every argument is a literal, so each call gives the same result. The values follow the
        ''' constructor's parameter order, so reordering either side silently swaps flags.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOStatusBannerReadinessManifest
            Return New DRAVOLIOStatusBannerReadinessManifest(
                DRAVOLIOStatusBannerReadinessStatus.Ready,
                True,
                True,
                True,
                True,
                True,
                True,
                True)
        End Function

    End Class

End Namespace
