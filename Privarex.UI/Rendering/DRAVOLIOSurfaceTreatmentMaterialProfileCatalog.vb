' Turns surface material keys into treatment profiles by looking up definitions in
' DRAVOLIOSurfaceMaterialRegistry and converting each one with ToTreatmentProfile. The class keeps
' no state of its own.
Namespace Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentMaterialProfileCatalog

        ''' <summary>
        ''' The private constructor blocks instances from outside, so callers use only the Shared
        ''' members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Any key the registry cannot resolve gets the profile of the
        ''' "surface.material.platform-default" definition instead.
        ''' </summary>
        Friend Shared Function Resolve(ByVal materialKey As String) As DRAVOLIOSurfaceTreatmentMaterialProfile
            Dim profile As DRAVOLIOSurfaceTreatmentMaterialProfile = Nothing
            If TryResolve(materialKey, profile) Then Return profile

            Return DRAVOLIOSurfaceMaterialRegistry.ResolveDefinition("surface.material.platform-default").ToTreatmentProfile()
        End Function

        Friend Shared Function TryResolve(ByVal materialKey As String,
                                          ByRef profile As DRAVOLIOSurfaceTreatmentMaterialProfile) As Boolean
            Dim definition As DRAVOLIOSurfaceMaterialDefinition = Nothing
            If DRAVOLIOSurfaceMaterialRegistry.TryResolveDefinition(materialKey, definition) Then
                profile = definition.ToTreatmentProfile()
                Return True
            End If

            ' Clears the ByRef output on failure, so a caller never sees a profile left over from
            ' an earlier call.
            profile = Nothing
            Return False
        End Function

        Friend Shared Function IsRegisteredMaterial(ByVal materialKey As String) As Boolean
            Return DRAVOLIOSurfaceMaterialRegistry.Contains(materialKey)
        End Function

        ''' <summary>
        ''' Order follows RegisteredDefinitions. Null definitions are skipped, so the result can be
        ''' shorter than the registry's array, and an empty registry gives an empty array.
        ''' </summary>
        Friend Shared Function RegisteredProfiles() As DRAVOLIOSurfaceTreatmentMaterialProfile()
            Dim result As New List(Of DRAVOLIOSurfaceTreatmentMaterialProfile)()
            Dim definitions() As DRAVOLIOSurfaceMaterialDefinition = DRAVOLIOSurfaceMaterialRegistry.RegisteredDefinitions()

            For Each definition As DRAVOLIOSurfaceMaterialDefinition In definitions
                If definition IsNot Nothing Then result.Add(definition.ToTreatmentProfile())
            Next

            Return result.ToArray()
        End Function

    End Class
End Namespace
