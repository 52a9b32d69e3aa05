' Immutable record of one host adoption sample: identity keys, boundary kind, the number of
' verified host scenarios, which snapshots were consumed, which checks ran and which
' responsibilities stay outside. The constructor normalizes strings and floors counts, so the two
' computed properties can test lengths and numbers without null checks. IsStructurallyValid covers
' identity only. IsSafeRealHostAdoptionSample builds on it with the coverage rule that the
' adoption sample policy consults.
Namespace Components

    Friend NotInheritable Class DRAVOLIORouteShellHostAdoptionSampleSnapshot

        ''' <summary>
        ''' The many positional booleans must be passed in exactly this order; swapping two flags
        ''' still compiles.
        ''' </summary>
        Friend Sub New(
            ByVal version As Integer,
            ByVal ownerKey As String,
            ByVal evidenceKey As String,
            ByVal sampleName As String,
            ByVal boundaryKind As DRAVOLIORouteShellBoundaryKind,
            ByVal hostScenarioCount As Integer,
            ByVal hasBoundarySnapshot As Boolean,
            ByVal hasHostAdoptionSnapshot As Boolean,
            ByVal hasHostedContentSnapshot As Boolean,
            ByVal hasLayoutSnapshot As Boolean,
            ByVal checksResponsiveBreakpoints As Boolean,
            ByVal checksFocusHandoff As Boolean,
            ByVal checksAnnouncementIntent As Boolean,
            ByVal checksPersistenceIntent As Boolean,
            ByVal hasReleaseSampleDocumentation As Boolean,
            ByVal keepsRouterExternal As Boolean,
            ByVal keepsPageHostExternal As Boolean,
            ByVal keepsNativeShellExternal As Boolean,
            ByVal keepsPublicAdapterExternal As Boolean,
            ByVal note As String)

            ' Version is floored at 1, so a passed 0 becomes 1 and the Version test in
            ' IsStructurallyValid holds for every constructed instance.
            _Version = Math.Max(1, version)
            _OwnerKey = Normalize(ownerKey)
            _EvidenceKey = Normalize(evidenceKey)
            _SampleName = Normalize(sampleName)
            _BoundaryKind = boundaryKind
            ' Negative scenario counts become 0, which still fails the at-least-two coverage rule.
            _HostScenarioCount = Math.Max(0, hostScenarioCount)
            _HasBoundarySnapshot = hasBoundarySnapshot
            _HasHostAdoptionSnapshot = hasHostAdoptionSnapshot
            _HasHostedContentSnapshot = hasHostedContentSnapshot
            _HasLayoutSnapshot = hasLayoutSnapshot
            _ChecksResponsiveBreakpoints = checksResponsiveBreakpoints
            _ChecksFocusHandoff = checksFocusHandoff
            _ChecksAnnouncementIntent = checksAnnouncementIntent
            _ChecksPersistenceIntent = checksPersistenceIntent
            _HasReleaseSampleDocumentation = hasReleaseSampleDocumentation
            _KeepsRouterExternal = keepsRouterExternal
            _KeepsPageHostExternal = keepsPageHostExternal
            _KeepsNativeShellExternal = keepsNativeShellExternal
            _KeepsPublicAdapterExternal = keepsPublicAdapterExternal
            _Note = Normalize(note)

        End Sub

        ''' <summary>
        ''' All values are fixed at construction, and the string properties are never Nothing
        ''' because they pass through Normalize.
        ''' </summary>
        Friend ReadOnly Property Version As Integer
        Friend ReadOnly Property OwnerKey As String
        Friend ReadOnly Property EvidenceKey As String
        Friend ReadOnly Property SampleName As String
        Friend ReadOnly Property BoundaryKind As DRAVOLIORouteShellBoundaryKind
        Friend ReadOnly Property HostScenarioCount As Integer
        Friend ReadOnly Property HasBoundarySnapshot As Boolean
        Friend ReadOnly Property HasHostAdoptionSnapshot As Boolean
        Friend ReadOnly Property HasHostedContentSnapshot As Boolean
        Friend ReadOnly Property HasLayoutSnapshot As Boolean
        Friend ReadOnly Property ChecksResponsiveBreakpoints As Boolean
        Friend ReadOnly Property ChecksFocusHandoff As Boolean
        Friend ReadOnly Property ChecksAnnouncementIntent As Boolean
        Friend ReadOnly Property ChecksPersistenceIntent As Boolean
        Friend ReadOnly Property HasReleaseSampleDocumentation As Boolean
        Friend ReadOnly Property KeepsRouterExternal As Boolean
        Friend ReadOnly Property KeepsPageHostExternal As Boolean
        Friend ReadOnly Property KeepsNativeShellExternal As Boolean
        Friend ReadOnly Property KeepsPublicAdapterExternal As Boolean
        Friend ReadOnly Property Note As String

        Friend ReadOnly Property IsStructurallyValid As Boolean
            Get
                ' Needs non-empty owner, evidence, name and note, and a kind other than Unknown.
                Return Version > 0 AndAlso
                       OwnerKey.Length > 0 AndAlso
                       EvidenceKey.Length > 0 AndAlso
                       SampleName.Length > 0 AndAlso
                       BoundaryKind <> DRAVOLIORouteShellBoundaryKind.Unknown AndAlso
                       Note.Length > 0
            End Get
        End Property

        ' Bir sample'in "closed boundary RouteShell ogrenmis" sayilabilmesi icin
        ' gereken kapsam: en az iki host senaryosu, hem BOUNDARY hem HOST
        ' ADOPTION snapshot tuketimi, gerekli layout/hosted-content snapshot'lari,
        ' persistence intent kontrolu, release-page dokumantasyonu ve TUM
        ' route/page/native/public-API sinirlarinin dış tutuldugu. Responsive
        ' breakpoint veya focus/announcement intent kontrollerinden en az biri
        ' olmalidir.
        Friend ReadOnly Property IsSafeRealHostAdoptionSample As Boolean
            Get
                ' IsStructurallyValid is evaluated first, so a blank note or an Unknown kind fails
                ' before any coverage flag is read. An AppLayout sample with only the compact
                ' scenario verified has a count of 1 and fails here.
                Return IsStructurallyValid AndAlso
                       HostScenarioCount >= 2 AndAlso
                       HasBoundarySnapshot AndAlso
                       HasHostAdoptionSnapshot AndAlso
                       HasHostedContentSnapshot AndAlso
                       HasLayoutSnapshot AndAlso
                       ChecksPersistenceIntent AndAlso
                       HasReleaseSampleDocumentation AndAlso
                       KeepsRouterExternal AndAlso
                       KeepsPageHostExternal AndAlso
                       KeepsNativeShellExternal AndAlso
                       KeepsPublicAdapterExternal AndAlso
                       (ChecksResponsiveBreakpoints OrElse
                        ChecksFocusHandoff OrElse
                        ChecksAnnouncementIntent)
            End Get
        End Property

        ''' <summary>
        ''' Same trimming and space-collapsing as the grid policy's NormalizeText, returning empty
        ''' for Nothing so Length can be read without a null check.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String) As String
            If value Is Nothing Then Return String.Empty

            Dim result = value.Trim()
            Do While result.Contains("  ")
                result = result.Replace("  ", " ")
            Loop

            Return result
        End Function

    End Class

End Namespace
