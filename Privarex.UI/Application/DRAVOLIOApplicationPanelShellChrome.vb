' Wraps DRAVOLIOPanelShellRenderer for the Application layer. Measure and Draw check their
' arguments, normalise the dpi, call the renderer and copy its result into a
' DRAVOLIOApplicationPanelShellChromeResult. Any Nothing argument, or a Nothing renderer result,
' gives DRAVOLIOApplicationPanelShellChromeResult.Empty instead of an exception. Draw takes its
' theme and dpi from a DRAVOLIOApplicationLayeredSceneContext.
Option Strict On
Option Explicit On

Imports System
Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Application
''' <summary>
''' Application-layer owner seam for panel-shell chrome rendering and geometry measurement.
''' This seam owns the lawful Application access path to chrome result data.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOApplicationPanelShellChrome
    Private Sub New()
        MyBase.New()
    End Sub

    Friend Shared Function Measure(
        ByVal dpi As Single,
        ByVal spec As DRAVOLIOPanelShellSpec
    ) As DRAVOLIOApplicationPanelShellChromeResult
        If spec Is Nothing Then
            Return DRAVOLIOApplicationPanelShellChromeResult.Empty
        End If

        Return FromCoreResult(DRAVOLIOPanelShellRenderer.Measure(NormalizeDpi(dpi), spec))
    End Function

    Friend Shared Function Draw(
        ByVal canvas As SKCanvas,
        ByVal context As DRAVOLIOApplicationLayeredSceneContext,
        ByVal spec As DRAVOLIOPanelShellSpec
    ) As DRAVOLIOApplicationPanelShellChromeResult
        ' Checked in the order canvas, context, spec; the first Nothing returns Empty and nothing
        ' is drawn.
        If canvas Is Nothing Then
            Return DRAVOLIOApplicationPanelShellChromeResult.Empty
        End If

        If context Is Nothing Then
            Return DRAVOLIOApplicationPanelShellChromeResult.Empty
        End If

        If spec Is Nothing Then
            Return DRAVOLIOApplicationPanelShellChromeResult.Empty
        End If

        Return FromCoreResult(
            DRAVOLIOPanelShellRenderer.Draw(
                canvas,
                context.ThemeContextCore,
                NormalizeDpi(context.Dpi),
                spec
            )
        )
    End Function

    ''' <summary>
    ''' Copies the rectangles, the radius and the header flag from the renderer result into the
    ''' Application result type.
    ''' </summary>
    Private Shared Function FromCoreResult(
        ByVal coreResult As DRAVOLIOPanelShellResult
    ) As DRAVOLIOApplicationPanelShellChromeResult
        If coreResult Is Nothing Then
            Return DRAVOLIOApplicationPanelShellChromeResult.Empty
        End If

        Return New DRAVOLIOApplicationPanelShellChromeResult(
            coreResult.BaseRectPx,
            coreResult.HeaderRectPx,
            coreResult.ContentRectPx,
            coreResult.HeaderCloseRectPx,
            coreResult.RadiusPx,
            coreResult.HasHeader
        )
    End Function

    Private Shared Function NormalizeDpi(
        ByVal value As Single
    ) As Single
        ' An invalid dpi becomes 1 and any other value is floored at 0.75: 0 or NaN gives 1, 0.5
        ' gives 0.75, and 1.5 stays 1.5.
        If value <= 0 OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 1.0F
        End If

        Return Math.Max(0.75F, value)
    End Function
End Class
End Namespace
