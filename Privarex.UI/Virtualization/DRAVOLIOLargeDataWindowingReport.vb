Namespace Virtualization
''' <summary>
''' Aggregated large-data and domain-specific windowing proof report.
''' </summary>
Friend NotInheritable Class DRAVOLIOLargeDataWindowingReport

    Private ReadOnly _bindings As IReadOnlyList(Of DRAVOLIOLargeDataWindowingBinding)
    Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
    Private ReadOnly _provedSurfaceIds As IReadOnlyList(Of String)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="DRAVOLIOLargeDataWindowingReport"/> class.
    ''' </summary>
    Friend Sub New(bindings As IEnumerable(Of DRAVOLIOLargeDataWindowingBinding),
                   findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding),
                   provedSurfaceIds As IEnumerable(Of String))
        ' A null sequence counts as empty and null entries are dropped. ToArray takes a snapshot,
        ' so later changes to the caller's sequence do not reach the report.
        _bindings = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOLargeDataWindowingBinding)(If(bindings, Enumerable.Empty(Of DRAVOLIOLargeDataWindowingBinding)()).Where(Function(binding) binding IsNot Nothing).ToArray())
        _findings = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)()).Where(Function(finding) finding IsNot Nothing).ToArray())
        ' Proved ids are trimmed, blanks are dropped and repeats collapse to their first
        ' occurrence. Bindings keep their duplicates, which lets IsReady notice them.
        _provedSurfaceIds = New ObjectModel.ReadOnlyCollection(Of String)(NormalizeIds(provedSurfaceIds))
    End Sub

    ''' <summary>
    ''' Gets catalog entries inspected by the large-data/windowing gate.
    ''' </summary>
    Friend ReadOnly Property Bindings As IReadOnlyList(Of DRAVOLIOLargeDataWindowingBinding)
        Get
            Return _bindings
        End Get
    End Property

    ''' <summary>
    ''' Gets structural, duplicate, missing-surface, and proof findings.
    ''' </summary>
    Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
        Get
            Return _findings
        End Get
    End Property

    ''' <summary>
    ''' Gets binding identifiers whose shared or domain-specific proof evidence passed.
    ''' </summary>
    Friend ReadOnly Property ProvedSurfaceIds As IReadOnlyList(Of String)
        Get
            Return _provedSurfaceIds
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of surfaces proved by the large-data/windowing gate.
    ''' </summary>
    Friend ReadOnly Property ProvedSurfaceCount As Integer
        Get
            Return _provedSurfaceIds.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of shared-controller large-data surfaces.
    ''' </summary>
    Friend ReadOnly Property SharedControllerSurfaceCount As Integer
        Get
            Return _bindings.Where(Function(binding) binding.IsSharedControllerSurface).Count()
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of domain-specific windowing surfaces.
    ''' </summary>
    Friend ReadOnly Property DomainSpecificWindowingSurfaceCount As Integer
        Get
            Return _bindings.Where(Function(binding) binding.IsDomainSpecificWindowingSurface).Count()
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of shared-controller surfaces proved by this gate run.
    ''' </summary>
    Friend ReadOnly Property ProvedSharedControllerSurfaceCount As Integer
        Get
            ' Contains uses exact, case-sensitive string equality, so a binding id must match a
            ' proved id character for character.
            Return _bindings.Where(Function(binding) binding.IsSharedControllerSurface AndAlso _provedSurfaceIds.Contains(binding.Id)).Count()
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of domain-specific windowing surfaces proved by this gate run.
    ''' </summary>
    Friend ReadOnly Property ProvedDomainSpecificWindowingSurfaceCount As Integer
        Get
            Return _bindings.Where(Function(binding) binding.IsDomainSpecificWindowingSurface AndAlso _provedSurfaceIds.Contains(binding.Id)).Count()
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether all large-data/windowing bindings are proved.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            ' An empty catalog is never ready. Duplicate bindings make the binding count exceed
            ' the de-duplicated proved count, so ready stays False. Every binding id must also be
            ' among the proved ids. Only Error findings block readiness.
            Return _bindings.Count > 0 AndAlso
                   _provedSurfaceIds.Count = _bindings.Count AndAlso
                   _bindings.All(Function(binding) _provedSurfaceIds.Contains(binding.Id)) AndAlso
                   Not _findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.Error)
        End Get
    End Property

    ''' <summary>
    ''' Keeps first-seen order without sorting. Example: {" A", "A", "", Nothing, "B"} gives {"A",
    ''' "B"}.
    ''' </summary>
    Private Shared Function NormalizeIds(ids As IEnumerable(Of String)) As String()
        Dim preservedIds As New List(Of String)()
        If ids Is Nothing Then
            Return preservedIds.ToArray()
        End If

        For Each id As String In ids
            Dim trimmed As String = If(id, String.Empty).Trim()
            ' List.Contains is case-sensitive, so "a" and "A" are both kept.
            If trimmed.Length = 0 OrElse preservedIds.Contains(trimmed) Then
                Continue For
            End If
            preservedIds.Add(trimmed)
        Next

        Return preservedIds.ToArray()
    End Function

End Class
End Namespace
