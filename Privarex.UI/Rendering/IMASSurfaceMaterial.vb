' Contract for a surface material with a string Id that draws onto an SKCanvas from a material
' context.
Imports SkiaSharp

Namespace Rendering

    Friend Interface IMASSurfaceMaterial

        ReadOnly Property Id As String

        Sub Draw(canvas As SKCanvas, context As DRAVOLIOSurfaceMaterialContext)

    End Interface

End Namespace
