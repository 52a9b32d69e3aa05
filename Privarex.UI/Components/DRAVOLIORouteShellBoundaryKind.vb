' Lists the route and shell boundary kinds, with Unknown as the zero default.
Namespace Components
    Friend Enum DRAVOLIORouteShellBoundaryKind
        Unknown
        AppLayoutRouteOwnership
        MasterDetailRoutingAdapterBoundary
        SplitViewShellIntegrationBoundary
    End Enum
End Namespace
