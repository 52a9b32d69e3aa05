' Keeps the owner form's child controls in step with a logical control tree. A full pass walks
' every root, its children and any child layer. For each node implementing
' IMASWinFormsNativeControlHost, it registers that node's native controls with the form, mirrors
' the subtree's visible-and-enabled state onto them, and asks the provider to lay them out when
' its layout signature changed. Each pass refills the scratch sets _alive and _aliveProviders,
' then removes registered controls and cached signatures that were not reached. PruneToRoots does
' only the reachability walk and removal, and cached state means unchanged frames write no
' properties and run no layout.
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics

Namespace Host

    ''' <summary>
    ''' Synchronizes Skia-owned controls that implement <see cref="IMASWinFormsNativeControlHost"/>
    ''' against the WinForms owner control collection hosted by the form layer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOWinFormsNativeControlSync
        Implements IDisposable

        ''' <summary>
        ''' _owner receives native controls as direct children; _hostSurface is handed to providers
        ''' for layout, and its client size is part of the signature.
        ''' </summary>
        Private ReadOnly _owner As Form
        Private ReadOnly _hostSurface As Control
        ''' <summary>
        ''' Controls this class added to the owner, or found already there and adopted; only these
        ''' are ever removed from the owner by this class.
        ''' </summary>
        Private ReadOnly _registered As New HashSet(Of Control)()
        ''' <summary>
        ''' Scratch sets reused by each pass: cleared at its start, filled by the walk, and read by
        ''' the removal step that ends the pass.
        ''' </summary>
        Private ReadOnly _alive As New HashSet(Of Control)()
        Private ReadOnly _aliveProviders As New HashSet(Of IMASWinFormsNativeControlHost)()
        ''' <summary>
        ''' Last Visible/Enabled value written per native control, so those properties are set only
        ''' on first sight or when the value changes.
        ''' </summary>
        Private ReadOnly _lastNativeActive As New Dictionary(Of Control, Boolean)()
        ''' <summary>
        ''' Last layout signature per provider; layout runs again only when it differs or when one
        ''' of the provider's controls was registered or toggled.
        ''' </summary>
        Private ReadOnly _lastProviderSignature As New Dictionary(Of IMASWinFormsNativeControlHost, Integer)()
        Private _disposed As Boolean


        Friend Sub New(owner As Form, hostSurface As Control)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If hostSurface Is Nothing Then Throw New ArgumentNullException(NameOf(hostSurface))
            _owner = owner
            _hostSurface = hostSurface
        End Sub


        ''' <summary>
        ''' True after any Skia-owned native WinForms child has been registered into the owner control collection.
        ''' This is the dirty bit used by the normal render path to avoid tree walks for pure skin/control frames.
        ''' </summary>
        Friend ReadOnly Property HasRegisteredNativeControls As Boolean
            Get
                Return _registered.Count > 0
            End Get
        End Property

        Friend ReadOnly Property RegisteredNativeControlCount As Integer
            Get
                Return _registered.Count
            End Get
        End Property

        ''' <summary>
        ''' Prunes native child registrations without running provider layout/update callbacks.
        ''' Used immediately after logical tree mutation so stale native controls leave the owner control
        ''' on the triggering frame instead of drawing until the next full native sync.
        ''' </summary>
        Friend Sub PruneToRoots(roots As IEnumerable(Of DRAVOLIOControlBase))
            If _disposed Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return
            ' With nothing registered there is nothing to prune, so the tree walk is skipped.
            If _registered Is Nothing OrElse _registered.Count = 0 Then Return

            ' _aliveProviders is refilled here as well, so providers that left the tree also lose
            ' their cached signatures during removal.
            _alive.Clear()
            _aliveProviders.Clear()
            If roots IsNot Nothing Then
                For Each root In roots
                    ' Walk only: no registration, visibility writes or layout happen on this path.
                    CollectNativeControlsRecursive(root, _alive)
                Next
            End If

            RemoveDeadNativeControls(_alive)
        End Sub

        ''' <summary>
        ''' Synchronizes Skia-owned providers for the supplied roots.
        ''' Root controls/layers are intentionally passed explicitly so synchronization
        ''' follows the actual logical tree instead of relying on a stale global cache.
        ''' </summary>
        Friend Sub SyncRoots(roots As IEnumerable(Of DRAVOLIOControlBase), ctx As DRAVOLIOThemeContext)
            If _disposed Then Return
            If ctx Is Nothing Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return
            If _hostSurface Is Nothing OrElse _hostSurface.IsDisposed Then Return

            _alive.Clear()
            _aliveProviders.Clear()

            If roots IsNot Nothing Then
                For Each root In roots
                    ' Roots start as available; each node then narrows availability by its own
                    ' Visible and Enabled.
                    SyncControlRecursive(root, ctx, _alive, True)
                Next
            End If

            ' Registered controls that are disposed or were not reached from any root are taken
            ' out of the owner here.
            RemoveDeadNativeControls(_alive)
        End Sub

        Friend Sub SyncRoot(root As DRAVOLIOControlBase, ctx As DRAVOLIOThemeContext)
            If _disposed Then Return
            If ctx Is Nothing Then Return
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return
            If _hostSurface Is Nothing OrElse _hostSurface.IsDisposed Then Return

            _alive.Clear()
            _aliveProviders.Clear()
            ' Only this root counts as reachable, so controls registered under any other root are
            ' removed by this call.
            SyncControlRecursive(root, ctx, _alive, True)
            RemoveDeadNativeControls(_alive)
        End Sub

        Friend Sub RemoveAll()
            If _disposed Then Return

            ' Only controls still in the owner are removed; if the owner is disposed the loop
            ' stops, but the bookkeeping below is cleared regardless.
            For Each ctrl In _registered
                If ctrl Is Nothing Then Continue For
                If ctrl.IsDisposed Then Continue For
                If _owner Is Nothing OrElse _owner.IsDisposed Then Exit For
                If _owner.Controls.Contains(ctrl) Then
                    _owner.Controls.Remove(ctrl)
                End If
            Next

            _registered.Clear()
            _lastNativeActive.Clear()
            _lastProviderSignature.Clear()
            _alive.Clear()
            _aliveProviders.Clear()
        End Sub

        Private Sub CollectNativeControlsRecursive(ctrl As DRAVOLIOControlBase, alive As HashSet(Of Control))
            If ctrl Is Nothing Then Return
            If alive Is Nothing Then Return

            ' Uses the same traversal as SyncControlRecursive (regular children, then the child
            ' layer), so pruning and full sync agree on reachability; visibility is ignored here,
            ' so a hidden subtree keeps its controls registered.
            Dim provider As IMASWinFormsNativeControlHost = TryCast(ctrl, IMASWinFormsNativeControlHost)
            If provider IsNot Nothing Then
                _aliveProviders.Add(provider)

                Dim nativeControls As IEnumerable(Of Control) = Nothing
                Try
                    ' A provider whose NativeControls getter throws still counts as alive, but its
                    ' controls do not, so they are removed from the form.
                    nativeControls = provider.NativeControls
                Catch ex As Exception
                    ' 3.11 hard-cut: custom native controls may throw while returning diagnostics/child references.
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, "DRAVOLIOWinFormsNativeControlSync.Prune.NativeControls",
                                                              "CollectNativeControlsRecursive",
                                                              "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\DRAVOLIOWinFormsNativeControlSync.vb",
                                                              144)
                    nativeControls = Nothing
                End Try

                If nativeControls IsNot Nothing Then
                    For Each nativeCtrl In nativeControls
                        If nativeCtrl Is Nothing Then Continue For
                        ' Disposed controls are left out of the alive set, so the removal step
                        ' drops them from bookkeeping.
                        If nativeCtrl.IsDisposed Then Continue For
                        alive.Add(nativeCtrl)
                    Next
                End If
            End If

            Dim regularChildren = ctrl.GetChildrenSnapshotInternal()
            For Each child In regularChildren
                CollectNativeControlsRecursive(child, alive)
            Next

            If ctrl.HasChildLayerInternal() Then
                Dim layered = ctrl.ChildLayerInternal.GetSnapshot()
                For Each child In layered
                    CollectNativeControlsRecursive(child, alive)
                Next
            End If
        End Sub

        Private Sub SyncControlRecursive(ctrl As DRAVOLIOControlBase, ctx As DRAVOLIOThemeContext, alive As HashSet(Of Control), parentAvailable As Boolean)
            If ctrl Is Nothing Then Return
            If alive Is Nothing Then Return

            ' Availability is inherited: a visible, enabled provider inside a hidden panel gets
            ' subtreeActive = True And False = False, so its native controls are hidden and
            ' disabled too.
            Dim selfActive As Boolean = ctrl.Visible AndAlso ctrl.Enabled
            Dim subtreeActive As Boolean = parentAvailable AndAlso selfActive

            Dim provider As IMASWinFormsNativeControlHost = TryCast(ctrl, IMASWinFormsNativeControlHost)
            If provider IsNot Nothing Then
                SyncProvider(provider, ctx, alive, subtreeActive)
            End If

            Dim regularChildren = ctrl.GetChildrenSnapshotInternal()
            For Each child In regularChildren
                SyncControlRecursive(child, ctx, alive, subtreeActive)
            Next

            If ctrl.HasChildLayerInternal() Then
                Dim layered = ctrl.ChildLayerInternal.GetSnapshot()
                For Each child In layered
                    SyncControlRecursive(child, ctx, alive, subtreeActive)
                Next
            End If
        End Sub

        Private Sub SyncProvider(provider As IMASWinFormsNativeControlHost, ctx As DRAVOLIOThemeContext, alive As HashSet(Of Control), isActive As Boolean)
            If provider Is Nothing Then Return
            If ctx Is Nothing Then Return
            If alive Is Nothing Then Return

            ' Recorded before enumeration so the provider's signature survives even when
            ' NativeControls throws or the provider is inactive.
            _aliveProviders.Add(provider)

            Dim nativeControls As IEnumerable(Of Control) = Nothing
            Try
                nativeControls = provider.NativeControls
            Catch ex As Exception
                ' 3.11 hard-cut: native provider enumeration must not break the WinForms history/render cycle.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "SyncProvider",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\DRAVOLIOWinFormsNativeControlSync.vb",
                                                          216)
                nativeControls = Nothing
            End Try

            Dim registeredOrUnhid As Boolean = False

            If nativeControls IsNot Nothing Then
                For Each nativeCtrl In nativeControls
                    If nativeCtrl Is Nothing Then Continue For
                    If nativeCtrl.IsDisposed Then Continue For

                    ' Counted alive whatever its active state; inactive controls stay in the
                    ' owner's Controls, only hidden and disabled.
                    alive.Add(nativeCtrl)

                    If EnsureRegistered(nativeCtrl) Then
                        registeredOrUnhid = True
                    End If

                    Dim previousActive As Boolean = False
                    ' A missing entry means first sight, so the state is written even if the
                    ' control already matches. Example: a control last written True that is now in
                    ' an inactive subtree gets Visible and Enabled set False; re-showing it later
                    ' sets registeredOrUnhid and forces a layout.
                    If Not _lastNativeActive.TryGetValue(nativeCtrl, previousActive) OrElse previousActive <> isActive Then
                        nativeCtrl.Visible = isActive
                        nativeCtrl.Enabled = isActive
                        _lastNativeActive(nativeCtrl) = isActive
                        registeredOrUnhid = True
                    End If
                Next
            End If

            ' Inactive providers are not laid out, and their previous signature stays cached.
            If Not isActive Then Return

            Dim signature As Integer = BuildProviderSignature(provider, ctx)
            Dim previousSignature As Integer = 0
            Dim hasPreviousSignature As Boolean = _lastProviderSignature.TryGetValue(provider, previousSignature)

            ' Example: after a resize the client width differs, so the signature changes and
            ' layout runs once; the next identical frame yields the same signature and skips
            ' layout.
            If registeredOrUnhid OrElse Not hasPreviousSignature OrElse previousSignature <> signature Then
                Try
                    provider.UpdateNativeControlLayout(ctx, _hostSurface)
                Catch ex As Exception
                    ' 3.11 hard-cut: layout update failures belong to the broken native control instance, not the skin host.
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "SyncProvider",
                                                              "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\DRAVOLIOWinFormsNativeControlSync.vb",
                                                              255)
                End Try
                ' Stored even when the callback throws, so a failing provider is retried only
                ' after its signature changes or one of its controls is registered or re-shown.
                _lastProviderSignature(provider) = signature
            End If
        End Sub

        Private Function EnsureRegistered(nativeControl As Control) As Boolean
            If nativeControl Is Nothing Then Return False
            If nativeControl.IsDisposed Then Return False
            If _owner Is Nothing OrElse _owner.IsDisposed Then Return False
            ' An already registered control returns False, so steady frames do not count as new
            ' registrations.
            If _registered.Contains(nativeControl) Then Return False

            _registered.Add(nativeControl)
            ' A control already in the owner's Controls is adopted without being brought to front,
            ' yet it is still removed from the owner once it becomes unreachable.
            If Not _owner.Controls.Contains(nativeControl) Then
                _owner.Controls.Add(nativeControl)
                nativeControl.BringToFront()
            End If
            ' True tells SyncProvider a layout is due, because the control is new to this class.
            Return True
        End Function

        Private Function BuildProviderSignature(provider As IMASWinFormsNativeControlHost, ctx As DRAVOLIOThemeContext) As Integer
            ' Folds client size, DPI, and the provider's logical bounds and Visible/Enabled into a
            ' 31-bit hash. Masking after each step keeps the Long non-negative and below 2^31, so
            ' sig * 31 cannot overflow and the final CInt always fits. Example: a width of 800
            ' gives (17 * 31) Xor 800 = 527 Xor 800 = 303.
            Dim sig As Long = 17
            sig = ((sig * 31) Xor _hostSurface.ClientSize.Width) And &H7FFFFFFFL
            sig = ((sig * 31) Xor _hostSurface.ClientSize.Height) And &H7FFFFFFFL
            ' Fractional values are scaled by 100 before CInt, so a Dpi of 1.5 contributes 150,
            ' and bound changes of about 0.01 change the signature, while smaller ones may round
            ' to the same value.
            sig = ((sig * 31) Xor CInt(ctx.Dpi * 100.0F)) And &H7FFFFFFFL

            ' Providers that are not DRAVOLIOControlBase contribute only size and DPI, so moving
            ' them alone does not trigger layout.
            Dim ctrl As DRAVOLIOControlBase = TryCast(provider, DRAVOLIOControlBase)
            If ctrl IsNot Nothing Then
                Dim rc As SKRect = ctrl.BoundsLogical
                sig = ((sig * 31) Xor CInt(rc.Left * 100.0F)) And &H7FFFFFFFL
                sig = ((sig * 31) Xor CInt(rc.Top * 100.0F)) And &H7FFFFFFFL
                sig = ((sig * 31) Xor CInt(rc.Right * 100.0F)) And &H7FFFFFFFL
                sig = ((sig * 31) Xor CInt(rc.Bottom * 100.0F)) And &H7FFFFFFFL
                sig = ((sig * 31) Xor If(ctrl.Visible, 1, 0)) And &H7FFFFFFFL
                sig = ((sig * 31) Xor If(ctrl.Enabled, 1, 0)) And &H7FFFFFFFL
            End If
            Return CInt(sig)
        End Function

        Private Sub RemoveDeadNativeControls(alive As HashSet(Of Control))
            If alive Is Nothing Then Return
            ' With nothing registered, only stale provider signatures need trimming.
            If _registered.Count = 0 Then
                RemoveDeadProviderSignatures()
                Return
            End If

            ' Dead controls are gathered first because _registered cannot be modified while it is
            ' being enumerated.
            Dim dead As New List(Of Control)()
            For Each ctrl In _registered
                If ctrl Is Nothing Then
                    dead.Add(ctrl)
                ElseIf ctrl.IsDisposed Then
                    dead.Add(ctrl)
                ElseIf Not alive.Contains(ctrl) Then
                    dead.Add(ctrl)
                End If
            Next

            For Each ctrl In dead
                ' Disposed controls are only dropped from bookkeeping; the owner's collection is
                ' touched only for live controls.
                If ctrl IsNot Nothing AndAlso Not ctrl.IsDisposed Then
                    If _owner IsNot Nothing AndAlso Not _owner.IsDisposed Then
                        If _owner.Controls.Contains(ctrl) Then
                            _owner.Controls.Remove(ctrl)
                        End If
                    End If
                End If
                _registered.Remove(ctrl)
                _lastNativeActive.Remove(ctrl)
            Next

            RemoveDeadProviderSignatures()
        End Sub

        ''' <summary>
        ''' Signatures whose provider was not reached in the last pass are dropped, again in two
        ''' steps to avoid modifying the dictionary during enumeration.
        ''' </summary>
        Private Sub RemoveDeadProviderSignatures()
            If _lastProviderSignature.Count = 0 Then Return

            Dim deadProviders As New List(Of IMASWinFormsNativeControlHost)()
            For Each provider In _lastProviderSignature.Keys
                If Not _aliveProviders.Contains(provider) Then
                    deadProviders.Add(provider)
                End If
            Next

            For Each provider In deadProviders
                _lastProviderSignature.Remove(provider)
            Next
        End Sub


        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return

            Try
                RemoveAll()
            Catch ex As Exception
                ' 3.11 hard-cut: native control removal during teardown cannot prevent the owning form from closing.
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "Dispose",
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Host\WinForms\DRAVOLIOWinFormsNativeControlSync.vb",
                                                          364)
            End Try

            ' Set only after RemoveAll, because RemoveAll returns immediately once _disposed is
            ' True; it is set even if RemoveAll threw.
            _disposed = True
        End Sub

    End Class

End Namespace
