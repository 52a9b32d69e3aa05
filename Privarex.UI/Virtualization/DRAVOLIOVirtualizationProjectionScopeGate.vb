' Checks a set of projection-scope bindings and produces a report of error findings plus the
' trimmed, distinct ids of surface-owned projections. EvaluateCurrentScopes feeds Evaluate with
' the catalog's current bindings. Evaluate drops null bindings, stops early on an empty set, then
' walks each binding once, collecting findings and surface-owned ids, and finally checks that both
' required surface ids appeared. The class has a private constructor and only shared members, so
' it keeps no state between calls.
Namespace Virtualization

    Friend NotInheritable Class DRAVOLIOVirtualizationProjectionScopeGate
        Friend Const RequiredProjectionScopeSurfaceCount As Integer = 2
        Friend Const EmptyCatalogCode As String = "DRAVOLIOVirtualizationProjectionScope.EmptyCatalog"
        Friend Const DuplicateSurfaceCode As String = "DRAVOLIOVirtualizationProjectionScope.DuplicateSurface"
        Friend Const MissingRequiredSurfaceCode As String = "DRAVOLIOVirtualizationProjectionScope.MissingRequiredSurface"
        Friend Const InvalidBindingCode As String = "DRAVOLIOVirtualizationProjectionScope.InvalidBinding"
        Friend Const HiddenCoreProjectionClaimCode As String = "DRAVOLIOVirtualizationProjectionScope.HiddenCoreProjectionClaim"

        Private Shared ReadOnly RequiredSurfaceIds As IReadOnlyList(Of String) = New String() {"DRAVOLIODataView", "DRAVOLIOTreeView"}

        Private Sub New()
        End Sub

        Friend Shared Function EvaluateCurrentScopes() As DRAVOLIOVirtualizationProjectionScopeReport
            Return Evaluate(DRAVOLIOVirtualizationProjectionScopeCatalog.GetCurrentProjectionScopes())
        End Function

        ''' <summary>
        ''' Each binding can add several findings, since the checks are independent and none ends
        ''' the loop. The duplicate and required-id checks use the raw id with ordinal,
        ''' case-sensitive comparison, while surface-owned ids are trimmed. So two surface-owned
        ''' bindings with ids "A" and "A " raise no duplicate finding but yield one surface-owned
        ''' id, which the report's IsReady sees as a count mismatch.
        ''' </summary>
        Friend Shared Function Evaluate(bindings As IEnumerable(Of DRAVOLIOVirtualizationProjectionScopeBinding)) As DRAVOLIOVirtualizationProjectionScopeReport
            Dim bindingArray As DRAVOLIOVirtualizationProjectionScopeBinding() = _
                (If(bindings, Enumerable.Empty(Of DRAVOLIOVirtualizationProjectionScopeBinding)())) _
                .Where(Function(binding) binding IsNot Nothing) _
                .ToArray()
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)
            Dim surfaceOwnedProjectionIds As New List(Of String)

            ' An empty set returns at once with a single EmptyCatalog error, so no
            ' MissingRequiredSurface findings are added for it.
            If bindingArray.Length = 0 Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    EmptyCatalogCode,
                    "Projection-scope catalog must not be empty.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return New DRAVOLIOVirtualizationProjectionScopeReport(bindingArray, findings, surfaceOwnedProjectionIds)
            End If

            Dim seenIds As New HashSet(Of String)(StringComparer.Ordinal)
            For Each binding As DRAVOLIOVirtualizationProjectionScopeBinding In bindingArray
                If Not binding.IsStructurallyValid Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidBindingCode,
                        "Projection-scope binding is missing identity, source owner, operation, explicit full-projection admission, or separate projection contract: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' HashSet.Add returns False when the id was already seen, so the first occurrence
                ' passes and each later repeat adds one DuplicateSurface error.
                If Not seenIds.Add(binding.Id) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        DuplicateSurfaceCode,
                        "Duplicate projection-scope surface id: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If binding.VirtualizationCoreOwnsProjection Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        HiddenCoreProjectionClaimCode,
                        "Virtualization core must not claim ownership of source projection: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If binding.IsSurfaceOwnedProjection Then
                    AddSurfaceOwned(surfaceOwnedProjectionIds, binding.Id)
                End If
            Next

            ' Runs after the loop so that seenIds holds every id. A required id that differs only
            ' by case or by surrounding spaces counts as missing.
            For Each requiredId As String In RequiredSurfaceIds
                If Not seenIds.Contains(requiredId) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        MissingRequiredSurfaceCode,
                        "Missing projection-scope binding for current surface: " & requiredId,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            Return New DRAVOLIOVirtualizationProjectionScopeReport(bindingArray, findings, surfaceOwnedProjectionIds)
        End Function

        ''' <summary>
        ''' Null or whitespace-only ids are skipped, and an id already in the list is not added
        ''' again, so the list holds distinct trimmed ids in first-seen order.
        ''' </summary>
        Private Shared Sub AddSurfaceOwned(surfaceOwnedProjectionIds As List(Of String), id As String)
            Dim normalized As String = If(id, String.Empty).Trim()
            If normalized.Length > 0 AndAlso Not surfaceOwnedProjectionIds.Contains(normalized) Then
                surfaceOwnedProjectionIds.Add(normalized)
            End If
        End Sub

    End Class

End Namespace
