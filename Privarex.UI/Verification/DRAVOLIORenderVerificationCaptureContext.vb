Option Strict On
Option Explicit On

Imports Privarex.UI.Controls
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Verification

    ''' <summary>
    ''' What a capture scene draws with: the capture canvas, the theme context of the scenario, the
    ''' controls layer that is rendered after the scene is built, and the scenario itself.
    ''' Renderers added with AddAfterLayerRenderer run after the layer, in the order added.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORenderVerificationCaptureContext

        Private ReadOnly _afterLayerRenderers As New List(Of Action(Of DRAVOLIORenderVerificationCaptureContext))()

        Friend Sub New(canvas As SKCanvas, themeContext As DRAVOLIOThemeContext, layer As ControlsLayer, scenario As DRAVOLIORenderVerificationScenario)
            Me.Canvas = canvas
            Me.ThemeContext = themeContext
            Me.Layer = layer
            Me.Scenario = scenario
        End Sub

        Friend ReadOnly Property Canvas As SKCanvas
        Friend ReadOnly Property ThemeContext As DRAVOLIOThemeContext
        Friend ReadOnly Property Layer As ControlsLayer
        Friend ReadOnly Property Scenario As DRAVOLIORenderVerificationScenario

        Friend Sub AddAfterLayerRenderer(renderer As Action(Of DRAVOLIORenderVerificationCaptureContext))
            If renderer IsNot Nothing Then
                _afterLayerRenderers.Add(renderer)
            End If
        End Sub

        ''' <summary>
        ''' Runs the after-layer renderers in order. A renderer added while they run is run too.
        ''' </summary>
        Friend Sub RunAfterLayerRenderers()
            Dim index As Integer = 0
            While index < _afterLayerRenderers.Count
                _afterLayerRenderers(index)(Me)
                index += 1
            End While
        End Sub

    End Class

End Namespace
