' Holds the construction-time architecture contract, the size intent, the parent/child tree and
' the attach/detach lifecycle of the abstract base control. The constructor probes the runtime
' once and stores the result in read-only fields. Children registered through RegisterChild
' inherit this control's focus-request callback and runtime services, and they are attached
' whenever this control is attached. Attach binds the shared host and invalidate callback down
' through the children and the lazily created ControlsLayer. Attach and DetachCore both roll back
' or finish clearing state when a hook throws. RenderInternal is the gate that culls hidden,
' degenerate or clipped-out controls before calling the subclass's Render.
Imports System.ComponentModel
Imports Privarex.UI.Architecture
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Host
Imports Privarex.UI.Layout
Imports Privarex.UI.Performance
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Partial Public MustInherit Class DRAVOLIOControlBase
        Implements IDisposable
        Implements IMASArchitecturalComponent

        ''' <summary>
        ''' Set only in the constructor: the resolved contract on success, Nothing when the probe
        ''' failed.
        ''' </summary>
        Private ReadOnly _architectureContract As DRAVOLIOResolvedComponentContract
        ''' <summary>
        ''' Decided once in the constructor. It is ContractResolved on success, otherwise
        ''' MissingRegistration or InvalidContract as chosen by ClassifyConstructionProbeFailure.
        ''' </summary>
        Private ReadOnly _architectureValidationState As DRAVOLIOControlArchitectureValidationState
        ''' <summary>
        ''' Nothing when the contract resolved; otherwise the runtime's message or the fixed
        ''' fallback text.
        ''' </summary>
        Private ReadOnly _architectureValidationMessage As String

        Friend ReadOnly Property ArchitectureContract As DRAVOLIOResolvedComponentContract
            Get
                Return _architectureContract
            End Get
        End Property

        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public ReadOnly Property HasArchitectureContract As Boolean
            Get
                ' True only for ContractResolved. Both failure states report False, even when
                ' fail-fast is off and construction went on.
                Return _architectureValidationState = DRAVOLIOControlArchitectureValidationState.ContractResolved
            End Get
        End Property

        Friend ReadOnly Property ArchitectureValidationState As DRAVOLIOControlArchitectureValidationState
            Get
                Return _architectureValidationState
            End Get
        End Property

        <Browsable(False)>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public ReadOnly Property ArchitectureValidationMessage As String
            Get
                Return _architectureValidationMessage
            End Get
        End Property

        ''' <summary>
        ''' The probe uses Me.GetType(), so it checks the concrete subclass being built, not this
        ''' abstract base.
        ''' </summary>
        Protected Sub New()
            ' Name starts as an empty string rather than Nothing.
            Name = ""

            Dim resolvedContract As DRAVOLIOResolvedComponentContract = Nothing
            Dim validationMessage As String = Nothing

            If DRAVOLIOArchitectureRuntime.TryResolveContractForConstruction(Me.GetType(), resolvedContract, validationMessage) Then
                _architectureContract = resolvedContract
                _architectureValidationState = DRAVOLIOControlArchitectureValidationState.ContractResolved
                _architectureValidationMessage = Nothing
            Else
                _architectureContract = Nothing
                ' The runtime may fail without a message, so a fixed text is used. Classification
                ' then sees a non-null string.
                _architectureValidationMessage = If(validationMessage, "Architecture construction probe failed.")
                _architectureValidationState = ClassifyConstructionProbeFailure(_architectureValidationMessage)

                ' With fail-fast on, the constructor throws and no instance reaches the caller.
                ' Otherwise the failure is only reported as a diagnostic, and the control is built
                ' without a contract.
                If DRAVOLIOArchitectureRuntime.FailFastOnConstructionProbeFailure Then
                    Throw New InvalidOperationException(_architectureValidationMessage)
                End If

                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(New InvalidOperationException(_architectureValidationMessage), "DRAVOLIOControlBase.ConstructionProbe")
            End If
        End Sub

        ''' <summary>
        ''' Classification is a case-insensitive substring test. For example, "Type X is NOT
        ''' REGISTERED" gives MissingRegistration. Any other text, and Nothing, gives
        ''' InvalidContract.
        ''' </summary>
        Private Shared Function ClassifyConstructionProbeFailure(message As String) As DRAVOLIOControlArchitectureValidationState
            If message IsNot Nothing AndAlso
               message.IndexOf("not registered", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return DRAVOLIOControlArchitectureValidationState.MissingRegistration
            End If

            Return DRAVOLIOControlArchitectureValidationState.InvalidContract
        End Function

        Public Event TextChanged As EventHandler

        ''' <summary>
        ''' Each Raise*Safe wrapper invokes the event inside Try. A throwing handler stops the later
        ''' handlers of that event, but it does not abort the state change that raised it; the
        ''' exception goes to the silencer as diagnostic-only.
        ''' </summary>
        Private Sub RaiseTextChangedSafe()
            Try
                RaiseEvent TextChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.TextChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event GotFocus As EventHandler

        Private Sub RaiseGotFocusSafe()
            Try
                RaiseEvent GotFocus(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.GotFocus", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event LostFocus As EventHandler

        Private Sub RaiseLostFocusSafe()
            Try
                RaiseEvent LostFocus(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.LostFocus", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event EnabledChanged As EventHandler

        Private Sub RaiseEnabledChangedSafe()
            Try
                RaiseEvent EnabledChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.EnabledChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event VisibleChanged As EventHandler

        Private Sub RaiseVisibleChangedSafe()
            Try
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.VisibleChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        Public Event BoundsChanged As EventHandler

        Private Sub RaiseBoundsChangedSafe()
            Try
                RaiseEvent BoundsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOControlBase.BoundsChanged", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try
        End Sub

        ' Layout-facing size intent. General component-base implementation lives here.
        Private _sizeIntent As DRAVOLIOSize = DRAVOLIOSize.Default

        ''' <summary>
        ''' Semantic layout intent consumed by DRAVOLIO layout contracts.
        ''' Units stay inside DRAVOLIOSize; callers choose intent, not pixel-ish numbers.
        ''' </summary>
        Public ReadOnly Property SizeIntent As DRAVOLIOSize
            Get
                ' The value is normalized on every read, so callers never see an unnormalized
                ' stored value, including the initial Default.
                Return DRAVOLIOSize.Normalize(_sizeIntent)
            End Get
        End Property

        ''' <summary>
        ''' Returns Me for fluent chaining, and is a no-op after dispose. The equality test is by
        ''' reference, so an equal but distinct normalized instance still counts as a change. The
        ''' order matters: the field is stored before the hook runs, and the layout slot is
        ''' invalidated before the refresh request so the next slot is rebuilt with the new intent.
        ''' </summary>
        Public Function SetSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOControlBase
            If _disposed Then Return Me

            Dim normalized As DRAVOLIOSize = DRAVOLIOSize.Normalize(sizeIntent)
            If ReferenceEquals(_sizeIntent, normalized) Then
                Return Me
            End If

            Dim previous As DRAVOLIOSize = _sizeIntent
            _sizeIntent = normalized
            OnSizeIntentChanged(previous, normalized)
            InvalidateLayoutSlotInternal()
            RequestSizeLayoutRefreshInternal("DRAVOLIOControlBase.SetSize")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Alias of SetSize. The With* helpers below pass fixed DRAVOLIOSize presets through the
        ''' same path.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOControlBase
            Return SetSize(sizeIntent)
        End Function

        Public Function WithDefaultSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.Default)
        End Function

        Public Function WithCompactSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.Compact)
        End Function

        Public Function WithLargeSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.Large)
        End Function

        Public Function WithFillWidthSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.FillWidth)
        End Function

        Public Function WithHugContentSize() As DRAVOLIOControlBase
            Return SetSize(DRAVOLIOSize.HugContent)
        End Function

        ''' <summary>
        ''' Called after _sizeIntent already holds nextIntent, and before the layout slot is
        ''' invalidated and a refresh is requested.
        ''' </summary>
        Friend Overridable Sub OnSizeIntentChanged(previousIntent As DRAVOLIOSize, nextIntent As DRAVOLIOSize)
            ' Concrete controls may refresh private cache/state without adding core properties.
        End Sub

        Public Property Name As String

        ' Control metadata only; layout remains external via BoundsLogical
        Private ReadOnly _children As New List(Of DRAVOLIOControlBase)()
        ''' <summary>
        ''' Marks _childrenSnapshotCache as stale. MarkChildrenSnapshotDirtyInternal sets it, and
        ''' GetChildrenSnapshotInternal clears it after rebuilding.
        ''' </summary>
        Private _childrenSnapshotDirty As Boolean = True
        Private _childrenSnapshotCache() As DRAVOLIOControlBase = Array.Empty(Of DRAVOLIOControlBase)()
        ''' <summary>
        ''' Dirty flag and cached result for MayContainWinFormsNativeControlHostsInternal. Changes
        ''' below this control bubble the dirty flag up the parent chain.
        ''' </summary>
        Private _nativeHostContainmentDirty As Boolean = True
        Private _mayContainNativeControlHost As Boolean

        ' These private hosting members exist only to satisfy the shared DRAVOLIOControlBase partial contract.
        ' Backend-specific attachments such as Form, Panel, Graphics, OpenGL, Image, or other native
        ' runtime objects must be wired by the concrete backend/control layer, not by DRAVOLIOControlBase.
        Private _host As ThemeHost
        ''' <summary>
        ''' The invalidate callback given to Attach. It is Nothing while detached, which makes
        ''' InvalidateVisual a no-op.
        ''' </summary>
        Private _invalidate As Action
        ''' <summary>
        ''' Focus-request callback that SetFocusRequestCallbackInternal pushes down to every
        ''' registered child and to the child layer.
        ''' </summary>
        Private _requestFocus As Action(Of DRAVOLIOControlBase)
        Private _disposed As Boolean
        ''' <summary>
        ''' True between a successful Attach and the end of DetachCore or of an attach rollback.
        ''' </summary>
        Private _isAttached As Boolean
        ''' <summary>
        ''' The single parent link. RegisterChild uses it to refuse a child that already belongs to
        ''' another control.
        ''' </summary>
        Private _parentControl As DRAVOLIOControlBase

        Friend ReadOnly Property Host As ThemeHost
            Get
                Return _host
            End Get
        End Property

        Protected ReadOnly Property HasHost As Boolean
            Get
                Return _host IsNot Nothing
            End Get
        End Property

        Protected ReadOnly Property IsAttached As Boolean
            Get
                Return _isAttached
            End Get
        End Property

        Protected ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Friend ReadOnly Property IsDisposedInternal As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Friend ReadOnly Property ParentControlInternal As DRAVOLIOControlBase
            Get
                Return _parentControl
            End Get
        End Property

        ''' <summary>
        ''' Ignored once disposed. Only a direct self-reference is rejected here; RegisterChild
        ''' performs the other ownership checks.
        ''' </summary>
        Friend Sub SetParentControlInternal(parent As DRAVOLIOControlBase)
            If _disposed Then Return

            If ReferenceEquals(parent, Me) Then
                Throw New InvalidOperationException("A control cannot be its own parent.")
            End If

            _parentControl = parent
        End Sub

        ''' <summary>
        ''' Re-registering the same child returns quietly. A child owned by another parent throws.
        ''' Steps run in order: parent link, list add, snapshot dirty, focus callback, runtime
        ''' services, then Attach only if this control is attached. childAdded tells the rollback
        ''' whether the list entry must be removed as well.
        ''' </summary>
        Protected Sub RegisterChild(child As DRAVOLIOControlBase)
            If _disposed Then Return
            If child Is Nothing Then Throw New ArgumentNullException(NameOf(child))
            If ReferenceEquals(child, Me) Then
                Throw New InvalidOperationException("A control cannot be its own child.")
            End If
            If _children.Contains(child) Then Return
            If child._parentControl IsNot Nothing AndAlso Not ReferenceEquals(child._parentControl, Me) Then
                Throw New InvalidOperationException("Child already belongs to another parent control.")
            End If

            Dim childAdded As Boolean = False
            Try
                child.SetParentControlInternal(Me)
                _children.Add(child)
                childAdded = True
                MarkChildrenSnapshotDirtyInternal()
                child.SetFocusRequestCallbackInternal(_requestFocus)
                child.SetRuntimeServicesInternal(_runtimeServices)
                If _isAttached Then child.Attach(_host, _invalidate)
            Catch
                ' Any failure, including in the child's Attach, unwinds the partial registration
                ' before the exception is rethrown unchanged.
                RollBackFailedChildRegistration(child, childAdded)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Focus is dropped and the child detached, and each fault is caught; only the first is
        ''' kept. The Finally block always strips the callback, services and parent link and removes
        ''' the child, so the child leaves the tree even when its hooks throw. The kept fault is
        ''' then rethrown as the inner exception of an InvalidOperationException.
        ''' </summary>
        Protected Sub UnregisterChild(child As DRAVOLIOControlBase)
            If child Is Nothing Then Return
            If Not _children.Contains(child) Then Return

            Dim lifecycleFailure As Exception = Nothing
            Try
                If child._hasKeyboardFocus Then
                    Try
                        child.SetKeyboardFocusInternal(False)
                    Catch ex As Exception
                        lifecycleFailure = ex
                    End Try
                End If

                If child._isAttached Then
                    Try
                        child.Detach()
                    Catch ex As Exception
                        If lifecycleFailure Is Nothing Then
                            lifecycleFailure = ex
                        End If
                    End Try
                End If
            Finally
                child.SetFocusRequestCallbackInternal(Nothing)
                child.SetRuntimeServicesInternal(Nothing)
                ' The parent link is cleared only if it still points here, so a link already moved
                ' elsewhere is left alone.
                If ReferenceEquals(child._parentControl, Me) Then
                    child.SetParentControlInternal(Nothing)
                End If
                _children.Remove(child)
                MarkChildrenSnapshotDirtyInternal()
            End Try

            If lifecycleFailure IsNot Nothing Then
                Throw New InvalidOperationException("Child was unregistered after a lifecycle-breaking detach fault.", lifecycleFailure)
            End If
        End Sub

        ''' <summary>
        ''' Rollback faults from Detach are swallowed as lifecycle-breaking, so the original
        ''' registration exception is the one that propagates.
        ''' </summary>
        Private Sub RollBackFailedChildRegistration(child As DRAVOLIOControlBase, childAdded As Boolean)
            If child Is Nothing Then Return

            Try
                If child._isAttached Then child.Detach()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "DRAVOLIOControlBase.RegisterChild.RollbackDetach")
            End Try

            child.SetFocusRequestCallbackInternal(Nothing)
            child.SetRuntimeServicesInternal(Nothing)
            If ReferenceEquals(child._parentControl, Me) Then
                child.SetParentControlInternal(Nothing)
            End If
            If childAdded Then
                _children.Remove(child)
                MarkChildrenSnapshotDirtyInternal()
            End If
        End Sub

        ''' <summary>
        ''' Returns a copy because GetChildrenSnapshotInternal hands out its shared cached array.
        ''' </summary>
        Protected Function GetChildrenSnapshot() As DRAVOLIOControlBase()
            Return CType(GetChildrenSnapshotInternal().Clone(), DRAVOLIOControlBase())
        End Function

        ''' <summary>
        ''' The cache is rebuilt lazily from _children only when marked dirty. The returned array is
        ''' shared, so callers must not modify it. After dispose an empty array is returned.
        ''' </summary>
        Friend Function GetChildrenSnapshotInternal() As DRAVOLIOControlBase()
            If _disposed Then Return Array.Empty(Of DRAVOLIOControlBase)()

            If _childrenSnapshotDirty OrElse _childrenSnapshotCache Is Nothing Then
                _childrenSnapshotCache = _children.ToArray()
                _childrenSnapshotDirty = False
            End If

            Return _childrenSnapshotCache
        End Function

        ''' <summary>
        ''' The result is cached until a change in this subtree marks it dirty. It returns False
        ''' after dispose.
        ''' </summary>
        Friend Function MayContainWinFormsNativeControlHostsInternal() As Boolean
            If _disposed Then Return False

            If _nativeHostContainmentDirty Then
                _mayContainNativeControlHost = ComputeMayContainWinFormsNativeControlHostsInternal()
                _nativeHostContainmentDirty = False
            End If

            Return _mayContainNativeControlHost
        End Function

        ''' <summary>
        ''' Walks the tree depth-first. The answer is true if this control implements
        ''' IMASWinFormsNativeControlHost, or if any registered child or the child layer reports
        ''' one. The search stops at the first hit.
        ''' </summary>
        Private Function ComputeMayContainWinFormsNativeControlHostsInternal() As Boolean
            If TypeOf Me Is IMASWinFormsNativeControlHost Then Return True

            Dim children() As DRAVOLIOControlBase = GetChildrenSnapshotInternal()
            For i As Integer = 0 To children.Length - 1
                Dim child As DRAVOLIOControlBase = children(i)
                If child IsNot Nothing AndAlso child.MayContainWinFormsNativeControlHostsInternal() Then
                    Return True
                End If
            Next

            If _childLayer IsNot Nothing AndAlso _childLayer.MayContainWinFormsNativeControlHostsInternal() Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' The stale cache is replaced by an empty array as well as flagged. The change then
        ''' bubbles up as native-host containment invalidation.
        ''' </summary>
        Private Sub MarkChildrenSnapshotDirtyInternal()
            _childrenSnapshotDirty = True
            _childrenSnapshotCache = Array.Empty(Of DRAVOLIOControlBase)()
            MarkNativeHostContainmentDirtyInternal()
        End Sub

        ''' <summary>
        ''' Walks the parent chain so every ancestor recomputes its cached answer on the next query.
        ''' </summary>
        Friend Sub MarkNativeHostContainmentDirtyInternal()
            _nativeHostContainmentDirty = True
            If _parentControl IsNot Nothing Then
                _parentControl.MarkNativeHostContainmentDirtyInternal()
            End If
        End Sub

        Protected Sub RequestFocus()
            RequestFocus(Me)
        End Sub

        ''' <summary>
        ''' Without a callback, which is the case when no owner ever supplied one, the request is
        ''' silently dropped. Callback exceptions are only reported as diagnostics.
        ''' </summary>
        Protected Sub RequestFocus(target As DRAVOLIOControlBase)
            If _disposed Then Return
            If target Is Nothing Then Return

            Try
                _requestFocus?.Invoke(target)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' Applies recursively to every registered child and forwards to the child layer. It does
        ''' not check _disposed, because cleanup paths call it with Nothing.
        ''' </summary>
        Friend Sub SetFocusRequestCallbackInternal(callback As Action(Of DRAVOLIOControlBase))
            _requestFocus = callback
            For Each child As DRAVOLIOControlBase In _children
                If child IsNot Nothing Then
                    child.SetFocusRequestCallbackInternal(callback)
                End If
            Next
            If _childLayer IsNot Nothing Then
                _childLayer.SetFocusForwarder(callback)
            End If
        End Sub

        Private _runtimeServices As DRAVOLIOControlRuntimeServices

        Friend Sub SetRuntimeServicesInternal(runtimeServices As DRAVOLIOControlRuntimeServices)
            ' The reference-equality check stops repeated binding when the same services instance
            ' is pushed again down a shared tree.
            If ReferenceEquals(_runtimeServices, runtimeServices) Then Return

            _runtimeServices = runtimeServices

            Dim consumer As IMASControlRuntimeServicesConsumer = TryCast(Me, IMASControlRuntimeServicesConsumer)
            If consumer IsNot Nothing Then
                Try
                    ' A subclass that implements IMASControlRuntimeServicesConsumer is rebound on
                    ' every change, including to Nothing. Its binding faults do not stop
                    ' propagation to the children.
                    consumer.BindControlRuntimeServices(runtimeServices)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex, "DRAVOLIOControlBase.RuntimeServices")
                End Try
            End If

            For Each child As DRAVOLIOControlBase In _children
                If child IsNot Nothing Then
                    child.SetRuntimeServicesInternal(runtimeServices)
                End If
            Next

            If _childLayer IsNot Nothing Then
                _childLayer.SetRuntimeServices(runtimeServices)
            End If
        End Sub

        Friend Function TryGetMotionFrameClockInternal() As Motion.DRAVOLIOMotionFrameClock
            ' The field is copied to a local once, so the null check and the call use the same
            ' instance.
            Dim runtimeServices As DRAVOLIOControlRuntimeServices = _runtimeServices
            If runtimeServices Is Nothing Then Return Nothing
            Return runtimeServices.TryGetMotionFrameClock()
        End Function

        Private _childLayer As ControlsLayer

        ''' <summary>
        ''' Child-control layer owned lazily by this parent. The same ControlsLayer instance is returned
        ''' for all providers/renderers so the provider tree stays anchored to the parent lifecycle.
        ''' </summary>
        Friend ReadOnly Property ChildLayerInternal As ControlsLayer
            Get
                ' Created on first access and wired from the control's current invalidate, focus,
                ' services and host state. This happens even while detached, in which case those
                ' are Nothing. Creating it marks native-host containment dirty because the new
                ' layer can hold native hosts.
                If _childLayer Is Nothing Then
                    _childLayer = New ControlsLayer(_invalidate, Me)
                    _childLayer.SetFocusForwarder(_requestFocus)
                    _childLayer.SetRuntimeServices(_runtimeServices)
                    _childLayer.SetHost(_host)
                    MarkNativeHostContainmentDirtyInternal()
                End If
                Return _childLayer
            End Get
        End Property

        Friend Function HasChildLayerInternal() As Boolean
            ' Never creates the layer. It reports True only for an existing, non-empty layer.
            Return _childLayer IsNot Nothing AndAlso _childLayer.Count > 0
        End Function

        ''' <summary>
        ''' Re-attaching to the same host refreshes the invalidate route instead of failing; a
        ''' different host throws. Host, invalidate and _isAttached are set before OnAttached, so
        ''' the hook sees an attached control. Children are attached after the hook, and each one is
        ''' recorded so a failure can detach exactly those in reverse order.
        ''' </summary>
        Friend Sub Attach(sharedHost As ThemeHost, invalidate As Action)
            If _disposed Then Return
            If sharedHost Is Nothing Then Throw New ArgumentNullException(NameOf(sharedHost))

            If _isAttached Then
                If ReferenceEquals(_host, sharedHost) Then
                    RefreshSameHostAttachmentRouteInternal(sharedHost, invalidate)
                    Return
                End If
                Throw New InvalidOperationException("Control is already attached to a host.")
            End If

            Dim attachedChildren As New List(Of DRAVOLIOControlBase)()
            Dim childLayerBound As Boolean = False
            Dim attachedHookRan As Boolean = False

            Try
                _host = sharedHost
                _invalidate = invalidate
                _isAttached = True
                InvalidateLayoutSlotInternal()

                OnAttached()
                attachedHookRan = True

                For Each child As DRAVOLIOControlBase In _children
                    If child IsNot Nothing Then
                        child.Attach(sharedHost, invalidate)
                        attachedChildren.Add(child)
                    End If
                Next

                If _childLayer IsNot Nothing Then
                    _childLayer.SetInvalidate(invalidate)
                    _childLayer.SetHost(sharedHost)
                    _childLayer.SetFocusForwarder(_requestFocus)
                    childLayerBound = True
                End If

                InvalidateVisual()
            Catch
                If attachedHookRan Then
                    Try
                        OnDetached()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "DRAVOLIOControlBase.AttachRollback.OnDetached")
                    End Try
                End If
                RollBackFailedAttach(attachedChildren, childLayerBound)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Used when Attach sees the same host again. A child that is already attached takes this
        ''' path recursively, and a child that is not yet attached gets attached. If any step fails,
        ''' this control is fully detached before the rollback, so the route is never left
        ''' half-refreshed.
        ''' </summary>
        Private Sub RefreshSameHostAttachmentRouteInternal(sharedHost As ThemeHost, invalidate As Action)
            If _disposed Then Return
            If sharedHost Is Nothing Then Return
            If Not _isAttached Then Return
            If Not ReferenceEquals(_host, sharedHost) Then Return

            _invalidate = invalidate

            Dim attachedChildren As New List(Of DRAVOLIOControlBase)()
            Try
                For Each child As DRAVOLIOControlBase In _children
                    If child IsNot Nothing Then
                        child.Attach(sharedHost, invalidate)
                        attachedChildren.Add(child)
                    End If
                Next

                If _childLayer IsNot Nothing Then
                    _childLayer.SetInvalidate(invalidate)
                    _childLayer.SetHost(sharedHost)
                    _childLayer.SetFocusForwarder(_requestFocus)
                End If
            Catch
                Try
                    DetachCore()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "DRAVOLIOControlBase.AttachRollback.SameHostDetach")
                End Try
                RollBackFailedAttach(attachedChildren, False)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' No-op after dispose. Dispose uses DetachForDisposeCleanupInternal instead, because it
        ''' sets _disposed before detaching.
        ''' </summary>
        Public Sub Detach()
            If _disposed Then Return

            DetachCore()
        End Sub

        ''' <summary>
        ''' Teardown order: drop keyboard focus, detach children in reverse registration order,
        ''' unbind the child layer, then run OnDetached. Every step is attempted even if earlier
        ''' ones throw. The Finally block always clears the attachment state, so the control ends
        ''' detached, and the collected faults are then raised together as one AggregateException.
        ''' </summary>
        Private Sub DetachCore()
            If Not _isAttached Then Return

            Dim lifecycleFailures As List(Of Exception) = Nothing
            Try
                If _hasKeyboardFocus Then
                    Try
                        SetKeyboardFocusInternal(False)
                    Catch ex As Exception
                        AddLifecycleFailure(lifecycleFailures, ex)
                    End Try
                End If

                For i As Integer = _children.Count - 1 To 0 Step -1
                    Dim child = _children(i)
                    If child IsNot Nothing Then
                        Try
                            child.Detach()
                        Catch ex As Exception
                            AddLifecycleFailure(lifecycleFailures, ex)
                        End Try
                    End If
                Next

                If _childLayer IsNot Nothing Then
                    Try
                        _childLayer.SetHost(Nothing)
                    Catch ex As Exception
                        AddLifecycleFailure(lifecycleFailures, ex)
                    End Try

                    Try
                        _childLayer.SetInvalidate(Nothing)
                    Catch ex As Exception
                        AddLifecycleFailure(lifecycleFailures, ex)
                    End Try

                    Try
                        _childLayer.SetFocusForwarder(Nothing)
                    Catch ex As Exception
                        AddLifecycleFailure(lifecycleFailures, ex)
                    End Try
                End If

                Try
                    OnDetached()
                Catch ex As Exception
                    AddLifecycleFailure(lifecycleFailures, ex)
                End Try
            Finally
                ClearAttachmentStateAfterDetach()
            End Try

            If lifecycleFailures IsNot Nothing AndAlso lifecycleFailures.Count > 0 Then
                Throw New AggregateException("One or more control detach hooks failed after the control was fail-closed detached.", lifecycleFailures)
            End If
        End Sub

        ''' <summary>
        ''' Children are detached in reverse of the order they were attached, and each fault is
        ''' swallowed. The child layer is unbound only if this attempt had bound it.
        ''' </summary>
        Private Sub RollBackFailedAttach(attachedChildren As List(Of DRAVOLIOControlBase), childLayerBound As Boolean)
            If attachedChildren IsNot Nothing Then
                For i As Integer = attachedChildren.Count - 1 To 0 Step -1
                    Dim child As DRAVOLIOControlBase = attachedChildren(i)
                    If child Is Nothing Then Continue For

                    Try
                        child.Detach()
                    Catch ex As Exception
                        DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "DRAVOLIOControlBase.AttachRollback.ChildDetach")
                    End Try
                Next
            End If

            If _childLayer IsNot Nothing AndAlso childLayerBound Then
                Try
                    _childLayer.SetHost(Nothing)
                    _childLayer.SetInvalidate(Nothing)
                    _childLayer.SetFocusForwarder(Nothing)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowLifecycleBreaking(ex, "DRAVOLIOControlBase.AttachRollback.ChildLayer")
                End Try
            End If

            ClearAttachmentStateAfterDetach()
        End Sub

        ''' <summary>
        ''' Besides clearing host, invalidate, focus and the attached flag, this invalidates the
        ''' cached layout slot, because that slot was built from the departing host's theme context
        ''' and DPI.
        ''' </summary>
        Private Sub ClearAttachmentStateAfterDetach()
            _host = Nothing
            _invalidate = Nothing
            _hasKeyboardFocus = False
            _isAttached = False
            InvalidateLayoutSlotInternal()
        End Sub

        ''' <summary>
        ''' ByRef lets the list be allocated only on the first real failure. A null exception is
        ''' ignored.
        ''' </summary>
        Private Shared Sub AddLifecycleFailure(ByRef failures As List(Of Exception), ex As Exception)
            If ex Is Nothing Then Return

            If failures Is Nothing Then
                failures = New List(Of Exception)()
            End If
            failures.Add(ex)
        End Sub

        ''' <summary>
        ''' Skips Detach's _disposed check, so Dispose can still tear down after setting the flag.
        ''' </summary>
        Friend Sub DetachForDisposeCleanupInternal()
            DetachCore()
        End Sub

        ''' <summary>
        ''' Rendering is skipped when the control is disposed, hidden, given a null canvas or
        ''' context, or given bounds of 0.5 px or less in either dimension.
        ''' </summary>
        Friend Sub RenderInternal(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If _disposed Then Return
            If Not _visible Then Return
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 0.5F OrElse pixelBounds.Height <= 0.5F Then Return

            Dim visualPixelBounds As SKRect = pixelBounds
            ' The cached slot is read directly, not through LastLayoutSlotInternal, so rendering
            ' never builds a new slot. Without one, the culling test falls back to pixelBounds.
            If _lastLayoutSlot IsNot Nothing Then
                visualPixelBounds = LogicalToPixelRect(_lastLayoutSlot.VisualBounds, ctx)
            End If

            ' Clip culling example: a logical clip of (0,0,10,10) at Dpi 2 becomes (0,0,20,20) px.
            ' A visual rect of (25,0,40,10) px does not intersect it, so Render is skipped. A
            ' collapsed clip also skips rendering.
            If _clipBoundsL.HasValue Then
                Dim clipBounds As SKRect = LogicalToPixelRect(_clipBoundsL.Value, ctx)
                If clipBounds.Width <= 0.5F OrElse clipBounds.Height <= 0.5F Then Return
                If Not RectsIntersect(visualPixelBounds, clipBounds) Then Return
            End If

            ' Render gets the caller's pixelBounds, not the slot's visual bounds. Those are used
            ' only for culling.
            Render(canvas, ctx, pixelBounds)
        End Sub

    End Class

End Namespace
