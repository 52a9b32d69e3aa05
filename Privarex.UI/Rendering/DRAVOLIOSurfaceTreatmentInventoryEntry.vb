' Holds one immutable inventory row that describes how a consumer kind gets its surface material,
' frame and frame strength, and how theme and shape rules apply to it. The constructor copies enum
' and Boolean inputs as given and passes every string through Normalize. As a result no string
' property is Nothing or padded, and blank text is replaced by a default chosen for that field.
Namespace Rendering
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentInventoryEntry

        Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        Friend ReadOnly Property ConsumerName As String
        Friend ReadOnly Property ArchitectureMaterialRoleName As String
        Friend ReadOnly Property CurrentMaterialSource As String
        Friend ReadOnly Property CurrentFrameSource As String
        Friend ReadOnly Property CurrentFrameStrengthSource As String
        Friend ReadOnly Property DefaultMaterialKey As String
        Friend ReadOnly Property DefaultFrameKey As String
        Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentOwnershipStatus
        Friend ReadOnly Property ConsumesVisualSurface As Boolean
        Friend ReadOnly Property RequiresCapturedMaterial As Boolean
        Friend ReadOnly Property RequiresMaterialFramePairing As Boolean
        Friend ReadOnly Property PreservesCurrentVisualShape As Boolean
        Friend ReadOnly Property Notes As String

        ''' <summary>
        ''' Blank fallbacks differ by field: the consumer name falls back to the consumerKind name,
        ''' the role name to "None", the three source fields to "Unknown", and the two keys to
        ''' "auto" and "platform.default".
        ''' </summary>
        Friend Sub New(ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
                       ByVal consumerName As String,
                       ByVal architectureMaterialRoleName As String,
                       ByVal currentMaterialSource As String,
                       ByVal currentFrameSource As String,
                       ByVal currentFrameStrengthSource As String,
                       ByVal defaultMaterialKey As String,
                       ByVal defaultFrameKey As String,
                       ByVal themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
                       ByVal status As DRAVOLIOSurfaceTreatmentOwnershipStatus,
                       ByVal consumesVisualSurface As Boolean,
                       ByVal requiresCapturedMaterial As Boolean,
                       ByVal requiresMaterialFramePairing As Boolean,
                       ByVal preservesCurrentVisualShape As Boolean,
                       ByVal notes As String)
            Me._ConsumerKind = consumerKind
            ' Enum ToString gives the member name, or the bare number for a value with no defined
            ' member.
            Me._ConsumerName = Normalize(consumerName, consumerKind.ToString())
            Me._ArchitectureMaterialRoleName = Normalize(architectureMaterialRoleName, "None")
            Me._CurrentMaterialSource = Normalize(currentMaterialSource, "Unknown")
            Me._CurrentFrameSource = Normalize(currentFrameSource, "Unknown")
            Me._CurrentFrameStrengthSource = Normalize(currentFrameStrengthSource, "Unknown")
            Me._DefaultMaterialKey = Normalize(defaultMaterialKey, "auto")
            Me._DefaultFrameKey = Normalize(defaultFrameKey, "platform.default")
            Me._ThemeInfluenceMode = themeInfluenceMode
            Me._Status = status
            Me._ConsumesVisualSurface = consumesVisualSurface
            Me._RequiresCapturedMaterial = requiresCapturedMaterial
            Me._RequiresMaterialFramePairing = requiresMaterialFramePairing
            Me._PreservesCurrentVisualShape = preservesCurrentVisualShape
            ' Notes falls back to an empty string, so a blank note is stored as "" and never as
            ' Nothing.
            Me._Notes = Normalize(notes, String.Empty)
        End Sub

        ''' <summary>
        ''' Nothing and whitespace are treated alike, because Nothing becomes empty before trimming.
        ''' With fallback "Unknown", "  " returns "Unknown" and " card " returns "card".
        ''' </summary>
        Private Shared Function Normalize(ByVal value As String, ByVal fallback As String) As String
            Dim normalized As String = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then Return fallback

            Return normalized
        End Function

    End Class
End Namespace
