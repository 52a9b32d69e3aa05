Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' Per-region material choices of one component. Regions without an authored material inherit:
    ''' the caller's fallback key when given, else the application material.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentSurfaceMaterialComposition

        Private ReadOnly _bindings As New Dictionary(Of DRAVOLIOComponentSurfaceRegion, DRAVOLIOComponentSurfaceMaterialBinding)()

        Private Sub New()
        End Sub

        Friend Shared Function Create() As DRAVOLIOComponentSurfaceMaterialComposition
            Return New DRAVOLIOComponentSurfaceMaterialComposition()
        End Function

        ''' <summary>
        ''' Authors a material for a region; a blank key makes the region inherit again.
        ''' </summary>
        Friend Function UseAuthoredMaterial(region As DRAVOLIOComponentSurfaceRegion, materialKey As String) As DRAVOLIOComponentSurfaceMaterialComposition
            If String.IsNullOrWhiteSpace(materialKey) Then
                _bindings.Remove(region)
            Else
                _bindings(region) = New DRAVOLIOComponentSurfaceMaterialBinding(region, DRAVOLIOComponentSurfaceMaterialSourceKind.AuthoredMaterial, materialKey)
            End If

            Return Me
        End Function

        Friend Function Resolve(region As DRAVOLIOComponentSurfaceRegion, fallbackMaterialKey As String) As DRAVOLIOComponentSurfaceMaterialBinding
            Dim binding As DRAVOLIOComponentSurfaceMaterialBinding = Nothing
            If _bindings.TryGetValue(region, binding) Then Return binding

            If String.IsNullOrWhiteSpace(fallbackMaterialKey) Then
                Return DRAVOLIOComponentSurfaceMaterialBinding.InheritApplication(region)
            End If

            Return New DRAVOLIOComponentSurfaceMaterialBinding(region, DRAVOLIOComponentSurfaceMaterialSourceKind.InheritApplication, fallbackMaterialKey)
        End Function

    End Class

End Namespace
