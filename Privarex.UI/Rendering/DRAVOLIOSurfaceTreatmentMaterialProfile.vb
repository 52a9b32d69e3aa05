' Describes a material's recommended frame, theme influence and alias status as an immutable
' value. The constructor fills blank strings with platform defaults and stores an Unknown theme
' mode as ThemeBound.
Namespace Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentMaterialProfile

        Friend ReadOnly Property MaterialKey As String
        Friend ReadOnly Property RecommendedFrameKey As String
        Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Friend ReadOnly Property IsCompatibilityAlias As Boolean
        Friend ReadOnly Property PreservesMaterialIdentity As Boolean
        Friend ReadOnly Property Notes As String

        Friend Sub New(ByVal materialKey As String,
                       ByVal recommendedFrameKey As String,
                       ByVal themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                       ByVal isCompatibilityAlias As Boolean,
                       ByVal preservesMaterialIdentity As Boolean,
                       ByVal notes As String)
            Me._MaterialKey = Normalize(materialKey, "surface.material.platform-default")
            Me._RecommendedFrameKey = Normalize(recommendedFrameKey, "platform.default")
            ' Unknown is never stored, so code that reads ThemeInfluenceMode never has to handle
            ' it. Every other mode is kept unchanged.
            Me._ThemeInfluenceMode = If(themeInfluenceMode = DRAVOLIOSurfaceTreatmentThemeInfluenceMode.Unknown,
                                       DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound,
                                       themeInfluenceMode)
            Me._IsCompatibilityAlias = isCompatibilityAlias
            Me._PreservesMaterialIdentity = preservesMaterialIdentity
            Me._Notes = Normalize(notes, String.Empty)
        End Sub

        ''' <summary>
        ''' Nothing or whitespace gives the fallback, and any other text is returned trimmed.
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then Return fallback

            Return normalized
        End Function

    End Class
End Namespace
