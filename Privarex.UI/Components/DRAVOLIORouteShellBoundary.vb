Namespace Components
    ''' <summary>
    ''' Declares what a layout control owns among router, page host, native shell and public
    ''' adapter.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORouteShellBoundarySnapshot

        ''' <summary>
        ''' Stores every flag exactly as given, with no cross-checks between flags. Only the version
        ''' and the three strings are adjusted. A boundary that claims to own the router can still
        ''' be built, and the validity properties below decide whether it counts.
        ''' </summary>
        Friend Sub New(version As Integer,
                       ownerKey As String,
                       kind As DRAVOLIORouteShellBoundaryKind,
                       evidenceKey As String,
                       ownsRouter As Boolean,
                       ownsPageHost As Boolean,
                       ownsNativeShell As Boolean,
                       exposesPublicAdapter As Boolean,
                       observesExternalRoute As Boolean,
                       providesHostBoundarySnapshot As Boolean,
                       boundaryNote As String)
            ' Version is clamped to at least 1. The "Version > 0" test below therefore always
            ' holds.
            _Version = Math.Max(1, version)
            ' The owner key is trimmed and its inner runs of spaces are collapsed.
            ' IsSafeClosedBoundary only trims the expected key, so an expected "app  layout" would
            ' not match a stored "app layout".
            _OwnerKey = Normalize(ownerKey)
            _Kind = kind
            _EvidenceKey = Normalize(evidenceKey)
            _OwnsRouter = ownsRouter
            _OwnsPageHost = ownsPageHost
            _OwnsNativeShell = ownsNativeShell
            _ExposesPublicAdapter = exposesPublicAdapter
            _ObservesExternalRoute = observesExternalRoute
            _ProvidesHostBoundarySnapshot = providesHostBoundarySnapshot
            ' A blank or Nothing note normalizes to empty, which makes IsStructurallyValid False.
            ' A boundary with a blank note therefore also fails IsProductionSafeBoundary and
            ' IsPureVisualBoundary, even when every flag is correct.
            _BoundaryNote = Normalize(boundaryNote)
        End Sub

        ''' <summary>
        ''' Always at least 1 because of the clamp in the constructor.
        ''' </summary>
        Friend ReadOnly Property Version As Integer
        Friend ReadOnly Property OwnerKey As String
        Friend ReadOnly Property Kind As DRAVOLIORouteShellBoundaryKind
        Friend ReadOnly Property EvidenceKey As String
        Friend ReadOnly Property OwnsRouter As Boolean
        Friend ReadOnly Property OwnsPageHost As Boolean
        Friend ReadOnly Property OwnsNativeShell As Boolean
        Friend ReadOnly Property ExposesPublicAdapter As Boolean
        Friend ReadOnly Property ObservesExternalRoute As Boolean
        Friend ReadOnly Property ProvidesHostBoundarySnapshot As Boolean
        Friend ReadOnly Property BoundaryNote As String

        ''' <summary>
        ''' All three strings must be non-blank after normalization, including the note.
        ''' </summary>
        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                ' A boundary is rejected when its kind is Unknown or when the owner key, evidence
                ' key or note is empty.
                Return Version > 0 AndAlso
                       OwnerKey.Length > 0 AndAlso
                       Kind <> DRAVOLIORouteShellBoundaryKind.Unknown AndAlso
                       EvidenceKey.Length > 0 AndAlso
                       BoundaryNote.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' ObservesExternalRoute is allowed here. Only IsPureVisualBoundary forbids it.
        ''' </summary>
        Friend ReadOnly Property IsProductionSafeBoundary As Boolean
            Get
                ' All four ownership flags must be False, and the host snapshot flag must be True.
                ' For example, a valid boundary with only ownsRouter True fails here. The host
                ' adoption policy reads these same four flags to set its keeps-external values.
                Return IsStructurallyValid AndAlso
                       Not OwnsRouter AndAlso
                       Not OwnsPageHost AndAlso
                       Not OwnsNativeShell AndAlso
                       Not ExposesPublicAdapter AndAlso
                       ProvidesHostBoundarySnapshot
            End Get
        End Property

        ''' <summary>
        ''' This is the strictest of the three checks. Every pure visual boundary is also
        ''' production-safe and structurally valid, but the reverse does not hold.
        ''' </summary>
        Friend ReadOnly Property IsPureVisualBoundary As Boolean
            Get
                ' The two levels differ only by ObservesExternalRoute. A production-safe boundary
                ' with that flag True is not pure visual.
                Return IsProductionSafeBoundary AndAlso Not ObservesExternalRoute
            End Get
        End Property

        ''' <summary>
        ''' Nothing becomes empty, and runs of spaces collapse to one.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            If value Is Nothing Then Return String.Empty

            ' A value made only of spaces trims to empty, and the validity checks treat an empty
            ' string as missing.
            Dim normalized = value.Trim()
            Do While normalized.Contains("  ")
                normalized = normalized.Replace("  ", " ")
            Loop
            Return normalized
        End Function

    End Class

    ''' <summary>
    ''' Builds the fixed boundaries for the layout controls and checks a boundary against expected
    ''' keys. The private constructor means the class is only used through its Shared members.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORouteShellBoundaryPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The owner key, evidence key and kind must stay identical to the values
        ''' CreateAppLayoutAdoption passes to IsSafeClosedBoundary. Otherwise the adoption's
        ''' HostConsumesBoundarySnapshot becomes False.
        ''' </summary>
        Friend Shared Function CreateAppLayoutBoundary() As DRAVOLIORouteShellBoundarySnapshot
            ' All four ownership flags are False and the host snapshot flag is True, so only the
            ' kind and the non-blank strings decide whether this boundary is production-safe.
            Return New DRAVOLIORouteShellBoundarySnapshot(
                version:=1,
                ownerKey:="applayout",
                kind:=DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership,
                evidenceKey:="AppLayout.RoutingOwnership",
                ownsRouter:=False,
                ownsPageHost:=False,
                ownsNativeShell:=False,
                exposesPublicAdapter:=False,
                observesExternalRoute:=False,
                providesHostBoundarySnapshot:=True,
                boundaryNote:="AppLayout remains a visual slot layout surface. Route registration, same-window page hosting, and native shell integration belong to the application facade, not this control.")
        End Function

        ''' <summary>
        ''' Every ownership flag is False and the host snapshot flag is True, so this boundary
        ''' passes IsPureVisualBoundary.
        ''' </summary>
        Friend Shared Function CreateMasterDetailBoundary() As DRAVOLIORouteShellBoundarySnapshot
            ' Any check against this boundary must pass the owner key "masterdetail" and the
            ' evidence key "MasterDetail.RoutingPublicAdapter". Case does not matter, because both
            ' keys are compared case-insensitively.
            Return New DRAVOLIORouteShellBoundarySnapshot(
                version:=1,
                ownerKey:="masterdetail",
                kind:=DRAVOLIORouteShellBoundaryKind.MasterDetailRoutingAdapterBoundary,
                evidenceKey:="MasterDetail.RoutingPublicAdapter",
                ownsRouter:=False,
                ownsPageHost:=False,
                ownsNativeShell:=False,
                exposesPublicAdapter:=False,
                observesExternalRoute:=False,
                providesHostBoundarySnapshot:=True,
                boundaryNote:="MasterDetailView remains a visual/source-projection surface. Routing and public adapter decisions stay outside the control until an explicit public adapter policy is approved.")
        End Function

        ''' <summary>
        ''' The keys and kind must match those CreateSplitViewAdoption checks for.
        ''' </summary>
        Friend Shared Function CreateSplitViewBoundary() As DRAVOLIORouteShellBoundarySnapshot
            ' The flags match the AppLayout boundary's flags. Only the owner key, the evidence
            ' key, the kind and the note tell the two apart.
            Return New DRAVOLIORouteShellBoundarySnapshot(
                version:=1,
                ownerKey:="splitview",
                kind:=DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary,
                evidenceKey:="SplitView.ShellIntegration",
                ownsRouter:=False,
                ownsPageHost:=False,
                ownsNativeShell:=False,
                exposesPublicAdapter:=False,
                observesExternalRoute:=False,
                providesHostBoundarySnapshot:=True,
                boundaryNote:="SplitView owns pane ratios and splitter focus only. Shell announcements, persistence of pane intent, and host focus coordination remain host responsibilities backed by this boundary snapshot.")
        End Function

        ''' <summary>
        ''' Nothing returns False. A boundary that observes external routes still passes, because
        ''' only production-safe is required.
        ''' </summary>
        Friend Shared Function IsSafeClosedBoundary(snapshot As DRAVOLIORouteShellBoundarySnapshot,
                                                    expectedOwnerKey As String,
                                                    expectedEvidenceKey As String,
                                                    expectedKind As DRAVOLIORouteShellBoundaryKind) As Boolean
            ' Checks for Nothing before any property is read.
            If snapshot Is Nothing Then Return False
            ' The safety check runs before any key comparison. A boundary that owns something
            ' fails even when its keys and kind match.
            If Not snapshot.IsProductionSafeBoundary Then Return False
            ' The kind must be exactly equal. Unlike the string keys, it has no case or whitespace
            ' tolerance.
            If snapshot.Kind <> expectedKind Then Return False
            ' Expected keys are only trimmed, then compared case-insensitively.
            If Not String.Equals(snapshot.OwnerKey, (If(expectedOwnerKey, String.Empty)).Trim(), StringComparison.OrdinalIgnoreCase) Then Return False
            ' The stored evidence key has had its spaces collapsed, but the expected key is only
            ' trimmed, so both must already agree on inner spacing.
            If Not String.Equals(snapshot.EvidenceKey, (If(expectedEvidenceKey, String.Empty)).Trim(), StringComparison.OrdinalIgnoreCase) Then Return False
            ' Reached only when the boundary is safe and its kind, owner key and evidence key all
            ' match.
            Return True
        End Function

    End Class
End Namespace
