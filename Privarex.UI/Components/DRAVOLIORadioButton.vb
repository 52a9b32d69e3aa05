' Renders a SkiaSharp radio button and keeps only one button checked per group by using a registry
' of weak references that all instances share, guarded by one lock. Checking a button unchecks
' every other registered button that has the same Host object and the same trimmed group name,
' compared ordinally. Mouse and keyboard handlers ask the policy class whether to act, then route
' through the Checked setter, which unchecks peers, raises CheckedChanged and invalidates. Render
' stores its pixel bounds so hit testing can rebuild the same layout through the layout helper and
' accept only points inside the bullet-and-text strip. A button joins the registry when it is
' attached and leaves it on detach or dispose, so group exclusion only reaches attached buttons.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Motion
Imports Privarex.UI.Theming
Imports Privarex.UI.Architecture
Imports Privarex.UI.Values
Imports Privarex.UI.Diagnostics

Namespace Components

''' <summary>
''' Takes part in layout through both sizing interfaces, and exposes fluent With* methods that each
''' return Me so a caller can chain setup calls.
''' </summary>
Public NotInheritable Class DRAVOLIORadioButton
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant
    Implements IMASIntrinsicSizeContract

    ''' <summary>
    ''' Resolved once for the whole type, when the class is first used, and passed to every Draw
    ''' call; an exception from the resolver surfaces as a type initialization failure.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIORadioButton))

    Private ReadOnly _painter As New RadioButtonPainter()

    ''' <summary>
    ''' Lock shared by every instance; each read or write of _registry happens while holding it.
    ''' </summary>
    Private Shared ReadOnly _groupSync As New Object()
    ''' <summary>
    ''' Weak references let the registry track buttons without keeping them alive; dead entries are
    ''' pruned during registration, unregistration and snapshots.
    ''' </summary>
    Private Shared ReadOnly _registry As New List(Of WeakReference(Of DRAVOLIORadioButton))()

    Private _text As String = String.Empty
    Private _groupName As String = String.Empty
    Private _checked As Boolean

    Private _isHover As Boolean
    Private _isPressed As Boolean
    Private _hasFocus As Boolean
    ''' <summary>
    ''' Runs the short press-release pulse after a click or key selection; at most one exists at a
    ''' time because starting a new pulse disposes the old runner first.
    ''' </summary>
    Private _pressPulseRunner As DRAVOLIOMotionTimelineRunner
    ''' <summary>
    ''' Keeps the pressed look after the pointer or key is released; Render shows the button as
    ''' pressed when either this flag or _isPressed is set.
    ''' </summary>
    Private _motionPressActive As Boolean

    ''' <summary>
    ''' Last pixel rectangle handed to Render, reused by PreciseHitTest; it is reset to empty on
    ''' detach and dispose so hit testing falls back to GetPixelBounds.
    ''' </summary>
    Private _lastRenderBoundsPx As SKRect = SKRect.Empty

    Public Event CheckedChanged As EventHandler

    Public Sub New()
    End Sub

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            ' Null becomes empty; assigning an equal value returns early, so neither TextChanged
            ' nor a repaint fires.
            Dim normalized As String = DRAVOLIORadioButtonGroupPolicy.NormalizeText(value)
            If _text = normalized Then
                Exit Property
            End If

            _text = normalized
            RaiseTextChanged()
            InvalidateVisual()
        End Set
    End Property

    Public Property GroupName As String
        Get
            Return _groupName
        End Get
        Set(value As String)
            ' Names are trimmed, so " A " and "A" end up in the same group.
            Dim normalized As String = DRAVOLIORadioButtonGroupPolicy.NormalizeGroupName(value)
            If String.Equals(_groupName, normalized, StringComparison.Ordinal) Then
                Exit Property
            End If

            _groupName = normalized

            ' A checked button moving into a group unchecks that group's current selection, so
            ' each group keeps at most one checked button; its old group is left as it is.
            If _checked Then
                UncheckPeersInSameGroup()
            End If

            InvalidateVisual()
        End Set
    End Property

    Public Property Checked As Boolean
        Get
            Return _checked
        End Get
        Set(value As Boolean)
            If _checked = value Then
                Exit Property
            End If

            _checked = value

            ' Setting False never checks another peer, so a group can end with nothing checked.
            ' Peers raise their CheckedChanged before this button raises its own.
            If _checked Then
                UncheckPeersInSameGroup()
            End If

            RaiseEvent CheckedChanged(Me, EventArgs.Empty)
            InvalidateVisual()
        End Set
    End Property

    ''' <summary>
    ''' Unlike assigning Checked directly, this does nothing while the button is disabled or hidden,
    ''' and it cannot uncheck.
    ''' </summary>
    Public Sub SelectThis()
        If Not DRAVOLIORadioButtonGroupPolicy.CanInteract(Enabled, Visible) Then
            Return
        End If
        If _checked Then
            Return
        End If

        Checked = True
    End Sub

    Public Shared Function Create() As DRAVOLIORadioButton
        Return New DRAVOLIORadioButton()
    End Function

    Friend Shared Function [Default]() As DRAVOLIORadioButton
        Return Create()
    End Function

    ''' <summary>
    ''' Sanitizes the rectangle before storing it, so layout never sees NaN, infinite or negative
    ''' values.
    ''' </summary>
    Friend Function SetBounds(ByVal bounds As SKRect) As DRAVOLIORadioButton
        SetLocalLayoutBoundsInternal(SafeBounds(bounds))
        Return Me
    End Function

    Friend Function WithBounds(ByVal bounds As SKRect) As DRAVOLIORadioButton
        Return SetBounds(bounds)
    End Function

    Friend Function WithBounds(ByVal x As Single, ByVal y As Single, ByVal width As Single, ByVal height As Single) As DRAVOLIORadioButton
        ' For example, x = NaN, y = 5, width = -20, height = 30 gives the rectangle (0, 5, 0, 35):
        ' bad coordinates become 0 and bad extents become 0.
        SetLocalLayoutBoundsInternal(New SKRect(SafeCoordinate(x), SafeCoordinate(y), SafeCoordinate(x) + SafeExtent(width), SafeCoordinate(y) + SafeExtent(height)))
        Return Me
    End Function

    Public Function WithText(ByVal text As String) As DRAVOLIORadioButton
        Me.Text = If(text, String.Empty)
        Return Me
    End Function

    Public Function WithGroup(ByVal name As String) As DRAVOLIORadioButton
        GroupName = If(name, String.Empty)
        Return Me
    End Function

    ''' <summary>
    ''' Goes straight through the Checked setter, so it works even when the button is disabled or
    ''' hidden; SelectRadio applies the interaction check instead.
    ''' </summary>
    Public Function CheckedState(Optional ByVal value As Boolean = True) As DRAVOLIORadioButton
        Checked = value
        Return Me
    End Function

    Public Function [Unchecked]() As DRAVOLIORadioButton
        Checked = False
        Return Me
    End Function

    Public Function SelectRadio() As DRAVOLIORadioButton
        SelectThis()
        Return Me
    End Function

    ''' <summary>
    ''' A null handler is ignored and the builder keeps chaining.
    ''' </summary>
    Friend Function OnCheckedChanged(ByVal handler As EventHandler) As DRAVOLIORadioButton
        If handler IsNot Nothing Then AddHandler CheckedChanged, handler
        Return Me
    End Function

    ''' <summary>
    ''' The action receives the Checked value as it is when the event is raised, which is already
    ''' the new state. The wrapping lambda is not kept anywhere, so this subscription cannot be
    ''' removed later.
    ''' </summary>
    Friend Function OnCheckedChanged(ByVal action As Action(Of DRAVOLIORadioButton, Boolean)) As DRAVOLIORadioButton
        If action Is Nothing Then Return Me
        AddHandler CheckedChanged, Sub(sender, e) action(Me, Checked)
        Return Me
    End Function

    ''' <summary>
    ''' The preferred size and the minimum size each run a full intrinsic measurement and take a
    ''' different field of its result.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' Measures the label within the width left after the bullet, then asks the shared metrics for
    ''' the desired and minimum sizes. The 18, 8 and 4 passed here match the bullet diameter, gap
    ''' and end inset that BuildLayout scales by DPI, so keep both places in step when changing
    ''' them.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim hasText As Boolean = Not String.IsNullOrWhiteSpace(_text)
        Dim availableTextWidth As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveSelectionLabelAvailableWidth(sizeContext.AvailableSize.Width, 18.0F, 8.0F, 4.0F)
        Dim textSize As SKSize = DRAVOLIOLayoutTextMeasureGateway.Measure(sizeContext.IntegrationContext, _text, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, availableTextWidth, False).Size
        Dim controlSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlDesiredSize(18.0F, 18.0F, 24.0F, 8.0F, 4.0F, 4.0F, textSize, hasText, sizeContext.AvailableSize.Width)
        Dim minSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveChoiceControlMinimumSize(18.0F, 18.0F, 24.0F, 8.0F, 4.0F, 18.0F, 4.0F, textSize, hasText)
        ' The maximum size is unbounded in both directions, and a touch hit inset sized from the
        ' desired size and the density is added.
        Return DRAVOLIOSizeResolver.FromMeasured(controlSize, minSize, New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), intent, sizeContext, True, False, DRAVOLIOLayoutInset.Empty, DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset, DRAVOLIOIntrinsicControlSizeMetrics.CreateTouchHitOverflowInset(controlSize, sizeContext.Density), False)
    End Function

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return DRAVOLIORadioButtonGroupPolicy.WantsKeyboardFocus(Enabled, Visible)
    End Function

    ''' <summary>
    ''' Keys are checked in a fixed order: Space or Enter selects, arrows move within the group, and
    ''' Escape cancels a press. Escape returns False when no press is showing, so other handlers
    ''' still receive it.
    ''' </summary>
    Protected Overrides Function OnKeyDown(ByVal ctx As DRAVOLIOThemeContext, ByVal keyCode As Keys) As Boolean
        If Not DRAVOLIORadioButtonGroupPolicy.CanInteract(Enabled, Visible) Then
            Return False
        End If

        If DRAVOLIORadioButtonGroupPolicy.ShouldSelectFromKey(keyCode) Then
            ' Runs even when the button is already checked; in that case SelectThis does nothing
            ' but the pulse still plays as feedback.
            SelectThis()
            PulsePressReleaseMotion()
            Return True
        End If

        If DRAVOLIORadioButtonGroupPolicy.ShouldMovePreviousFromKey(keyCode) Then
            Return MoveSelectionWithinGroup(False)
        End If

        If DRAVOLIORadioButtonGroupPolicy.ShouldMoveNextFromKey(keyCode) Then
            Return MoveSelectionWithinGroup(True)
        End If

        If DRAVOLIORadioButtonGroupPolicy.ShouldCancelFromKey(keyCode) Then
            If _isPressed OrElse _motionPressActive Then
                _isPressed = False
                StopPressMotion(True)
                InvalidateVisual()
                Return True
            End If
        End If

        Return False
    End Function

    Protected Overrides Sub Render(ByVal canvas As SKCanvas, ByVal ctx As DRAVOLIOThemeContext, ByVal pixelBounds As SKRect)
        ' Rectangles of one pixel or less are skipped entirely, and because this returns before
        ' the assignment below, they are not recorded for hit testing either.
        If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
            Return
        End If

        _lastRenderBoundsPx = pixelBounds

        _painter.Draw(canvas, ctx, pixelBounds, _text, If(ctx IsNot Nothing, ctx.Dpi, 1.0F), _isHover, _isPressed OrElse _motionPressActive, _hasFocus, Enabled, _checked, _contract)
    End Sub

    ''' <summary>
    ''' A press only counts with the left button, on an interactive button, inside the
    ''' bullet-and-text strip. It takes focus and shows the pressed state, but checking waits until
    ''' mouse-up.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        If Not DRAVOLIORadioButtonGroupPolicy.CanInteract(Enabled, Visible) Then
            Return False
        End If

        If Not PreciseHitTest(ctx, ptPx) Then
            Return False
        End If

        RequestFocus()
        _isPressed = True
        InvalidateVisual()
        Return True
    End Function

    Protected Overrides Function OnMouseUp(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        If button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        ' The pressed flag is cleared before the hit test, so a press always ends here whatever
        ' the outcome.
        Dim wasPressed As Boolean = _isPressed
        _isPressed = False

        Dim hit As Boolean = PreciseHitTest(ctx, ptPx)

        ' Released inside after a press here: the button becomes checked if it was not, and the
        ' pulse plays. Released outside: the press is cancelled, but the event is still consumed
        ' because it started here.
        If wasPressed AndAlso hit Then
            If Not _checked Then
                Checked = True
            Else
                InvalidateVisual()
            End If

            PulsePressReleaseMotion()
            Return True
        End If

        If wasPressed Then
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Only repaints when the hover state actually flips, so moving within the strip causes no
    ''' redraws.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint)
        Dim hit As Boolean = PreciseHitTest(ctx, ptPx)
        If _isHover <> hit Then
            _isHover = hit
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Leave, cancel and host focus loss clear hover and press but keep keyboard focus.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ByVal ctx As DRAVOLIOThemeContext)
        ResetTransientState(False)
    End Sub

    Protected Overrides Sub OnMouseCancel(ByVal ctx As DRAVOLIOThemeContext)
        ResetTransientState(False)
    End Sub

    Protected Overrides Sub OnHostLostFocus(ByVal ctx As DRAVOLIOThemeContext)
        ResetTransientState(False)
    End Sub

    Protected Overrides Sub OnGotKeyboardFocus()
        If _hasFocus Then
            Return
        End If

        _hasFocus = True
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Clears focus and any press, but leaves hover alone, unlike ResetTransientState.
    ''' </summary>
    Protected Overrides Sub OnLostKeyboardFocus()
        Dim hadTransientState As Boolean = _hasFocus OrElse _isPressed OrElse _motionPressActive
        _hasFocus = False
        _isPressed = False
        StopPressMotion(True)

        If hadTransientState Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Disabling clears every transient state, including focus. The repaint always runs so the
    ''' enabled look updates in either direction.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged()
        If Not Enabled Then
            ResetTransientState(True)
        End If

        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Exclusion runs again after registering, so a button checked before it was attached unchecks
    ''' the registered peers that now share its host and group.
    ''' </summary>
    Protected Overrides Sub OnAttached()
        RegisterSelf()
        If _checked Then
            UncheckPeersInSameGroup()
        End If
    End Sub

    ''' <summary>
    ''' Transient state and cached bounds are cleared before leaving the registry, so a detached
    ''' button neither draws as pressed nor takes part in groups.
    ''' </summary>
    Protected Overrides Sub OnDetached()
        ResetTransientState(True)
        _lastRenderBoundsPx = SKRect.Empty
        UnregisterSelf()
        MyBase.OnDetached()
    End Sub

    ''' <summary>
    ''' Unregisters as well, in case Dispose runs without a detach. Exceptions from disposing the
    ''' painter are swallowed, so MyBase.Dispose still runs.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            UnregisterSelf()
            _lastRenderBoundsPx = SKRect.Empty
            StopPressMotion(True)
            Try
                _painter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
            End Try
        End If

        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Only repaints when something that is drawn actually changed; focus counts only when
    ''' clearFocus asks for it to be cleared.
    ''' </summary>
    Private Sub ResetTransientState(ByVal clearFocus As Boolean)
        Dim hadTransientState As Boolean = _isHover OrElse _isPressed OrElse _motionPressActive OrElse (clearFocus AndAlso _hasFocus)
        _isHover = False
        _isPressed = False
        StopPressMotion(True)

        If clearFocus Then
            _hasFocus = False
        End If

        If hadTransientState Then
            InvalidateVisual()
        End If
    End Sub

    Private Sub PulsePressReleaseMotion()
        If Not DRAVOLIORadioButtonGroupPolicy.CanInteract(Enabled, Visible) Then
            Return
        End If

        ' StopPressMotion(False) disposes any running pulse without clearing the flag, so a
        ' restarted pulse keeps the pressed look without a gap.
        _motionPressActive = True
        StopPressMotion(False)
        _motionPressActive = True

        ' Frame values are not read: frames only trigger repaints, and the completion callback
        ' clears the flag that Render uses.
        Dim pressReleasePlan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.PressRelease, 0.0F, 1.0F)
        _pressPulseRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(Me, "DRAVOLIORadioButton.PressReleasePulse", pressReleasePlan, AddressOf InvalidateVisual, AddressOf ApplyPressMotionFrame, AddressOf CompletePressMotionFrame, Nothing)
        _pressPulseRunner.Start()
        InvalidateVisual()
    End Sub

    Private Sub ApplyPressMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
        If frame Is Nothing Then
            Return
        End If

        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Clears the flag and disposes the runner, so the next repaint draws the button as released.
    ''' </summary>
    Private Sub CompletePressMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
        StopPressMotion(True)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Passing False keeps _motionPressActive as it is, which lets a new pulse replace the old one
    ''' without a visible flicker.
    ''' </summary>
    Private Sub StopPressMotion(ByVal clearPressed As Boolean)
        If _pressPulseRunner IsNot Nothing Then
            _pressPulseRunner.Dispose()
            _pressPulseRunner = Nothing
        End If

        If clearPressed Then
            _motionPressActive = False
        End If
    End Sub

    ''' <summary>
    ''' Candidates are the visible, enabled members of this group, in registry order, which follows
    ''' registration order rather than position on screen. With members [A, B, C] and current C,
    ''' moving forward gives (2 + 1) Mod 3 = 0, which is A. A single member targets itself and still
    ''' returns True.
    ''' </summary>
    Private Function MoveSelectionWithinGroup(ByVal forward As Boolean) As Boolean
        Dim peers() As DRAVOLIORadioButton = SnapshotPeers()
        Dim groupMembers As New List(Of DRAVOLIORadioButton)()

        For Each rb As DRAVOLIORadioButton In peers
            If rb Is Nothing Then
                Continue For
            End If
            If Not rb.Visible Then
                Continue For
            End If
            If Not rb.Enabled Then
                Continue For
            End If
            ' This button matches its own group, so it appears in the list and gives the current
            ' index.
            If rb.IsSameGroupAs(Me) Then
                groupMembers.Add(rb)
            End If
        Next

        If groupMembers.Count = 0 Then
            Return False
        End If

        Dim currentIndex As Integer = -1
        For idx As Integer = 0 To groupMembers.Count - 1
            If ReferenceEquals(groupMembers(idx), Me) Then
                currentIndex = idx
                Exit For
            End If
        Next

        ' A button that is itself hidden or disabled is missing from the list, so the move fails
        ' here.
        If currentIndex < 0 Then
            Return False
        End If

        Dim targetIndex As Integer = DRAVOLIORadioButtonGroupPolicy.ResolveWrappedIndex(currentIndex, groupMembers.Count, forward)
        If targetIndex < 0 OrElse targetIndex >= groupMembers.Count Then
            Return False
        End If

        Dim nextSelected As DRAVOLIORadioButton = groupMembers(targetIndex)
        If nextSelected Is Nothing Then
            Return False
        End If

        ' The setter unchecks the others, including this button, then focus follows the new
        ' selection.
        nextSelected.Checked = True
        RequestFocus(nextSelected)
        Return True
    End Function

    Private Function PreciseHitTest(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint) As Boolean
        If Not DRAVOLIORadioButtonGroupPolicy.CanInteract(Enabled, Visible) Then
            Return False
        End If

        ' Bounds from the last render are preferred; before the first render, the control's
        ' current pixel bounds are used instead.
        Dim bounds As SKRect = _lastRenderBoundsPx
        If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
            bounds = GetPixelBounds(ctx)
        End If
        If bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
            Return False
        End If

        ' The hit area is a full-height strip from the left edge to just past the text, not the
        ' whole control width, so clicks in empty space to the right are ignored.
        Dim layout As RadioButtonLayoutHelper.LayoutInfo = RadioButtonLayoutHelper.BuildLayout(ctx, bounds, _text)
        If layout.InteractiveRect.Width <= 0.0F OrElse layout.InteractiveRect.Height <= 0.0F Then
            Return False
        End If

        Return layout.InteractiveRect.Contains(ptPx)
    End Function

    ''' <summary>
    ''' The snapshot is taken under the lock, but peers are changed outside it, so handlers that
    ''' attach, detach or check buttons do not alter _registry while it is being enumerated.
    ''' </summary>
    Private Sub UncheckPeersInSameGroup()
        Dim peers() As DRAVOLIORadioButton = SnapshotPeers()

        For Each rb As DRAVOLIORadioButton In peers
            If rb Is Nothing Then
                Continue For
            End If
            If ReferenceEquals(rb, Me) Then
                Continue For
            End If
            If Not rb.IsSameGroupAs(Me) Then
                Continue For
            End If

            If rb._checked Then
                ' Uses the quiet setter so the peer does not run its own group scan again.
                rb.SetCheckedFromGroup(False)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matching needs the same Host object by reference and ordinally equal trimmed names, so "A"
    ''' and "a" are different groups. Buttons with empty names on the same host form one group.
    ''' </summary>
    Private Function IsSameGroupAs(ByVal other As DRAVOLIORadioButton) As Boolean
        If other Is Nothing Then
            Return False
        End If

        Return DRAVOLIORadioButtonGroupPolicy.AreSameGroup(Host, other.Host, _groupName, other._groupName)
    End Function

    ''' <summary>
    ''' Changes state and raises the event without unchecking peers; only group exclusion uses it.
    ''' </summary>
    Private Sub SetCheckedFromGroup(ByVal value As Boolean)
        If _checked = value Then
            Return
        End If

        _checked = value
        RaiseEvent CheckedChanged(Me, EventArgs.Empty)
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' A button already in the registry is not added again, so attaching it repeatedly leaves one
    ''' entry.
    ''' </summary>
    Private Shared Sub RegisterSelfInstance(ByVal rb As DRAVOLIORadioButton)
        If rb Is Nothing Then
            Return
        End If

        SyncLock _groupSync
            CleanupDeadEntries_NoLock()

            For Each wr As WeakReference(Of DRAVOLIORadioButton) In _registry
                If wr Is Nothing Then
                    Continue For
                End If

                Dim existing As DRAVOLIORadioButton = Nothing
                If wr.TryGetTarget(existing) Then
                    If ReferenceEquals(existing, rb) Then
                        Return
                    End If
                End If
            Next

            _registry.Add(New WeakReference(Of DRAVOLIORadioButton)(rb))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Walks backwards so RemoveAt does not skip entries; it removes every entry pointing at rb and
    ''' any dead ones found on the way.
    ''' </summary>
    Private Shared Sub UnregisterSelfInstance(ByVal rb As DRAVOLIORadioButton)
        If rb Is Nothing Then
            Return
        End If

        SyncLock _groupSync
            For idx As Integer = _registry.Count - 1 To 0 Step -1
                Dim wr As WeakReference(Of DRAVOLIORadioButton) = _registry(idx)
                If wr Is Nothing Then
                    _registry.RemoveAt(idx)
                    Continue For
                End If

                Dim existing As DRAVOLIORadioButton = Nothing
                If Not wr.TryGetTarget(existing) Then
                    _registry.RemoveAt(idx)
                    Continue For
                End If

                If ReferenceEquals(existing, rb) Then
                    _registry.RemoveAt(idx)
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns strong references in an array, which keeps the peers alive while callers loop over
    ''' them after the lock is released.
    ''' </summary>
    Private Function SnapshotPeers() As DRAVOLIORadioButton()
        Dim alive As New List(Of DRAVOLIORadioButton)()

        SyncLock _groupSync
            CleanupDeadEntries_NoLock()

            For Each wr As WeakReference(Of DRAVOLIORadioButton) In _registry
                If wr Is Nothing Then
                    Continue For
                End If

                Dim rb As DRAVOLIORadioButton = Nothing
                If wr.TryGetTarget(rb) AndAlso rb IsNot Nothing Then
                    alive.Add(rb)
                End If
            Next
        End SyncLock

        Return alive.ToArray()
    End Function

    ''' <summary>
    ''' Callers must already hold _groupSync; the method takes no lock of its own.
    ''' </summary>
    Private Shared Sub CleanupDeadEntries_NoLock()
        For idx As Integer = _registry.Count - 1 To 0 Step -1
            Dim wr As WeakReference(Of DRAVOLIORadioButton) = _registry(idx)
            If wr Is Nothing Then
                _registry.RemoveAt(idx)
                Continue For
            End If

            Dim rb As DRAVOLIORadioButton = Nothing
            If Not wr.TryGetTarget(rb) OrElse rb Is Nothing Then
                _registry.RemoveAt(idx)
            End If
        Next
    End Sub

    Private Sub RegisterSelf()
        RegisterSelfInstance(Me)
    End Sub

    Private Sub UnregisterSelf()
        UnregisterSelfInstance(Me)
    End Sub

    ''' <summary>
    ''' A missing context measures against unbounded space at default density and scale 1.
    ''' </summary>
    Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    ''' <summary>
    ''' Empty input stays empty; otherwise the left and top coordinates and the width and height are
    ''' each sanitized, and the right and bottom edges are rebuilt from them.
    ''' </summary>
    Private Shared Function SafeBounds(ByVal bounds As SKRect) As SKRect
        If bounds.IsEmpty Then
            Return SKRect.Empty
        End If

        Dim left As Single = SafeCoordinate(bounds.Left)
        Dim top As Single = SafeCoordinate(bounds.Top)
        Dim width As Single = SafeExtent(bounds.Width)
        Dim height As Single = SafeExtent(bounds.Height)

        Return New SKRect(left, top, left + width, top + height)
    End Function

    Private Shared Function SafeCoordinate(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 0.0F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Negative sizes are dropped to 0 as well as NaN and infinite ones, so a rebuilt rectangle can
    ''' never be inverted.
    ''' </summary>
    Private Shared Function SafeExtent(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If

        Return value
    End Function

    Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIORadioButton
        SetSize(sizeIntent)
        Return Me
    End Function


End Class

''' <summary>
''' Stateless rules for interaction, keys, grouping and index wrapping, shared by every radio
''' button.
''' </summary>
Friend NotInheritable Class DRAVOLIORadioButtonGroupPolicy
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeText(ByVal value As String) As String
        Return If(value, String.Empty)
    End Function

    Friend Shared Function NormalizeGroupName(ByVal value As String) As String
        Return If(value, String.Empty).Trim()
    End Function

    Friend Shared Function CanInteract(ByVal isEnabled As Boolean, ByVal isVisible As Boolean) As Boolean
        Return isEnabled AndAlso isVisible
    End Function

    Friend Shared Function WantsKeyboardFocus(ByVal isEnabled As Boolean, ByVal isVisible As Boolean) As Boolean
        Return CanInteract(isEnabled, isVisible)
    End Function

    Friend Shared Function ShouldSelectFromKey(ByVal keyCode As Keys) As Boolean
        Return keyCode = Keys.Space OrElse keyCode = Keys.Enter
    End Function

    Friend Shared Function ShouldCancelFromKey(ByVal keyCode As Keys) As Boolean
        Return keyCode = Keys.Escape
    End Function

    Friend Shared Function ShouldMovePreviousFromKey(ByVal keyCode As Keys) As Boolean
        Return keyCode = Keys.Left OrElse keyCode = Keys.Up
    End Function

    Friend Shared Function ShouldMoveNextFromKey(ByVal keyCode As Keys) As Boolean
        Return keyCode = Keys.Right OrElse keyCode = Keys.Down
    End Function

    ''' <summary>
    ''' Both names are normalized again, so callers can pass raw, untrimmed values.
    ''' </summary>
    Friend Shared Function AreSameGroup(ByVal hostA As Object, ByVal hostB As Object, ByVal groupNameA As String, ByVal groupNameB As String) As Boolean
        If Not Object.ReferenceEquals(hostA, hostB) Then
            Return False
        End If

        Return String.Equals(NormalizeGroupName(groupNameA), NormalizeGroupName(groupNameB), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' An out-of-range current index is treated as 0, so with current 5 and count 3, moving forward
    ''' gives 1. Moving backward from 0 with count 3 gives (0 - 1 + 3) Mod 3 = 2. A count of 0 or
    ''' less returns -1.
    ''' </summary>
    Friend Shared Function ResolveWrappedIndex(ByVal currentIndex As Integer, ByVal count As Integer, ByVal forward As Boolean) As Integer
        If count <= 0 Then
            Return -1
        End If

        If currentIndex < 0 OrElse currentIndex >= count Then
            currentIndex = 0
        End If

        If forward Then
            Return (currentIndex + 1) Mod count
        Else
            Return ((currentIndex - 1) + count) Mod count
        End If
    End Function
End Class

Friend NotInheritable Class RadioButtonLayoutHelper
    Private Sub New()
    End Sub

    Friend Structure LayoutInfo
        Friend Host As SKRect
        Friend BulletRect As SKRect
        Friend TextRect As SKRect
        Friend InteractiveRect As SKRect
    End Structure

    ''' <summary>
    ''' All sizes are scaled by DPI. At DPI 1.5 with bounds (10, 0, 210, 30) and text 60 px wide,
    ''' ignoring snapping: the bullet is 27 px and sits at (10, 1.5, 37, 28.5), the text starts at
    ''' 49, the text rectangle ends at 115, and the hit rectangle is (10, 0, 118, 30).
    ''' </summary>
    Friend Shared Function BuildLayout(ByVal ctx As DRAVOLIOThemeContext, ByVal boundsPx As SKRect, ByVal text As String) As LayoutInfo
        Dim dpi As Single = ResolveDpi(ctx)

        Dim result As LayoutInfo = New LayoutInfo()
        result.Host = boundsPx
        result.BulletRect = SKRect.Empty
        result.TextRect = SKRect.Empty
        result.InteractiveRect = SKRect.Empty

        If boundsPx.Width <= 0.0F OrElse boundsPx.Height <= 0.0F Then
            Return result
        End If

        Dim bulletD As Single = 18.0F * dpi
        Dim gap As Single = 8.0F * dpi
        Dim endInset As Single = 4.0F * dpi
        ' The hit area reaches a little past the text, and never less than the text inset.
        Dim interactiveExtent As Single = Math.Max(6.0F * dpi, endInset)

        Dim midY As Single = boundsPx.MidY
        Dim bulletTop As Single = midY - (bulletD * 0.5F)
        Dim bulletRect As New SKRect(boundsPx.Left, bulletTop, boundsPx.Left + bulletD, bulletTop + bulletD)
        bulletRect = PixelSnap.SnapRectHalf(bulletRect)

        Dim hasText As Boolean = Not String.IsNullOrWhiteSpace(text)
        Dim textLeft As Single = bulletRect.Right + If(hasText, gap, 0.0F)
        Dim textMeasuredWidth As Single = If(hasText, MeasureTextWidthPx(ctx, text, dpi), 0.0F)
        Dim textRight As Single
        If hasText Then
            ' Long text is clipped at the control's right edge, and Math.Max below keeps the
            ' rectangle from inverting.
            textRight = Math.Min(textLeft + textMeasuredWidth + endInset, boundsPx.Right)
        Else
            textRight = textLeft
        End If
        Dim textRect As New SKRect(textLeft, boundsPx.Top, Math.Max(textLeft, textRight), boundsPx.Bottom)

        Dim interactiveRight As Single
        If hasText Then
            interactiveRight = textLeft + textMeasuredWidth + interactiveExtent
        Else
            ' Without text, only the bullet column is clickable.
            interactiveRight = bulletRect.Right
        End If

        interactiveRight = Math.Min(interactiveRight, boundsPx.Right)
        Dim interactiveRect As New SKRect(boundsPx.Left, boundsPx.Top, Math.Max(boundsPx.Left, interactiveRight), boundsPx.Bottom)

        result.BulletRect = bulletRect
        result.TextRect = textRect
        result.InteractiveRect = interactiveRect

        Return result
    End Function

    ''' <summary>
    ''' Without typography, the width is estimated as 7 px per character scaled by DPI, so "Yes" at
    ''' DPI 2 measures 42.
    ''' </summary>
    Private Shared Function MeasureTextWidthPx(ByVal ctx As DRAVOLIOThemeContext, ByVal text As String, ByVal dpi As Single) As Single
        If String.IsNullOrEmpty(text) Then
            Return 0.0F
        End If

        If ctx IsNot Nothing AndAlso ctx.Typography IsNot Nothing Then
            Using paint As SKPaint = ctx.Typography.CreatePaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Body, SKColors.Black)
                If paint IsNot Nothing Then
                    PrepareMeasurementPaint(paint)
                    Return Math.Max(0.0F, TextRendering.DRAVOLIOShapedText.MeasureWidth(text, paint))
                End If
            End Using
        End If

        Return text.Length * 7.0F * dpi
    End Function

    ''' <summary>
    ''' Sets anti-aliasing and dithering on the paint before it is used for measuring.
    ''' </summary>
    Private Shared Sub PrepareMeasurementPaint(ByVal paint As SKPaint)
        If paint Is Nothing Then
            Return
        End If

        paint.IsAntialias = True
        paint.IsDither = True
    End Sub

    ''' <summary>
    ''' A null context gives DPI 1; any other value goes through PixelSnap.SafeDpi.
    ''' </summary>
    Private Shared Function ResolveDpi(ByVal ctx As DRAVOLIOThemeContext) As Single
        If ctx Is Nothing Then
            Return 1.0F
        End If

        Return PixelSnap.SafeDpi(ctx.Dpi)
    End Function
End Class
End Namespace
