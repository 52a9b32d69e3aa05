' Immutable record of whether a premium command bar may be used: one status plus six Boolean
' facts, combined by IsReady. Each flag is phrased so that True is the wanted value, which is why
' the "HasNo" flags read as negatives. With that convention IsReady is a plain conjunction.
' CreateDefault derives the status and the profile flag from a DRAVOLIOCommandBarPremiumProfile
' and fixes the remaining five flags.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Components
    Friend NotInheritable Class DRAVOLIOCommandBarPremiumReadinessManifest
        Friend Sub New(ByVal status As DRAVOLIOCommandBarPremiumReadinessStatus,
                       ByVal hasToolbarOwner As Boolean,
                       ByVal hasApplicationGateway As Boolean,
                       ByVal hasPremiumProfile As Boolean,
                       ByVal hasNoPublicCommandBarWrapper As Boolean,
                       ByVal hasNoCommandServicePath As Boolean,
                       ByVal hasNoNativeToolbarPath As Boolean)
            ' Values are stored exactly as given, with no cross-checking. A caller can build a
            ' manifest whose status is Ready while a flag is False, or the reverse.
            _Status = status
            _HasToolbarOwner = hasToolbarOwner
            _HasApplicationGateway = hasApplicationGateway
            _HasPremiumProfile = hasPremiumProfile
            _HasNoPublicCommandBarWrapper = hasNoPublicCommandBarWrapper
            _HasNoCommandServicePath = hasNoCommandServicePath
            _HasNoNativeToolbarPath = hasNoNativeToolbarPath
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOCommandBarPremiumReadinessStatus
        Friend ReadOnly Property HasToolbarOwner As Boolean
        Friend ReadOnly Property HasApplicationGateway As Boolean
        Friend ReadOnly Property HasPremiumProfile As Boolean
        Friend ReadOnly Property HasNoPublicCommandBarWrapper As Boolean
        Friend ReadOnly Property HasNoCommandServicePath As Boolean
        Friend ReadOnly Property HasNoNativeToolbarPath As Boolean

        ''' <summary>
        ''' The status and every flag must agree. A manifest with all six flags True but a status
        ''' other than Ready still reports False.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOCommandBarPremiumReadinessStatus.Ready AndAlso
                       HasToolbarOwner AndAlso
                       HasApplicationGateway AndAlso
                       HasPremiumProfile AndAlso
                       HasNoPublicCommandBarWrapper AndAlso
                       HasNoCommandServicePath AndAlso
                       HasNoNativeToolbarPath
            End Get
        End Property

        Friend Shared Function CreateDefault(ByVal profile As DRAVOLIOCommandBarPremiumProfile) As DRAVOLIOCommandBarPremiumReadinessManifest
            ' A null profile, or one that fails the density or material check, yields MissingPremiumProfile. The
            ' other flags are always True here, so the profile alone decides IsReady for a default
            ' manifest.
            Dim hasPremiumProfile As Boolean = profile IsNot Nothing AndAlso profile.ReadyForPremiumCommandBar
            ' In this factory the status and hasPremiumProfile are derived from the same Boolean,
            ' so they can never disagree for a default manifest.
            Dim readinessStatus As DRAVOLIOCommandBarPremiumReadinessStatus = If(hasPremiumProfile,
                DRAVOLIOCommandBarPremiumReadinessStatus.Ready,
                DRAVOLIOCommandBarPremiumReadinessStatus.MissingPremiumProfile)
            ' The positional arguments follow the constructor order: status, toolbar owner,
            ' gateway, profile, no public wrapper, no command service path, no native toolbar
            ' path.
            Return New DRAVOLIOCommandBarPremiumReadinessManifest(
                readinessStatus,
                True,
                True,
                hasPremiumProfile,
                True,
                True,
                True)
        End Function
    End Class
End Namespace
