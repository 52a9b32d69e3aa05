' Reconciles a controls layer with an arrange result. Each Apply validates the placements, then
' removes controls this applier added earlier that are no longer placed. It then adds or
' re-attaches the placed ones, writes each slot and clip to its control, and invalidates once if
' anything differed. A process-wide registry maps each attached control to the applier that claims
' it, so two appliers can't place the same instance, and a per-applier record decides whether
' removal disposes a control or only detaches it. DisposeWithTarget detaches everything before
' marking the applier disposed, while Dispose and the shutdown release drop only the claims; a
' second class holds command-region size tokens scaled by a size profile.
Imports System.Collections.Generic
Imports System.Linq
Imports SkiaSharp
Imports Privarex.UI.Controls
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Composition
''' <summary>
''' Applies layout placements by adding owned controls to ControlsLayer and
''' setting each control's slot and clip.
''' </summary>
Friend NotInheritable Class DRAVOLIOLayoutApplier
    Implements IDisposable

    ''' <summary>
    ''' Controls this applier has added to a layer and still claims; Apply compares it with the next
    ''' placements to find removals, and DetachAll empties it.
    ''' </summary>
    Private ReadOnly _owned As New HashSet(Of DRAVOLIOControlBase)()
    ''' <summary>
    ''' Per control, whether removal disposes it (OwnedByComposition) or only detaches it
    ''' (Borrowed); kept in step with _owned by SetControlOwnership and RemoveCompositionControl.
    ''' </summary>
    Private ReadOnly _ownershipByControl As New Dictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutControlOwnership)()
    ''' <summary>
    ''' Once set, Apply and DetachAll fail with a diagnostic and the disposal paths return early.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Shared by every applier in the process and maps a control to the applier that claims it. It
    ''' is read and written only under _globalLock, which lets ValidateOwnership reject a control
    ''' another applier still holds.
    ''' </summary>
    Private Shared ReadOnly _globalOwners As New Dictionary(Of DRAVOLIOControlBase, DRAVOLIOLayoutApplier)()
    Private Shared ReadOnly _globalLock As New Object()

    ''' <summary>
    ''' Returns False without touching the layer when any precondition or validation fails. On
    ''' success the layer holds every placed control, each with the placement's slot and clip, and
    ''' no longer holds this applier's unplaced controls. Exceptions from the layer or controls
    ''' propagate after EndUpdateInternal runs.
    ''' </summary>
    Friend Function Apply(ByVal target As DRAVOLIOLayoutApplyTarget, ByVal arrangeResult As DRAVOLIOLayoutArrangeResult, Optional ByVal diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing) As Boolean
        If diagnostics Is Nothing Then
            diagnostics = New DRAVOLIOLayoutDiagnosticBag()
        End If

        If _disposed Then
            diagnostics.AddError("DRAVOLIOLayout.ApplyAfterDispose", "DRAVOLIOLayoutApplier failed: Apply was called after dispose.", "")
            Return False
        End If

        If target Is Nothing OrElse target.ControlsLayer Is Nothing Then
            diagnostics.AddError("DRAVOLIOLayout.MissingApplyTarget", "DRAVOLIOLayoutApplier failed: the target ControlsLayer is missing.", "")
            Return False
        End If

        If arrangeResult Is Nothing Then
            diagnostics.AddError("DRAVOLIOLayout.MissingArrangeResult", "DRAVOLIOLayoutApplier failed: arrange result is missing.", "")
            Return False
        End If

        ' A caller-supplied bag that already held errors also stops here, before validation runs.
        If diagnostics.HasErrors Then
            Return False
        End If

        Dim placements As DRAVOLIOLayoutPlacement() = arrangeResult.Placements

        ' Must run before ValidateOwnership, which reads placement.Control without a null check;
        ' this pass rejects empty placements first. Example: controls [A, B, A] fail at the third
        ' entry with one DuplicateControl error.
        If Not ValidateNoDuplicateControls(placements, diagnostics) Then
            Return False
        End If

        ' Both checks finish before any mutation, so a rejected arrange leaves the layer and both
        ' registries as they were.
        If Not ValidateOwnership(target, placements, diagnostics) Then
            Return False
        End If

        If diagnostics.HasErrors Then
            Return False
        End If

        ' Identity set of the controls that should remain after this apply; anything in _owned
        ' outside it is removed below.
        Dim nextControls As New HashSet(Of DRAVOLIOControlBase)(placements.[Select](Function(p) p.Control))
        Dim changed As Boolean = False

        ' The Try/Finally keeps BeginUpdateInternal and EndUpdateInternal paired even when a
        ' removal or add throws.
        target.ControlsLayer.BeginUpdateInternal()
        Try
            ' Iterates a copy because RemoveCompositionControl removes from _owned during the
            ' loop.
            Dim ownedSnapshot As DRAVOLIOControlBase() = _owned.ToArray()
            For Each ownedControl As DRAVOLIOControlBase In ownedSnapshot
                If Not nextControls.Contains(ownedControl) Then
                    RemoveCompositionControl(target, ownedControl)
                    changed = True
                End If
            Next

            ' Taken after the removals so it reflects what the layer still holds, then kept
            ' current as controls are added.
            Dim currentControls As New HashSet(Of DRAVOLIOControlBase)(target.ControlsLayer.GetSnapshot())

            For Each placement As DRAVOLIOLayoutPlacement In placements
                If placement Is Nothing OrElse placement.Control Is Nothing Then
                    Continue For
                End If

                ' An unclaimed control is added, claimed in the global registry and recorded with
                ' its ownership; ValidateOwnership has already ensured it is not in the layer.
                If Not _owned.Contains(placement.Control) Then
                    target.ControlsLayer.Add(placement.Control)
                    RegisterOwner(placement.Control)
                    _owned.Add(placement.Control)
                    SetControlOwnership(placement.Control, placement.ControlOwnership)
                    currentControls.Add(placement.Control)
                    changed = True
                Else
                    ' A claimed control has its ownership refreshed on every apply, so a placement
                    ' can switch it between disposed-on-removal and detached-on-removal.
                    SetControlOwnership(placement.Control, placement.ControlOwnership)

                    ' Re-attaches a claimed control that was taken out of the layer by other means
                    ' since the last apply.
                    If Not currentControls.Contains(placement.Control) Then
                        target.ControlsLayer.Add(placement.Control)
                        currentControls.Add(placement.Control)
                        changed = True
                    End If
                End If

                ' Only a difference beyond the 0.01 tolerance marks the apply as changed; the
                ' placement is still written below every time.
                If Not IsSamePlacement(placement.Control.LastLayoutSlotInternal, placement.Slot, placement.Control.ClipBoundsLogicalInternal, placement.ClipLogical) Then
                    changed = True
                End If

                placement.Control.SetLayoutPlacementInternal(placement.Slot, placement.ClipLogical)
            Next
        Finally
            target.ControlsLayer.EndUpdateInternal()
        End Try

        ' At most one invalidate per apply, and none when nothing was added, removed, re-attached
        ' or moved.
        If changed AndAlso target.RequestInvalidate IsNot Nothing Then
            target.RequestInvalidate.Invoke()
        End If

        Return Not diagnostics.HasErrors
    End Function

    ''' <summary>
    ''' Removes every claimed control from the layer, disposing those recorded as
    ''' OwnedByComposition. If a removal throws, that control and those after it stay claimed, the
    ''' exception becomes a diagnostic and the result is False; True needs both an error-free bag
    ''' and an empty _owned.
    ''' </summary>
    Friend Function DetachAll(ByVal target As DRAVOLIOLayoutApplyTarget, Optional ByVal diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing) As Boolean
        If diagnostics Is Nothing Then
            diagnostics = New DRAVOLIOLayoutDiagnosticBag()
        End If

        If _disposed Then
            diagnostics.AddError("DRAVOLIOLayout.DetachAfterDispose", "DRAVOLIOLayoutApplier failed: DetachAll was called after dispose.", "")
            Return False
        End If

        If target Is Nothing OrElse target.ControlsLayer Is Nothing Then
            diagnostics.AddError("DRAVOLIOLayout.MissingDetachTarget", "DRAVOLIOLayoutApplier failed: detach target ControlsLayer is missing.", "")
            Return False
        End If

        Dim changed As Boolean = False

        target.ControlsLayer.BeginUpdateInternal()
        Try
            Dim ownedSnapshot As DRAVOLIOControlBase() = _owned.ToArray()
            For Each ownedControl As DRAVOLIOControlBase In ownedSnapshot
                RemoveCompositionControl(target, ownedControl)
                ' Set per removed control, so an applier that claims nothing causes no invalidate.
                changed = True
            Next
        Catch ex As Exception
            diagnostics.AddError("DRAVOLIOLayout.DetachAllException", "DRAVOLIOLayoutApplier failed while detaching owned Composition controls.", ex.GetType().Name & ": " & ex.Message)
        Finally
            target.ControlsLayer.EndUpdateInternal()
        End Try

        If changed AndAlso target.RequestInvalidate IsNot Nothing Then
            target.RequestInvalidate.Invoke()
        End If

        ' Also fails on a bag that held errors before the call.
        Return Not diagnostics.HasErrors AndAlso _owned.Count = 0
    End Function

    ''' <summary>
    ''' Returns True once already disposed. It marks the applier disposed only after DetachAll fully
    ''' succeeds, so after a detach failure the applier stays usable and still claims the controls
    ''' it could not remove.
    ''' </summary>
    Friend Function DisposeWithTarget(ByVal target As DRAVOLIOLayoutApplyTarget, Optional ByVal diagnostics As DRAVOLIOLayoutDiagnosticBag = Nothing) As Boolean
        If diagnostics Is Nothing Then
            diagnostics = New DRAVOLIOLayoutDiagnosticBag()
        End If

        If _disposed Then
            Return True
        End If

        If Not DetachAll(target, diagnostics) Then
            Return False
        End If

        _disposed = True
        _ownershipByControl.Clear()
        _owned.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Release for a root host shutting down after detaching failed: it drops this applier's
    ''' registry claims without touching the layer and marks it disposed. With no controls claimed
    ''' it finishes without a diagnostic; otherwise it records an error so the release shows up next
    ''' to the earlier fault.
    ''' </summary>
    Friend Sub ReleaseOwnershipAfterRootShutdownDetachFault(ByVal diagnostics As DRAVOLIOLayoutDiagnosticBag)
        If _disposed Then
            Return
        End If

        If diagnostics Is Nothing Then
            diagnostics = New DRAVOLIOLayoutDiagnosticBag()
        End If

        If _owned.Count = 0 Then
            _disposed = True
            _ownershipByControl.Clear()
            Return
        End If

        diagnostics.AddError(
            "DRAVOLIOLayout.RootShutdownOwnerQuarantineRelease",
            "DRAVOLIOLayoutApplier released composition ownership during root shutdown after a detach fault.",
            "The original detach diagnostic remains recorded; this release is allowed only because the root host/scene is being disposed and must not keep static applier/control ownership alive.")

        Dim ownedSnapshot As DRAVOLIOControlBase() = _owned.ToArray()
        For Each ownedControl As DRAVOLIOControlBase In ownedSnapshot
            UnregisterOwner(ownedControl)
        Next

        _ownershipByControl.Clear()
        _owned.Clear()
        _disposed = True
    End Sub

    Private Sub SetControlOwnership(ByVal control As DRAVOLIOControlBase, ByVal ownership As DRAVOLIOLayoutControlOwnership)
        If control Is Nothing Then
            Return
        End If

        ' OwnedByComposition wins if either the placement requests it or the control carries its
        ' own lifetime flag, so a placement can't downgrade a lifetime-owned control to Borrowed.
        If ownership = DRAVOLIOLayoutControlOwnership.OwnedByComposition OrElse control.CompositionLifetimeOwnedInternal Then
            _ownershipByControl(control) = DRAVOLIOLayoutControlOwnership.OwnedByComposition
        Else
            _ownershipByControl(control) = DRAVOLIOLayoutControlOwnership.Borrowed
        End If
    End Sub

    Private Sub RemoveCompositionControl(ByVal target As DRAVOLIOLayoutApplyTarget, ByVal control As DRAVOLIOControlBase)
        If control Is Nothing Then
            Return
        End If

        ' A control with no record defaults to Borrowed, so it is detached but never disposed
        ' here.
        Dim ownership As DRAVOLIOLayoutControlOwnership = DRAVOLIOLayoutControlOwnership.Borrowed
        If _ownershipByControl.ContainsKey(control) Then
            ownership = _ownershipByControl(control)
        End If

        If ownership = DRAVOLIOLayoutControlOwnership.OwnedByComposition Then
            target.ControlsLayer.RemoveAndDispose(control)
        Else
            target.ControlsLayer.Remove(control)
        End If

        ' Bookkeeping runs after the layer call; if that call throws, the control keeps its claim
        ' and its ownership record.
        UnregisterOwner(control)
        _ownershipByControl.Remove(control)
        _owned.Remove(control)
    End Sub

    Private Shared Function IsSamePlacement(ByVal currentSlot As DRAVOLIOLayoutSlot,
                                            ByVal newSlot As DRAVOLIOLayoutSlot,
                                            ByVal currentClip As SKRect?,
                                            ByVal newClip As SKRect?) As Boolean

        ' Slot first, then clip; both must match within tolerance for the placement to count as
        ' unchanged.
        If Not IsSameSlot(currentSlot, newSlot) Then
            Return False
        End If

        Return IsSameNullableRect(currentClip, newClip)
    End Function

    ''' <summary>
    ''' Two missing slots count as equal and one missing as different. The six rectangles and the
    ''' baseline compare within 0.01, while ZOrderHint and NavigationOrder must match exactly; a
    ''' Baseline of 12.000 against 12.008 is the same, against 12.02 it differs.
    ''' </summary>
    Private Shared Function IsSameSlot(ByVal left As DRAVOLIOLayoutSlot,
                                       ByVal right As DRAVOLIOLayoutSlot) As Boolean

        If left Is Nothing AndAlso right Is Nothing Then
            Return True
        ElseIf left Is Nothing OrElse right Is Nothing Then
            Return False
        End If

        Return IsSameRect(left.OuterBounds, right.OuterBounds) AndAlso
               IsSameRect(left.VisualBounds, right.VisualBounds) AndAlso
               IsSameRect(left.ContentBounds, right.ContentBounds) AndAlso
               IsSameRect(left.HitBounds, right.HitBounds) AndAlso
               IsSameRect(left.FocusBounds, right.FocusBounds) AndAlso
               IsSameRect(left.FloatAnchorBounds, right.FloatAnchorBounds) AndAlso
               Math.Abs(left.Baseline - right.Baseline) <= 0.01F AndAlso
               left.ZOrderHint = right.ZOrderHint AndAlso
               left.NavigationOrder = right.NavigationOrder
    End Function

    Private Shared Function IsSameNullableRect(ByVal left As SKRect?,
                                              ByVal right As SKRect?) As Boolean

        ' One clip present and one absent differ; both absent match.
        If left.HasValue <> right.HasValue Then
            Return False
        End If

        If Not left.HasValue Then
            Return True
        End If

        Return IsSameRect(left.Value, right.Value)
    End Function

    Private Shared Function IsSameRect(ByVal left As SKRect,
                          ByVal right As SKRect) As Boolean

        ' Applied per edge: a Left of 10.000 against 10.009 is the same, against 10.02 it differs.
        Const tolerance As Single = 0.01F

        Return Math.Abs(left.Left - right.Left) <= tolerance AndAlso
               Math.Abs(left.Top - right.Top) <= tolerance AndAlso
               Math.Abs(left.Right - right.Right) <= tolerance AndAlso
               Math.Abs(left.Bottom - right.Bottom) <= tolerance

    End Function

    Private Function ValidateNoDuplicateControls(ByVal placements As DRAVOLIOLayoutPlacement(), ByVal diagnostics As DRAVOLIOLayoutDiagnosticBag) As Boolean
        Dim unique As New HashSet(Of DRAVOLIOControlBase)()

        ' Stops at the first empty placement or repeated control instance and reports a single
        ' error for it; an empty array passes.
        For Each placement As DRAVOLIOLayoutPlacement In placements
            If placement Is Nothing OrElse placement.Control Is Nothing Then
                diagnostics.AddError("DRAVOLIOLayout.NullPlacement", "DRAVOLIOLayoutApplier failed: arrange result contains an empty placement.", "")
                Return False
            End If

            If unique.Contains(placement.Control) Then
                diagnostics.AddError("DRAVOLIOLayout.DuplicateControl", "The same control instance was added more than once to the active composition.", "")
                Return False
            End If

            unique.Add(placement.Control)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Rejects a control that another applier claims in the shared registry, or that sits in the
    ''' target layer without being claimed by this applier. A control this applier already holds
    ''' passes both checks.
    ''' </summary>
    Private Function ValidateOwnership(ByVal target As DRAVOLIOLayoutApplyTarget, ByVal placements As DRAVOLIOLayoutPlacement(), ByVal diagnostics As DRAVOLIOLayoutDiagnosticBag) As Boolean
        ' The layer snapshot is taken outside the lock; only the shared registry lookups are
        ' locked.
        Dim existing As New HashSet(Of DRAVOLIOControlBase)(target.ControlsLayer.GetSnapshot())

        SyncLock _globalLock
            For Each placement As DRAVOLIOLayoutPlacement In placements
                Dim control As DRAVOLIOControlBase = placement.Control

                If _globalOwners.ContainsKey(control) AndAlso Not Object.ReferenceEquals(_globalOwners(control), Me) Then
                    diagnostics.AddError("DRAVOLIOLayout.ControlAlreadyOwned", "DRAVOLIOLayoutApplier failed: the control is already owned by another active composition.", "")
                    Return False
                End If

                If existing.Contains(control) AndAlso Not _owned.Contains(control) Then
                    diagnostics.AddError("DRAVOLIOLayout.ControlAlreadyAttached", "DRAVOLIOLayoutApplier failed: the control is already attached to the target ControlsLayer outside this composition.", "")
                    Return False
                End If
            Next
        End SyncLock

        Return True
    End Function

    Private Sub RegisterOwner(ByVal control As DRAVOLIOControlBase)
        If control Is Nothing Then
            Return
        End If

        SyncLock _globalLock
            ' Overwrites any earlier entry; ValidateOwnership has already ruled out a claim by
            ' another applier.
            _globalOwners(control) = Me
        End SyncLock
    End Sub

    Private Sub UnregisterOwner(ByVal control As DRAVOLIOControlBase)
        If control Is Nothing Then
            Return
        End If

        SyncLock _globalLock
            ' Removes the entry only when it points at this applier, so releasing a control never
            ' erases another applier's claim.
            If _globalOwners.ContainsKey(control) AndAlso Object.ReferenceEquals(_globalOwners(control), Me) Then
                _globalOwners.Remove(control)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sets the flag and drops this applier's claims in the global registry. Owned controls stay
    ''' in the layer and are neither removed nor disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then
            Return
        End If

        _disposed = True

        ' After this, the layer can still hold controls that no applier claims, so a later Apply
        ' that places them fails the ControlAlreadyAttached check.
        For Each ownedControl As DRAVOLIOControlBase In _owned.ToArray()
            UnregisterOwner(ownedControl)
        Next
        _owned.Clear()
        _ownershipByControl.Clear()
    End Sub

End Class

''' <summary>
''' Shared size tokens for screen regions and command actions; each Resolve method passes the
''' profile through Normalize and scales a base value by that profile's width, height or gap factor.
''' </summary>
Friend NotInheritable Class DRAVOLIOScreenRegionLayoutTokens
    Friend Const SideCombinedMaxShareWithContent As Single = 0.5F
    Friend Const NavigationMaxShareWithContent As Single = 0.36F
    Friend Const InspectorMaxShareWithContent As Single = 0.3F

    Friend Const CommandRegionStructuralHeight As Single = 90.6F
    ''' <summary>
    ''' Evaluated once when the class initializes, so CommandRegionDefaultHeight is 90.6 times the
    ''' Compact profile's height scale.
    ''' </summary>
    Private Shared ReadOnly CommandRegionDefaultHeightSourceScale As Single = DRAVOLIOSizeProfile.Compact.HeightScale

    Private Const CommandActionWidthToButtonRatio As Single = 2.2F
    Private Const CommandActionHeightToButtonRatio As Single = 1.1F
    Private Const CommandActionMinimumWidthToButtonRatio As Single = 1.6F
    Private Const CommandActionOverflowWidthToButtonRatio As Single = 1.0F
    Private Const CommandActionBaseSpacing As Single = 9.0F
    Private Const CommandBackgroundBasePaddingX As Single = 16.0F
    Private Const CommandBackgroundBasePaddingY As Single = 8.0F

    ''' <summary>
    ''' A private constructor keeps the type from being instantiated; it only holds shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property CommandRegionDefaultHeight As Single
        Get
            Return CommandRegionStructuralHeight * CommandRegionDefaultHeightSourceScale
        End Get
    End Property

    ''' <summary>
    ''' The width literals equal 76 times the matching ratio constants: 2.2 × 76 = 167.2, 1.6 × 76 =
    ''' 121.6 and 1.0 × 76 = 76.
    ''' </summary>
    Friend Shared ReadOnly Property CommandActionDefaultWidth As Single
        Get
            Return 167.2F
        End Get
    End Property

    Friend Shared ReadOnly Property CommandActionDefaultHeight As Single
        Get
            Return 46.2F
        End Get
    End Property

    Friend Shared ReadOnly Property CommandActionMinimumDefaultWidth As Single
        Get
            Return 121.6F
        End Get
    End Property

    Friend Shared ReadOnly Property CommandActionOverflowDefaultWidth As Single
        Get
            Return 76.0F
        End Get
    End Property

    ''' <summary>
    ''' Two scales apply: the default already carries the Compact height scale, and the normalized
    ''' profile's HeightScale multiplies it again.
    ''' </summary>
    Friend Shared Function ResolveCommandRegionHeight(ByVal profile As DRAVOLIOSizeProfile) As Single
        Dim resolved As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Return CommandRegionDefaultHeight * resolved.HeightScale
    End Function

    ''' <summary>
    ''' Example: with a WidthScale of 1.25 the width is 167.2 × 1.25 = 209.
    ''' </summary>
    Friend Shared Function ResolveCommandActionWidth(ByVal profile As DRAVOLIOSizeProfile) As Single
        Dim resolved As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Return CommandActionDefaultWidth * resolved.WidthScale
    End Function

    Friend Shared Function ResolveCommandActionHeight(ByVal profile As DRAVOLIOSizeProfile) As Single
        Dim resolved As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Return CommandActionDefaultHeight * resolved.HeightScale
    End Function

    Friend Shared Function ResolveCommandActionMinimumWidth(ByVal profile As DRAVOLIOSizeProfile) As Single
        Dim resolved As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Return CommandActionMinimumDefaultWidth * resolved.WidthScale
    End Function

    Friend Shared Function ResolveCommandActionOverflowWidth(ByVal profile As DRAVOLIOSizeProfile) As Single
        Dim resolved As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Return CommandActionOverflowDefaultWidth * resolved.WidthScale
    End Function

    ''' <summary>
    ''' Spacing follows GapScale rather than the width or height scale.
    ''' </summary>
    Friend Shared Function ResolveCommandActionSpacing(ByVal profile As DRAVOLIOSizeProfile) As Single
        Dim resolved As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Return CommandActionBaseSpacing * resolved.GapScale
    End Function

    ''' <summary>
    ''' Horizontal sides scale with WidthScale and vertical sides with HeightScale, left equal to
    ''' right and top to bottom; a WidthScale of 1.5 gives 16 × 1.5 = 24 on each horizontal side.
    ''' </summary>
    Friend Shared Function ResolveCommandBackgroundPadding(ByVal profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutThickness
        Dim resolved As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Return New DRAVOLIOLayoutThickness(
            CommandBackgroundBasePaddingX * resolved.WidthScale,
            CommandBackgroundBasePaddingY * resolved.HeightScale,
            CommandBackgroundBasePaddingX * resolved.WidthScale,
            CommandBackgroundBasePaddingY * resolved.HeightScale)
    End Function
End Class

End Namespace
