Namespace Rendering

    ''' <summary>
    ''' One rule for storing surface material keys: Nothing and blanks become "", other keys are
    ''' trimmed and keep their case (lookups compare case-insensitively). "auto" and "" mean the
    ''' current default rather than a chosen material.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer

        Private Const AutoKey As String = "auto"

        Private Sub New()
        End Sub

        Friend Shared Function NormalizeForStorage(materialKey As String) As String
            Return If(materialKey, String.Empty).Trim()
        End Function

        Friend Shared Function IsExplicitMaterial(materialKey As String) As Boolean
            Dim normalized = NormalizeForStorage(materialKey)
            Return normalized.Length > 0 AndAlso Not String.Equals(normalized, AutoKey, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

End Namespace
