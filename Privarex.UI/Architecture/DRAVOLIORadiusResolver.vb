' Turns a radius role, surface family and layer into a corner radius in pixels for a given
' rectangle and DPI. The contract overloads reject Nothing, call AssertConsumable, and then
' forward the contract's SurfaceFamily and RadiusRole to the family/role overloads. Those
' overloads each fix one RadiusLayer and call Resolve. Resolve chooses by role: None gives zero,
' Capsule derives the radius from the rectangle alone, and SurfaceFamily requires a registered
' radius contract before delegating to CornerRadii.ResolveFamilyPx with the chosen layer.
Imports SkiaSharp
Imports Privarex.UI.Values
Imports Privarex.UI.General

Namespace Architecture

    Friend NotInheritable Class DRAVOLIORadiusResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves a surface radius only from the consumable component contract.
        ''' </summary>
        Friend Shared Function ResolveSurfacePx(ByVal contract As DRAVOLIOResolvedComponentContract,
                                                ByVal rPx As SKRect,
                                                ByVal dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            ' AssertConsumable runs before SurfaceFamily and RadiusRole are read, so the
            ' contract's own check always comes first. The other two contract overloads follow the
            ' same order.
            contract.AssertConsumable()

            Return ResolveSurfacePx(contract.SurfaceFamily, contract.RadiusRole, rPx, dpi)
        End Function

        ''' <summary>
        ''' Resolves an interaction radius only from the consumable component contract.
        ''' </summary>
        Friend Shared Function ResolveInteractionPx(ByVal contract As DRAVOLIOResolvedComponentContract,
                                                    ByVal rPx As SKRect,
                                                    ByVal dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Return ResolveInteractionPx(contract.SurfaceFamily, contract.RadiusRole, rPx, dpi)
        End Function

        ''' <summary>
        ''' Resolves a shadow radius only from the consumable component contract.
        ''' </summary>
        Friend Shared Function ResolveShadowPx(ByVal contract As DRAVOLIOResolvedComponentContract,
                                               ByVal rPx As SKRect,
                                               ByVal dpi As Single) As Single
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()

            Return ResolveShadowPx(contract.SurfaceFamily, contract.RadiusRole, rPx, dpi)
        End Function

        ''' <summary>
        ''' These family/role overloads do not call AssertConsumable, so callers that pass raw
        ''' values bypass the contract check completely.
        ''' </summary>
        Friend Shared Function ResolveSurfacePx(ByVal fam As CommonEnums.SurfaceFamily,
                                                ByVal role As DRAVOLIORadiusRole,
                                                ByVal rPx As SKRect,
                                                ByVal dpi As Single) As Single
            Return Resolve(fam, role, RadiusLayer.Surface, rPx, dpi)
        End Function

        Friend Shared Function ResolveInteractionPx(ByVal fam As CommonEnums.SurfaceFamily,
                                                    ByVal role As DRAVOLIORadiusRole,
                                                    ByVal rPx As SKRect,
                                                    ByVal dpi As Single) As Single
            Return Resolve(fam, role, RadiusLayer.Interaction, rPx, dpi)
        End Function

        Friend Shared Function ResolveShadowPx(ByVal fam As CommonEnums.SurfaceFamily,
                                               ByVal role As DRAVOLIORadiusRole,
                                               ByVal rPx As SKRect,
                                               ByVal dpi As Single) As Single
            Return Resolve(fam, role, RadiusLayer.Shadow, rPx, dpi)
        End Function

        ''' <summary>
        ''' This is plain delegation to CornerRadii. No role, family or DPI is involved.
        ''' </summary>
        Friend Shared Function ResolveInsetRadiusPx(ByVal baseRadiusPx As Single, ByVal insetPx As Single) As Single
            Return CornerRadii.ResolveInsetRadiusPx(baseRadiusPx, insetPx)
        End Function

        Private Shared Function Resolve(ByVal fam As CommonEnums.SurfaceFamily,
                                        ByVal role As DRAVOLIORadiusRole,
                                        ByVal layer As RadiusLayer,
                                        ByVal rPx As SKRect,
                                        ByVal dpi As Single) As Single

            Select Case role
                Case DRAVOLIORadiusRole.None
                    ' None returns 0 no matter what family, layer, rectangle or DPI is passed.
                    Return 0.0F

                Case DRAVOLIORadiusRole.Capsule
                    ' Capsule ignores family, layer and DPI, so the result depends only on the
                    ' rectangle.
                    Return CornerRadii.ResolveCapsuleRadiusPx(rPx)

                Case DRAVOLIORadiusRole.SurfaceFamily
                    ' The registry check runs before CornerRadii is called. An unregistered family
                    ' therefore fails with InvalidOperationException naming the family, instead of
                    ' reaching the family lookup.
                    If Not DRAVOLIORadiusContractRegistry.IsSupported(fam) Then
                        Throw New InvalidOperationException(
                            "SurfaceFamily has no registered radius contract: " & fam.ToString())
                    End If

                    Return CornerRadii.ResolveFamilyPx(fam, layer, rPx, dpi)

                Case Else
                    ' Any other role value, including an integer cast to the enum that matches no
                    ' member, throws NotSupportedException.
                    Throw New NotSupportedException("Unsupported radius role: " & role.ToString())
            End Select

        End Function

    End Class

End Namespace
