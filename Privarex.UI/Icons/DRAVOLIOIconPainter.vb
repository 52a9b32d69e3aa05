Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Icons

    ''' <summary>
    ''' Draws the built-in DRAVOLIO vector icons. Every glyph is laid out on a 24 x 24 grid that is
    ''' scaled into the target rect (centred, aspect kept), stroked with round caps and joins.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOIconPainter

        ''' <summary>
        ''' Glyph coordinates below run from 0 to 24, with the centre at (12, 12).
        ''' </summary>
        Private Const GridSize As Single = 24.0F
        ''' <summary>
        ''' Default stroke width in grid units. It is 1.8 px when the glyph fills a 24 px square,
        ''' and it grows with the scale.
        ''' </summary>
        Private Const StrokeUnits As Single = 1.8F

        ''' <summary>
        ''' Shared members only; the class is never instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Draws one icon. Outline strokes the glyph in <paramref name="color"/>; Colored first lays
        ''' a soft disc of <paramref name="accent"/> (or the colour) behind it.
        ''' </summary>
        Friend Shared Sub Draw(canvas As SKCanvas,
                               rect As SKRect,
                               dpi As Single,
                               kind As DRAVOLIOIconKind,
                               color As SKColor,
                               Optional style As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline,
                               Optional accent As SKColor? = Nothing)
            If canvas Is Nothing OrElse kind = DRAVOLIOIconKind.None Then Return
            ' Rects one pixel wide or high or smaller, and fully transparent colours, draw
            ' nothing.
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F OrElse color.Alpha = 0 Then Return

            ' The glyph fills a square on the rect's shorter side. For a 48 x 32 rect from x = 0,
            ' side is 32, scale is 32 / 24, about 1.333, and the square's left edge is 24 - 16 =
            ' 8, leaving 8 px on each side.
            Dim side As Single = Math.Min(rect.Width, rect.Height)
            Dim scale As Single = side / GridSize

            ' Restoring to the saved count in Finally keeps the translate and scale from leaking
            ' into the caller's canvas, even if drawing throws.
            Dim saveCount As Integer = canvas.Save()
            Try
                ' The translate comes before the scale, so the offset is in canvas units while
                ' every later coordinate is in grid units.
                canvas.Translate(rect.MidX - (side / 2.0F), rect.MidY - (side / 2.0F))
                canvas.Scale(scale)

                If style = DRAVOLIOIconStyle.Colored Then
                    Dim discColor As SKColor = If(accent.HasValue, accent.Value, color)
                    ' The disc's alpha is 56/255 of the disc colour's alpha, using integer
                    ' division: opaque 255 gives 56, and alpha 128 gives 7168 \ 255 = 28. A radius
                    ' of 11.5 leaves a half-unit margin inside the grid.
                    Using disc As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = discColor.WithAlpha(CByte(Math.Min(255, CInt(discColor.Alpha) * 56 \ 255)))}
                        canvas.DrawCircle(12.0F, 12.0F, 11.5F, disc)
                    End Using
                End If

                ' The stroke width is given in grid units and is multiplied by the canvas scale
                ' when drawn.
                Using stroke As New SKPaint() With {
                    .IsAntialias = True,
                    .Style = SKPaintStyle.Stroke,
                    .StrokeCap = SKStrokeCap.Round,
                    .StrokeJoin = SKStrokeJoin.Round,
                    .StrokeWidth = ResolveStrokeUnits(scale, dpi),
                    .Color = color
                }
                    ' The fill paint is used only for the small solid dots some glyphs have. Both
                    ' paints are created and disposed per call.
                    Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color}
                        DrawGlyph(canvas, kind, stroke, fill)
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(saveCount)
            End Try
        End Sub

        ''' <summary>
        ''' Draws the icon described by a draw context (canvas, bounds, dpi, colour, style, accent).
        ''' </summary>
        Friend Shared Sub Draw(context As DRAVOLIOIconDrawContext, kind As DRAVOLIOIconKind)
            If context Is Nothing Then Return
            ' Same path as the direct overload, so the context's style and accent give the same
            ' disc and stroke rules.
            Draw(context.Canvas, context.Bounds, context.Dpi, kind, context.Color, context.Style, context.Accent)
        End Sub

        ''' <summary>
        ''' The password reveal glyph: an open eye, or an eye struck through when closed.
        ''' </summary>
        Friend Shared Sub DrawPasswordVisibilityGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, isOpen As Boolean, color As SKColor)
            ' Same guards as Draw, without a kind check, and this glyph never draws the Colored
            ' disc.
            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F OrElse color.Alpha = 0 Then Return

            Dim side As Single = Math.Min(rect.Width, rect.Height)
            Dim scale As Single = side / GridSize
            Dim saveCount As Integer = canvas.Save()
            Try
                canvas.Translate(rect.MidX - (side / 2.0F), rect.MidY - (side / 2.0F))
                canvas.Scale(scale)

                Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeCap = SKStrokeCap.Round, .StrokeJoin = SKStrokeJoin.Round, .StrokeWidth = ResolveStrokeUnits(scale, dpi), .Color = color}
                    Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = color}
                        Using eye As New SKPath()
                            ' The eye outline is two quadratic curves between the corners (2, 12)
                            ' and (22, 12), bulging up and then down, and closed.
                            eye.MoveTo(2.0F, 12.0F)
                            eye.QuadTo(12.0F, 2.5F, 22.0F, 12.0F)
                            eye.QuadTo(12.0F, 21.5F, 2.0F, 12.0F)
                            eye.Close()
                            canvas.DrawPath(eye, stroke)
                        End Using
                        ' The pupil is filled when the eye is open and outlined when closed. The
                        ' closed state also gets a slash from bottom-left to top-right.
                        canvas.DrawCircle(12.0F, 12.0F, 3.0F, If(isOpen, fill, stroke))
                        If Not isOpen Then
                            canvas.DrawLine(4.0F, 20.0F, 20.0F, 4.0F, stroke)
                        End If
                    End Using
                End Using
            Finally
                canvas.RestoreToCount(saveCount)
            End Try
        End Sub

        ''' <summary>
        ''' Keeps the stroke at least one device pixel (dpi is the scale, 1 at 96 DPI) wide, so small
        ''' icons do not fade out.
        ''' </summary>
        Private Shared Function ResolveStrokeUnits(scale As Single, dpi As Single) As Single
            ' Draw never reaches this with a non-positive scale, since its side is above 1. The
            ' guard only returns the default width.
            If scale <= 0.0F Then Return StrokeUnits
            ' minUnits is how many grid units make max(1, dpi) device pixels, with NaN or values
            ' below 1 counted as 1. For a 16 px icon at dpi 1, the scale is 0.667 and minUnits is
            ' 1.5, so 1.8 stays. At dpi 2, minUnits is 3, giving 2 px. For a 6 px icon at dpi 1,
            ' minUnits is 4 but is capped at 3, giving 0.75 px.
            Dim minUnits As Single = Math.Max(1.0F, If(Single.IsNaN(dpi), 1.0F, dpi)) / scale
            Return Math.Max(StrokeUnits, Math.Min(minUnits, 3.0F))
        End Function

        ''' <summary>
        ''' s is the stroke paint and f the fill paint. A kind with no Case draws nothing here,
        ''' although a Colored call has already drawn its disc.
        ''' </summary>
        Private Shared Sub DrawGlyph(c As SKCanvas, kind As DRAVOLIOIconKind, s As SKPaint, f As SKPaint)
            Select Case kind
                Case DRAVOLIOIconKind.Computer
                    c.DrawRoundRect(New SKRect(3, 4, 21, 16), 1.5F, 1.5F, s)
                    c.DrawLine(12, 16, 12, 20, s)
                    c.DrawLine(8, 20, 16, 20, s)

                ' Navigation
                Case DRAVOLIOIconKind.Back
                    ' Polyline never closes a path. Shapes meant to be closed, such as Filter,
                    ' Save, Warning and the folder outline, repeat their first point.
                    Polyline(c, s, 14, 6, 8, 12, 14, 18)
                Case DRAVOLIOIconKind.Forward
                    Polyline(c, s, 10, 6, 16, 12, 10, 18)
                Case DRAVOLIOIconKind.Up
                    Polyline(c, s, 6, 14, 12, 8, 18, 14)
                Case DRAVOLIOIconKind.Home
                    Polyline(c, s, 3, 11, 12, 4, 21, 11)
                    Polyline(c, s, 6, 9.5F, 6, 20, 18, 20, 18, 9.5F)
                    Polyline(c, s, 10, 20, 10, 14, 14, 14, 14, 20)
                Case DRAVOLIOIconKind.Refresh
                    ' Skia measures angles clockwise from the +x axis. The arc starts at -60
                    ' degrees, at (15.5, about 5.9), and sweeps 300 degrees, which leaves a gap at
                    ' the top. The arrowhead on the next line sits at the arc's starting end.
                    Arc(c, s, 12, 12, 7, -60, 300)
                    Polyline(c, s, 15.5F, 2.5F, 15.5F, 6.6F, 19.5F, 6.6F)
                Case DRAVOLIOIconKind.Stopaction
                    c.DrawRoundRect(New SKRect(6, 6, 18, 18), 1.5F, 1.5F, s)

                ' Search & view
                Case DRAVOLIOIconKind.Search
                    c.DrawCircle(10.5F, 10.5F, 6.0F, s)
                    c.DrawLine(15, 15, 20, 20, s)
                Case DRAVOLIOIconKind.Filter
                    Polyline(c, s, 4, 5, 20, 5, 14, 12.5F, 14, 19, 10, 17, 10, 12.5F, 4, 5)
                Case DRAVOLIOIconKind.Sort
                    Polyline(c, s, 8, 19, 8, 5)
                    Polyline(c, s, 4.5F, 8.5F, 8, 5, 11.5F, 8.5F)
                    Polyline(c, s, 16, 5, 16, 19)
                    Polyline(c, s, 12.5F, 15.5F, 16, 19, 19.5F, 15.5F)
                Case DRAVOLIOIconKind.More
                    c.DrawCircle(6, 12, 1.6F, f)
                    c.DrawCircle(12, 12, 1.6F, f)
                    c.DrawCircle(18, 12, 1.6F, f)
                Case DRAVOLIOIconKind.Settings
                    c.DrawCircle(12, 12, 3.0F, s)
                    ' Eight spokes, 45 degrees apart, run from radius 6.5 to 9. Together with the
                    ' ring at 6.5, they form the gear teeth.
                    For i As Integer = 0 To 7
                        Dim a As Double = i * Math.PI / 4.0
                        c.DrawLine(CSng(12 + Math.Cos(a) * 6.5), CSng(12 + Math.Sin(a) * 6.5), CSng(12 + Math.Cos(a) * 9.0), CSng(12 + Math.Sin(a) * 9.0), s)
                    Next
                    c.DrawCircle(12, 12, 6.5F, s)
                Case DRAVOLIOIconKind.GridView
                    c.DrawRoundRect(New SKRect(4, 4, 10.5F, 10.5F), 1, 1, s)
                    c.DrawRoundRect(New SKRect(13.5F, 4, 20, 10.5F), 1, 1, s)
                    c.DrawRoundRect(New SKRect(4, 13.5F, 10.5F, 20), 1, 1, s)
                    c.DrawRoundRect(New SKRect(13.5F, 13.5F, 20, 20), 1, 1, s)
                Case DRAVOLIOIconKind.ListView
                    ' Three rows at y = 6, 12 and 18, each a filled bullet followed by a stroked
                    ' line.
                    For Each y As Single In {6.0F, 12.0F, 18.0F}
                        c.DrawCircle(5, y, 1.2F, f)
                        c.DrawLine(9, y, 20, y, s)
                    Next
                Case DRAVOLIOIconKind.DetailsView
                    c.DrawRoundRect(New SKRect(3.5F, 4.5F, 20.5F, 19.5F), 1.5F, 1.5F, s)
                    c.DrawLine(3.5F, 9.5F, 20.5F, 9.5F, s)
                    c.DrawLine(3.5F, 14.5F, 20.5F, 14.5F, s)
                    c.DrawLine(9.5F, 4.5F, 9.5F, 19.5F, s)

                ' File & folder operations
                Case DRAVOLIOIconKind.Folder
                    FolderShape(c, s)
                Case DRAVOLIOIconKind.NewFolder
                    ' The plus is centred at (12, 14), inside the folder body, which spans y = 8.5
                    ' to 19.
                    FolderShape(c, s)
                    c.DrawLine(12, 11, 12, 17, s)
                    c.DrawLine(9, 14, 15, 14, s)
                Case DRAVOLIOIconKind.OpenFolder
                    ' The back outline of the folder comes first. The second polyline is the front
                    ' flap as a slanted quadrilateral closed at (3, 18).
                    Polyline(c, s, 3, 18, 3, 6, 9, 6, 11, 8, 18, 8, 18, 10.5F)
                    Polyline(c, s, 3, 18, 6, 10.5F, 21.5F, 10.5F, 18.5F, 18, 3, 18)
                Case DRAVOLIOIconKind.File
                    FileShape(c, s)
                Case DRAVOLIOIconKind.Drive
                    c.DrawRoundRect(New SKRect(3, 8, 21, 17), 2, 2, s)
                    c.DrawCircle(17, 12.5F, 1.2F, f)
                    c.DrawLine(6.5F, 12.5F, 12, 12.5F, s)
                ' Save and SaveAs share the disk body. SaveAs adds a small plus centred at (20.25,
                ' 15) across the right edge.
                Case DRAVOLIOIconKind.Save, DRAVOLIOIconKind.SaveAs
                    Polyline(c, s, 4, 4, 16.5F, 4, 20, 7.5F, 20, 20, 4, 20, 4, 4)
                    Polyline(c, s, 8, 4, 8, 9, 15, 9, 15, 4)
                    c.DrawRoundRect(New SKRect(7.5F, 13, 16.5F, 20), 1, 1, s)
                    If kind = DRAVOLIOIconKind.SaveAs Then
                        c.DrawLine(18, 15, 22.5F, 15, s)
                        c.DrawLine(20.25F, 12.75F, 20.25F, 17.25F, s)
                    End If
                Case DRAVOLIOIconKind.Upload
                    Polyline(c, s, 4, 15, 4, 20, 20, 20, 20, 15)
                    c.DrawLine(12, 16, 12, 4, s)
                    Polyline(c, s, 7.5F, 8.5F, 12, 4, 16.5F, 8.5F)
                Case DRAVOLIOIconKind.Export
                    Polyline(c, s, 13, 4, 4, 4, 4, 20, 20, 20, 20, 11)
                    c.DrawLine(11, 13, 20, 4, s)
                    Polyline(c, s, 14.5F, 4, 20, 4, 20, 9.5F)

                ' Content editing
                Case DRAVOLIOIconKind.Plus
                    c.DrawLine(12, 5, 12, 19, s)
                    c.DrawLine(5, 12, 19, 12, s)
                Case DRAVOLIOIconKind.Minus
                    c.DrawLine(5, 12, 19, 12, s)
                Case DRAVOLIOIconKind.Edit
                    Polyline(c, s, 4, 20, 4.8F, 15.8F, 15.5F, 5, 19, 8.5F, 8.2F, 19.2F, 4, 20)
                    c.DrawLine(13, 7.5F, 16.5F, 11, s)
                Case DRAVOLIOIconKind.Rename
                    c.DrawRoundRect(New SKRect(3, 7, 21, 17), 1.5F, 1.5F, s)
                    c.DrawLine(14, 4.5F, 14, 19.5F, s)
                    c.DrawLine(12, 4.5F, 16, 4.5F, s)
                    c.DrawLine(12, 19.5F, 16, 19.5F, s)
                Case DRAVOLIOIconKind.Delete
                    c.DrawLine(4, 6.5F, 20, 6.5F, s)
                    Polyline(c, s, 9, 6.5F, 9, 4, 15, 4, 15, 6.5F)
                    Polyline(c, s, 6, 6.5F, 7, 20, 17, 20, 18, 6.5F)
                    c.DrawLine(10, 10, 10, 16.5F, s)
                    c.DrawLine(14, 10, 14, 16.5F, s)
                Case DRAVOLIOIconKind.Copy
                    c.DrawRoundRect(New SKRect(8.5F, 8.5F, 20, 20), 1.5F, 1.5F, s)
                    Polyline(c, s, 15.5F, 8.5F, 15.5F, 4, 4, 4, 4, 15.5F, 8.5F, 15.5F)
                Case DRAVOLIOIconKind.Cut
                    c.DrawCircle(7, 17, 2.8F, s)
                    c.DrawCircle(17, 17, 2.8F, s)
                    c.DrawLine(9, 15, 17.5F, 4, s)
                    c.DrawLine(15, 15, 6.5F, 4, s)
                Case DRAVOLIOIconKind.Paste
                    c.DrawRoundRect(New SKRect(5, 5.5F, 19, 21), 1.5F, 1.5F, s)
                    c.DrawRoundRect(New SKRect(9, 3, 15, 7.5F), 1, 1, s)
                    c.DrawLine(9, 12.5F, 15, 12.5F, s)
                    c.DrawLine(9, 16.5F, 13, 16.5F, s)
                Case DRAVOLIOIconKind.Check
                    Polyline(c, s, 5, 12.5F, 10, 17.5F, 19, 7)
                Case DRAVOLIOIconKind.Clear, DRAVOLIOIconKind.Close
                    c.DrawLine(6.5F, 6.5F, 17.5F, 17.5F, s)
                    c.DrawLine(17.5F, 6.5F, 6.5F, 17.5F, s)
                Case DRAVOLIOIconKind.Undo
                    ' The arrowhead points left at (4, 9). The path then runs right, curves down
                    ' and back, and ends at (9, 20).
                    Polyline(c, s, 8, 5, 4, 9, 8, 13)
                    Using p As New SKPath()
                        p.MoveTo(4, 9)
                        p.LineTo(14, 9)
                        p.CubicTo(22, 9, 22, 20, 14, 20)
                        p.LineTo(9, 20)
                        c.DrawPath(p, s)
                    End Using

                ' Media & transforms
                Case DRAVOLIOIconKind.RotateLeft
                    ' The arc starts at 180 degrees, at (5, 13), and sweeps 270 degrees clockwise
                    ' to the bottom. The arrowhead sits at the start. RotateRight mirrors this
                    ' with a counter-clockwise sweep from 0 degrees.
                    Arc(c, s, 12, 13, 7, 180, 270)
                    Polyline(c, s, 2.5F, 9.5F, 5, 13.5F, 8.5F, 10.5F)
                Case DRAVOLIOIconKind.RotateRight
                    Arc(c, s, 12, 13, 7, 0, -270)
                    Polyline(c, s, 21.5F, 9.5F, 19, 13.5F, 15.5F, 10.5F)
                ' Both zoom kinds share the lens, handle and horizontal bar. Only ZoomIn adds the
                ' vertical bar.
                Case DRAVOLIOIconKind.ZoomIn, DRAVOLIOIconKind.ZoomOut
                    c.DrawCircle(10.5F, 10.5F, 6.5F, s)
                    c.DrawLine(15.5F, 15.5F, 20.5F, 20.5F, s)
                    c.DrawLine(7.5F, 10.5F, 13.5F, 10.5F, s)
                    If kind = DRAVOLIOIconKind.ZoomIn Then c.DrawLine(10.5F, 7.5F, 10.5F, 13.5F, s)
                Case DRAVOLIOIconKind.ResetView
                    c.DrawRoundRect(New SKRect(6, 6, 18, 18), 1.5F, 1.5F, s)
                    ' Four corner brackets around the square, each drawn as a three-point
                    ' polyline.
                    Polyline(c, s, 3, 8, 3, 3, 8, 3)
                    Polyline(c, s, 16, 3, 21, 3, 21, 8)
                    Polyline(c, s, 21, 16, 21, 21, 16, 21)
                    Polyline(c, s, 8, 21, 3, 21, 3, 16)
                Case DRAVOLIOIconKind.Expand
                    Polyline(c, s, 14, 4, 20, 4, 20, 10)
                    c.DrawLine(20, 4, 13.5F, 10.5F, s)
                    Polyline(c, s, 10, 20, 4, 20, 4, 14)
                    c.DrawLine(4, 20, 10.5F, 13.5F, s)

                ' Status
                Case DRAVOLIOIconKind.Info
                    c.DrawCircle(12, 12, 9, s)
                    c.DrawLine(12, 11, 12, 17, s)
                    c.DrawCircle(12, 7.6F, 1.2F, f)
                Case DRAVOLIOIconKind.Success
                    c.DrawCircle(12, 12, 9, s)
                    Polyline(c, s, 8, 12.5F, 11, 15.5F, 16.5F, 9)
                Case DRAVOLIOIconKind.Warning
                    Polyline(c, s, 12, 3.5F, 21.5F, 20, 2.5F, 20, 12, 3.5F)
                    c.DrawLine(12, 9.5F, 12, 14, s)
                    c.DrawCircle(12, 17, 1.1F, f)
                Case DRAVOLIOIconKind.Failure
                    c.DrawCircle(12, 12, 9, s)
                    c.DrawLine(9, 9, 15, 15, s)
                    c.DrawLine(15, 9, 9, 15, s)
                Case DRAVOLIOIconKind.Question
                    c.DrawCircle(12, 12, 9, s)
                    Using p As New SKPath()
                        p.MoveTo(9.3F, 9.5F)
                        p.CubicTo(9.3F, 6.2F, 14.8F, 6.2F, 14.8F, 9.5F)
                        p.CubicTo(14.8F, 11.6F, 12, 11.8F, 12, 14)
                        c.DrawPath(p, s)
                    End Using
                    c.DrawCircle(12, 17, 1.1F, f)
                Case DRAVOLIOIconKind.Security
                    ' The shield's top, sides and curved base are closed with Close rather than a
                    ' repeated point, and the check mark sits inside it.
                    Using p As New SKPath()
                        p.MoveTo(12, 3)
                        p.LineTo(19.5F, 6)
                        p.LineTo(19.5F, 11)
                        p.CubicTo(19.5F, 16, 16, 19.5F, 12, 21)
                        p.CubicTo(8, 19.5F, 4.5F, 16, 4.5F, 11)
                        p.LineTo(4.5F, 6)
                        p.Close()
                        c.DrawPath(p, s)
                    End Using
                    Polyline(c, s, 9, 12, 11.2F, 14.2F, 15.5F, 9.8F)
            End Select
        End Sub

        Private Shared Sub FolderShape(c As SKCanvas, s As SKPaint)
            ' The outline is closed by repeating (3, 6). The tab rises from (9, 6) to (11, 8.5).
            Polyline(c, s, 3, 6, 9, 6, 11, 8.5F, 21, 8.5F, 21, 19, 3, 19, 3, 6)
        End Sub

        Private Shared Sub FileShape(c As SKCanvas, s As SKPaint)
            ' After the page outline, the path retraces the diagonal back to (14, 3) and then
            ' draws the fold's two short edges, which gives the turned-down corner.
            Polyline(c, s, 14, 3, 6, 3, 6, 21, 18, 21, 18, 7, 14, 3, 14, 7, 18, 7)
        End Sub

        ''' <summary>Strokes an open polyline through (x, y) pairs.</summary>
        Private Shared Sub Polyline(c As SKCanvas, s As SKPaint, ParamArray xy As Single())
            ' Fewer than two points draw nothing. The loop stops at Length - 2, so an odd trailing
            ' value is ignored: with five values, only (xy(0), xy(1)) and (xy(2), xy(3)) are used.
            If xy Is Nothing OrElse xy.Length < 4 Then Return
            Using p As New SKPath()
                p.MoveTo(xy(0), xy(1))
                For i As Integer = 2 To xy.Length - 2 Step 2
                    p.LineTo(xy(i), xy(i + 1))
                Next
                c.DrawPath(p, s)
            End Using
        End Sub

        ''' <summary>
        ''' The arc is left open, and its angles are in degrees, measured clockwise on a y-down
        ''' canvas. A negative sweep runs counter-clockwise.
        ''' </summary>
        Private Shared Sub Arc(c As SKCanvas, s As SKPaint, cx As Single, cy As Single, r As Single, startDeg As Single, sweepDeg As Single)
            Using p As New SKPath()
                p.AddArc(New SKRect(cx - r, cy - r, cx + r, cy + r), startDeg, sweepDeg)
                c.DrawPath(p, s)
            End Using
        End Sub

    End Class

End Namespace
