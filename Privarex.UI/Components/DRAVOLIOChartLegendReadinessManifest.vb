Namespace Components

    ''' <summary>
    ''' Read-only record of readiness checks.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOChartLegendReadinessManifest

        ''' <summary>
        ''' Captures one readiness verdict for the chart legend as a status plus six flags, none of
        ''' which change after construction. CreateDefault builds one by querying
        ''' DRAVOLIOChartLegendPolicy once per check, deriving the status from the results and
        ''' passing everything to this constructor. IsReady then requires a Ready status and every
        ''' flag, so a manifest built directly with mismatched values still reports not ready.
        ''' </summary>
        Friend Sub New(status As DRAVOLIOChartLegendReadinessStatus,
                       officialLegendSurface As Boolean,
                       hasNoChartRendererPath As Boolean,
                       hasNoAnalyticsPath As Boolean,
                       hasNoProviderPath As Boolean,
                       hasNoStoragePath As Boolean,
                       mouseFocusRingSuppressed As Boolean)
            Me.Status = status
            Me.OfficialLegendSurface = officialLegendSurface
            Me.HasNoChartRendererPath = hasNoChartRendererPath
            Me.HasNoAnalyticsPath = hasNoAnalyticsPath
            Me.HasNoProviderPath = hasNoProviderPath
            Me.HasNoStoragePath = hasNoStoragePath
            Me.MouseFocusRingSuppressed = mouseFocusRingSuppressed
        End Sub

        ''' <summary>
        ''' Holds whichever status the caller passed, so it can disagree with the flags below unless
        ''' the instance came from CreateDefault.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOChartLegendReadinessStatus
        Friend ReadOnly Property OfficialLegendSurface As Boolean
        Friend ReadOnly Property HasNoChartRendererPath As Boolean
        Friend ReadOnly Property HasNoAnalyticsPath As Boolean
        Friend ReadOnly Property HasNoProviderPath As Boolean
        Friend ReadOnly Property HasNoStoragePath As Boolean
        Friend ReadOnly Property MouseFocusRingSuppressed As Boolean

        ''' <summary>
        ''' Ready status alone is not enough, because the constructor accepts any combination of
        ''' values. Every flag must also be true.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Example: Status Ready with HasNoStoragePath False yields False, because AndAlso
                ' stops at the first False term.
                Return Status = DRAVOLIOChartLegendReadinessStatus.Ready AndAlso
                       OfficialLegendSurface AndAlso
                       HasNoChartRendererPath AndAlso
                       HasNoAnalyticsPath AndAlso
                       HasNoProviderPath AndAlso
                       HasNoStoragePath AndAlso
                       MouseFocusRingSuppressed
            End Get
        End Property

        Friend Shared Function CreateDefault() As DRAVOLIOChartLegendReadinessManifest
            ' Fixed to True here, so in this method the status depends only on the five policy
            ' results that follow.
            Dim officialLegendSurface As Boolean = True
            ' Each policy function is called once, and its Boolean result is stored as a snapshot
            ' in the returned manifest.
            Dim noChartRenderer As Boolean = DRAVOLIOChartLegendPolicy.HasNoChartRendererPath()
            Dim noAnalytics As Boolean = DRAVOLIOChartLegendPolicy.HasNoAnalyticsPath()
            Dim noProvider As Boolean = DRAVOLIOChartLegendPolicy.HasNoProviderPath()
            Dim noStorage As Boolean = DRAVOLIOChartLegendPolicy.HasNoStoragePath()
            Dim mouseFocusRingSuppressed As Boolean = DRAVOLIOChartLegendPolicy.HasMouseFocusRingSuppressed()
            ' Remains Ready only when none of the checks below fails.
            Dim status As DRAVOLIOChartLegendReadinessStatus = DRAVOLIOChartLegendReadinessStatus.Ready

            ' Checks run in order and each failure overwrites the status. When several fail, the
            ' last one is reported, with the focus ring taking precedence. Every individual flag
            ' is still stored.
            If Not officialLegendSurface Then status = DRAVOLIOChartLegendReadinessStatus.IncompleteEvidence
            If Not noChartRenderer Then status = DRAVOLIOChartLegendReadinessStatus.BlockedByChartRendererLeak
            ' Example: if the analytics and storage checks both fail, the storage check below
            ' overwrites this status, giving BlockedByStorageLeak.
            If Not noAnalytics Then status = DRAVOLIOChartLegendReadinessStatus.BlockedByAnalyticsLeak
            If Not noProvider Then status = DRAVOLIOChartLegendReadinessStatus.BlockedByProviderLeak
            If Not noStorage Then status = DRAVOLIOChartLegendReadinessStatus.BlockedByStorageLeak
            If Not mouseFocusRingSuppressed Then status = DRAVOLIOChartLegendReadinessStatus.BlockedByMouseFocusRingLeak

            ' Status is Ready exactly when every flag passed here is true, so IsReady on the
            ' result agrees with Status = Ready.
            Return New DRAVOLIOChartLegendReadinessManifest(status,
                                                       officialLegendSurface,
                                                       noChartRenderer,
                                                       noAnalytics,
                                                       noProvider,
                                                       noStorage,
                                                       mouseFocusRingSuppressed)
        End Function

    End Class

End Namespace
