' Describes one member that hands out surface material, recording its owner, kind, signature and
' the consumer it serves, and decides whether that member counts as a public surface material
' gateway. The constructor trims every text field and turns Nothing into an empty string. That
' lets the gateway check rely on Length and lets Matches compare trimmed names directly. Instances
' cannot change once built.
Option Explicit On
Option Strict On

Imports Privarex.UI.Values

Namespace Rendering
Friend NotInheritable Class DRAVOLIOPublicSurfaceMaterialGatewayEntry

    Friend Sub New(ownerTypeName As String,
                   memberName As String,
                   memberKind As String,
                   publicSignature As String,
                   consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                   preservesAutoDefaultPath As Boolean,
                   usesStringMaterialKey As Boolean,
                   hasCurrentRenderVerificationProof As Boolean,
                   notes As String)
        _OwnerTypeName = Normalize(ownerTypeName)
        _MemberName = Normalize(memberName)
        _MemberKind = Normalize(memberKind)
        _PublicSignature = Normalize(publicSignature)
        _ConsumerKind = consumerKind
        _PreservesAutoDefaultPath = preservesAutoDefaultPath
        _UsesStringMaterialKey = usesStringMaterialKey
        _HasCurrentRenderVerificationProof = hasCurrentRenderVerificationProof
        _Notes = Normalize(notes)
    End Sub

    Friend ReadOnly Property OwnerTypeName As String
    Friend ReadOnly Property MemberName As String
    Friend ReadOnly Property MemberKind As String
    Friend ReadOnly Property PublicSignature As String
    Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
    Friend ReadOnly Property PreservesAutoDefaultPath As Boolean
    Friend ReadOnly Property UsesStringMaterialKey As Boolean
    Friend ReadOnly Property HasCurrentRenderVerificationProof As Boolean
    Friend ReadOnly Property Notes As String

    ''' <summary>
    ''' True only when all four identifying strings are non-empty, the consumer kind is in both the
    ''' catalog's runtime visual list and its public gateway list, and both flags hold.
    ''' PanelShellSurface is in the first list but not the second, so such an entry never qualifies.
    ''' HasCurrentRenderVerificationProof and Notes play no part.
    ''' </summary>
    Friend ReadOnly Property IsPublicSurfaceMaterialGateway As Boolean
        Get
            Return OwnerTypeName.Length > 0 AndAlso
                   MemberName.Length > 0 AndAlso
                   MemberKind.Length > 0 AndAlso
                   PublicSignature.Length > 0 AndAlso
                   DRAVOLIOSurfaceTreatmentConsumerCatalog.IsRuntimeSurfaceVisualConsumer(ConsumerKind) AndAlso
                   DRAVOLIOSurfaceTreatmentConsumerCatalog.IsPublicSurfaceGateway(ConsumerKind) AndAlso
                   PreservesAutoDefaultPath AndAlso
                   UsesStringMaterialKey
        End Get
    End Property

    ''' <summary>
    ''' Ordinal, case-sensitive match on owner and member after trimming the arguments, so " Shell "
    ''' matches a stored "Shell" but "shell" does not. A Nothing argument only matches a stored
    ''' empty name.
    ''' </summary>
    Friend Function Matches(ownerTypeName As String, memberName As String) As Boolean
        Return String.Equals(Me.OwnerTypeName, Normalize(ownerTypeName), StringComparison.Ordinal) AndAlso
               String.Equals(Me.MemberName, Normalize(memberName), StringComparison.Ordinal)
    End Function

    Private Shared Function Normalize(value As String) As String
        Return (If(value, String.Empty)).Trim()
    End Function

End Class

End Namespace
