' Static helpers for the top bar. They map a trimmed command id to a standard window command, work
' out the float input bounds from the bar rectangle in two geometry steps, and normalize the
' title, the material key and the dpi. With Option Compare Text, the string cases in Select Case
' ignore letter case.
Option Compare Text
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime

Namespace Components
    Friend NotInheritable Class DRAVOLIOTopBarChromePolicy
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Returns Nothing for a null, blank or unknown id. Surrounding spaces are trimmed and
        ''' letter case is ignored, so a known id written in other case or padded with spaces still
        ''' resolves.
        ''' </summary>
        Friend Shared Function ResolveStandardWindowCommand(commandId As String) As DRAVOLIOTopBarWindowCommand?

            Select Case If(commandId, String.Empty).Trim()
                Case DRAVOLIOTopBar.WindowCommandIds.Minimize
                    Return DRAVOLIOTopBarWindowCommand.Minimize
                Case DRAVOLIOTopBar.WindowCommandIds.ToggleMaximizeRestore
                    Return DRAVOLIOTopBarWindowCommand.ToggleMaximizeRestore
                Case DRAVOLIOTopBar.WindowCommandIds.CloseWindow
                    Return DRAVOLIOTopBarWindowCommand.CloseWindow
                Case Else
                    Return Nothing
            End Select
        End Function

        Friend Shared Function BuildSafeFloatInputBounds(
        barRectPx As SKRect,
        dpi As Single) As SKRect

            ' The initial float rectangle comes first because the input bounds are derived from
            ' it. Both steps use the same dpi, so the bounds stay on the bar's pixel scale.
            Dim initialRectPx = DRAVOLIOTopBarFloatGeometry.BuildInitialFloatRectPx(
            barRectPx,
            dpi
        )

            Return DRAVOLIOTopBarFloatGeometry.BuildInputBoundsRectPx(
            initialRectPx,
            dpi
        )
        End Function

        ''' <summary>
        ''' A null title counts as empty; surrounding spaces are dropped.
        ''' </summary>
        Friend Shared Function NormalizeTitle(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Stores material keys by the shared rule: blanks become "" (the current default).
        ''' </summary>
        Friend Shared Function NormalizeSurfaceMaterial(value As String) As String
            Return Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
        End Function

        ''' <summary>
        ''' Any dpi below 1, NaN or infinity becomes 1.
        ''' </summary>
        Friend Shared Function NormalizeDpi(dpi As Single) As Single
            Return General.PixelSnap.SafeDpi(dpi)
        End Function
    End Class
End Namespace
