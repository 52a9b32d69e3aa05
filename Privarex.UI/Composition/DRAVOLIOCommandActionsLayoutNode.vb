' Lays out a row of command action controls and shrinks them toward a minimum width. When even the
' minimum width does not fit, the trailing actions move behind an overflow button. Measure reports
' the width that all visible actions would take at the preferred width. Arrange asks
' ResolveFitPlan how many actions fit, places them left to right and then adds the overflow
' button. Arrange records the actions it pushed out in _lastOverflowActions. Pressing the overflow
' button hands that list to the presenter that DRAVOLIOCommandActionsOverflowPresenterRegistry
' holds for the button's host, so the shown list comes from the most recent Arrange.
Imports SkiaSharp
Imports Privarex.UI.Layout
Imports Privarex.UI.Controls

Namespace Composition
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOCommandActionsLayoutNode
        Inherits DRAVOLIOLayoutNodeBase

        ''' <summary>
        ''' Each node creates this button once and reuses it on every Arrange. It is not part of
        ''' Items, so Measure and CountVisibleActions never count it.
        ''' </summary>
        Private ReadOnly _overflowButton As DRAVOLIOButton
        ''' <summary>
        ''' Holds the controls hidden by the last Arrange, in visible order. Each Arrange clears it
        ''' first, so after an early return it is empty and pressing the overflow button does
        ''' nothing.
        ''' </summary>
        Private ReadOnly _lastOverflowActions As New List(Of DRAVOLIOControlBase)()

        Friend Sub New(actions As IEnumerable(Of DRAVOLIOControlBase),
               Optional spacing As Single = 0,
               Optional padding As DRAVOLIOLayoutThickness = Nothing)
            ' CreateItems must be Shared because it runs inside the base constructor call, before
            ' this instance exists.
            MyBase.New(CreateItems(actions), spacing, padding, DRAVOLIOLayoutAlignment.Center)

            _overflowButton = DRAVOLIOButton.Create("⋯").AsSubtle()
            _overflowButton.Name = "DRAVOLIO_CommandActions_Overflow"
            ' Arrange places this button with OwnedByComposition ownership, while the action items
            ' are created as Borrowed.
            _overflowButton.CompositionLifetimeOwnedInternal = True
            ' The handler ignores its button argument and reads _lastOverflowActions when the
            ' button is pressed, not when the node is built.
            _overflowButton.WithCommand(Sub(button) PresentOverflow())
        End Sub

        Public Overrides Function Measure(context As DRAVOLIOLayoutMeasureContext) As SKSize
            If context Is Nothing Then
                ' A missing context is replaced with one whose available size is empty, so
                ' ValidateCommon always receives an instance.
                context = New DRAVOLIOLayoutMeasureContext(SKSize.Empty)
            End If

            ValidateCommon(context, NameOf(DRAVOLIOCommandActionsLayoutNode))

            Dim profile = DRAVOLIORuntimeSizeProfileService.Current
            Dim actionWidth = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionWidth(profile)
            Dim actionHeight = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionHeight(profile)
            Dim visibleActionCount = CountVisibleActions()
            Dim contentWidth As Single = 0

            If visibleActionCount > 0 Then
                ' Example: three visible actions at width 100 with Spacing 8 give 300 + 16 = 316,
                ' and zero actions give 0, which leaves only the padding. This size ignores
                ' shrinking and the overflow button, which only Arrange decides.
                contentWidth = actionWidth * visibleActionCount + (Spacing * Math.Max(0, visibleActionCount - 1))
            End If

            Return New SKSize(contentWidth + Padding.Horizontal, actionHeight + Padding.Vertical)
        End Function

        Public Overrides Function Arrange(context As DRAVOLIOLayoutArrangeContext) As DRAVOLIOLayoutArrangeResult
            Dim result As New DRAVOLIOLayoutArrangeResult()
            ' The list is cleared before any early return, so a failed or empty arrange leaves no
            ' stale overflow actions behind.
            _lastOverflowActions.Clear()

            If context Is Nothing OrElse context.BoundsLogical.IsEmpty Then
                Return result
            End If

            Dim contentRect = ResolveContentRect(context.BoundsLogical, Padding)
            If contentRect.IsEmpty Then
                Return result
            End If

            Dim visible = CollectVisibleItems(Items)
            If visible.Count = 0 Then
                Return result
            End If

            Dim profile = DRAVOLIORuntimeSizeProfileService.Current
            Dim preferredActionWidth = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionWidth(profile)
            Dim minimumActionWidth = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionMinimumWidth(profile)
            Dim overflowActionWidth = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionOverflowWidth(profile)
            ' Actions are never taller than the content box, which keeps the vertical centering
            ' offset below from going negative.
            Dim actionHeight = Math.Min(DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionHeight(profile), contentRect.Height)

            If actionHeight <= 0 OrElse contentRect.Width <= 0 Then
                Return result
            End If

            ' An empty plan means that not even the overflow button fits, so nothing is placed.
            Dim fitPlan = ResolveFitPlan(visible.Count, contentRect.Width, preferredActionWidth, minimumActionWidth, overflowActionWidth, Spacing)
            If fitPlan.VisibleActionCount <= 0 AndAlso Not fitPlan.ShowOverflow Then
                Return result
            End If

            ' Every visible item from index VisibleActionCount onward goes to the overflow list.
            ' When all items fit, the loop range is empty and nothing is added.
            RememberOverflowActions(visible, fitPlan.VisibleActionCount)

            ' Centers the row vertically inside the content box. For example, a content height of
            ' 40 with an action height of 32 puts the top 4 below contentRect.Top.
            Dim top = contentRect.Top + Math.Max(0, (contentRect.Height - actionHeight) / 2)
            Dim x = contentRect.Left

            For index = 0 To fitPlan.VisibleActionCount - 1
                Dim actionChild = visible(index)
                Dim childRect = New SKRect(x, top, x + fitPlan.ActionWidth, top + actionHeight)
                ArrangeChild(actionChild, childRect, context, result)

                ' x moves past each child plus one Spacing gap, so after the loop it marks where
                ' the overflow button starts.
                x = childRect.Right + Spacing
            Next

            If fitPlan.ShowOverflow Then
                ' The overflow button is clipped to the room left before contentRect.Right, and it
                ' is not placed at all when no room remains.
                Dim overflowWidth = Math.Min(fitPlan.OverflowWidth, Math.Max(0, contentRect.Right - x))
                If overflowWidth > 0 Then
                    Dim childRect = New SKRect(x, top, x + overflowWidth, top + actionHeight)
                    Dim slot = DRAVOLIOLayoutSlotFactory.CreateForControl(
                        _overflowButton,
                        childRect,
                        context.IntegrationContext,
                        _overflowButton.SizeIntent,
                        0)

                    result.Add(New DRAVOLIOLayoutPlacement(_overflowButton, childRect, Nothing, slot, DRAVOLIOLayoutControlOwnership.OwnedByComposition))
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Turns the action controls into layout items whose width may range from the minimum to
        ''' the preferred action width, with a fixed height. A Nothing sequence gives an empty list.
        ''' </summary>
        Private Shared Function CreateItems(actions As IEnumerable(Of DRAVOLIOControlBase)) As IEnumerable(Of DRAVOLIOLayoutItem)
            Dim items As New List(Of DRAVOLIOLayoutItem)()
            Dim seen As New HashSet(Of DRAVOLIOControlBase)()

            If actions Is Nothing Then
                Return items
            End If

            For Each action In actions
                ' Null actions are skipped, and HashSet.Add returns False for a control already
                ' seen, so a control listed twice yields only one item.
                If action Is Nothing OrElse Not seen.Add(action) Then
                    Continue For
                End If

                Dim profile = DRAVOLIORuntimeSizeProfileService.Current
                Dim minActionWidth = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionMinimumWidth(profile)
                Dim actionWidth = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionWidth(profile)
                Dim actionHeight = DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionHeight(profile)

                items.Add(DRAVOLIOComposition.Item(
                    action,
                    DRAVOLIOSizePolicy.Range(minActionWidth, actionWidth),
                    DRAVOLIOSizePolicy.Fixed(actionHeight),
                    DRAVOLIOLayoutAlignment.Center,
                    Nothing,
                    String.Empty,
                    DRAVOLIOLayoutControlOwnership.Borrowed))
            Next

            Return items
        End Function

        ''' <summary>
        ''' Counts only non-null items that report IsVisibleForLayout, which matches the items that
        ''' Arrange lays out.
        ''' </summary>
        Private Function CountVisibleActions() As Integer
            Dim count = 0

            For Each item In Items
                If item IsNot Nothing AndAlso item.IsVisibleForLayout Then
                    count += 1
                End If
            Next

            Return count
        End Function

        ''' <summary>
        ''' Appends the controls behind the overflow button, starting at the first index that the
        ''' fit plan did not show. It expects _lastOverflowActions to have been cleared by the
        ''' caller.
        ''' </summary>
        Private Sub RememberOverflowActions(visible As List(Of DRAVOLIOLayoutItem), visibleActionCount As Integer)
            If visible Is Nothing Then
                Return
            End If

            ' A negative count is treated as 0, so every visible item would overflow.
            For index = Math.Max(0, visibleActionCount) To visible.Count - 1
                Dim item = visible(index)
                If item IsNot Nothing AndAlso item.Control IsNot Nothing Then
                    _lastOverflowActions.Add(item.Control)
                End If
            Next
        End Sub

        Private Sub PresentOverflow()
            If _lastOverflowActions.Count = 0 Then
                Return
            End If

            ' AsReadOnly wraps the live list without copying it, so the presenter sees whatever a
            ' later Arrange puts there. The Boolean result of TryPresent is ignored.
            DRAVOLIOCommandActionsOverflowPresenterRegistry.TryPresent(_overflowButton, _lastOverflowActions.AsReadOnly())
        End Sub

        ''' <summary>
        ''' Holds the outcome of ResolveFitPlan. The constructor clamps a negative count to 0 and
        ''' turns invalid or negative widths into 0, and Empty describes a plan where nothing is
        ''' shown.
        ''' </summary>
        Private NotInheritable Class DRAVOLIOCommandActionsFitPlan
            Friend Sub New(visibleActionCount As Integer, actionWidth As Single, showOverflow As Boolean, overflowWidth As Single)
                Me.VisibleActionCount = Math.Max(0, visibleActionCount)
                Me.ActionWidth = SafeLength(actionWidth)
                Me.ShowOverflow = showOverflow
                Me.OverflowWidth = SafeLength(overflowWidth)
            End Sub

            Friend ReadOnly Property VisibleActionCount As Integer
            Friend ReadOnly Property ActionWidth As Single
            Friend ReadOnly Property ShowOverflow As Boolean
            Friend ReadOnly Property OverflowWidth As Single

            Friend Shared Function Empty() As DRAVOLIOCommandActionsFitPlan
                Return New DRAVOLIOCommandActionsFitPlan(0, 0, False, 0)
            End Function
        End Class

        ''' <summary>
        ''' Tries three stages in order: all actions at the preferred width, then all actions shrunk
        ''' evenly but not below the minimum, then fewer actions plus an overflow slot. It returns
        ''' the first stage that fits, or an empty plan.
        ''' </summary>
        Private Shared Function ResolveFitPlan(actionCount As Integer,
                                               availableWidth As Single,
                                               preferredActionWidth As Single,
                                               minimumActionWidth As Single,
                                               overflowActionWidth As Single,
                                               spacing As Single) As DRAVOLIOCommandActionsFitPlan
            Dim requestedActionCount = Math.Max(0, actionCount)
            Dim width = SafeLength(availableWidth)
            Dim preferredWidth = SafePositive(preferredActionWidth, 1)
            ' The minimum width is capped at the preferred width, and a non-positive or invalid
            ' minimum falls back to the preferred width.
            Dim actionMinimumWidth = Math.Min(preferredWidth, SafePositive(minimumActionWidth, preferredWidth))
            ' The overflow width is capped at the preferred width, and an invalid overflow width
            ' falls back to the minimum action width, so it always stays above 0.
            Dim overflowWidth = Math.Min(preferredWidth, SafePositive(overflowActionWidth, actionMinimumWidth))
            Dim gap = SafeLength(spacing)

            If requestedActionCount <= 0 OrElse width <= 0 Then
                Return DRAVOLIOCommandActionsFitPlan.Empty()
            End If

            ' Example: 4 actions at 100 with a gap of 8 need 424. A width of 424 or more keeps
            ' every action at the preferred size.
            Dim fullWidth = preferredWidth * requestedActionCount + gap * Math.Max(0, requestedActionCount - 1)
            If fullWidth <= width Then
                Return New DRAVOLIOCommandActionsFitPlan(requestedActionCount, preferredWidth, False, 0)
            End If

            ' Example: with 4 actions, a gap of 8 and a width of 380, the shrunk width is (380 -
            ' 24) / 4 = 89. That is at least the minimum of 60, so all 4 actions stay at width 89.
            Dim shrunkWidth = (width - gap * Math.Max(0, requestedActionCount - 1)) / requestedActionCount
            If shrunkWidth >= actionMinimumWidth Then
                Return New DRAVOLIOCommandActionsFitPlan(
                    requestedActionCount,
                    Math.Min(preferredWidth, shrunkWidth),
                    False,
                    0)
            End If

            ' Example: width 250, preferred 100, minimum 60, overflow 40 and gap 8. The shrunk
            ' width of 56.5 is too small. With visibleCount 3 there are 4 slots, so (250 - 40 -
            ' 24) / 3 = 62, which gives 3 actions at 62 plus a 40-wide overflow slot.
            For visibleCount = requestedActionCount - 1 To 0 Step -1
                Dim hasOverflow = visibleCount < requestedActionCount
                Dim slotCount = visibleCount + If(hasOverflow, 1, 0)
                Dim gapWidth = gap * Math.Max(0, slotCount - 1)
                Dim availableActionWidth = width - If(hasOverflow, overflowWidth, 0) - gapWidth

                ' With no actions left, the plan becomes just the overflow button, provided its
                ' width fits. Otherwise the loop ends and the empty plan is returned.
                If visibleCount = 0 Then
                    If overflowWidth <= width Then
                        Return New DRAVOLIOCommandActionsFitPlan(0, 0, True, overflowWidth)
                    End If

                    Continue For
                End If

                ' This stage is skipped when the overflow slot and the gaps already use up all the
                ' width.
                If availableActionWidth <= 0 Then
                    Continue For
                End If

                Dim actionWidth = availableActionWidth / visibleCount
                If actionWidth >= actionMinimumWidth Then
                    Return New DRAVOLIOCommandActionsFitPlan(
                        visibleCount,
                        Math.Min(preferredWidth, actionWidth),
                        hasOverflow,
                        overflowWidth)
                End If
            Next

            Return DRAVOLIOCommandActionsFitPlan.Empty()
        End Function

        ''' <summary>
        ''' Turns NaN, infinity and negative values into 0. Zero and positive finite values pass
        ''' through unchanged.
        ''' </summary>
        Private Shared Function SafeLength(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0 Then
                Return 0
            End If

            Return value
        End Function

        ''' <summary>
        ''' Unlike SafeLength, this also rejects 0 and returns the fallback instead, clamped so the
        ''' result is never negative.
        ''' </summary>
        Private Shared Function SafePositive(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0 Then
                Return Math.Max(0, fallback)
            End If

            Return value
        End Function
    End Class

    ''' <summary>
    ''' Maps each theme host to the callback that shows a command row's overflow actions. The layout
    ''' node reaches it through the overflow button's Host.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandActionsOverflowPresenterRegistry
        Friend Delegate Sub OverflowPresenter(anchorControl As DRAVOLIOControlBase, overflowActions As IReadOnlyList(Of DRAVOLIOControlBase))

        ''' <summary>
        ''' Holds one presenter per host. All access goes through _syncRoot because registration and
        ''' presentation may come from different threads.
        ''' </summary>
        Private Shared ReadOnly _presenters As New Dictionary(Of Theming.ThemeHost, OverflowPresenter)()
        Private Shared ReadOnly _syncRoot As New Object()

        Private Sub New()
        End Sub

        Friend Shared Sub Register(host As Theming.ThemeHost, presenter As OverflowPresenter)
            If host Is Nothing OrElse presenter Is Nothing Then
                Return
            End If

            SyncLock _syncRoot
                ' Registering again for the same host replaces the earlier presenter. Calls with a
                ' null host or null presenter are ignored.
                _presenters(host) = presenter
            End SyncLock
        End Sub

        Friend Shared Sub Unregister(host As Theming.ThemeHost)
            If host Is Nothing Then
                Return
            End If

            SyncLock _syncRoot
                If _presenters.ContainsKey(host) Then
                    _presenters.Remove(host)
                End If
            End SyncLock
        End Sub

        Friend Shared Function TryPresent(anchorControl As DRAVOLIOControlBase, overflowActions As IReadOnlyList(Of DRAVOLIOControlBase)) As Boolean
            If anchorControl Is Nothing OrElse overflowActions Is Nothing OrElse overflowActions.Count = 0 Then
                Return False
            End If

            Dim presenter As OverflowPresenter = Nothing
            Dim host = anchorControl.Host
            If host Is Nothing Then
                Return False
            End If

            ' The lock covers only the lookup. The presenter is invoked after the lock is
            ' released, so a presenter that calls Register or Unregister does not run inside this
            ' lock.
            SyncLock _syncRoot
                If Not _presenters.TryGetValue(host, presenter) Then
                    Return False
                End If
            End SyncLock

            If presenter Is Nothing Then
                Return False
            End If

            ' True means that a presenter was found and called, not that it showed anything.
            presenter(anchorControl, overflowActions)
            Return True
        End Function
    End Class
End Namespace
