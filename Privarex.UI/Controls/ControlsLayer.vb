' Holds an ordered list of direct controls and owns their lifecycle: admission with validation and
' rollback, removal that always completes, bulk clear, z-order changes, and a cached array
' snapshot used for rendering and queries. When constructed with an owner control, it acts as that
' control's child layer: it assigns the owner as parent of admitted controls and rejects controls
' parented elsewhere. Add, Remove and Clear each mark the snapshot dirty, request a redraw and
' raise NativeControlTopologyChanged; BringToFront does only the first two.
Imports System.Windows.Forms

Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls
Partial Friend NotInheritable Class ControlsLayer
    Implements IDisposable

    ''' <summary>
    ''' List order is z-order: the last item renders last, on top.
    ''' </summary>
    Private ReadOnly _items As New List(Of DRAVOLIOControlBase)

    Friend ReadOnly Property Count As Integer
        Get
            Return _items.Count
        End Get
    End Property

    Friend ReadOnly Property HasPointerCaptureInternal As Boolean
        Get
            Return _captured IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' GetSnapshot rebuilds the array lazily after any mutation marks it dirty.
    ''' </summary>
    Private _snapshotDirty As Boolean = True
    Private _snapshotCache() As DRAVOLIOControlBase = Array.Empty(Of DRAVOLIOControlBase)()

    Private _disposed As Boolean

    Private _invalidate As Action
    Private _host As ThemeHost
    Private _focusForwarder As Action(Of DRAVOLIOControlBase)
    Private _runtimeServices As DRAVOLIOControlRuntimeServices

    Private _hot As DRAVOLIOControlBase
    Private _captured As DRAVOLIOControlBase
    Private _focusedControl As DRAVOLIOControlBase
    ''' <summary>
    ''' Set only by the owner-control constructor. When present, this layer is a child layer and the
    ''' owner is the parent assigned to its direct items.
    ''' </summary>
    Private ReadOnly _ownerControl As DRAVOLIOControlBase

    Private _invalidatePending As Boolean
    Private _updateDepth As Integer
    Private _invalidateDeferred As Boolean
    Private _visualInvalidationVersion As Integer

    ''' <summary>
    ''' The last warning bucket traced, so each bucket is reported once until the count drops below
    ''' 512 or the layer is cleared.
    ''' </summary>
    Private _lastDirectScalabilityDiagnosticBucket As Integer

    Friend Event NativeControlTopologyChanged As EventHandler

    Friend Sub New()
    End Sub

    Friend Sub New(invalidate As Action)
        _invalidate = invalidate
    End Sub

    Friend Sub New(invalidate As Action, ownerControl As DRAVOLIOControlBase)
        _invalidate = invalidate
        _ownerControl = ownerControl
    End Sub

    Friend Sub Add(ctrl As DRAVOLIOControlBase)
        If _disposed Then Return
        If ctrl Is Nothing Then Throw New ArgumentNullException(NameOf(ctrl))
        ' Menu bars are rejected by type before any other check.
        If TypeOf ctrl Is Components.DRAVOLIOMenuBar Then
            Throw New InvalidOperationException("DRAVOLIOMenuBar is shell-owned application chrome and cannot be added to a ControlsLayer as page/content/nested control. Use window.Controls.AddMenuBar(...), which attaches the standard MainMenuBar below the TopBar.")
        End If
        ' A duplicate returns silently, with no revalidation or redraw.
        If _items.Contains(ctrl) Then Return
        ' Both checks run before any mutation, so a rejected control leaves the layer unchanged.
        ValidateDirectControlScalabilityAdmission(ctrl)
        ValidateControlTreeForAdmission(ctrl)

        Dim parentAssignedByLayer As Boolean = False
        ' In a child layer, a control already parented to something other than the owner is
        ' refused; one already parented to the owner is accepted as it is.
        If _ownerControl IsNot Nothing AndAlso ctrl.ParentControlInternal IsNot Nothing AndAlso Not ReferenceEquals(ctrl.ParentControlInternal, _ownerControl) Then
            Throw New InvalidOperationException("Child layer control already belongs to another parent.")
        End If
        Try
            If _ownerControl IsNot Nothing Then
                If ctrl.ParentControlInternal Is Nothing Then
                    ctrl.SetParentControlInternal(_ownerControl)
                    ' Recorded so that rollback clears only a parent that this call assigned.
                    parentAssignedByLayer = True
                End If
            End If

            InstallFocusRequestTree(ctrl)
            BindRuntimeServicesTree(ctrl, _runtimeServices)
            If _host IsNot Nothing Then AttachControlTree(ctrl)
            _items.Add(ctrl)
            MarkSnapshotDirty()
            ObserveDirectControlScalabilityBoundary()
        Catch
            ' Any failure in the steps above is undone before the exception is rethrown, and a
            ' failed Add raises no redraw or topology event.
            RollBackFailedAdmission(ctrl, parentAssignedByLayer)
            Throw
        End Try

        RequestInvalidate()
        NotifyNativeControlTopologyChanged()
    End Sub

    Friend Sub Remove(ctrl As DRAVOLIOControlBase)
        If _disposed OrElse ctrl Is Nothing OrElse Not _items.Contains(ctrl) Then Return
        Dim ctx = TryGetContext()
        Dim detachFailure As Exception = Nothing
        Try
            ' Transient references inside the removed subtree are cleared first, so none is left
            ' pointing at a detached control.
            If IsSelfOrDescendantOf(_captured, ctrl) Then CancelPointerCapture(ctx)
            If IsSelfOrDescendantOf(_hot, ctrl) Then SetHotControl(ctx, Nothing, False)
            If IsSelfOrDescendantOf(_focusedControl, ctrl) Then SetFocusedControl(Nothing)
            UninstallFocusRequestTree(ctrl)
            If _host IsNot Nothing Then
                Try
                    DetachControlTree(ctrl)
                Catch ex As Exception
                    detachFailure = ex
                End Try
            End If
        Finally
            ' These steps run even if clearing state or unhooking throws, so the control always
            ' leaves the list and loses a parent the layer gave it.
            BindRuntimeServicesTree(ctrl, Nothing)
            If _ownerControl IsNot Nothing AndAlso ReferenceEquals(ctrl.ParentControlInternal, _ownerControl) Then
                ctrl.SetParentControlInternal(Nothing)
            End If
            _items.Remove(ctrl)
            ' Below 512 items the recorded bucket resets, so climbing back up traces again.
            If _items.Count < 512 Then
                _lastDirectScalabilityDiagnosticBucket = 0
            End If
            MarkSnapshotDirty()
            RequestInvalidate()
            NotifyNativeControlTopologyChanged()
        End Try
        If detachFailure IsNot Nothing Then
            ' A detach fault surfaces only after the control is fully out of the layer, wrapped in
            ' a new exception.
            Throw New InvalidOperationException("Control was removed from the ControlsLayer after a lifecycle-breaking detach fault.", detachFailure)
        End If
    End Sub

    ''' <summary>
    ''' Removes one directly-owned control and disposes it after a fail-closed ControlsLayer removal.
    ''' Disposal remains layer-owned cleanup even when a lifecycle-breaking detach hook fault is surfaced after removal.
    ''' </summary>
    Friend Sub RemoveAndDispose(ctrl As DRAVOLIOControlBase)
        If _disposed OrElse ctrl Is Nothing Then Return
        Dim removeFailure As Exception = Nothing
        ' Remove runs only for contained controls, but the dispose below runs in every case,
        ' including for a control this layer never held.
        If _items.Contains(ctrl) Then
            Try
                Remove(ctrl)
            Catch ex As Exception
                removeFailure = ex
            End Try
        End If
        ' Disposal happens before any remove fault is rethrown.
        DisposeOwnedControl(ctrl, NameOf(ControlsLayer) & "." & NameOf(RemoveAndDispose))
        If removeFailure IsNot Nothing Then
            Throw New InvalidOperationException("Owned control was disposed after a lifecycle-breaking remove fault.", removeFailure)
        End If
    End Sub

    Friend Sub Clear()
        If _disposed Then Return
        Dim ctx = TryGetContext()
        Dim detachFailures As New List(Of Exception)()
        ClearTransientState(ctx)

        ' Iterates a copy of the list. Each item is unhooked independently, and detach faults are
        ' collected so every item is still processed.
        For Each item In _items.ToArray()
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

        _items.Clear()
        _lastDirectScalabilityDiagnosticBucket = 0
        MarkSnapshotDirty()

        RequestInvalidate()
        NotifyNativeControlTopologyChanged()
        ' Faults are thrown only after the list is empty, a redraw has been requested and
        ' observers have been notified.
        If detachFailures.Count > 0 Then
            Throw New AggregateException("One or more controls failed detach hooks during ControlsLayer.Clear after the layer was fail-closed cleared.", detachFailures)
        End If
    End Sub

    ''' <summary>
    ''' Clears the layer and disposes every previously layer-owned control, even if detach hooks fault during
    ''' the clear boundary. Removal remains fail-closed and disposal remains layer-owned cleanup.
    ''' </summary>
    Friend Sub ClearAndDispose()
        If _disposed Then Return
        ' Captured before Clear empties the list, so disposal covers every item even if Clear
        ' throws.
        Dim owned = _items.ToArray()
        Dim clearFailure As Exception = Nothing
        Try
            Clear()
        Catch ex As Exception
            clearFailure = ex
        End Try
        For Each item In owned
            DisposeOwnedControl(item, NameOf(ControlsLayer) & "." & NameOf(ClearAndDispose))
        Next
        If clearFailure IsNot Nothing Then
            Throw New InvalidOperationException("Owned controls were disposed after a lifecycle-breaking clear fault.", clearFailure)
        End If
    End Sub

    ''' <summary>
    ''' Reverses Add's steps. Detach is attempted even if attach never ran, and a detach fault is
    ''' logged rather than thrown so the original exception from Add is the one that propagates.
    ''' </summary>
    Private Sub RollBackFailedAdmission(ctrl As DRAVOLIOControlBase, parentAssignedByLayer As Boolean)
        If ctrl Is Nothing Then Return
        Try
            DetachControlTree(ctrl)
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "ControlsLayer.Add.RollbackDetach", NameOf(RollBackFailedAdmission))
        End Try
        BindRuntimeServicesTree(ctrl, Nothing)
        UninstallFocusRequestTree(ctrl)
        If parentAssignedByLayer AndAlso ReferenceEquals(ctrl.ParentControlInternal, _ownerControl) Then ctrl.SetParentControlInternal(Nothing)
        ' A no-op when the failure happened before the control was added to the list.
        _items.Remove(ctrl)
        MarkSnapshotDirty()
    End Sub

    Friend Sub BringToFront(ctrl As DRAVOLIOControlBase)
        If _disposed OrElse ctrl Is Nothing Then Return
        ' A nested control brings its owning item forward. Example: with items [A, B, C], a child
        ' of A gives [B, C, A].
        Dim owningRoot = GetOwningRoot(ctrl)
        If owningRoot Is Nothing Then Return
        Dim idx = _items.IndexOf(owningRoot)
        If idx < 0 Then Return
        ' An item that is already last causes no change and no redraw.
        If idx <> _items.Count - 1 Then
            _items.RemoveAt(idx)
            _items.Add(owningRoot)
            MarkSnapshotDirty()
            RequestInvalidate()
        End If
    End Sub

    Friend Function GetSnapshot() As DRAVOLIOControlBase()
        If _disposed Then Return Array.Empty(Of DRAVOLIOControlBase)()
        ' The cached array is shared with every caller until the next mutation, so callers must
        ' treat it as read-only.
        If _snapshotDirty OrElse _snapshotCache Is Nothing Then
            _snapshotCache = _items.ToArray()
            _snapshotDirty = False
        End If
        Return _snapshotCache
    End Function

    Friend Function MayContainWinFormsNativeControlHostsInternal() As Boolean
        If _disposed Then Return False
        For Each item In GetSnapshot()
            If item IsNot Nothing AndAlso item.MayContainWinFormsNativeControlHostsInternal() Then Return True
        Next
        Return False
    End Function

    Private Sub MarkSnapshotDirty()
        _snapshotDirty = True
        ' Swapping in a new empty array, rather than clearing in place, leaves arrays already
        ' handed out unchanged. The owner control is also told that its native-host containment
        ' may have changed.
        _snapshotCache = Array.Empty(Of DRAVOLIOControlBase)()
        _ownerControl?.MarkNativeHostContainmentDirtyInternal()
    End Sub

    Private Sub ValidateDirectControlScalabilityAdmission(ctrl As DRAVOLIOControlBase)
        If ctrl Is Nothing Then Return
        ' Checks the count the list would have after this add, so the block applies before the
        ' list grows.
        Dim projectedCount As Integer = _items.Count + 1
        If DRAVOLIOControlsLayerScalabilityPolicy.ShouldBlockBeforeRetainedDirectMutation(projectedCount) Then
            Dim detail = DRAVOLIOControlsLayerScalabilityPolicy.BuildMutationBlockedDetail(projectedCount)
            Throw New InvalidOperationException("ControlsLayer rejected a direct control admission before ControlsLayer mutation because the retained direct-control count reached Privarex UI large repeated-content scale. " & detail)
        End If
    End Sub

    Private Sub ObserveDirectControlScalabilityBoundary()
        Dim currentCount As Integer = _items.Count
        If Not DRAVOLIOControlsLayerScalabilityPolicy.ShouldWarnRetainedDirectControls(currentCount) Then
            Return
        End If

        Dim warningBucket As Integer
        If DRAVOLIOControlsLayerScalabilityPolicy.IsUnsupportedBulkDirectControlsCount(currentCount) Then
            warningBucket = 100000
        ElseIf DRAVOLIOControlsLayerScalabilityPolicy.IsLargeRepeatedContentScale(currentCount) Then
            warningBucket = 10000
        Else
            warningBucket = 512
        End If

        ' Traces only when the bucket changes. Example: successive adds that keep the count in the
        ' 512 bucket produce a single trace line.
        If warningBucket = _lastDirectScalabilityDiagnosticBucket Then
            Return
        End If

        _lastDirectScalabilityDiagnosticBucket = warningBucket
        Trace.WriteLine(DRAVOLIOControlsLayerScalabilityPolicy.BuildDiagnosticDetail(currentCount))
    End Sub

    Private Sub NotifyNativeControlTopologyChanged()
        If _disposed Then Return
        Try
            ' Handler exceptions are swallowed so that a failing subscriber cannot break Add,
            ' Remove or Clear after the list has already changed.
            RaiseEvent NativeControlTopologyChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            Diagnostics.DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, "ControlsLayer.NativeControlTopologyChanged", NameOf(NotifyNativeControlTopologyChanged))
        End Try
    End Sub

End Class
End Namespace
