Imports Privarex.UI.Rendering

Namespace Application

    ''' <summary>
    ''' Look of the startup shell chrome drawn around a layered startup window: header texts and
    ''' icon, panel shell strengths and padding (dip), finishing strokes, the margin around the shell
    ''' (logical units) and whether the header drags the window.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationStartupShellOptions

        ''' <summary>
        ''' The texts start empty rather than Nothing, so readers don't need a null check.
        ''' </summary>
        Friend Property Title As String = String.Empty
        Friend Property Subtitle As String = String.Empty
        Friend Property IconKind As Icons.DRAVOLIOIconKind = Icons.DRAVOLIOIconKind.Info
        Friend Property ShowIcon As Boolean = True
        Friend Property ShowCloseButton As Boolean = True
        Friend Property HeaderSize As DRAVOLIOPanelShellHeaderSize = DRAVOLIOPanelShellHeaderSize.Compact
        Friend Property Density As DRAVOLIOPanelShellDensity = DRAVOLIOPanelShellDensity.Normal
        Friend Property BorderStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.Level5
        Friend Property SurfaceStrength As DRAVOLIOPanelShellStrength = DRAVOLIOPanelShellStrength.Level5
        Friend Property SurfaceVisualStyleKey As String = "platform.dialog-frame"
        Friend Property SurfaceMaterialKey As String = "auto"
        ''' <summary>
        ''' Padding is in dip, 14 on each side by default. The shell margin below is in logical
        ''' units instead.
        ''' </summary>
        Friend Property PaddingLeftDip As Single = 14.0F
        Friend Property PaddingTopDip As Single = 14.0F
        Friend Property PaddingRightDip As Single = 14.0F
        Friend Property PaddingBottomDip As Single = 14.0F
        Friend Property DrawSeparator As Boolean = True
        Friend Property DrawGloss As Boolean = True
        Friend Property DrawCrown As Boolean = True
        Friend Property DrawSeam As Boolean = True
        Friend Property DrawInnerRim As Boolean = True
        Friend Property AllowHeaderDrag As Boolean = True
        ''' <summary>
        ''' When set, the canvas is cleared before the chrome is drawn, rather than drawn over
        ''' earlier content.
        ''' </summary>
        Friend Property ClearCanvasBeforeDraw As Boolean = True
        Friend Property ShellMarginLogical As Single = 12.0F

        ''' <summary>
        ''' A missing argument gives the title "DRAVOLIO", but an explicit Nothing gives an empty
        ''' title. Every other property keeps its default.
        ''' </summary>
        Friend Shared Function StartupDialog(Optional title As String = "DRAVOLIO") As DRAVOLIOApplicationStartupShellOptions
            Return New DRAVOLIOApplicationStartupShellOptions() With {.Title = If(title, String.Empty)}
        End Function

        ''' <summary>
        ''' The copy is a shallow field-by-field copy, so later assigning a property on either
        ''' object leaves the other unchanged.
        ''' </summary>
        Friend Function Clone() As DRAVOLIOApplicationStartupShellOptions
            Return DirectCast(MemberwiseClone(), DRAVOLIOApplicationStartupShellOptions)
        End Function

    End Class

End Namespace
