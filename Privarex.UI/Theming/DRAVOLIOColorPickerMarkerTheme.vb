' Carries four stroke colors for the selection markers: one black and one white stroke for the SV
' marker, and the same pair for the hue marker. The constructor stores the arguments as given,
' with no validation or derived values, and the read-only properties cannot change later.
Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' Selected value-marker colors for gradient and hue rail controls.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOColorPickerMarkerTheme

        Friend Sub New(svBlackStroke As SKColor,
                       svWhiteStroke As SKColor,
                       hueBlackStroke As SKColor,
                       hueWhiteStroke As SKColor)

            Me.SVBlackStroke = svBlackStroke
            Me.SVWhiteStroke = svWhiteStroke
            Me.HueBlackStroke = hueBlackStroke
            Me.HueWhiteStroke = hueWhiteStroke

        End Sub

        Friend ReadOnly Property SVBlackStroke As SKColor
        Friend ReadOnly Property SVWhiteStroke As SKColor
        Friend ReadOnly Property HueBlackStroke As SKColor
        Friend ReadOnly Property HueWhiteStroke As SKColor

    End Class
End Namespace
