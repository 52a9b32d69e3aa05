' Builds sample snapshots that record whether an AppLayout or SplitView host has adopted a
' route-shell boundary, and checks a snapshot against an expected owner, evidence key and boundary
' kind. Each Create method reduces its input snapshots and scenario flags to booleans, runs the
' boundary and host-adoption policies with fixed owner and evidence keys, and passes the results
' positionally to the snapshot constructor. The check relies first on the snapshot's own coverage
' rule, then matches identity.
Namespace Components

    Friend NotInheritable Class DRAVOLIORouteShellHostAdoptionSamplePolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Scenario count is the number of verified flags, 0 to 2, and the snapshot's coverage rule
        ''' needs at least 2, so both scenarios must be verified to pass. A Nothing boundary makes
        ''' the boundary check and all four keeps-external flags False.
        ''' </summary>
        Friend Shared Function CreateAppLayoutSample(
            ByVal boundary As DRAVOLIORouteShellBoundarySnapshot,
            ByVal adoption As DRAVOLIORouteShellHostAdoptionSnapshot,
            ByVal layoutSnapshot As DRAVOLIOAppLayoutSnapshot,
            ByVal hostedSnapshot As DRAVOLIOHostedContentContractSnapshot,
            ByVal compactScenarioVerified As Boolean,
            ByVal wideScenarioVerified As Boolean) As DRAVOLIORouteShellHostAdoptionSampleSnapshot

            ' For AppLayout the focus and announcement checks are fixed False, so the responsive
            ' flag, set only when both scenarios are verified, is what satisfies the snapshot's
            ' either-or check.
            Return New DRAVOLIORouteShellHostAdoptionSampleSnapshot(
                1,
                "applayout",
                "AppLayout.RealHostAdoptionSample",
                "AppLayout host adoption sample",
                DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership,
                If(compactScenarioVerified, 1, 0) + If(wideScenarioVerified, 1, 0),
                boundary IsNot Nothing AndAlso DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(
                    boundary, "applayout", "AppLayout.RoutingOwnership", DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership),
                DRAVOLIORouteShellHostAdoptionPolicy.IsSafeHostAdoption(
                    adoption, "applayout", "AppLayout.ResponsiveShellAdoption", DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership),
                hostedSnapshot IsNot Nothing AndAlso hostedSnapshot.IsStructurallyValid AndAlso
                    hostedSnapshot.HostedSlotCount > 0,
                layoutSnapshot IsNot Nothing AndAlso layoutSnapshot.Version > 0,
                compactScenarioVerified AndAlso wideScenarioVerified,
                False,
                False,
                True,
                True,
                boundary IsNot Nothing AndAlso Not boundary.OwnsRouter,
                boundary IsNot Nothing AndAlso Not boundary.OwnsPageHost,
                boundary IsNot Nothing AndAlso Not boundary.OwnsNativeShell,
                boundary IsNot Nothing AndAlso Not boundary.ExposesPublicAdapter,
                "Sample-level host adoption consumes AppLayout boundary/layout/hosted-slot snapshots across compact and wide scenarios while the host owns routing and PageHost decisions.")

        End Function

        ''' <summary>
        ''' Same shape as the AppLayout sample, but the responsive flag is fixed False. The focus
        ''' flag needs both a verified focus scenario and a splitter snapshot reporting a keyboard
        ''' splitter contract, and the announcement flag copies its scenario flag.
        ''' </summary>
        Friend Shared Function CreateSplitViewSample(
            ByVal boundary As DRAVOLIORouteShellBoundarySnapshot,
            ByVal adoption As DRAVOLIORouteShellHostAdoptionSnapshot,
            ByVal layoutSnapshot As DRAVOLIOSplitViewLayoutSnapshot,
            ByVal hostedSnapshot As DRAVOLIOHostedContentContractSnapshot,
            ByVal splitterSnapshot As DRAVOLIOSplitViewKeyboardSplitterSnapshot,
            ByVal focusScenarioVerified As Boolean,
            ByVal announcementScenarioVerified As Boolean) As DRAVOLIORouteShellHostAdoptionSampleSnapshot

            ' A scenario count of 2 requires both scenario flags to be True, so any passing
            ' SplitView sample also has announcement intent set, which meets the either-or check.
            Return New DRAVOLIORouteShellHostAdoptionSampleSnapshot(
                1,
                "splitview",
                "SplitView.RealHostAdoptionSample",
                "SplitView host adoption sample",
                DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary,
                If(focusScenarioVerified, 1, 0) + If(announcementScenarioVerified, 1, 0),
                boundary IsNot Nothing AndAlso DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(
                    boundary, "splitview", "SplitView.ShellIntegration",
                    DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary),
                DRAVOLIORouteShellHostAdoptionPolicy.IsSafeHostAdoption(
                    adoption, "splitview", "SplitView.HostAdoptionProof",
                    DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary),
                hostedSnapshot IsNot Nothing AndAlso hostedSnapshot.IsStructurallyValid AndAlso
                    hostedSnapshot.HostedSlotCount > 0,
                layoutSnapshot IsNot Nothing AndAlso layoutSnapshot.Version > 0,
                False,
                focusScenarioVerified AndAlso splitterSnapshot IsNot Nothing AndAlso
                    splitterSnapshot.HasKeyboardSplitterContract,
                announcementScenarioVerified,
                True,
                True,
                boundary IsNot Nothing AndAlso Not boundary.OwnsRouter,
                boundary IsNot Nothing AndAlso Not boundary.OwnsPageHost,
                boundary IsNot Nothing AndAlso Not boundary.OwnsNativeShell,
                boundary IsNot Nothing AndAlso Not boundary.ExposesPublicAdapter,
                "Sample-level host adoption consumes SplitView boundary/layout/hosted-pane/splitter snapshots for focus handoff and announcement intent while the host owns native shell integration.")

        End Function

        ''' <summary>
        ''' Returns False for Nothing or for a snapshot failing its own coverage rule. It then
        ''' compares owner and evidence keys ignoring case, after trimming the expected values
        ''' (Nothing counts as empty), and requires an exact boundary kind. Expected keys are only
        ''' trimmed while the snapshot's are also space-collapsed, so an expected key with doubled
        ''' inner spaces does not match.
        ''' </summary>
        Friend Shared Function IsSafeRealHostAdoptionSample(
            ByVal snapshot As DRAVOLIORouteShellHostAdoptionSampleSnapshot,
            ByVal expectedOwner As String,
            ByVal expectedEvidence As String,
            ByVal expectedKind As DRAVOLIORouteShellBoundaryKind) As Boolean

            If snapshot Is Nothing OrElse Not snapshot.IsSafeRealHostAdoptionSample Then Return False
            Return String.Equals(snapshot.OwnerKey, (If(expectedOwner, String.Empty)).Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(snapshot.EvidenceKey, (If(expectedEvidence, String.Empty)).Trim(), StringComparison.OrdinalIgnoreCase) AndAlso
                   snapshot.BoundaryKind = expectedKind

        End Function

    End Class

End Namespace
