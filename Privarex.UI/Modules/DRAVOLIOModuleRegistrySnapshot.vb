' Read-only result of a module registry: descriptors with their contributions, the flat
' contribution list, a source name and the count of rejected duplicates. Counting and validity
' properties feed Status, which reports the first problem found in a fixed order.
' ReadyForSmallModuleSystem adds coverage and routing checks on top of Status. Both arrays are
' handed out as copies, so callers cannot change the snapshot's lists.
Namespace Modules
    Friend NotInheritable Class DRAVOLIOModuleRegistrySnapshot
        Private ReadOnly _modules As DRAVOLIOModuleDescriptor()
        Private ReadOnly _contributions As DRAVOLIOModuleContribution()

        ''' <summary>
        ''' Null arrays become empty, null entries are dropped and a negative duplicate count is
        ''' clamped to 0.
        ''' </summary>
        Friend Sub New(modules As DRAVOLIOModuleDescriptor(),
                       contributions As DRAVOLIOModuleContribution(),
                       sourceName As String,
                       duplicateContributionCount As Integer)
            _modules = If(modules, New DRAVOLIOModuleDescriptor() {}).Where(Function(descriptor) descriptor IsNot Nothing).ToArray()
            _contributions = If(contributions, New DRAVOLIOModuleContribution() {}).Where(Function(contribution) contribution IsNot Nothing).ToArray()
            _SourceName = DRAVOLIOModuleContribution.NormalizeText(sourceName)
            _DuplicateContributionCount = Math.Max(0, duplicateContributionCount)
        End Sub

        Friend ReadOnly Property SourceName As String

        Friend ReadOnly Property DuplicateContributionCount As Integer

        ''' <summary>
        ''' Clone gives a shallow copy. Callers may reorder or overwrite the returned array without
        ''' affecting the snapshot, but the descriptor objects themselves are shared.
        ''' </summary>
        Friend ReadOnly Property Modules As DRAVOLIOModuleDescriptor()
            Get
                Return DirectCast(_modules.Clone(), DRAVOLIOModuleDescriptor())
            End Get
        End Property

        Friend ReadOnly Property Contributions As DRAVOLIOModuleContribution()
            Get
                Return DirectCast(_contributions.Clone(), DRAVOLIOModuleContribution())
            End Get
        End Property

        Friend ReadOnly Property ModuleCount As Integer
            Get
                Return _modules.Length
            End Get
        End Property

        Friend ReadOnly Property ContributionCount As Integer
            Get
                Return _contributions.Length
            End Get
        End Property

        Friend ReadOnly Property PageCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.Page)
            End Get
        End Property

        Friend ReadOnly Property CommandCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.Command)
            End Get
        End Property

        Friend ReadOnly Property SettingsSectionCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.SettingsSection)
            End Get
        End Property

        Friend ReadOnly Property ThemeCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.Theme)
            End Get
        End Property

        Friend ReadOnly Property ToolCount As Integer
            Get
                Return CountKind(DRAVOLIOModuleContributionKind.Tool)
            End Get
        End Property

        ''' <summary>
        ''' Needs both a zero rejected-duplicate count and distinct keys in the array, compared
        ''' without case. For example, "a|Page|x" and "A|Page|X" count as one distinct key, so two
        ''' such entries give False.
        ''' </summary>
        Friend ReadOnly Property HasNoDuplicateContributionKeys As Boolean
            Get
                Return DuplicateContributionCount = 0 AndAlso
                       _contributions.Select(Function(contribution) contribution.Key).
                           Distinct(StringComparer.OrdinalIgnoreCase).
                           Count() = _contributions.Length
            End Get
        End Property

        ''' <summary>
        ''' An empty module list gives False, even though All alone would return True for it.
        ''' </summary>
        Friend ReadOnly Property HasValidModules As Boolean
            Get
                Return _modules.Length > 0 AndAlso
                       _modules.All(Function(moduleDescriptor) moduleDescriptor.IsValid AndAlso
                                                              moduleDescriptor.HasInternallyConsistentContributions)
            End Get
        End Property

        Friend ReadOnly Property HasValidContributions As Boolean
            Get
                ' As with modules, an empty array gives False rather than the True that All would
                ' return.
                Return _contributions.Length > 0 AndAlso
                       _contributions.All(Function(contribution) contribution.IsValid)
            End Get
        End Property

        Friend ReadOnly Property HasPageCommandSettingsThemeToolCoverage As Boolean
            Get
                Return PageCount > 0 AndAlso
                       CommandCount > 0 AndAlso
                       SettingsSectionCount > 0 AndAlso
                       ThemeCount > 0 AndAlso
                       ToolCount > 0
            End Get
        End Property

        ''' <summary>
        ''' All returns True for an empty array, so a snapshot with no contributions passes. Each
        ''' contribution decides for itself whether its route meets the rule.
        ''' </summary>
        Friend ReadOnly Property RoutesCommandsThroughCommandActionSystem As Boolean
            Get
                Return _contributions.All(Function(contribution) contribution.IsCommandRouteOwnedByCommandActionSystem)
            End Get
        End Property

        ''' <summary>
        ''' The checks run in order. Empty applies only when both counts are 0; duplicates outrank
        ''' invalid modules, and invalid modules outrank invalid contributions. For example, valid
        ''' modules with no contributions are not Empty, and because HasValidContributions needs at
        ''' least one entry, they report InvalidContribution.
        ''' </summary>
        Friend ReadOnly Property Status As DRAVOLIOModuleRegistrationStatus
            Get
                If ModuleCount = 0 AndAlso ContributionCount = 0 Then
                    Return DRAVOLIOModuleRegistrationStatus.Empty
                End If

                If DuplicateContributionCount > 0 OrElse Not HasNoDuplicateContributionKeys Then
                    Return DRAVOLIOModuleRegistrationStatus.DuplicateContribution
                End If

                If Not HasValidModules Then
                    Return DRAVOLIOModuleRegistrationStatus.InvalidModule
                End If

                If Not HasValidContributions Then
                    Return DRAVOLIOModuleRegistrationStatus.InvalidContribution
                End If

                Return DRAVOLIOModuleRegistrationStatus.Ready
            End Get
        End Property

        ''' <summary>
        ''' Requires Ready, at least one contribution of each of the five kinds, and the
        ''' command-routing check.
        ''' </summary>
        Friend ReadOnly Property ReadyForSmallModuleSystem As Boolean
            Get
                Return Status = DRAVOLIOModuleRegistrationStatus.Ready AndAlso
                       HasPageCommandSettingsThemeToolCoverage AndAlso
                       RoutesCommandsThroughCommandActionSystem
            End Get
        End Property

        ''' <summary>
        ''' Scans the whole array on each call, so each count property repeats the scan.
        ''' </summary>
        Friend Function CountKind(kind As DRAVOLIOModuleContributionKind) As Integer
            Return _contributions.Count(Function(contribution) contribution.Kind = kind)
        End Function
    End Class
End Namespace
