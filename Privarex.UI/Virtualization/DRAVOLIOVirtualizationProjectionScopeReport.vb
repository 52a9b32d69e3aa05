' Stores the outcome of a projection-scope evaluation as three read-only lists: the bindings, the
' findings and the surface-owned projection ids. The constructor drops null bindings and findings
' and normalizes the ids, so none of the lists contains null. The aggregate properties read those
' lists, and IsReady combines them with the binding count and the absence of Error findings.
' Nothing changes after construction.
Namespace Virtualization

    Friend NotInheritable Class DRAVOLIOVirtualizationProjectionScopeReport
        Private ReadOnly _bindings As IReadOnlyList(Of DRAVOLIOVirtualizationProjectionScopeBinding)
        Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
        Private ReadOnly _surfaceOwnedProjectionIds As IReadOnlyList(Of String)

        ''' <summary>
        ''' Each argument may be null, and then gives an empty list. Each list is a snapshot taken
        ''' with ToArray or NormalizeIds, so the caller may keep changing its own collections.
        ''' </summary>
        Friend Sub New(bindings As IEnumerable(Of DRAVOLIOVirtualizationProjectionScopeBinding),
                    findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding),
                    surfaceOwnedProjectionIds As IEnumerable(Of String))
            _bindings = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationProjectionScopeBinding)(
                (If(bindings, Enumerable.Empty(Of DRAVOLIOVirtualizationProjectionScopeBinding)())) _
                .Where(Function(binding) binding IsNot Nothing) _
                .ToArray())
            _findings = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(
                (If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)())) _
                .Where(Function(finding) finding IsNot Nothing) _
                .ToArray())
            _surfaceOwnedProjectionIds = New ObjectModel.ReadOnlyCollection(Of String)(
                NormalizeIds(surfaceOwnedProjectionIds))
        End Sub

        Friend ReadOnly Property Bindings As IReadOnlyList(Of DRAVOLIOVirtualizationProjectionScopeBinding)
            Get
                Return _bindings
            End Get
        End Property

        Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
            Get
                Return _findings
            End Get
        End Property

        ''' <summary>
        ''' These ids are trimmed and distinct even if the caller had not deduplicated them, because
        ''' the constructor normalizes them again.
        ''' </summary>
        Friend ReadOnly Property SurfaceOwnedProjectionIds As IReadOnlyList(Of String)
            Get
                Return _surfaceOwnedProjectionIds
            End Get
        End Property

        ''' <summary>
        ''' Counts bindings after null removal, duplicates included, so two bindings with the same
        ''' id count as two.
        ''' </summary>
        Friend ReadOnly Property ProjectionScopeSurfaceCount As Integer
            Get
                Return _bindings.Count
            End Get
        End Property

        Friend ReadOnly Property SurfaceOwnedProjectionCount As Integer
            Get
                Return _surfaceOwnedProjectionIds.Count
            End Get
        End Property

        ''' <summary>
        ''' The Count check matters because All returns True for an empty sequence. Without it, an
        ''' empty report would claim no core ownership. The next two properties guard the same way.
        ''' </summary>
        Friend ReadOnly Property NoVirtualizationCoreProjectionOwnership As Boolean
            Get
                Return _bindings.Count > 0 AndAlso _
                    _bindings.All(Function(binding) Not binding.VirtualizationCoreOwnsProjection)
            End Get
        End Property

        Friend ReadOnly Property AllProjectionScaleRequiresSeparateGate As Boolean
            Get
                Return _bindings.Count > 0 AndAlso _
                    _bindings.All(Function(binding) binding.ProjectionScaleRequiresSeparateGate)
            End Get
        End Property

        Friend ReadOnly Property AllFullProjectionPassesAreExplicit As Boolean
            Get
                Return _bindings.Count > 0 AndAlso _
                    _bindings.All(Function(binding) binding.AdmitsFullProjectionPass)
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Every binding must yield a distinct surface-owned id. Ids are trimmed and
                ' deduplicated, so two bindings both named DRAVOLIODataView give 1 id against 2
                ' bindings, and the report is not ready. Only Error findings block here; other
                ' severities do not.
                Return _bindings.Count > 0 AndAlso _
                    _surfaceOwnedProjectionIds.Count = _bindings.Count AndAlso _
                    NoVirtualizationCoreProjectionOwnership AndAlso _
                    AllProjectionScaleRequiresSeparateGate AndAlso _
                    AllFullProjectionPassesAreExplicit AndAlso _
                    Not _findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.Error)
            End Get
        End Property

        ''' <summary>
        ''' Trims each id, drops null or blank ones and keeps the first copy of each, using the
        ''' ordinal comparison of List.Contains. For input " A", "A", "", Nothing, "B" the result is
        ''' A, B.
        ''' </summary>
        Private Shared Function NormalizeIds(ids As IEnumerable(Of String)) As String()
            Dim result As New List(Of String)
            If ids Is Nothing Then
                Return result.ToArray()
            End If

            For Each id As String In ids
                Dim normalized As String = If(id, String.Empty).Trim()
                If normalized.Length > 0 AndAlso Not result.Contains(normalized) Then
                    result.Add(normalized)
                End If
            Next

            Return result.ToArray()
        End Function

    End Class

End Namespace
