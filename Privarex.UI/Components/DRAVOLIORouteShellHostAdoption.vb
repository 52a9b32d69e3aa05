Namespace Components
    ''' <summary>
    ''' Records whether a host took up a boundary snapshot, together with the layout, hosted-content
    ''' and interaction snapshots.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORouteShellHostAdoptionSnapshot

        ''' <summary>
        ''' Stores the flags as given. Nothing here checks them against a boundary or other
        ''' snapshots. The policy methods below compute each flag from their inputs.
        ''' </summary>
        Friend Sub New(version As Integer,
                       ownerKey As String,
                       evidenceKey As String,
                       boundaryKind As DRAVOLIORouteShellBoundaryKind,
                       hostConsumesBoundarySnapshot As Boolean,
                       hasLayoutSnapshot As Boolean,
                       hasHostedContentSnapshot As Boolean,
                       hasInteractionSnapshot As Boolean,
                       keepsRouterExternal As Boolean,
                       keepsPageHostExternal As Boolean,
                       keepsNativeShellExternal As Boolean,
                       keepsPublicAdapterExternal As Boolean,
                       capturesPersistenceIntent As Boolean,
                       capturesFocusIntent As Boolean,
                       capturesAnnouncementIntent As Boolean,
                       capturesResponsiveIntent As Boolean,
                       note As String)
            ' Clamped to at least 1, the same as the boundary snapshot.
            _Version = Math.Max(1, version)
            ' IsSafeHostAdoption compares this stored key to the expected owner without trimming
            ' the expected value. An expected " applayout" with a leading space would therefore
            ' not match a stored "applayout".
            _OwnerKey = Normalize(ownerKey)
            ' The adoption's evidence key is separate from the boundary's evidence key. For
            ' AppLayout the adoption uses "AppLayout.ResponsiveShellAdoption", while the boundary
            ' uses "AppLayout.RoutingOwnership". IsSafeHostAdoption must be given the adoption
            ' key.
            _EvidenceKey = Normalize(evidenceKey)
            _BoundaryKind = boundaryKind
            ' This is the only flag that carries the full boundary check, including kind, keys and
            ' note, into the proof.
            _HostConsumesBoundarySnapshot = hostConsumesBoundarySnapshot
            _HasLayoutSnapshot = hasLayoutSnapshot
            _HasHostedContentSnapshot = hasHostedContentSnapshot
            _HasInteractionSnapshot = hasInteractionSnapshot
            ' The four keeps-external flags only mirror the boundary's ownership flags. They do
            ' not say whether the boundary itself passed its checks.
            _KeepsRouterExternal = keepsRouterExternal
            _KeepsPageHostExternal = keepsPageHostExternal
            _KeepsNativeShellExternal = keepsNativeShellExternal
            _KeepsPublicAdapterExternal = keepsPublicAdapterExternal
            _CapturesPersistenceIntent = capturesPersistenceIntent
            _CapturesFocusIntent = capturesFocusIntent
            _CapturesAnnouncementIntent = capturesAnnouncementIntent
            _CapturesResponsiveIntent = capturesResponsiveIntent
            ' A blank note makes the adoption structurally invalid and so fails the proof.
            _Note = Normalize(note)
        End Sub

        Friend ReadOnly Property Version As Integer
        Friend ReadOnly Property OwnerKey As String
        Friend ReadOnly Property EvidenceKey As String
        Friend ReadOnly Property BoundaryKind As DRAVOLIORouteShellBoundaryKind
        ''' <summary>
        ''' True only when the boundary passed IsSafeClosedBoundary with the expected owner key,
        ''' evidence key and kind.
        ''' </summary>
        Friend ReadOnly Property HostConsumesBoundarySnapshot As Boolean
        Friend ReadOnly Property HasLayoutSnapshot As Boolean
        Friend ReadOnly Property HasHostedContentSnapshot As Boolean
        Friend ReadOnly Property HasInteractionSnapshot As Boolean
        Friend ReadOnly Property KeepsRouterExternal As Boolean
        Friend ReadOnly Property KeepsPageHostExternal As Boolean
        Friend ReadOnly Property KeepsNativeShellExternal As Boolean
        Friend ReadOnly Property KeepsPublicAdapterExternal As Boolean
        Friend ReadOnly Property CapturesPersistenceIntent As Boolean
        Friend ReadOnly Property CapturesFocusIntent As Boolean
        Friend ReadOnly Property CapturesAnnouncementIntent As Boolean
        Friend ReadOnly Property CapturesResponsiveIntent As Boolean
        Friend ReadOnly Property Note As String

        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                ' Same rule as the boundary snapshot: the kind must not be Unknown, and the owner
                ' key, evidence key and note must be non-empty.
                Return Version > 0 AndAlso
                       OwnerKey.Length > 0 AndAlso
                       EvidenceKey.Length > 0 AndAlso
                       BoundaryKind <> DRAVOLIORouteShellBoundaryKind.Unknown AndAlso
                       Note.Length > 0
            End Get
        End Property

        ''' <summary>
        ''' Persistence intent is mandatory, plus at least one of responsive, focus or announcement.
        ''' AppLayout passes with persistence and responsive. SplitView passes with persistence,
        ''' focus and announcement.
        ''' </summary>
        Friend ReadOnly Property HasHostIntent As Boolean
            Get
                ' Persistence with no other intent gives False. All three other intents without
                ' persistence also give False.
                Return CapturesPersistenceIntent AndAlso
                       (CapturesResponsiveIntent OrElse CapturesFocusIntent OrElse CapturesAnnouncementIntent)
            End Get
        End Property

        ''' <summary>
        ''' HasInteractionSnapshot is not required. This is why the AppLayout adoption, which always
        ''' sets it False, can still pass.
        ''' </summary>
        Friend ReadOnly Property IsSafeHostAdoptionProof As Boolean
            Get
                ' All nine conditions must hold. For AppLayout, a matching safe boundary, a layout
                ' snapshot with a positive Version and a valid hosted snapshot with at least one
                ' hosted slot give True. If the hosted snapshot has zero hosted slots,
                ' HasHostedContentSnapshot is False and the proof fails.
                Return IsStructurallyValid AndAlso
                       HostConsumesBoundarySnapshot AndAlso
                       HasLayoutSnapshot AndAlso
                       HasHostedContentSnapshot AndAlso
                       HasHostIntent AndAlso
                       KeepsRouterExternal AndAlso
                       KeepsPageHostExternal AndAlso
                       KeepsNativeShellExternal AndAlso
                       KeepsPublicAdapterExternal
            End Get
        End Property

        ''' <summary>
        ''' Same rules as the boundary snapshot's Normalize: Nothing becomes empty, the value is
        ''' trimmed, and runs of spaces collapse to one.
        ''' </summary>
        Private Shared Function Normalize(value As String) As String
            If value Is Nothing Then Return String.Empty

            Dim normalized = value.Trim()
            Do While normalized.Contains("  ")
                normalized = normalized.Replace("  ", " ")
            Loop
            Return normalized
        End Function

    End Class

    ''' <summary>
    ''' Builds adoption snapshots for AppLayout and SplitView from their boundary and snapshots, and
    ''' checks an adoption against expected keys.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORouteShellHostAdoptionPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Always returns a snapshot. A mismatched or Nothing input shows up as a False flag and
        ''' does not throw.
        ''' </summary>
        Friend Shared Function CreateAppLayoutAdoption(boundary As DRAVOLIORouteShellBoundarySnapshot,
                                                       layoutSnapshot As DRAVOLIOAppLayoutSnapshot,
                                                       hostedSnapshot As DRAVOLIOHostedContentContractSnapshot) As DRAVOLIORouteShellHostAdoptionSnapshot
            ' This only feeds HostConsumesBoundarySnapshot. The keeps-external flags below read
            ' the boundary directly, even when this check fails.
            Dim safeBoundary = DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(
                boundary,
                "applayout",
                "AppLayout.RoutingOwnership",
                DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership)

            ' The intent flags are fixed, so HasHostIntent is always True for this adoption. Its
            ' proof then depends only on the boundary, layout and hosted-content inputs. A Nothing
            ' boundary makes HostConsumesBoundarySnapshot and all four keeps-external flags False.
            Return New DRAVOLIORouteShellHostAdoptionSnapshot(
                version:=1,
                ownerKey:="applayout",
                evidenceKey:="AppLayout.ResponsiveShellAdoption",
                boundaryKind:=DRAVOLIORouteShellBoundaryKind.AppLayoutRouteOwnership,
                hostConsumesBoundarySnapshot:=safeBoundary,
                hasLayoutSnapshot:=(layoutSnapshot IsNot Nothing AndAlso layoutSnapshot.Version > 0),
                hasHostedContentSnapshot:=(hostedSnapshot IsNot Nothing AndAlso hostedSnapshot.IsStructurallyValid AndAlso hostedSnapshot.HostedSlotCount > 0),
                hasInteractionSnapshot:=False,
                keepsRouterExternal:=(boundary IsNot Nothing AndAlso Not boundary.OwnsRouter),
                keepsPageHostExternal:=(boundary IsNot Nothing AndAlso Not boundary.OwnsPageHost),
                keepsNativeShellExternal:=(boundary IsNot Nothing AndAlso Not boundary.OwnsNativeShell),
                keepsPublicAdapterExternal:=(boundary IsNot Nothing AndAlso Not boundary.ExposesPublicAdapter),
                capturesPersistenceIntent:=True,
                capturesFocusIntent:=False,
                capturesAnnouncementIntent:=False,
                capturesResponsiveIntent:=True,
                note:="Application host can adopt AppLayout slot/layout snapshots and responsive breakpoint intent while keeping route, PageHost, native shell, persistence, and public adapter ownership outside AppLayout.")
        End Function

        ''' <summary>
        ''' The interaction flag depends on the splitter snapshot. It is recorded but not needed for
        ''' the proof.
        ''' </summary>
        Friend Shared Function CreateSplitViewAdoption(boundary As DRAVOLIORouteShellBoundarySnapshot,
                                                        layoutSnapshot As DRAVOLIOSplitViewLayoutSnapshot,
                                                        hostedSnapshot As DRAVOLIOHostedContentContractSnapshot,
                                                        splitterSnapshot As DRAVOLIOSplitViewKeyboardSplitterSnapshot) As DRAVOLIORouteShellHostAdoptionSnapshot
            ' Same check as the AppLayout adoption, using the SplitView keys and kind. A boundary
            ' built for AppLayout fails here because its kind and keys differ.
            Dim safeBoundary = DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(
                boundary,
                "splitview",
                "SplitView.ShellIntegration",
                DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary)

            ' The intents are fixed to persistence, focus and announcement, so HasHostIntent is
            ' always True for this adoption. A Nothing or non-matching splitter snapshot only
            ' clears HasInteractionSnapshot and does not affect the proof.
            Return New DRAVOLIORouteShellHostAdoptionSnapshot(
                version:=1,
                ownerKey:="splitview",
                evidenceKey:="SplitView.HostAdoptionProof",
                boundaryKind:=DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary,
                hostConsumesBoundarySnapshot:=safeBoundary,
                hasLayoutSnapshot:=(layoutSnapshot IsNot Nothing AndAlso layoutSnapshot.Version > 0),
                hasHostedContentSnapshot:=(hostedSnapshot IsNot Nothing AndAlso hostedSnapshot.IsStructurallyValid AndAlso hostedSnapshot.HostedSlotCount > 0),
                hasInteractionSnapshot:=(splitterSnapshot IsNot Nothing AndAlso splitterSnapshot.HasKeyboardSplitterContract),
                keepsRouterExternal:=(boundary IsNot Nothing AndAlso Not boundary.OwnsRouter),
                keepsPageHostExternal:=(boundary IsNot Nothing AndAlso Not boundary.OwnsPageHost),
                keepsNativeShellExternal:=(boundary IsNot Nothing AndAlso Not boundary.OwnsNativeShell),
                keepsPublicAdapterExternal:=(boundary IsNot Nothing AndAlso Not boundary.ExposesPublicAdapter),
                capturesPersistenceIntent:=True,
                capturesFocusIntent:=True,
                capturesAnnouncementIntent:=True,
                capturesResponsiveIntent:=False,
                note:="Application host can adopt SplitView pane/splitter snapshots for persistence intent, focus coordination, and announcements while keeping shell ownership outside SplitView.")
        End Function

        ''' <summary>
        ''' Expected strings are not trimmed here, unlike IsSafeClosedBoundary. A Nothing expected
        ''' value never matches a valid snapshot's non-empty key.
        ''' </summary>
        Friend Shared Function IsSafeHostAdoption(snapshot As DRAVOLIORouteShellHostAdoptionSnapshot,
                                                  expectedOwner As String,
                                                  expectedEvidence As String,
                                                  expectedKind As DRAVOLIORouteShellBoundaryKind) As Boolean
            ' Checks for Nothing before any property is read.
            If snapshot Is Nothing Then Return False
            ' The proof is evaluated first, then the keys and kind. For the AppLayout adoption the
            ' matching arguments are "applayout", "AppLayout.ResponsiveShellAdoption" and
            ' AppLayoutRouteOwnership.
            Return snapshot.IsSafeHostAdoptionProof AndAlso
                   String.Equals(snapshot.OwnerKey, expectedOwner, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(snapshot.EvidenceKey, expectedEvidence, StringComparison.OrdinalIgnoreCase) AndAlso
                   snapshot.BoundaryKind = expectedKind
        End Function

    End Class
End Namespace
