Namespace Modules
''' <summary>
''' Maps one approved module contribution to a Privarex UI-owned contract.
''' </summary>
Friend NotInheritable Class DRAVOLIOModuleContribution

    Private _ModuleId As String
    Private _Kind As DRAVOLIOModuleContributionKind
    Private _ContributionId As String
    Private _DisplayName As String
    Private _OwnerSystem As String
    Private _RouteName As String

    ''' <summary>
    ''' Initializes one normalized module contribution declaration.
    ''' </summary>
    ''' <param name="moduleId">Owning module descriptor id.</param>
    ''' <param name="kind">Ruthless-approved contribution kind.</param>
    ''' <param name="contributionId">Stable Privarex UI contribution id.</param>
    ''' <param name="displayName">Localization-ready display name or id.</param>
    ''' <param name="ownerSystem">DRAVOLIOSystem owner responsible for the contract.</param>
    ''' <param name="routeName">Stable route target belonging to the owner system.</param>
    Friend Sub New(ByVal moduleId As String,
                   ByVal kind As DRAVOLIOModuleContributionKind,
                   ByVal contributionId As String,
                   ByVal displayName As String,
                   ByVal ownerSystem As String,
                   ByVal routeName As String)

        ' Nothing becomes an empty string here, so IsValid and Key can read Length and concatenate
        ' without null checks.
        _ModuleId = NormalizeId(moduleId)
        _Kind = kind
        _ContributionId = NormalizeId(contributionId)
        _DisplayName = NormalizeText(displayName)
        _OwnerSystem = NormalizeText(ownerSystem)
        _RouteName = NormalizeText(routeName)
    End Sub

    ''' <summary>
    ''' Gets the owning module descriptor id.
    ''' </summary>
    Friend ReadOnly Property ModuleId As String
        Get
            Return _ModuleId
        End Get
    End Property

    ''' <summary>
    ''' Gets the approved contribution kind.
    ''' </summary>
    Friend ReadOnly Property Kind As DRAVOLIOModuleContributionKind
        Get
            Return _Kind
        End Get
    End Property

    ''' <summary>
    ''' Gets the stable Privarex UI contribution id.
    ''' </summary>
    Friend ReadOnly Property ContributionId As String
        Get
            Return _ContributionId
        End Get
    End Property

    ''' <summary>
    ''' Gets the display name or display-name id.
    ''' </summary>
    Friend ReadOnly Property DisplayName As String
        Get
            Return _DisplayName
        End Get
    End Property

    ''' <summary>
    ''' Gets the DRAVOLIOSystem owner responsible for this contribution.
    ''' </summary>
    Friend ReadOnly Property OwnerSystem As String
        Get
            Return _OwnerSystem
        End Get
    End Property

    ''' <summary>
    ''' Gets the route target declared by the contribution.
    ''' </summary>
    Friend ReadOnly Property RouteName As String
        Get
            Return _RouteName
        End Get
    End Property

    ''' <summary>
    ''' Gets whether the contribution has complete mapping metadata.
    ''' </summary>
    Friend ReadOnly Property IsValid As Boolean
        Get
            ' All five values must be non-empty after trimming, so a whitespace-only value counts
            ' as missing.
            Return ModuleId.Length > 0 AndAlso
                   ContributionId.Length > 0 AndAlso
                   DisplayName.Length > 0 AndAlso
                   OwnerSystem.Length > 0 AndAlso
                   RouteName.Length > 0
        End Get
    End Property

    ''' <summary>
    ''' Gets whether command-like contributions still route through CommandActionSystem.
    ''' </summary>
    Friend ReadOnly Property IsCommandRouteOwnedByCommandActionSystem As Boolean
        Get
            ' Kinds other than Command and Tool always pass. Command and Tool pass only when both
            ' substrings appear, ignoring case, for example OwnerSystem "X.CommandActionSystem"
            ' with RouteName "DRAVOLIOCommandRegistry.Open".
            If Kind <> DRAVOLIOModuleContributionKind.Command AndAlso Kind <> DRAVOLIOModuleContributionKind.Tool Then Return True

            Return OwnerSystem.IndexOf("CommandActionSystem", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso
                   RouteName.IndexOf("DRAVOLIOCommandRegistry", StringComparison.OrdinalIgnoreCase) >= 0
        End Get
    End Property

    ''' <summary>
    ''' Gets a deterministic identity key for collision detection.
    ''' </summary>
    Friend ReadOnly Property Key As String
        Get
            ' Example: "mod|Command|open". The enum name is used, and ids keep their original
            ' case, so "Mod" and "mod" yield different keys.
            Return ModuleId & "|" & Kind.ToString() & "|" & ContributionId
        End Get
    End Property

    ''' <summary>
    ''' Normalizes a Privarex UI id.
    ''' </summary>
    ''' <param name="value">Value to normalize.</param>
    ''' <returns>Trimmed id text.</returns>
    Friend Shared Function NormalizeId(ByVal value As String) As String
        ' Only trims; case is preserved. The result is never Nothing.
        Return If(value, String.Empty).Trim()
    End Function

    ''' <summary>
    ''' Normalizes module metadata text.
    ''' </summary>
    ''' <param name="value">Value to normalize.</param>
    ''' <returns>Trimmed metadata text.</returns>
    Friend Shared Function NormalizeText(ByVal value As String) As String
        Return If(value, String.Empty).Trim()
    End Function
End Class
End Namespace
