' Groups the six theme parts a media view is drawn with (shell, toolbar, stage and footer regions,
' control colors and text) into one object whose properties are fixed at construction; the chip
' painter reads its fill, selected fill and border colors from Control.
Imports Privarex.UI.Theming

Namespace Components

    Friend NotInheritable Class DRAVOLIOMediaVisualStyle

        Friend Sub New(shell As DRAVOLIOMediaRegionTheme, toolbar As DRAVOLIOMediaRegionTheme, stage As DRAVOLIOMediaRegionTheme, footer As DRAVOLIOMediaRegionTheme, control As DRAVOLIOMediaControlTheme, text As DRAVOLIOMediaTextTheme)
            Me.Shell = shell
            Me.Toolbar = toolbar
            Me.Stage = stage
            Me.Footer = footer
            Me.Control = control
            Me.Text = text
        End Sub

        Friend ReadOnly Property Shell As DRAVOLIOMediaRegionTheme
        Friend ReadOnly Property Toolbar As DRAVOLIOMediaRegionTheme
        Friend ReadOnly Property Stage As DRAVOLIOMediaRegionTheme
        Friend ReadOnly Property Footer As DRAVOLIOMediaRegionTheme
        Friend ReadOnly Property Control As DRAVOLIOMediaControlTheme
        Friend ReadOnly Property Text As DRAVOLIOMediaTextTheme

    End Class

End Namespace
