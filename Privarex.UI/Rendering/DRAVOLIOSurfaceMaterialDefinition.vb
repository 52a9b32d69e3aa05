Namespace Rendering

    ''' <summary>
    ''' Registry entry describing one surface material: its key, names, whether the public picker
    ''' lists it and how it reacts to the theme.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceMaterialDefinition

        Friend ReadOnly Property Id As String
        Friend ReadOnly Property DisplayName As String
        Friend ReadOnly Property Description As String
        Friend ReadOnly Property IsPublic As Boolean
        Friend ReadOnly Property IsNativeVariant As Boolean
        Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Friend ReadOnly Property PreservesMaterialIdentity As Boolean
        Friend ReadOnly Property RecommendedFrameKey As String

        Friend Sub New(id As String,
                       displayName As String,
                       description As String,
                       isPublic As Boolean,
                       isNativeVariant As Boolean,
                       themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                       preservesMaterialIdentity As Boolean,
                       recommendedFrameKey As String)
            Me.Id = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(id)
            Me.DisplayName = If(displayName, String.Empty)
            Me.Description = If(description, String.Empty)
            Me.IsPublic = isPublic
            Me.IsNativeVariant = isNativeVariant
            Me.ThemeInfluenceMode = themeInfluenceMode
            Me.PreservesMaterialIdentity = preservesMaterialIdentity
            Me.RecommendedFrameKey = If(recommendedFrameKey, String.Empty)
        End Sub

        ''' <summary>
        ''' A registry definition is never a compatibility alias; its description becomes the notes.
        ''' </summary>
        Friend Function ToTreatmentProfile() As DRAVOLIOSurfaceTreatmentMaterialProfile
            Return New DRAVOLIOSurfaceTreatmentMaterialProfile(Id, RecommendedFrameKey, ThemeInfluenceMode, False, PreservesMaterialIdentity, Description)
        End Function

    End Class

End Namespace
