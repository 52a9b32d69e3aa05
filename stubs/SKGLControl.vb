' Stand-in for SkiaSharp.Views.Desktop.SKGLControl and SKPaintGLSurfaceEventArgs of
' SkiaSharp.Views.WindowsForms (not served here). No GL context exists: the "GL" surface is a raster
' SKSurface of the client size, drawn onto the control after PaintSurface. MakeCurrent and
' SwapBuffers, with the OpenTK GL stand-in, act on that raster surface.
Imports SkiaSharp

Namespace SkiaSharp.Views.Desktop

    Public Class SKPaintGLSurfaceEventArgs
        Inherits EventArgs

        Public Sub New(surface As SKSurface, info As SKImageInfo)
            Me.Surface = surface
            Me.Info = info
        End Sub

        Public ReadOnly Property Surface As SKSurface
        Public ReadOnly Property Info As SKImageInfo
    End Class

    Public Class SKGLControl
        Inherits Control

        Private ReadOnly _buffer As New RasterSurface()
        Private ReadOnly _sinceLastFrame As Stopwatch = Stopwatch.StartNew()

        Public Event PaintSurface As EventHandler(Of SKPaintGLSurfaceEventArgs)

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.Opaque Or
                     ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
        End Sub

        ''' <summary>Mono's Control lacks DeviceDpi (.NET 4.7): the display's DPI, 96 before a handle exists.</summary>
        Public Shadows ReadOnly Property DeviceDpi As Integer
            Get
                If Not IsHandleCreated OrElse IsDisposed Then Return 96
                Using g = CreateGraphics()
                    Return CInt(Math.Round(g.DpiX))
                End Using
            End Get
        End Property

        ''' <summary>Makes this control the target of the GL stand-in's calls.</summary>
        Public Sub MakeCurrent()
            OpenTK.Graphics.OpenGL.GL.CurrentControl = Me
        End Sub

        ''' <summary>Shows the back buffer on the control.</summary>
        Public Sub SwapBuffers()
            If IsDisposed OrElse Not IsHandleCreated Then Return
            Using g = CreateGraphics()
                _buffer.Present(g)
            End Using
        End Sub

        Friend Sub ClearBuffer(color As SKColor)
            _buffer.Draw(ClientSize.Width, ClientSize.Height, Sub(surface, info) surface.Canvas.Clear(color))
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' A GL swap waits for the display's refresh: frames come at most every 16 ms, so the
            ' host's motion sees display-rate frame steps.
            Dim waitMs = 16 - _sinceLastFrame.ElapsedMilliseconds
            If waitMs > 0 Then Threading.Thread.Sleep(CInt(waitMs))
            _sinceLastFrame.Restart()
            _buffer.Draw(ClientSize.Width, ClientSize.Height,
                         Sub(surface, info) OnPaintSurface(New SKPaintGLSurfaceEventArgs(surface, info)))
            _buffer.Present(e.Graphics)
        End Sub

        Protected Overridable Sub OnPaintSurface(e As SKPaintGLSurfaceEventArgs)
            RaiseEvent PaintSurface(Me, e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                If OpenTK.Graphics.OpenGL.GL.CurrentControl Is Me Then OpenTK.Graphics.OpenGL.GL.CurrentControl = Nothing
                _buffer.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
