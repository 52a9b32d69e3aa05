' Builds context menu coordinators tied to a Skia root host. Create and ForRootHost both forward
' unchanged to CreateCore, which rejects a null host and hands the coordinator the host's input
' and float runtime cores along with lookups for the theme context and surface viewport.
Imports Privarex.UI.Components.ContextMenu
Imports Privarex.UI.Host
Imports Privarex.UI.Theming

Namespace Controls
    Friend NotInheritable Class DRAVOLIOContextMenuService

        ''' <summary>
        ''' The private constructor blocks instances, so only the shared factory functions are used.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function Create(
            rootHost As DRAVOLIOSkiaRootHost,
            Optional invalidate As Action = Nothing,
            Optional ownerKey As String = Nothing) As DRAVOLIOContextMenuCoordinator

            Return CreateCore(rootHost, invalidate, ownerKey)
        End Function

        Friend Shared Function ForRootHost(
            rootHost As DRAVOLIOSkiaRootHost,
            Optional invalidate As Action = Nothing,
            Optional ownerKey As String = Nothing) As DRAVOLIOContextMenuCoordinator

            Return CreateCore(rootHost, invalidate, ownerKey)
        End Function

        Friend Shared Function CreateCore(
            rootHost As DRAVOLIOSkiaRootHost,
            Optional invalidate As Action = Nothing,
            Optional ownerKey As String = Nothing) As DRAVOLIOContextMenuCoordinator

            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            ' The theme context and viewport are passed as lambdas, so they are read from the host
            ' whenever the coordinator invokes them, not fixed at creation.
            Return New DRAVOLIOContextMenuCoordinator(
                rootHost.InputCore,
                rootHost.FloatRuntimeCore,
                Function() rootHost.ThemeHostCore.TryGetContext(),
                Function() rootHost.GetSurfaceViewportPx(0.0F),
                invalidate,
                ownerKey)
        End Function
    End Class
End Namespace
