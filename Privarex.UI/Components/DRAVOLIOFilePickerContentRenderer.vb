' Draws the FilePicker's footer separator lines with SkiaSharp and, in save mode, a "File name"
' caption. Positions come from a FilePickerLayoutInfo and colors from the theme context.
' DrawFooterRegion and DrawSaveFileNameLabel are separate entry points, and neither draws once the
' renderer is disposed or when its rect is empty or snaps to 1 px or less. The footer lines use a
' new paint on each call. The caption reuses one owned paint whose size and color are reset on
' every draw, and Dispose releases that paint.
Imports System
Imports Privarex.UI.Theming
Imports Privarex.UI.General
Imports SkiaSharp

Namespace Components

    ''' <summary>
    ''' DRAVOLIOFilePickerContentRenderer
    ''' -
    ''' Visual renderer for static FilePicker passepartout content/footer separators +
    ''' save-mode file name label.
    ''' </summary>
    ''' <remarks>
    ''' This renderer deliberately does not draw the body background, 
    ''' when mode is save also draws the file name label.
    ''' </remarks>
    Friend NotInheritable Class DRAVOLIOFilePickerContentRenderer
        Implements IDisposable

        ''' <summary>
        ''' Owned paint reused for the caption. DrawSaveFileNameLabel overwrites its TextSize and
        ''' Color on every call, so the constructor's values only hold until the first draw.
        ''' Released in Dispose.
        ''' </summary>
        Private ReadOnly _labelPaint As SKPaint
        ''' <summary>
        ''' Set once by Dispose. Both draw entry points check it first and draw nothing afterwards.
        ''' </summary>
        Private _disposed As Boolean

        '----------------------------------------------------------------------
        ' CONSTRUCTOR
        ' SUMMARY: Initializes the renderer and its reusable SkiaSharp paint objects.
        '----------------------------------------------------------------------
        Friend Sub New()

            Me._labelPaint = New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Fill,
                .Color = SKColors.White,
                .TextSize = 11.5F,
                .Typeface = SKTypeface.Default
            }

        End Sub

        '----------------------------------------------------------------------
        ' DRAW FOOTER REGION
        ' SUMMARY: Draws static overlay passepartout content and footer visual
        '          separators.
        '----------------------------------------------------------------------
        Friend Sub DrawFooterRegion(ByVal canvas As SKCanvas,
                                    ByVal ctx As DRAVOLIOThemeContext,
                                    ByVal layout As FilePickerLayoutInfo,
                                    ByVal dpi As Single)

            ' Nothing is drawn without a canvas, a theme context or a footer rect from the layout.
            If Me._disposed OrElse
               canvas Is Nothing OrElse
               ctx Is Nothing OrElse
               layout.FooterVisualRect.IsEmpty Then Return

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

            Dim footerRect As SKRect = PixelSnap.SnapRectHalf(layout.FooterVisualRect)

            ' After snapping, a footer of 1 px or less in either dimension is not drawn.
            If footerRect.Width <= 1.0F OrElse
               footerRect.Height <= 1.0F Then Return

            ' display above the footer visual
            Dim footerGlowLineY As Single =
                PixelSnap.SnapHalf(footerRect.Top - (4.0F * safeDpi))

            ' The glow is drawn first and the divider over it. Both take the same y, so the
            ' divider sits 4 DIP above the footer top and the glow 1 DIP higher; at dpi 2 that is
            ' 8 px and 10 px above the top.
            DrawFooterGlowLine(canvas, ctx, footerRect, footerGlowLineY, safeDpi)
            DrawFooterDividerLine(canvas, ctx, footerRect, footerGlowLineY, safeDpi)

        End Sub

        '----------------------------------------------------------------------
        ' DRAW FOOTER GLOW LINE
        ' SUMMARY: Draws a subtle glow just above the footer divider separating the browser list and the footer
        '----------------------------------------------------------------------
        Private Shared Sub DrawFooterGlowLine(ByVal canvas As SKCanvas,
                                              ByVal ctx As DRAVOLIOThemeContext,
                                              ByVal footerRect As SKRect,
                                              ByVal y As Single,
                                              ByVal dpi As Single)

            ' Repeats the caller's guards and DPI normalization so it returns early when called on
            ' its own.
            If canvas Is Nothing OrElse
               ctx Is Nothing OrElse
               footerRect.IsEmpty Then Return

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

            ' A fresh paint per call, released by Using. The stroke is at least 1 px and grows
            ' with DPI, and the inner border color at alpha 12 of 255 keeps the line faint.
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = System.Math.Max(1.0F, safeDpi),
                .Color = ctx.SurfaceTheme.BorderInner.WithAlpha(12)
            }
                ' Placed 1 DIP above y and inset 2 DIP from each footer side, so it lies just over
                ' the divider without reaching the edges; at dpi 1.5 that is 1.5 px up and 3 px
                ' in.
                canvas.DrawLine(footerRect.Left + (2.0F * safeDpi),
                                y - (1.0F * safeDpi),
                                footerRect.Right - (2.0F * safeDpi),
                                y - (1.0F * safeDpi),
                                paint)
            End Using
        End Sub

        '----------------------------------------------------------------------
        ' DRAW FOOTER DIVIDER LINE
        ' SUMMARY: Draws the primary divider separating the browser list and the footer
        '----------------------------------------------------------------------
        Private Shared Sub DrawFooterDividerLine(ByVal canvas As SKCanvas,
                                                 ByVal ctx As DRAVOLIOThemeContext,
                                                 ByVal footerRect As SKRect,
                                                 ByVal y As Single,
                                                 ByVal dpi As Single)

            If canvas Is Nothing OrElse
               ctx Is Nothing OrElse
               footerRect.IsEmpty Then Return

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

            ' The outer border color at alpha 32 is more opaque than the glow's 12, with the same
            ' DPI-scaled stroke width.
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = System.Math.Max(1.0F, safeDpi),
                .Color = ctx.SurfaceTheme.BorderOuter.WithAlpha(32)
            }
                ' Spans the full snapped footer width at y, unlike the inset glow line.
                canvas.DrawLine(footerRect.Left,
                                y,
                                footerRect.Right,
                                y,
                                paint)
            End Using
        End Sub

        '----------------------------------------------------------------------
        ' DRAW SAVE FILE NAME LABEL
        ' SUMMARY: Draws the File name label above the save-mode file name input.
        '----------------------------------------------------------------------
        Friend Sub DrawSaveFileNameLabel(ByVal canvas As SKCanvas,
                                         ByVal ctx As DRAVOLIOThemeContext,
                                         ByVal layout As FilePickerLayoutInfo,
                                         ByVal isSaveMode As Boolean,
                                         ByVal dpi As Single)

            If Me._disposed OrElse
           canvas Is Nothing OrElse
           ctx Is Nothing Then Return

            ' The caption appears only in save mode and only when the layout reserved a rect for
            ' it. Build leaves FileNameLabelRect empty outside save mode and when the section does
            ' not fit.
            If Not isSaveMode OrElse
           layout.FileNameLabelRect.IsEmpty Then Return

            Dim safeDpi As Single = PixelSnap.SafeDpi(dpi)

            Dim labelRect As SKRect =
        PixelSnap.SnapRectHalf(layout.FileNameLabelRect)

            If labelRect.Width <= 1.0F OrElse
           labelRect.Height <= 1.0F Then Return

            ' The font size scales with DPI, so 11.5 DIP at dpi 1.5 gives 17.25 px.
            Me._labelPaint.TextSize = 11.5F * safeDpi
            Me._labelPaint.Color = ResolveLabelColor(ctx)

            ' SkiaSharp's DrawText takes a baseline y, so the caption's baseline sits 3 DIP above
            ' the rect bottom.
            Dim textY As Single =
        PixelSnap.SnapHalf(labelRect.Bottom - (3.0F * safeDpi))

            ' The caption text is fixed and starts at the rect's left edge.
            canvas.DrawText("File name",
                        labelRect.Left,
                        textY,
                        Me._labelPaint)
        End Sub

        '----------------------------------------------------------------------
        ' RESOLVE LABEL COLOR
        ' SUMMARY: Resolves the label color for the file name label.
        '----------------------------------------------------------------------
        Private Shared Function ResolveLabelColor(ByVal ctx As DRAVOLIOThemeContext) As SKColor

            ' Falls back to translucent white without a theme; all three branches use alpha 185 of
            ' 255.
            If ctx Is Nothing Then
                Return SKColors.White.WithAlpha(185)
            End If

            ' The input theme's normal text color wins when present; otherwise the text color
            ' theme's secondary text is used.
            If ctx.InputTheme IsNot Nothing Then
                Return ctx.InputTheme.Text.Normal.WithAlpha(185)
            End If

            Return ctx.TextColorTheme.SecondaryText.WithAlpha(185)
        End Function

        '----------------------------------------------------------------------
        ' DISPOSE
        ' SUMMARY: Releases unmanaged SkiaSharp resources owned by this renderer.
        '----------------------------------------------------------------------
        Public Sub Dispose() Implements IDisposable.Dispose

            If Me._disposed Then Return

            ' The flag is set before the paint is released, so a repeat call or a later draw sees
            ' the renderer as disposed even if releasing the paint fails.
            Me._disposed = True

            Try
                Me._labelPaint.Dispose()
            Catch ex As Exception
                ' A cleanup failure goes to the project's silencer instead of escaping Dispose.
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose), "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Navigation\FilePicker\Rendering\DRAVOLIOFilePickerContentRenderer.vb", 179)
            End Try

        End Sub

    End Class

End Namespace
