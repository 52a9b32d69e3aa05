Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports SkiaSharp

Namespace Icons

    ''' <summary>
    ''' Catalog of the category line icons (All, UI, Files...), kept as SVG path data on a 24 x 24
    ''' grid and parsed once at registration. Only registered icons are drawn.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSvgProjectIconProvider

        Private Const GridSize As Single = 24.0F

        Private Shared ReadOnly _gate As New Object()
        Private Shared ReadOnly _paths As New Dictionary(Of DRAVOLIOSvgProjectIconKind, SKPath)()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Registers the built-in icon of every kind. Calling it again keeps the paths already
        ''' registered.
        ''' </summary>
        Friend Shared Sub RegisterDefaultCatalog()
            Register(DRAVOLIOSvgProjectIconKind.All, "M4 4h6v6H4z M14 4h6v6h-6z M4 14h6v6H4z M14 14h6v6h-6z")
            Register(DRAVOLIOSvgProjectIconKind.UI, "M3 5h18v14H3z M3 9h18 M6 7h2")
            Register(DRAVOLIOSvgProjectIconKind.Files, "M6 3h8l4 4v14H6z M14 3v4h4 M9 12h6 M9 16h6")
            Register(DRAVOLIOSvgProjectIconKind.Media, "M12 3a9 9 0 1 0 0.01 0z M10 8.5l5.5 3.5-5.5 3.5z")
            Register(DRAVOLIOSvgProjectIconKind.Communication, "M4 5h16v11H9l-5 4z M8 9h8 M8 12h5")
            Register(DRAVOLIOSvgProjectIconKind.Security, "M12 3l8 3v6c0 5-3.5 8-8 9-4.5-1-8-4-8-9V6z M9 12l2 2 4-4")
            Register(DRAVOLIOSvgProjectIconKind.Network, "M12 3a9 9 0 1 0 0.01 0z M3 12h18 M12 3c3 3 3 15 0 18 M12 3c-3 3-3 15 0 18")
            Register(DRAVOLIOSvgProjectIconKind.Devices, "M3 4h18v12H3z M8 20h8 M12 16v4")
            Register(DRAVOLIOSvgProjectIconKind.System, "M12 9a3 3 0 1 0 0.01 0z M12 2v3 M12 19v3 M2 12h3 M19 12h3 M4.9 4.9l2.1 2.1 M17 17l2.1 2.1 M4.9 19.1l2.1-2.1 M17 7l2.1-2.1")
            Register(DRAVOLIOSvgProjectIconKind.Unsorted, "M4 4h16v16H4z M4 14h5l1 2h4l1-2h5")
        End Sub

        Private Shared Sub Register(kind As DRAVOLIOSvgProjectIconKind, svgPathData As String)
            SyncLock _gate
                If _paths.ContainsKey(kind) Then Return
                Dim path As SKPath = SKPath.ParseSvgPathData(svgPathData)
                If path IsNot Nothing Then _paths(kind) = path
            End SyncLock
        End Sub

        ''' <summary>
        ''' Draws the icon scaled into rect (centred, aspect kept): filled with fillPaint when its
        ''' colour is visible, then stroked with strokePaint in the given colour. The stroke width
        ''' of strokePaint is in device pixels and kept as set (dpi is taken for callers that
        ''' size the paint from it). Unregistered kinds draw nothing.
        ''' </summary>
        Friend Shared Sub DrawIcon(canvas As SKCanvas,
                                   kind As DRAVOLIOSvgProjectIconKind,
                                   rect As SKRect,
                                   color As SKColor,
                                   dpi As Single,
                                   strokePaint As SKPaint,
                                   fillPaint As SKPaint)
            If canvas Is Nothing OrElse strokePaint Is Nothing Then Return
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            Dim source As SKPath = Nothing
            SyncLock _gate
                If Not _paths.TryGetValue(kind, source) Then Return
            End SyncLock

            Dim side As Single = Math.Min(rect.Width, rect.Height)
            Dim scale As Single = side / GridSize
            Dim matrix As SKMatrix = SKMatrix.CreateScale(scale, scale)
            matrix = matrix.PostConcat(SKMatrix.CreateTranslation(rect.MidX - side / 2.0F, rect.MidY - side / 2.0F))

            Using path As New SKPath()
                source.Transform(matrix, path)

                If fillPaint IsNot Nothing AndAlso fillPaint.Color.Alpha > 0 Then
                    canvas.DrawPath(path, fillPaint)
                End If

                Dim previousColor As SKColor = strokePaint.Color
                Dim previousStyle As SKPaintStyle = strokePaint.Style
                Try
                    strokePaint.Color = color
                    strokePaint.Style = SKPaintStyle.Stroke
                    canvas.DrawPath(path, strokePaint)
                Finally
                    strokePaint.Color = previousColor
                    strokePaint.Style = previousStyle
                End Try
            End Using
        End Sub

    End Class

End Namespace
