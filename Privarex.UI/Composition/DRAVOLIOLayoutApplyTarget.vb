' Bundles what an apply needs from a host: the controls layer to modify, the viewport in logical
' units, an optional theme context and an optional invalidate callback. The constructor takes
' these directly, while FromRootHost reads them from a root host, converting its pixel viewport to
' logical units and binding the callback to the host's RequestInvalidate.
Imports SkiaSharp
Imports Privarex.UI.Host
Imports Privarex.UI.Theming

Namespace Composition
''' <summary>
''' Target of a layout apply: the controls layer, its logical viewport, theme context and invalidate callback.
''' </summary>
Friend NotInheritable Class DRAVOLIOLayoutApplyTarget

    Friend ReadOnly Property ControlsLayer As Privarex.UI.Controls.ControlsLayer
    Friend ReadOnly Property ViewportLogical As SKRect
    Friend ReadOnly Property ThemeContext As DRAVOLIOThemeContext
    Friend ReadOnly Property RequestInvalidate As Action

    Friend Sub New(ByVal controlsLayer As Privarex.UI.Controls.ControlsLayer,
                   ByVal viewportLogical As SKRect,
                   Optional ByVal themeContext As DRAVOLIOThemeContext = Nothing,
                   Optional ByVal requestInvalidate As Action = Nothing)

        ' Only the layer is required; theme context and callback may be Nothing, and the applier
        ' skips invalidation when the callback is missing.
        If controlsLayer Is Nothing Then
            Throw New ArgumentNullException("controlsLayer")
        End If

        Me.ControlsLayer = controlsLayer
        Me.ViewportLogical = viewportLogical
        Me.ThemeContext = themeContext
        Me.RequestInvalidate = requestInvalidate

    End Sub

    Friend Shared Function FromRootHost(ByVal rootHost As DRAVOLIOSkiaRootHost, Optional ByVal topInsetLogical As Single = 0.0F) As DRAVOLIOLayoutApplyTarget
        If rootHost Is Nothing Then
            Throw New ArgumentNullException("rootHost")
        End If

        ' The inset goes in as logical units and the viewport comes back in pixels, so it is
        ' converted to logical units before it is stored.
        Dim viewportPx As SKRect = rootHost.GetSurfaceViewportPx(topInsetLogical)
        Dim logicalViewport As SKRect = rootHost.PxToLogical(viewportPx)
        Dim context As DRAVOLIOThemeContext = rootHost.ThemeHostCore.TryGetContext()
        Return New DRAVOLIOLayoutApplyTarget(rootHost.ControlsLayerCore, logicalViewport, context, New Action(AddressOf rootHost.RequestInvalidate))
    End Function

End Class
End Namespace
