' Turns a surface family and a shadow role into concrete shadow parameters for single, two-layer
' and card shadows. Each request first asks DRAVOLIOShadowContractRegistry whether the pair is
' allowed. A refused pair gets a zeroed spec that keeps the default padding. An allowed pair maps
' the role to an elevation tier, and that tier's profile from DRAVOLIOShadowHierarchyProfiles is
' copied field by field through sanitizing helpers. The contract overloads read SurfaceFamily and
' ShadowRole from a resolved contract after AssertConsumable, and ResolveCard builds on
' ResolveLayered.
Imports Privarex.UI.Rendering
Imports Privarex.UI.Values

Namespace Architecture
''' <summary>
''' Resolves shadow specs from a surface family and a shadow role through the DRAVOLIO hierarchy.
'''
''' Important: semantic condition lives in DRAVOLIOShadowContractRegistry.
''' Physical parameters come from DRAVOLIOShadowHierarchyProfiles.
''' </summary>
Friend NotInheritable Class DRAVOLIOShadowResolver

    Private Sub New()
    End Sub

    Friend Shared Function ResolveOuter(contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOShadowSpec
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        contract.AssertConsumable()
        Return ResolveOuter(contract.SurfaceFamily, contract.ShadowRole)
    End Function

    Friend Shared Function ResolveLayered(contract As DRAVOLIOResolvedComponentContract) As DRAVOLIOLayeredShadowSpec
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        contract.AssertConsumable()
        Return ResolveLayered(contract.SurfaceFamily, contract.ShadowRole)
    End Function

    Friend Shared Function ResolveCard(contract As DRAVOLIOResolvedComponentContract,
                                       Optional secondary As Boolean = False) As DRAVOLIOCardShadowSpec
        If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
        contract.AssertConsumable()
        Return ResolveCard(contract.SurfaceFamily, contract.ShadowRole, secondary)
    End Function

    Friend Shared Function ResolveOuter(fam As CommonEnums.SurfaceFamily,
                                        role As DRAVOLIOShadowRole) As DRAVOLIOShadowSpec

        ' A refused pair returns the empty spec without reading any profile. The registry accepts
        ' the None role, so None does not take this branch: it maps to ElevationTier.None and
        ' returns whatever that tier's profile holds, after sanitizing.
        If Not DRAVOLIOShadowContractRegistry.IsSupported(role, fam) Then
            Return EmptyOuter()
        End If

        Dim rawTier As DRAVOLIOShadowHierarchyProfiles.ElevationTier = ResolveTierFromRole(role)
        Dim p As DRAVOLIOShadowHierarchyProfiles.OuterProfile = DRAVOLIOShadowHierarchyProfiles.ResolveOuterProfile(rawTier)

        ' Profile values are sanitized before use. Negative, NaN or infinite sigma and offset
        ' values become 0, and alpha is clamped to 0–255. Non-positive padding values fall back to
        ' 10 pixels and a 3.0 multiplier, the same values the empty specs use. For example, an
        ' alpha of 300 becomes 255 and a PadMinPx of 0 becomes 10.
        Return New DRAVOLIOShadowSpec() With {
            .SigmaDip = SafeNonNegative(p.SigmaDip),
            .Alpha = ClampByte(p.Alpha),
            .OffsetYDip = SafeNonNegative(p.OffsetYDip),
            .PadMinPx = SafePositiveInt(p.PadMinPx, 10),
            .PadSigmaMul = SafePositive(p.PadSigmaMul, 3.0F)
        }
    End Function

    Friend Shared Function ResolveLayered(fam As CommonEnums.SurfaceFamily,
                                          role As DRAVOLIOShadowRole) As DRAVOLIOLayeredShadowSpec

        If Not DRAVOLIOShadowContractRegistry.IsSupported(role, fam) Then
            Return EmptyLayered()
        End If

        Dim rawTier As DRAVOLIOShadowHierarchyProfiles.ElevationTier = ResolveTierFromRole(role)
        Dim p As DRAVOLIOShadowHierarchyProfiles.LayeredProfile = DRAVOLIOShadowHierarchyProfiles.ResolveLayeredProfile(rawTier)

        Return New DRAVOLIOLayeredShadowSpec() With {
            .SigmaA_Dip = SafeNonNegative(p.SigmaA_Dip),
            .AlphaA = ClampByte(p.AlphaA),
            .OffY_A_Dip = SafeNonNegative(p.OffY_A_Dip),
            .SigmaB_Dip = SafeNonNegative(p.SigmaB_Dip),
            .AlphaB = ClampByte(p.AlphaB),
            .OffY_B_Dip = SafeNonNegative(p.OffY_B_Dip),
            .PadMinPx = SafePositiveInt(p.PadMinPx, 10),
            .PadSigmaMul = SafePositive(p.PadSigmaMul, 3.0F)
        }
    End Function

    Friend Shared Function ResolveCard(fam As CommonEnums.SurfaceFamily,
                                       role As DRAVOLIOShadowRole,
                                       Optional secondary As Boolean = False) As DRAVOLIOCardShadowSpec

        ' Only the Card family with a role other than None gets a card shadow; other families
        ' return the empty card spec before the registry is consulted.
        If role = DRAVOLIOShadowRole.None Then
            Return EmptyCard()
        End If

        If fam <> CommonEnums.SurfaceFamily.Card Then
            Return EmptyCard()
        End If

        ' Goes through ResolveLayered, so the registry still applies. For a Card, Soft, Control,
        ' Floating and Dialog resolve to the Hairline, Compact, Floating and Overlay tiers, while
        ' Popup, Shell, Toast and Tooltip are refused and produce a zeroed card spec.
        Dim layered As DRAVOLIOLayeredShadowSpec = ResolveLayered(fam, role)

        ' Copies the layered fields one to one, so a card shadow has the same values as the
        ' layered shadow for that family and role.
        Return New DRAVOLIOCardShadowSpec() With {
            .SigmaA_Dip = layered.SigmaA_Dip,
            .AlphaA = layered.AlphaA,
            .OffY_A_Dip = layered.OffY_A_Dip,
            .SigmaB_Dip = layered.SigmaB_Dip,
            .AlphaB = layered.AlphaB,
            .OffY_B_Dip = layered.OffY_B_Dip,
            .PadMinPx = layered.PadMinPx,
            .PadSigmaMul = layered.PadSigmaMul
        }
    End Function

    ''' <summary>
    ''' Five roles share the Overlay tier, so Popup, Shell, Dialog, Toast and Tooltip differ in
    ''' which families may use them but not in their physical parameters.
    ''' </summary>
    Private Shared Function ResolveTierFromRole(role As DRAVOLIOShadowRole) As DRAVOLIOShadowHierarchyProfiles.ElevationTier
        Select Case role

            Case DRAVOLIOShadowRole.None
                Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.None

            Case DRAVOLIOShadowRole.Soft
                Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.Hairline

            Case DRAVOLIOShadowRole.Control
                Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.Compact

            Case DRAVOLIOShadowRole.Floating
                Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.Floating

            Case DRAVOLIOShadowRole.Popup,
                 DRAVOLIOShadowRole.Shell,
                 DRAVOLIOShadowRole.Dialog,
                 DRAVOLIOShadowRole.Toast,
                 DRAVOLIOShadowRole.Tooltip
                Return DRAVOLIOShadowHierarchyProfiles.ElevationTier.Overlay

            Case Else
                Throw New NotSupportedException("Unsupported shadow role: " & role.ToString())
        End Select
    End Function

    Private Shared Function EmptyOuter() As DRAVOLIOShadowSpec
        Return New DRAVOLIOShadowSpec() With {
            .SigmaDip = 0.0F,
            .Alpha = 0,
            .OffsetYDip = 0.0F,
            .PadMinPx = 10,
            .PadSigmaMul = 3.0F
        }
    End Function

    Private Shared Function EmptyLayered() As DRAVOLIOLayeredShadowSpec
        Return New DRAVOLIOLayeredShadowSpec() With {
            .SigmaA_Dip = 0.0F,
            .AlphaA = 0,
            .OffY_A_Dip = 0.0F,
            .SigmaB_Dip = 0.0F,
            .AlphaB = 0,
            .OffY_B_Dip = 0.0F,
            .PadMinPx = 10,
            .PadSigmaMul = 3.0F
        }
    End Function

    Private Shared Function EmptyCard() As DRAVOLIOCardShadowSpec
        Return New DRAVOLIOCardShadowSpec() With {
            .SigmaA_Dip = 0.0F,
            .AlphaA = 0,
            .OffY_A_Dip = 0.0F,
            .SigmaB_Dip = 0.0F,
            .AlphaB = 0,
            .OffY_B_Dip = 0.0F,
            .PadMinPx = 10,
            .PadSigmaMul = 3.0F
        }
    End Function

    ''' <summary>
    ''' Example: -5 gives 0, 128 stays 128 and 300 gives 255; the range checks keep CByte from
    ''' overflowing.
    ''' </summary>
    Private Shared Function ClampByte(v As Integer) As Byte
        If v < 0 Then Return 0
        If v > 255 Then Return 255
        Return CByte(v)
    End Function

    Private Shared Function SafeNonNegative(v As Single) As Single
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0.0F Then Return 0.0F
        Return v
    End Function

    ''' <summary>
    ''' Zero counts as invalid here, unlike in SafeNonNegative, so a multiplier of 0 becomes the
    ''' caller's fallback.
    ''' </summary>
    Private Shared Function SafePositive(v As Single, fallback As Single) As Single
        If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0.0F Then Return fallback
        Return v
    End Function

    Private Shared Function SafePositiveInt(v As Integer, fallback As Integer) As Integer
        If v <= 0 Then Return fallback
        Return v
    End Function

End Class
End Namespace
