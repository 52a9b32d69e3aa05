' Draws and measures the centered panel frame of a ready-state form on a SkiaSharp canvas.
' DrawShell clears the canvas and sizes a centered panel with GetPanelRect. It then builds a fixed
' spec in DrawPanelShell, hands it to DRAVOLIOPanelShellRenderer and reports the panel and content
' rectangles. MeasureShell computes the same panel rectangle without a canvas, but takes its
' content rectangle from fixed insets instead of the renderer. For unusable input both return
' EmptyResult, so callers can test the rectangles with IsEmpty.
Option Explicit On
Option Strict On

Imports SkiaSharp
Imports Privarex.UI.General
Imports Privarex.UI.Icons
Imports Privarex.UI.Theming

Namespace Rendering

Friend NotInheritable Class DRAVOLIOReadyFormRenderer

    Private Sub New()
    End Sub

    Friend Shared Function DrawShell(ByVal canvas As SKCanvas,
                                     ByVal width As Integer,
                                     ByVal height As Integer,
                                     ByVal ctx As DRAVOLIOThemeContext,
                                     Optional ByVal shellTitle As String = "DRAVOLIO",
                                     Optional ByVal dpi As Single = 1.0F) As DRAVOLIOReadyFormShellResult

        ' Each guard returns before anything is drawn, so a null canvas, context or theme, or a
        ' zero or negative size, leaves the canvas untouched.
        If canvas Is Nothing Then
            Return EmptyResult()
        End If

        If ctx Is Nothing OrElse ctx.Theme Is Nothing Then
            Return EmptyResult()
        End If

        If width <= 0 OrElse height <= 0 Then
            Return EmptyResult()
        End If

        dpi = PixelSnap.SafeDpi(dpi)

        ' The whole canvas, not just the panel area, is cleared to transparent, so anything drawn
        ' on it before this call is lost.
        canvas.Clear(SKColors.Transparent)

        Dim panelRect As SKRect = GetPanelRect(width, height, dpi)
        Dim shellResult As DRAVOLIOPanelShellResult = DrawPanelShell(canvas, ctx, panelRect, shellTitle, dpi)
        ' If the renderer reports no content area, the full panel rectangle stands in, so callers
        ' still get a usable layout area.
        Dim contentRect As SKRect = If(shellResult.ContentRectPx.IsEmpty, panelRect, shellResult.ContentRectPx)

        Return New DRAVOLIOReadyFormShellResult() With {
            .PanelRect = panelRect,
            .ContentRect = contentRect
        }

    End Function

    ''' <summary>
    ''' The panel rectangle matches DrawShell for equal size and dpi. The content insets (34 dip at
    ''' the sides, 72 at the top, 24 at the bottom) are fixed numbers, so if the header or spec in
    ''' DrawPanelShell changes, they must be adjusted to keep measure and draw in agreement.
    ''' </summary>
    Friend Shared Function MeasureShell(ByVal width As Integer,
                                        ByVal height As Integer,
                                        Optional ByVal dpi As Single = 1.0F) As DRAVOLIOReadyFormShellResult

        If width <= 0 OrElse height <= 0 Then
            Return EmptyResult()
        End If

        dpi = PixelSnap.SafeDpi(dpi)

        Dim panelRect As SKRect = GetPanelRect(width, height, dpi)
        Dim contentRect As New SKRect(
            panelRect.Left + 34.0F * dpi,
            panelRect.Top + 72.0F * dpi,
            panelRect.Right - 34.0F * dpi,
            panelRect.Bottom - 24.0F * dpi)

        Return New DRAVOLIOReadyFormShellResult() With {
            .PanelRect = panelRect,
            .ContentRect = contentRect
        }

    End Function

    Private Shared Function DrawPanelShell(ByVal canvas As SKCanvas,
                                           ByVal ctx As DRAVOLIOThemeContext,
                                           ByVal panelRect As SKRect,
                                           ByVal shellTitle As String,
                                           ByVal dpi As Single) As DRAVOLIOPanelShellResult

        ' A blank title falls back to "DRAVOLIO". The header has no icon and no close button, and all
        ' five draw flags are on.
        Dim header As DRAVOLIOPanelShellHeaderSpec = DRAVOLIOPanelShellHeaderSpec.Create(
            If(String.IsNullOrWhiteSpace(shellTitle), "DRAVOLIO", shellTitle.Trim()),
            String.Empty,
            DRAVOLIOIconKind.Info,
            False,
            False,
            DRAVOLIOPanelShellHeaderSize.Normal,
            DRAVOLIOPanelShellDensity.Normal).Copy(
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                Nothing,
                False,
                Nothing,
                Nothing,
                Nothing,
                True,
                True,
                True,
                True,
                True)

        ' Density, both strengths and the visual style key are fixed here. No padding or material
        ' key is set, so this shell takes whatever Create and Build supply for those.
        Dim spec As DRAVOLIOPanelShellSpec = DRAVOLIOPanelShellSpec.Create(panelRect) _
            .WithDensity(DRAVOLIOPanelShellDensity.Normal) _
            .WithHeader(header) _
            .WithSurfaceStrength(DRAVOLIOPanelShellStrength.Level5) _
            .WithBorderStrength(DRAVOLIOPanelShellStrength.Level5) _
            .WithSurfaceVisualStyleKey("platform.dialog-frame") _
            .Build()

        Return DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, dpi, spec)

    End Function

    ''' <summary>
    ''' At dpi 1 on 800×600 the width is min(752, 520) = 520 and the height is min(552, 280) = 280,
    ''' giving a 520×280 panel at (140, 160). On 300×150 the width 252 is raised to 320, then capped
    ''' to 276, and the height 102 is raised to 180, then capped to 126, so the panel sits at (12,
    ''' 12). The last caps override the minimums and keep 12·dpi of margin on each side.
    ''' </summary>
    Private Shared Function GetPanelRect(ByVal width As Integer,
                                         ByVal height As Integer,
                                         ByVal dpi As Single) As SKRect

        Dim cw As Single = Math.Max(1.0F, width)
        Dim ch As Single = Math.Max(1.0F, height)

        Dim panelWidth As Single = Math.Min(cw - 48.0F * dpi, 520.0F * dpi)
        Dim panelHeight As Single = Math.Min(ch - 48.0F * dpi, 280.0F * dpi)

        panelWidth = Math.Max(320.0F * dpi, panelWidth)
        panelHeight = Math.Max(180.0F * dpi, panelHeight)

        panelWidth = Math.Min(panelWidth, cw - 24.0F * dpi)
        panelHeight = Math.Min(panelHeight, ch - 24.0F * dpi)

        Dim left As Single = (cw - panelWidth) * 0.5F
        Dim top As Single = (ch - panelHeight) * 0.5F

        Return New SKRect(left, top, left + panelWidth, top + panelHeight)

    End Function

    ''' <summary>
    ''' Both rectangles are SKRect.Empty; every early return in this class goes through here.
    ''' </summary>
    Private Shared Function EmptyResult() As DRAVOLIOReadyFormShellResult
        Return New DRAVOLIOReadyFormShellResult() With {
            .PanelRect = SKRect.Empty,
            .ContentRect = SKRect.Empty
        }
    End Function

End Class

End Namespace
