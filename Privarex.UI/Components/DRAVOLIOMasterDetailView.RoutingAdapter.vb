' Reports the view's routing boundary as a snapshot taken from the route shell policy. It also
' offers a test check that the boundary is closed and purely visual. That check requires that the
' boundary owns no router, page host or native shell, exposes no public adapter and observes no
' external route.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Components


    Partial Public NotInheritable Class DRAVOLIOMasterDetailView

        Friend Function CreateRoutingPublicAdapterBoundarySnapshot() As DRAVOLIORouteShellBoundarySnapshot
            Return DRAVOLIORouteShellBoundaryPolicy.CreateMasterDetailBoundary()
        End Function

        Friend Function HasRoutingPublicAdapterBoundaryForTests() As Boolean
            Dim snapshot As DRAVOLIORouteShellBoundarySnapshot = CreateRoutingPublicAdapterBoundarySnapshot()

            ' Each check returns False at its first failure, so True means every condition held.
            If Not DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(snapshot, "masterdetail", "MasterDetail.RoutingPublicAdapter", DRAVOLIORouteShellBoundaryKind.MasterDetailRoutingAdapterBoundary) Then
                Return False
            End If

            If snapshot.OwnsRouter OrElse snapshot.OwnsPageHost OrElse snapshot.OwnsNativeShell Then
                Return False
            End If

            If snapshot.ExposesPublicAdapter OrElse snapshot.ObservesExternalRoute Then
                Return False
            End If

            Return snapshot.IsPureVisualBoundary
        End Function

    End Class

End Namespace
