Option Compare Text
Option Strict On
Option Explicit On

Imports System
Imports SkiaSharp
Imports Privarex.UI.FloatRuntime

Namespace Components
    Friend Enum DRAVOLIOTopBarWindowCommand

        Minimize
        ToggleMaximizeRestore
        CloseWindow
    End Enum

    Friend NotInheritable Class DRAVOLIOTopBarChromePolicy
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Maps a command id to a standard window command, or returns Nothing so the caller can
        ''' treat the id as an ordinary menu command. A null id counts as empty. Because of Option
        ''' Compare Text, ids match regardless of case and surrounding spaces.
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

        ''' <summary>
        ''' First derives the initial float rectangle from the bar, then the input bounds from that
        ''' rectangle, both at the given dpi.
        ''' </summary>
        Friend Shared Function BuildSafeFloatInputBounds(
        barRectPx As SKRect,
        dpi As Single) As SKRect

            Dim initialRectPx = DRAVOLIOTopBarFloatGeometry.BuildInitialFloatRectPx(
            barRectPx,
            dpi
        )

            Return DRAVOLIOTopBarFloatGeometry.BuildInputBoundsRectPx(
            initialRectPx,
            dpi
        )
        End Function
    End Class
End Namespace
