Namespace Virtualization
''' <summary>
''' System-level coverage of compiled domain-specific windowing gates against the catalog.
''' </summary>
Friend NotInheritable Class DRAVOLIOLargeDataWindowingCatalogCoverageReport

    Private ReadOnly _compiledDomainWindowingGateTypeNames As IReadOnlyList(Of String)
    Private ReadOnly _catalogDomainProofRouteNames As IReadOnlyList(Of String)
    Private ReadOnly _uncatalogedCompiledWindowingGateTypeNames As IReadOnlyList(Of String)
    Private ReadOnly _catalogRoutesWithoutCompiledGateTypeNames As IReadOnlyList(Of String)
    Private ReadOnly _findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)

    ''' <summary>
    ''' Initializes a new instance of the <see cref="DRAVOLIOLargeDataWindowingCatalogCoverageReport"/> class.
    ''' </summary>
    Friend Sub New(compiledDomainWindowingGateTypeNames As IEnumerable(Of String),
                   catalogDomainProofRouteNames As IEnumerable(Of String),
                   uncatalogedCompiledWindowingGateTypeNames As IEnumerable(Of String),
                   catalogRoutesWithoutCompiledGateTypeNames As IEnumerable(Of String),
                   findings As IEnumerable(Of DRAVOLIOVirtualizationReadinessFinding))
        ' All four name lists are trimmed, cleared of blanks, de-duplicated and sorted ordinally.
        ' Input order therefore does not affect the stored lists or their counts.
        _compiledDomainWindowingGateTypeNames = New ObjectModel.ReadOnlyCollection(Of String)(Normalize(compiledDomainWindowingGateTypeNames))
        _catalogDomainProofRouteNames = New ObjectModel.ReadOnlyCollection(Of String)(Normalize(catalogDomainProofRouteNames))
        _uncatalogedCompiledWindowingGateTypeNames = New ObjectModel.ReadOnlyCollection(Of String)(Normalize(uncatalogedCompiledWindowingGateTypeNames))
        _catalogRoutesWithoutCompiledGateTypeNames = New ObjectModel.ReadOnlyCollection(Of String)(Normalize(catalogRoutesWithoutCompiledGateTypeNames))
        ' A null sequence counts as empty, and null findings are dropped.
        _findings = New ObjectModel.ReadOnlyCollection(Of DRAVOLIOVirtualizationReadinessFinding)(If(findings, Enumerable.Empty(Of DRAVOLIOVirtualizationReadinessFinding)()).Where(Function(finding) finding IsNot Nothing).ToArray())
    End Sub

    ''' <summary>
    ''' Gets domain-specific gate type names discovered from compiled Privarex/DRAVOLIO surfaces.
    ''' </summary>
    Friend ReadOnly Property CompiledDomainWindowingGateTypeNames As IReadOnlyList(Of String)
        Get
            Return _compiledDomainWindowingGateTypeNames
        End Get
    End Property

    ''' <summary>
    ''' Gets compiled domain gate type names referenced by the catalog.
    ''' </summary>
    Friend ReadOnly Property CatalogDomainProofRouteNames As IReadOnlyList(Of String)
        Get
            Return _catalogDomainProofRouteNames
        End Get
    End Property

    ''' <summary>
    ''' Gets compiled domain gate type names missing from the catalog.
    ''' </summary>
    Friend ReadOnly Property UncatalogedCompiledWindowingGateTypeNames As IReadOnlyList(Of String)
        Get
            Return _uncatalogedCompiledWindowingGateTypeNames
        End Get
    End Property

    ''' <summary>
    ''' Gets catalog proof routes that cannot be resolved to a compiled domain gate.
    ''' </summary>
    Friend ReadOnly Property CatalogRoutesWithoutCompiledGateTypeNames As IReadOnlyList(Of String)
        Get
            Return _catalogRoutesWithoutCompiledGateTypeNames
        End Get
    End Property

    ''' <summary>
    ''' Gets coverage findings.
    ''' </summary>
    Friend ReadOnly Property Findings As IReadOnlyList(Of DRAVOLIOVirtualizationReadinessFinding)
        Get
            Return _findings
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of compiled domain-specific windowing gates discovered from code.
    ''' </summary>
    Friend ReadOnly Property CompiledDomainWindowingGateTypeCount As Integer
        Get
            Return _compiledDomainWindowingGateTypeNames.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of distinct catalog proof routes.
    ''' </summary>
    Friend ReadOnly Property CatalogDomainProofRouteCount As Integer
        Get
            ' Distinct because Normalize has already removed repeats and blanks.
            Return _catalogDomainProofRouteNames.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of compiled domain-specific windowing gates not represented by the catalog.
    ''' </summary>
    Friend ReadOnly Property UncatalogedCompiledWindowingGateCount As Integer
        Get
            Return _uncatalogedCompiledWindowingGateTypeNames.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of catalog proof routes that do not resolve to compiled domain gates.
    ''' </summary>
    Friend ReadOnly Property CatalogRoutesWithoutCompiledGateCount As Integer
        Get
            Return _catalogRoutesWithoutCompiledGateTypeNames.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether every compiled domain-specific windowing gate is cataloged.
    ''' </summary>
    Friend ReadOnly Property AllCompiledDomainWindowingGatesCataloged As Boolean
        Get
            ' False when no compiled gates were supplied, so an empty discovery cannot pass just
            ' because nothing is uncataloged.
            Return _compiledDomainWindowingGateTypeNames.Count > 0 AndAlso
                   _uncatalogedCompiledWindowingGateTypeNames.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether every domain-specific catalog route resolves to compiled code.
    ''' </summary>
    Friend ReadOnly Property AllCatalogDomainRoutesResolveToCompiledGates As Boolean
        Get
            ' False when the catalog names no routes, for the same reason as the compiled-gate
            ' check.
            Return _catalogDomainProofRouteNames.Count > 0 AndAlso
                   _catalogRoutesWithoutCompiledGateTypeNames.Count = 0
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether compiled gate classes and catalog proof routes agree without errors.
    ''' </summary>
    Friend ReadOnly Property IsReady As Boolean
        Get
            ' Needs agreement in both directions and no Error findings. Findings of other
            ' severities do not block. The uncataloged and unresolved lists are used as supplied.
            ' This class does not derive them from the compiled or catalog lists.
            Return AllCompiledDomainWindowingGatesCataloged AndAlso
                   AllCatalogDomainRoutesResolveToCompiledGates AndAlso
                   Not _findings.Any(Function(finding) finding.Severity = DRAVOLIOVirtualizationFindingSeverity.Error)
        End Get
    End Property

    ''' <summary>
    ''' Example: {"b ", "a", "b", Nothing, ""} gives {"a", "b"}. Unlike the windowing report's id
    ''' list, the result is sorted.
    ''' </summary>
    Private Shared Function Normalize(values As IEnumerable(Of String)) As String()
        Dim preserved As New List(Of String)()
        If values Is Nothing Then
            Return preserved.ToArray()
        End If

        For Each value As String In values
            Dim trimmed As String = If(value, String.Empty).Trim()
            If trimmed.Length <> 0 AndAlso Not preserved.Contains(trimmed) Then
                preserved.Add(trimmed)
            End If
        Next

        ' Ordinal sort gives a culture-independent order, with uppercase letters before lowercase,
        ' so "Z" comes before "a".
        preserved.Sort(StringComparer.Ordinal)
        Return preserved.ToArray()
    End Function

End Class
End Namespace
