' Manages the layer's links to its environment and its teardown. This covers the redraw callback,
' nested update batching, the focus forwarder and runtime services pushed into every item tree,
' host attach and detach, admission validation, and disposal. Changes to these settings reach all
' current items at once, and Add applies the current settings to each new item.
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming

Namespace Controls
Partial Friend NotInheritable Class ControlsLayer


#Region "Update / DPI propagation"
    Friend Sub SetInvalidate(invalidate As Action)
        If _disposed Then Return
        _invalidate = invalidate
    End Sub

    Friend Sub BeginUpdateInternal()
        If _disposed Then Return
        ' Calls nest. Redraws requested while the depth is above zero are deferred and issued once
        ' when the outermost EndUpdateInternal brings it back to zero. Example: Begin, Begin, two
        ' requests, End, End produces a single invalidate on the second End.
        _updateDepth += 1
    End Sub

    Friend Sub EndUpdateInternal()
        ' Extra unbalanced calls at depth zero are ignored, so the depth never goes negative.
        If _disposed OrElse _updateDepth <= 0 Then Return
        _updateDepth -= 1
        If _updateDepth = 0 AndAlso _invalidateDeferred Then
            _invalidateDeferred = False
            RequestInvalidate()
        End If
    End Sub

    Friend Sub RequestVisualUpdateInternal()
        RequestInvalidate()
    End Sub

    Friend ReadOnly Property VisualInvalidationVersionInternal As Integer
        Get
            Return _visualInvalidationVersion
        End Get
    End Property

    Friend Sub SetFocusForwarder(forwarder As Action(Of DRAVOLIOControlBase))
        If _disposed Then Return
        _focusForwarder = forwarder
        For Each item In _items
            If item IsNot Nothing Then
                InstallFocusRequestTree(item)
            End If
        Next
    End Sub

    Friend Sub SetRuntimeServices(runtimeServices As DRAVOLIOControlRuntimeServices)
        ' The same reference returns early without rebinding any tree.
        If _disposed OrElse ReferenceEquals(_runtimeServices, runtimeServices) Then Return
        _runtimeServices = runtimeServices
        For Each item In _items
            If item IsNot Nothing Then
                BindRuntimeServicesTree(item, _runtimeServices)
            End If
        Next
    End Sub

    Friend Sub InvalidateLayoutSlotsInternal()
        If _disposed Then Return
        For Each item In GetSnapshot()
            InvalidateControlLayoutSlotTree(item)
        Next
    End Sub

    Private Shared Sub InvalidateControlLayoutSlotTree(control As DRAVOLIOControlBase)
        If control Is Nothing Then Return
        control.InvalidateLayoutSlotInternal()
        For Each child In control.GetChildrenSnapshotInternal()
            InvalidateControlLayoutSlotTree(child)
        Next
        ' Child layers are reached through their controls, so slot invalidation spreads into every
        ' nested layer.
        If control.HasChildLayerInternal() Then
            control.ChildLayerInternal.InvalidateLayoutSlotsInternal()
        End If
    End Sub

    Friend Sub SetHost(host As ThemeHost)
        If _disposed OrElse ReferenceEquals(_host, host) Then Return
        ' The context is read while the old host is still assigned, so capture is cancelled
        ' through the old host's context before the trees are detached from it.
        Dim ctx = TryGetContext()
        ClearTransientState(ctx)

        If _host IsNot Nothing Then
            For Each item In _items
                If item IsNot Nothing Then
                    DetachControlTree(item)
                End If
            Next
        End If

        _host = host

        ' Trees are attached only when the new host is not Nothing; assigning Nothing leaves every
        ' tree detached.
        If _host IsNot Nothing Then
            For Each item In _items
                If item IsNot Nothing Then
                    AttachControlTree(item)
                End If
            Next
        End If

        RequestInvalidate()
    End Sub

    Private Shared Sub ValidateControlTreeForAdmission(ctrl As DRAVOLIOControlBase)
        If ctrl Is Nothing Then Return
        ' Every node in the tree is checked recursively, parents before children. The first
        ' failure throws before Add mutates anything.
        If Not ctrl.HasArchitectureContract Then
            Throw New InvalidOperationException("Control failed construction-time architecture probe before admission: " & ctrl.GetType().FullName & If(String.IsNullOrWhiteSpace(ctrl.ArchitectureValidationMessage), String.Empty, " - " & ctrl.ArchitectureValidationMessage))
        End If
        Architecture.DRAVOLIOArchitectureRuntime.AdmitComponentOrThrow(ctrl)
        For Each child In ctrl.GetChildrenSnapshotInternal()
            If child IsNot Nothing Then
                ValidateControlTreeForAdmission(child)
            End If
        Next
    End Sub

    Private Sub AttachControlTree(ctrl As DRAVOLIOControlBase)
        DRAVOLIOControlsTreeLifecycleService.AttachControlTree(ctrl, _host, AddressOf RequestInvalidate, ResolveFocusForwarder(), _runtimeServices)
    End Sub

    Private Sub DetachControlTree(ctrl As DRAVOLIOControlBase)
        DRAVOLIOControlsTreeLifecycleService.DetachControlTree(ctrl)
    End Sub

    Private Sub InstallFocusRequestTree(ctrl As DRAVOLIOControlBase)
        DRAVOLIOControlsTreeLifecycleService.InstallFocusRequestTree(ctrl, ResolveFocusForwarder())
    End Sub

    Private Sub UninstallFocusRequestTree(ctrl As DRAVOLIOControlBase)
        DRAVOLIOControlsTreeLifecycleService.UninstallFocusRequestTree(ctrl)
    End Sub

    Private Sub BindRuntimeServicesTree(ctrl As DRAVOLIOControlBase, runtimeServices As DRAVOLIOControlRuntimeServices)
        DRAVOLIOControlsTreeLifecycleService.BindRuntimeServicesTree(ctrl, runtimeServices)
    End Sub

    Private Shared Sub DisposeOwnedControl(ctrl As DRAVOLIOControlBase, boundaryName As String)
        If ctrl Is Nothing Then Return
        Try
            ctrl.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, If(boundaryName, "ControlsLayer.OwnedControlDispose"))
        End Try
    End Sub

    Private Function ResolveFocusForwarder() As Action(Of DRAVOLIOControlBase)
        If _focusForwarder IsNot Nothing Then Return _focusForwarder
        ' Without a forwarder, focus requests from controls come straight back to this layer's
        ' FocusControl.
        Return AddressOf FocusControl
    End Function
#End Region

#Region "Disposable"

    Public Sub Dispose() Implements IDisposable.Dispose

        If _disposed Then Return
        ' Set first so that input, render and invalidation calls made during teardown return
        ' early.
        _disposed = True
        Dim ctx = TryGetContext()
        ' Copied before the list is cleared so the dispose loop below still reaches every item.
        Dim items = _items.ToArray()
        Dim detachFailures As New List(Of Exception)()
        ClearTransientState(ctx)

        For Each item In items
            If item Is Nothing Then Continue For
            UninstallFocusRequestTree(item)
            If _host IsNot Nothing Then
                Try
                    DetachControlTree(item)
                Catch ex As Exception
                    detachFailures.Add(ex)
                End Try
            End If
            BindRuntimeServicesTree(item, Nothing)
            If _ownerControl IsNot Nothing AndAlso ReferenceEquals(item.ParentControlInternal, _ownerControl) Then
                item.SetParentControlInternal(Nothing)
            End If
        Next

        ' Items are cleared before any control is disposed, so the layer no longer lists them when
        ' their Dispose runs.
        _items.Clear()
        MarkSnapshotDirty()

        ' The layer owns these controls, so disposal is fail-closed cleanup rather than blocked by
        ' detach-hook faults during layer teardown.
        For Each item In items
            DisposeOwnedControl(item, NameOf(ControlsLayer) & "." & NameOf(Dispose))
        Next
        ' Detach faults are reported through the silencer instead of being thrown, so Dispose
        ' always finishes dropping its references.
        If detachFailures.Count > 0 Then
            DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(New AggregateException("One or more controls failed detach hooks during ControlsLayer.Dispose after layer-owned cleanup continued.", detachFailures), "ControlsLayer.Dispose.Detach")
        End If

        _invalidate = Nothing
        _host = Nothing
        _focusForwarder = Nothing
        _runtimeServices = Nothing

    End Sub
#End Region
End Class
End Namespace
