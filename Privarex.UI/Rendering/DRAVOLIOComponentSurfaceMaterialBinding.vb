Option Strict On
Option Explicit On

Namespace Rendering

    ''' <summary>
    ''' The material one region of a component uses: an authored key, or inheritance from the
    ''' application material (key "auto" unless a fallback key was supplied).
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentSurfaceMaterialBinding

        Friend Sub New(region As DRAVOLIOComponentSurfaceRegion,
                       sourceKind As DRAVOLIOComponentSurfaceMaterialSourceKind,
                       materialKey As String)
            Me.Region = region
            Me.SourceKind = sourceKind
            Dim trimmed As String = If(materialKey, String.Empty).Trim()
            Me.MaterialKey = If(trimmed.Length = 0, "auto", trimmed)
        End Sub

        ''' <summary>A binding that inherits the application material.</summary>
        Friend Shared Function InheritApplication(region As DRAVOLIOComponentSurfaceRegion) As DRAVOLIOComponentSurfaceMaterialBinding
            Return New DRAVOLIOComponentSurfaceMaterialBinding(region, DRAVOLIOComponentSurfaceMaterialSourceKind.InheritApplication, "auto")
        End Function

        Friend ReadOnly Property Region As DRAVOLIOComponentSurfaceRegion
        Friend ReadOnly Property SourceKind As DRAVOLIOComponentSurfaceMaterialSourceKind
        Friend ReadOnly Property MaterialKey As String

        Friend ReadOnly Property IsAuthored As Boolean
            Get
                Return SourceKind = DRAVOLIOComponentSurfaceMaterialSourceKind.AuthoredMaterial
            End Get
        End Property

        ''' <summary>
        ''' True when an authored, non-default key overrides the application material.
        ''' </summary>
        Friend ReadOnly Property HasExplicitMaterialOverride As Boolean
            Get
                Return IsAuthored AndAlso
                       Not String.Equals(MaterialKey, "auto", StringComparison.OrdinalIgnoreCase) AndAlso
                       Not DRAVOLIOSurfaceMaterialRuntimeSwitch.IsSwitchableDefaultMaterialKey(MaterialKey)
            End Get
        End Property

    End Class

End Namespace
