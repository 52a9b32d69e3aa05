' Builds the Skia host's core services in a fixed order: a theme host, a controls layer bound to
' it, a WinForms-side controls runtime over the form and GL control, a host runtime holding the
' rebuild, invalidate and resize-begin callbacks, and a root input coordinator wired to the
' others. The input coordinator reads the resize pulse through a lambda, so it sees the host
' runtime's current value on each read instead of a copy taken here.
Imports System
Imports Privarex.UI.Components
Imports Privarex.UI.Controls
Imports SkiaSharp.Views.Desktop
Imports System.Windows.Forms

Namespace Host
    Friend NotInheritable Class DRAVOLIOSkiaHostCoreServiceBuilder
        Private Sub New()
        End Sub

        Friend Shared Function Build(owner As Form,
                                     sk As SKGLControl,
                                     rebuildAction As Action,
                                     requestInvalidate As Action,
                                     onResizeBegin As Action,
                                     autoHookPointerInput As Boolean) As DRAVOLIOSkiaHostServices
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If sk Is Nothing Then Throw New ArgumentNullException(NameOf(sk))
            If rebuildAction Is Nothing Then Throw New ArgumentNullException(NameOf(rebuildAction))
            ' onResizeBegin is not checked and may be Nothing; the other four references are
            ' required.
            If requestInvalidate Is Nothing Then Throw New ArgumentNullException(NameOf(requestInvalidate))

            Dim themeHost As New Theming.ThemeHost()
            Dim controlsLayer As New ControlsLayer(requestInvalidate)
            ' The controls layer shares the one theme host that every later service also receives,
            ' so all of them theme from the same source.
            controlsLayer.SetHost(themeHost)

            Dim controlsRuntime As New DRAVOLIOSkiaWinFormsControlsLayer(owner, sk, themeHost, controlsLayer)
            Dim hostRuntime As New DRAVOLIOSkiaHostRuntime(sk, rebuildAction, requestInvalidate, onResizeBegin)
            Dim inputCoordinator As New DRAVOLIOSkiaRootInputCoordinator(
                sk,
                themeHost,
                controlsRuntime,
                Function() hostRuntime.ResizePulse,
                requestInvalidate,
                autoHookPointerInput)

            Return New DRAVOLIOSkiaHostServices(themeHost, controlsLayer, controlsRuntime, hostRuntime, inputCoordinator)
        End Function
    End Class
End Namespace
