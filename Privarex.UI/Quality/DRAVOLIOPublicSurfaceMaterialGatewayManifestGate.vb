' Validates the current public surface-material gateway manifest against its own expectations and
' against the assembly that defines it. Passes first compares the entry count with
' ExpectedGatewayMemberCount, requires every entry to be ready and checks the two manifest flags.
' It then requires each entry to be unique and each declared member to resolve by reflection.
' Every step returns False at the first failure.
Imports System.Reflection
Imports Privarex.UI.Rendering

Namespace Quality
    Friend NotInheritable Class DRAVOLIOPublicSurfaceMaterialGatewayManifestGate
        Private Sub New()
        End Sub

        Friend Shared Function Passes() As Boolean
            Dim manifest = DRAVOLIOPublicSurfaceMaterialGatewayManifest.CreateCurrent()
            If manifest Is Nothing Then
                Return False
            End If

            ' A count of zero or less fails before the comparison with the expected count.
            If manifest.EntryCount <= 0 Then
                Return False
            End If

            If manifest.EntryCount <> DRAVOLIOPublicSurfaceMaterialGatewayManifest.ExpectedGatewayMemberCount Then
                Return False
            End If

            If manifest.ReadyGatewayCount <> manifest.EntryCount Then
                Return False
            End If

            If Not manifest.HasLimitedPublicSurfaceMaterialGateways Then
                Return False
            End If

            If manifest.HasRenderVerificationCatchUpDebt Then
                Return False
            End If

            If Not HasUniqueGatewayEntries(manifest) Then
                Return False
            End If

            Return DeclaredPublicMembersExist(manifest)
        End Function

        Private Shared Function HasUniqueGatewayEntries(manifest As DRAVOLIOPublicSurfaceMaterialGatewayManifest) As Boolean
            If manifest Is Nothing OrElse manifest.Entries Is Nothing Then
                Return False
            End If

            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
            For Each entry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In manifest.Entries
                If entry Is Nothing Then
                    Return False
                End If

                ' The key joins owner type, member name and kind; the set compares ordinally, so
                ' names that differ only by case count as different entries.
                Dim key = entry.OwnerTypeName & "|" & entry.MemberName & "|" & entry.MemberKind
                If Not seen.Add(key) Then
                    Return False
                End If
            Next

            ' This also fails when the enumerated entries do not add up to EntryCount.
            Return seen.Count = manifest.EntryCount
        End Function

        Private Shared Function DeclaredPublicMembersExist(manifest As DRAVOLIOPublicSurfaceMaterialGatewayManifest) As Boolean
            If manifest Is Nothing OrElse manifest.Entries Is Nothing Then
                Return False
            End If

            ' Members are looked up only in the assembly that defines the manifest type.
            Dim gatewayAssembly = GetType(DRAVOLIOPublicSurfaceMaterialGatewayManifest).Assembly
            If gatewayAssembly Is Nothing Then
                Return False
            End If

            For Each entry As DRAVOLIOPublicSurfaceMaterialGatewayEntry In manifest.Entries
                If entry Is Nothing Then
                    Return False
                End If

                If Not DeclaredPublicMemberExists(gatewayAssembly, entry) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function DeclaredPublicMemberExists(targetAssembly As Assembly, entry As DRAVOLIOPublicSurfaceMaterialGatewayEntry) As Boolean
            If targetAssembly Is Nothing OrElse entry Is Nothing Then
                Return False
            End If

            If String.IsNullOrWhiteSpace(entry.OwnerTypeName) OrElse String.IsNullOrWhiteSpace(entry.MemberName) Then
                Return False
            End If

            ' OwnerTypeName must be the case-sensitive full type name within that assembly; a miss
            ' returns Nothing instead of throwing.
            Dim ownerType = targetAssembly.GetType(entry.OwnerTypeName, throwOnError:=False, ignoreCase:=False)
            If ownerType Is Nothing Then
                Return False
            End If

            ' MemberKind is compared ignoring case. Property accepts a public instance or Shared
            ' property, and Function uses GetMember so overloaded names still resolve. Any other
            ' kind fails.
            If String.Equals(entry.MemberKind, "Property", StringComparison.OrdinalIgnoreCase) Then
                Return ownerType.GetProperty(entry.MemberName, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public) IsNot Nothing
            End If

            If String.Equals(entry.MemberKind, "Function", StringComparison.OrdinalIgnoreCase) Then
                Return ownerType.GetMember(entry.MemberName, MemberTypes.Method, BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public).Length > 0
            End If

            Return False
        End Function
    End Class
End Namespace
