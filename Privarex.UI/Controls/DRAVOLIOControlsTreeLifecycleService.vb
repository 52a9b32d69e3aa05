' Attaches a control to a theme host and detaches it, and spreads a focus-request callback through
' a control subtree. Attaching binds runtime services first, then attaches the control, and then
' gives the nested child layer the invalidate callback, runtime services, host and focus
' forwarder. Detaching clears the child layer first and detaches the control last, reversing that
' order. Attach and detach failures are reported and rethrown, not swallowed. Installing and
' removing the focus callback recurse through children and set the forwarder on child layers.
Option Strict On
Option Explicit On

Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming

Namespace Controls

    Friend NotInheritable Class DRAVOLIOControlsTreeLifecycleService

        Private Sub New()
        End Sub

        Friend Shared Sub AttachControlTree(control As DRAVOLIOControlBase,
                                            host As ThemeHost,
                                            requestInvalidate As Action,
                                            focusForwarder As Action(Of DRAVOLIOControlBase),
                                            runtimeServices As DRAVOLIOControlRuntimeServices)
            ' A missing host makes the whole call a no-op, so runtime services are not bound
            ' either.
            If control Is Nothing OrElse host Is Nothing Then Return

            ' Services are in place before Attach runs.
            BindRuntimeServicesTree(control, runtimeServices)

            Try
                control.Attach(host, requestInvalidate)
            Catch ex As System.Exception
                DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "ControlsLayer.Tree.Attach", "AttachControlTree")
                ' After reporting, the exception propagates, and the child layer is left
                ' unconfigured.
                Throw
            End Try

            If control.HasChildLayerInternal() Then
                ' Child-layer setup runs only after Attach has succeeded.
                control.ChildLayerInternal.SetInvalidate(requestInvalidate)
                control.ChildLayerInternal.SetRuntimeServices(runtimeServices)
                control.ChildLayerInternal.SetHost(host)
                control.ChildLayerInternal.SetFocusForwarder(focusForwarder)
            End If
        End Sub

        Friend Shared Sub DetachControlTree(control As DRAVOLIOControlBase)
            If control Is Nothing Then Return

            ' The child layer is cleared before the control's own Detach, the reverse of the
            ' attach order.
            If control.HasChildLayerInternal() Then
                control.ChildLayerInternal.SetHost(Nothing)
                control.ChildLayerInternal.SetInvalidate(Nothing)
                control.ChildLayerInternal.SetRuntimeServices(Nothing)
                control.ChildLayerInternal.SetFocusForwarder(Nothing)
            End If

            Try
                control.Detach()
            Catch ex As System.Exception
                DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "ControlsLayer.Tree.Detach", "DetachControlTree")
                Throw
            End Try
        End Sub

        Friend Shared Sub BindRuntimeServicesTree(control As DRAVOLIOControlBase,
                                                  runtimeServices As DRAVOLIOControlRuntimeServices)
            If control Is Nothing Then Return

            ' Sets services on this control only; no children are visited.
            control.SetRuntimeServicesInternal(runtimeServices)
        End Sub

        Friend Shared Sub InstallFocusRequestTree(control As DRAVOLIOControlBase,
                                                  focusForwarder As Action(Of DRAVOLIOControlBase))
            If control Is Nothing Then Return

            control.SetFocusRequestCallbackInternal(focusForwarder)
            ' Depth-first over each child in the snapshot, then the child layer.
            For Each child In control.GetChildrenSnapshotInternal()
                InstallFocusRequestTree(child, focusForwarder)
            Next

            If control.HasChildLayerInternal() Then
                ' The nested layer gets the forwarder through its own setter; this code does not
                ' recurse into it.
                control.ChildLayerInternal.SetFocusForwarder(focusForwarder)
            End If
        End Sub

        Friend Shared Sub UninstallFocusRequestTree(control As DRAVOLIOControlBase)
            If control Is Nothing Then Return

            ' Mirrors InstallFocusRequestTree, clearing the same callbacks in the same order.
            control.SetFocusRequestCallbackInternal(Nothing)
            For Each child In control.GetChildrenSnapshotInternal()
                UninstallFocusRequestTree(child)
            Next

            If control.HasChildLayerInternal() Then
                control.ChildLayerInternal.SetFocusForwarder(Nothing)
            End If
        End Sub

    End Class

End Namespace
