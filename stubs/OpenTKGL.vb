' Stand-in for OpenTK.Graphics.OpenGL.GL and ClearBufferMask (the host's few GL calls). Real OpenTK
' needs a GL context, which nothing makes for a WinForms control here: these calls act on the raster
' back buffer of the SKGLControl stand-in that MakeCurrent chose.
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop

Namespace OpenTK.Graphics.OpenGL

    <Flags>
    Public Enum ClearBufferMask
        DepthBufferBit = &H100
        StencilBufferBit = &H400
        ColorBufferBit = &H4000
    End Enum

    Public NotInheritable Class GL
        Private Sub New()
        End Sub

        Friend Shared Property CurrentControl As SKGLControl
        Private Shared _clearColor As SKColor = SKColors.Black

        ''' <summary>The raster surface always spans the whole client area: nothing to set.</summary>
        Public Shared Sub Viewport(x As Integer, y As Integer, width As Integer, height As Integer)
        End Sub

        Public Shared Sub ClearColor(red As Single, green As Single, blue As Single, alpha As Single)
            _clearColor = New SKColor(ToByte(red), ToByte(green), ToByte(blue), ToByte(alpha))
        End Sub

        Public Shared Sub Clear(mask As ClearBufferMask)
            If (mask And ClearBufferMask.ColorBufferBit) = 0 Then Return
            Dim target = CurrentControl
            If target IsNot Nothing AndAlso Not target.IsDisposed Then target.ClearBuffer(_clearColor)
        End Sub

        Private Shared Function ToByte(channel As Single) As Byte
            Return CByte(Math.Round(Math.Max(0.0F, Math.Min(1.0F, channel)) * 255.0F))
        End Function
    End Class

End Namespace
