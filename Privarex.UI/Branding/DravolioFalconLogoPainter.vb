' Paints a fixed gold emblem onto a SkiaSharp canvas from sixteen SVG path strings, each filled
' with a linear gradient over one shared color ramp. The constructor parses the paths once and
' keeps them for the object's lifetime. Draw fits and centers the emblem in a destination
' rectangle, then DrawAllPaths pairs each path index with its own gradient geometry and fills the
' paths in index order, so later paths paint over earlier ones. Shaders and paints are created and
' disposed on every draw, while the parsed paths are released only by Dispose.
Namespace Branding

    ''' <summary>
    ''' Canvas-painted DRAVOLIO falcon logo.
    ''' Uses filled paths with a gold linear gradient.
    ''' </summary>
    Friend NotInheritable Class DravolioFalconLogoPainter
        Implements IDisposable

        ''' <summary>
        ''' ViewW and ViewH are the extent of the path data. In x, the data runs from 11.4, where
        ''' the last path starts, to 123.13, where the next-to-last path starts, and 123.13 - 11.4 =
        ''' 111.73. In y, it runs from 40.46 down to 106.96, which the stem in path 6 reaches, and
        ''' 106.96 - 40.46 = 66.5.
        ''' </summary>
        Private Const ViewW As Single = 111.73F
        Private Const ViewH As Single = 66.5F

        ''' <summary>
        ''' Parsed once in the constructor and indexed 0 to 15 by DrawAllPaths, so the order of this
        ''' array is part of the drawing.
        ''' </summary>
        Private ReadOnly _paths() As SkiaSharp.SKPath
        Private ReadOnly _disposed As Boolean = False

        ''' <summary>
        ''' Gradient stops rise from 0 to 1 and pair by index with GoldColors. Both arrays hold 12
        ''' entries, and Skia needs the two counts to match.
        ''' </summary>
        Private Shared ReadOnly GoldStops() As Single = {
            0F, 0.09F, 0.24F, 0.33F, 0.37F, 0.42F,
            0.47F, 0.53F, 0.65F, 0.79F, 0.91F, 1.0F}
        Private Shared ReadOnly GoldColors() As SkiaSharp.SKColor = {
            New SkiaSharp.SKColor(&HEBUI, &HCFUI, &H87UI),
            New SkiaSharp.SKColor(&HE4UI, &HC1UI, &H74UI),
            New SkiaSharp.SKColor(&HDBUI, &HAFUI, &H5AUI),
            New SkiaSharp.SKColor(&HD8UI, &HA8UI, &H51UI),
            New SkiaSharp.SKColor(&HE7UI, &HBEUI, &H65UI),
            New SkiaSharp.SKColor(&HF5UI, &HD1UI, &H76UI),
            New SkiaSharp.SKColor(&HFCUI, &HDCUI, &H81UI),
            New SkiaSharp.SKColor(&HFFUI, &HE0UI, &H84UI),
            New SkiaSharp.SKColor(&HE9UI, &HC0UI, &H67UI),
            New SkiaSharp.SKColor(&HD5UI, &HA4UI, &H4DUI),
            New SkiaSharp.SKColor(&HC9UI, &H93UI, &H3DUI),
            New SkiaSharp.SKColor(&HC5UI, &H8DUI, &H37UI)}

        Friend Sub New()
            MyBase.New()
            _paths = BuildPaths()
        End Sub

        ''' <summary>
        ''' Draws nothing for a null canvas or for a destination of 1 or less on either side.
        ''' Otherwise the emblem keeps its aspect ratio by taking the smaller of the two axis
        ''' scales. Example: a 223.46 by 66.5 rectangle gives scales 2 and 1, so the scale is 1, the
        ''' emblem is 111.73 wide, and it sits centered with 55.865 of empty width on each side.
        ''' </summary>
        Friend Sub Draw(ByVal canvas As SkiaSharp.SKCanvas,
                        ByVal dst As SkiaSharp.SKRect)
            If canvas Is Nothing Then Exit Sub
            If dst.Width <= 1.0F OrElse dst.Height <= 1.0F Then Exit Sub

            Dim lScale As Single = Math.Min(
                                dst.Width / ViewW,
                                dst.Height / ViewH)
            If lScale <= 0.0F Then Exit Sub

            Dim lW As Single = ViewW * lScale
            Dim lH As Single = ViewH * lScale
            Dim lOX As Single = dst.MidX - (lW * 0.5F)
            Dim lOY As Single = dst.MidY - (lH * 0.5F)

            ' Save and Restore leave the caller's matrix intact. The transforms act on the paths
            ' in reverse order: the last Translate moves the path origin (11.4, 40.46) to zero,
            ' Scale sizes the emblem, and the first Translate puts its top-left corner at (lOX,
            ' lOY).
            canvas.Save()
            canvas.Translate(lOX, lOY)
            canvas.Scale(lScale, lScale)
            canvas.Translate(-11.4F, -40.46F)
            DrawAllPaths(canvas)
            canvas.Restore()
        End Sub

        ''' <summary>
        ''' Paths 0 to 12 share one vertical color mapping. Their start and end x are equal, so only
        ''' y matters, and the ramp runs from y 149.36 up to 3.94, far taller than the emblem. For y
        ''' from 106.96 to 40.46, the gradient position is (149.36 - y) / 145.42, about 0.29 to
        ''' 0.75, so only the middle of the color ramp shows. Paths 13 and 14 get short slanted
        ''' gradients of their own.
        ''' </summary>
        Private Sub DrawAllPaths(ByVal canvas As SkiaSharp.SKCanvas)
            DrawPath(canvas, _paths(0),
                     CreateGoldGradient(40.43F, 149.36F, 40.43F, 3.94F))
            DrawPath(canvas, _paths(1),
                     CreateGoldGradient(52.56F, 149.36F, 52.56F, 3.94F))
            DrawPath(canvas, _paths(2),
                     CreateGoldGradient(46.42F, 149.36F, 46.42F, 3.94F))
            DrawPath(canvas, _paths(3),
                     CreateGoldGradient(29.72F, 149.36F, 29.72F, 3.94F))
            DrawPath(canvas, _paths(4),
                     CreateGoldGradient(58.36F, 149.36F, 58.36F, 3.94F))
            DrawPath(canvas, _paths(5),
                     CreateGoldGradient(35.0F, 149.36F, 35.0F, 3.94F))
            DrawPath(canvas, _paths(6),
                     CreateGoldGradient(67.26F, 149.36F, 67.26F, 3.94F))
            DrawPath(canvas, _paths(7),
                     CreateGoldGradient(94.09F, 149.36F, 94.09F, 3.94F))
            DrawPath(canvas, _paths(8),
                     CreateGoldGradient(81.97F, 149.36F, 81.97F, 3.94F))
            DrawPath(canvas, _paths(9),
                     CreateGoldGradient(88.11F, 149.36F, 88.11F, 3.94F))
            DrawPath(canvas, _paths(10),
                     CreateGoldGradient(104.81F, 149.36F, 104.81F, 3.94F))
            DrawPath(canvas, _paths(11),
                     CreateGoldGradient(76.17F, 149.36F, 76.17F, 3.94F))
            DrawPath(canvas, _paths(12),
                     CreateGoldGradient(99.52F, 149.36F, 99.52F, 3.94F))
            DrawPath(canvas, _paths(13),
                     CreateGoldGradient(73.15F, 67.9F, 68.3F, 47.49F))
            DrawPath(canvas, _paths(14),
                     CreateGoldGradient(101.05F, 66.41F, 113.43F, 36.69F))
            ' Path 15's gradient is the mirror of path 14's. The local matrix maps x to -x -
            ' 352.83, which turns -386.31 into 33.48 and -373.92 into 21.09. Those are path 14's x
            ' values 101.05 and 113.43 reflected, within rounding, across x = 67.265, the emblem's
            ' horizontal center (134.53 - 101.05 = 33.48). The path data mirrors the same way,
            ' 123.13 against 11.4.
            DrawPath(canvas, _paths(15),
                     CreateGoldGradient(-386.31F, 66.41F, -373.92F, 36.69F,
                                        SkiaSharp.SKMatrix.CreateScaleTranslation(
                                            -1.0F, 1.0F, -352.83F, 0.0F)))
        End Sub

        ''' <summary>
        ''' Fills path with a fresh antialiased, dithered paint and disposes shader after drawing,
        ''' so each call must receive a newly created shader that nothing else holds. A null canvas
        ''' or path returns before drawing.
        ''' </summary>
        Private Shared Sub DrawPath(ByVal canvas As SkiaSharp.SKCanvas,
                                    ByVal path As SkiaSharp.SKPath,
                                    ByVal shader As SkiaSharp.SKShader)
            If canvas Is Nothing OrElse path Is Nothing Then Exit Sub

            Using lp As New SkiaSharp.SKPaint()
                lp.IsAntialias = True
                lp.IsDither = True
                lp.Style = SkiaSharp.SKPaintStyle.Fill
                lp.Shader = shader
                canvas.DrawPath(path, lp)
            End Using
            If shader IsNot Nothing Then shader.Dispose()
        End Sub

        ''' <summary>
        ''' Builds a clamped linear gradient from (x1, y1) to (x2, y2) over GoldColors at GoldStops.
        ''' Positions before the start take the first color, and positions past the end take the
        ''' last. When localMatrix is given, the gradient points are transformed by it, which
        ''' DrawAllPaths relies on to mirror path 15's gradient.
        ''' </summary>
        Private Shared Function CreateGoldGradient(
            ByVal x1 As Single, ByVal y1 As Single,
            ByVal x2 As Single, ByVal y2 As Single,
            Optional ByVal localMatrix As SkiaSharp.SKMatrix? = Nothing) _
            As SkiaSharp.SKShader
            If localMatrix.HasValue Then
                Return SkiaSharp.SKShader.CreateLinearGradient(
                    New SkiaSharp.SKPoint(x1, y1),
                    New SkiaSharp.SKPoint(x2, y2),
                    GoldColors, GoldStops,
                    SkiaSharp.SKShaderTileMode.Clamp, localMatrix.Value)
            End If
            Return SkiaSharp.SKShader.CreateLinearGradient(
                New SkiaSharp.SKPoint(x1, y1),
                New SkiaSharp.SKPoint(x2, y2),
                GoldColors, GoldStops,
                SkiaSharp.SKShaderTileMode.Clamp)
        End Function

        ''' <summary>
        ''' The order of these sixteen strings must match the gradient indices in DrawAllPaths.
        ''' Moving an entry gives that path another path's gradient and another stacking position.
        ''' </summary>
        Private Shared Function BuildPaths() As SkiaSharp.SKPath()
            Return {
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M48.14,71c-.84-.8-1.61-1.61-2.31-2.42a49.49,49.49,0,0,1-13.1,3.58q1.94,1.78,3.83,3.27a4.62,4.62,0,0,0,5.23.47A29.86,29.86,0,0,0,48.14,71Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M53.53,75a32.75,32.75,0,0,1-5.89,7.22c1.55.72,3,1.29,4.34,1.76a2.37,2.37,0,0,0,2.82-1.23,36,36,0,0,0,2.68-5.84A26.76,26.76,0,0,1,53.53,75Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M52.42,74.34a31.09,31.09,0,0,1-3.26-2.44,28.62,28.62,0,0,1-8.74,6.29c1.26.84,2.5,1.59,3.7,2.26a3.32,3.32,0,0,0,4.11-.72A32.78,32.78,0,0,0,52.42,74.34Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M41.79,62.86a26.62,26.62,0,0,1-1.62-3.24L17.65,52.67c1.36,2.43,2.77,4.68,4.2,6.77a6.93,6.93,0,0,0,5,3.14A130.27,130.27,0,0,0,41.79,62.86Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M60.34,84.52l1.36-6.35a27.56,27.56,0,0,1-3-.82A35.61,35.61,0,0,1,55,84.93a35.64,35.64,0,0,0,3.89.82A1.38,1.38,0,0,0,60.34,84.52Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M33.66,70.49a50.28,50.28,0,0,0,11.18-3.12c-.84-1.06-1.55-2.08-2.16-3-.63,0-2.88.14-6,.14-3.25,0-7.42-.12-11.55-.54q2.1,2.66,4.22,4.89A4.92,4.92,0,0,0,33.66,70.49Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M93.45,51.84a7.22,7.22,0,0,0-4,4.33C87.9,60.3,84.5,67,78.73,66.51a10.47,10.47,0,0,1-2.9-.64c-1.73-.86-3.28-3.13-4.06-7.12-1-5-1.91-8.69-5.47-9.44a8.2,8.2,0,0,0-6.25,1.3s3.66-.6,3.73,5.86c.08,7-4.43,9.14-5.29,9.47a10.32,10.32,0,0,1-2.69.57C50,67,46.63,60.3,45.09,56.17a7.24,7.24,0,0,0-4-4.33L11.4,40.46,15,47a9.58,9.58,0,0,0,5.48,4.74L41.08,58c7.29,17.74,22,19.21,22,19.21L58.92,99.71l5.1,4.5,1.54-11.34v12.65l1.7,1.44,1.7-1.44V92.87l1.55,11.34,5.09-4.5L71.44,77.25s14.71-1.47,22-19.21l20.62-6.27A9.55,9.55,0,0,0,119.54,47l3.59-6.57Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M86.39,71a30,30,0,0,0,6.34,4.9A4.62,4.62,0,0,0,98,75.41q1.91-1.48,3.84-3.27a49.36,49.36,0,0,1-13.1-3.58C88,69.37,87.23,70.18,86.39,71Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M81,75a27.25,27.25,0,0,1-4,1.91,35.76,35.76,0,0,0,2.67,5.84A2.37,2.37,0,0,0,82.55,84c1.32-.47,2.78-1,4.34-1.76A32.75,32.75,0,0,1,81,75Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M82.11,74.34a32.58,32.58,0,0,0,4.18,5.39,3.33,3.33,0,0,0,4.12.72c1.2-.67,2.43-1.42,3.69-2.26a28.75,28.75,0,0,1-8.74-6.29A30.94,30.94,0,0,1,82.11,74.34Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M92.74,62.86a130.29,130.29,0,0,0,14.89-.28,6.94,6.94,0,0,0,5.05-3.14c1.42-2.09,2.83-4.34,4.2-6.77L94.35,59.62A27.3,27.3,0,0,1,92.74,62.86Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M72.82,78.17l1.36,6.35a1.39,1.39,0,0,0,1.45,1.23,35.08,35.08,0,0,0,3.88-.82,35.44,35.44,0,0,1-3.64-7.58A27.74,27.74,0,0,1,72.82,78.17Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M91.84,64.34a35,35,0,0,1-2.16,3,50.62,50.62,0,0,0,11.18,3.12,4.9,4.9,0,0,0,4.27-1.66q2.13-2.23,4.23-4.89c-4.13.42-8.3.54-11.56.54C94.73,64.48,92.48,64.38,91.84,64.34Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M81.7,66.08c-2.26,2.08-5.31,3.88-8.31,2.48-5.83-2.7-3.54-11.34-6.39-15.89-2.64-4.21-6.35-2.39-6.88-2.09,0,0,0,0,0,0h0a8.22,8.22,0,0,1,6.23-1.3c3.56.77,4.47,4.4,5.46,9.45.79,4,2.34,6.26,4.07,7.12a10.47,10.47,0,0,0,2.9.64A6.77,6.77,0,0,0,81.7,66.08Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M123.13,40.46,119.54,47a9.55,9.55,0,0,1-5.48,4.74L93.44,58a5.5,5.5,0,0,1,3.48-4.44L112,48.83a13.52,13.52,0,0,0,5-2.89Z"),
                SkiaSharp.SKPath.ParseSvgPathData(
                    "M11.4,40.46,15,47a9.58,9.58,0,0,0,5.48,4.74L41.08,58a5.51,5.51,0,0,0-3.47-4.44l-15.1-4.77a13.48,13.48,0,0,1-5-2.89Z")
            }
        End Function

        ''' <summary>
        ''' Releases each parsed path that is not null. Gradients and paints need no cleanup here
        ''' because DrawPath disposes them on every call.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each lp As SkiaSharp.SKPath In _paths
                If lp IsNot Nothing Then lp.Dispose()
            Next
        End Sub

    End Class

End Namespace
