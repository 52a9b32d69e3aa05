' Records the breadcrumb's readiness as an immutable set of one status and five boolean criteria.
' IsReady combines them, and it is true only when the status is Ready and every flag is true. The
' constructor is private, so CreateCurrent is the only way to build a manifest. It takes two flags
' from the path policy and sets the rest as literals, so as shown it reports ready.
Namespace Components
    ''' <summary>
    ''' Manifiesto canonico de estado released para breadcrumb.
    ''' El estado declarado no automatiza la validacion visual/cultural; solo concentra los criterios
    ''' auditables ya cerrados (path, overflow, RTL, sin router/history stack y sin popup).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBreadcrumbReadinessManifest
        Private Sub New(statusValue As DRAVOLIOBreadcrumbReadinessStatus, hasPathPolicyValue As Boolean, hasOverflowCollapsePolicyValue As Boolean,
                        hasRtlPolicyValue As Boolean, routerOrHistoryStackAbsentValue As Boolean, menuOrPopupPathAbsentValue As Boolean)
            Me.Status = statusValue
            Me.HasPathPolicy = hasPathPolicyValue
            Me.HasOverflowCollapsePolicy = hasOverflowCollapsePolicyValue
            Me.HasRtlPolicy = hasRtlPolicyValue
            Me.RouterOrHistoryStackAbsent = routerOrHistoryStackAbsentValue
            Me.MenuOrPopupPathAbsent = menuOrPopupPathAbsentValue
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOBreadcrumbReadinessStatus
        Friend ReadOnly Property HasPathPolicy As Boolean
        Friend ReadOnly Property HasOverflowCollapsePolicy As Boolean
        Friend ReadOnly Property HasRtlPolicy As Boolean
        Friend ReadOnly Property RouterOrHistoryStackAbsent As Boolean
        Friend ReadOnly Property MenuOrPopupPathAbsent As Boolean

        ''' <summary>
        ''' A single False flag makes this false even when Status is Ready, so Status alone does not
        ''' show readiness.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIOBreadcrumbReadinessStatus.Ready AndAlso
                       HasPathPolicy AndAlso
                       HasOverflowCollapsePolicy AndAlso
                       HasRtlPolicy AndAlso
                       RouterOrHistoryStackAbsent AndAlso
                       MenuOrPopupPathAbsent
            End Get
        End Property

        Friend Shared Function CreateCurrent() As DRAVOLIOBreadcrumbReadinessManifest
            ' The overflow and router flags are read from the path policy, so changing those
            ' properties there changes IsReady here. The status and the other three flags are
            ' fixed.
            Return New DRAVOLIOBreadcrumbReadinessManifest(
                statusValue:=DRAVOLIOBreadcrumbReadinessStatus.Ready,
                hasPathPolicyValue:=True,
                hasOverflowCollapsePolicyValue:=DRAVOLIOBreadcrumbPathPolicy.HasOverflowCollapsePolicy,
                hasRtlPolicyValue:=True,
                routerOrHistoryStackAbsentValue:=DRAVOLIOBreadcrumbPathPolicy.HasNoRouterOrHistoryStack,
                menuOrPopupPathAbsentValue:=True)
        End Function
    End Class
End Namespace
