Namespace Modules
''' <summary>
''' Describes one module and its approved Privarex UI contribution contracts.
''' </summary>
Friend NotInheritable Class DRAVOLIOModuleDescriptor

    ''' <summary>
    ''' Fixed at construction, never Nothing, and never containing Nothing entries.
    ''' </summary>
    Private ReadOnly _contributions() As DRAVOLIOModuleContribution

    ''' <summary>
    ''' Initializes one module descriptor.
    ''' </summary>
    ''' <param name="moduleId">Stable module id.</param>
    ''' <param name="displayName">Display name or display-name id.</param>
    ''' <param name="ownerSystem">DRAVOLIOSystem owner responsible for the module.</param>
    ''' <param name="version">Module version string.</param>
    ''' <param name="contributions">Approved Privarex UI contributions declared by the module.</param>
    Friend Sub New(ByVal moduleId As String,
                   ByVal displayName As String,
                   ByVal ownerSystem As String,
                   Optional ByVal version As String = "",
                   Optional ByVal contributions As IEnumerable(Of DRAVOLIOModuleContribution) = Nothing)

        ' Uses the same normalization as contributions, so the ModuleId comparison in
        ' HasInternallyConsistentContributions compares like with like.
        _ModuleId = DRAVOLIOModuleContribution.NormalizeId(moduleId)
        _DisplayName = DRAVOLIOModuleContribution.NormalizeText(displayName)
        _OwnerSystem = DRAVOLIOModuleContribution.NormalizeText(ownerSystem)
        _Version = DRAVOLIOModuleContribution.NormalizeText(version)
        _contributions = NormalizeContributions(contributions)
    End Sub

    Private _ModuleId As String

    ''' <summary>
    ''' Gets the stable module id.
    ''' </summary>
    Friend ReadOnly Property ModuleId As String
        Get
            Return _ModuleId
        End Get
    End Property

    Private _DisplayName As String

    ''' <summary>
    ''' Gets the display name or display-name id.
    ''' </summary>
    Friend ReadOnly Property DisplayName As String
        Get
            Return _DisplayName
        End Get
    End Property

    Private _OwnerSystem As String

    ''' <summary>
    ''' Gets the DRAVOLIOSystem owner responsible for this module descriptor.
    ''' </summary>
    Friend ReadOnly Property OwnerSystem As String
        Get
            Return _OwnerSystem
        End Get
    End Property

    Private _Version As String

    ''' <summary>
    ''' Gets the module version string.
    ''' </summary>
    Friend ReadOnly Property Version As String
        Get
            Return _Version
        End Get
    End Property

    ''' <summary>
    ''' Gets approved Privarex UI contributions declared by the module.
    ''' </summary>
    Friend ReadOnly Property Contributions As DRAVOLIOModuleContribution()
        Get
            ' Array.Clone is shallow. Callers cannot change this descriptor's array, but they
            ' receive the same contribution objects.
            Return CType(_contributions.Clone, DRAVOLIOModuleContribution())
        End Get
    End Property

    ''' <summary>
    ''' Gets the number of approved contribution declarations.
    ''' </summary>
    Friend ReadOnly Property ContributionCount As Integer
        Get
            Return _contributions.Length
        End Get
    End Property

    ''' <summary>
    ''' Gets whether the descriptor metadata is valid.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            ' Version and contributions play no part in validity. Contributions are checked
            ' separately by HasInternallyConsistentContributions.
            Return ModuleId.Length > 0 AndAlso DisplayName.Length > 0 AndAlso OwnerSystem.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' Gets whether every declared contribution belongs to this module.
    ''' </summary>
    Friend ReadOnly Property HasInternallyConsistentContributions As Boolean
        Get
            ' An empty contribution list yields True. The module id match ignores case, unlike
            ' Key.
            Return _contributions.All(Function(contribution) contribution IsNot Nothing AndAlso
                                                             String.Equals(contribution.ModuleId, ModuleId, StringComparison.OrdinalIgnoreCase) AndAlso
                                                             contribution.IsValid)
        End Get
    End Property

    ''' <summary>
    ''' Determines whether the module declares one contribution kind.
    ''' </summary>
    ''' <param name="kind">Contribution kind to check.</param>
    ''' <returns>True when any contribution uses the kind.</returns>
    Friend Function HasContribution(ByVal kind As DRAVOLIOModuleContributionKind) As Boolean
        ' No null check is needed because NormalizeContributions already removed Nothing entries.
        Return _contributions.Any(Function(contribution) contribution.Kind = kind)
    End Function

    ''' <summary>
    ''' Creates a descriptor with replacement contributions.
    ''' </summary>
    ''' <param name="contributions">Contributions to assign.</param>
    ''' <returns>Descriptor with replacement contributions.</returns>
    Friend Function WithContributions(ByVal contributions As IEnumerable(Of DRAVOLIOModuleContribution)) As DRAVOLIOModuleDescriptor
        ' Returns a new instance and leaves this one unchanged. The supplied contributions are not
        ' rewritten to this ModuleId, so foreign entries stay and make
        ' HasInternallyConsistentContributions False.
        Return New DRAVOLIOModuleDescriptor(ModuleId,
                                       DisplayName,
                                       OwnerSystem,
                                       Version,
                                       contributions)
    End Function

    Private Shared Function NormalizeContributions(ByVal values As IEnumerable(Of DRAVOLIOModuleContribution)) As DRAVOLIOModuleContribution()
        ' Nothing gives an empty array. Nothing entries are dropped, while duplicates and invalid
        ' entries are kept.
        If values Is Nothing Then Return New DRAVOLIOModuleContribution() {}

        Return values.Where(Function(value) value IsNot Nothing).ToArray()
    End Function
End Class
End Namespace
