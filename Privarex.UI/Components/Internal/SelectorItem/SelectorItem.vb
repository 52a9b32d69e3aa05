Imports System.Runtime.CompilerServices

Imports SkiaSharp

Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Scroll
Imports Privarex.UI.SkiaScroll
Imports Privarex.UI.Theming
Imports Privarex.UI.General
Imports Privarex.UI.Diagnostics

Namespace Components.Internal.SelectorItem

    Friend NotInheritable Class SelectorItem
        Implements IDisposable

        Private ReadOnly __items As List(Of DRAVOLIOSelectorItemEntry) = New List(Of DRAVOLIOSelectorItemEntry)()
        Private ReadOnly __itemsView As IReadOnlyList(Of DRAVOLIOSelectorItemEntry)

        ''' <summary>
        ''' Fired after the active selection changes through user interaction or
        ''' explicit selection APIs.
        ''' </summary>
        Friend Event SelectionChanged As EventHandler

        Friend Sub New(Optional invalidate As Action = Nothing)
            __invalidate = invalidate
            ' AsReadOnly wraps the live list, so callers see later changes through this view.
            __itemsView = __items.AsReadOnly()
            __renderer = New SelectorItemRenderer(__primitives)

        End Sub

        ''' <summary>
        ''' Read-only snapshot view of the current items.
        ''' </summary>
        Friend ReadOnly Property Items As IReadOnlyList(Of DRAVOLIOSelectorItemEntry)
            Get
                Return Me.__itemsView
            End Get
        End Property

        ''' <summary>
        ''' Number of items currently stored in the control.
        ''' </summary>
        Friend ReadOnly Property ItemCount As Integer
            Get
                Return Me.__items.Count
            End Get
        End Property

        ''' <summary>
        ''' Currently selected item index. -1 when nothing is selected or the list is empty.
        ''' </summary>
        Friend Property SelectedIndex As Integer
            Get
                Return Me.__selectedIndex
            End Get
            Set(ByVal value As Integer)
                ' Out-of-range values are clamped rather than rejected, so setting -1 clears the
                ' selection.
                Me.SetSelectedIndexCore(value, raiseChanged:=True, invalidate:=True)
            End Set
        End Property

        ''' <summary>
        ''' Replaces the complete item list and resets hover and press state.
        ''' The active selection index is clamped to the new item range.
        ''' </summary>
        Friend Sub SetItems(items As IEnumerable(Of DRAVOLIOSelectorItemEntry))
            If Me.__disposed Then
                Return
            End If

            Dim previousIndex = Me.__selectedIndex
            Dim previousSelectedId = Me.CurrentSelectedId()
            Dim snapshot As New List(Of DRAVOLIOSelectorItemEntry)()
            Dim seenIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            If items IsNot Nothing Then
                For Each item In items
                    If item Is Nothing Then
                        Continue For
                    End If

                    ' Ids are compared case-insensitively after trimming, so "Home" and "home "
                    ' collide. Validation runs for the whole input before __items is touched, so a
                    ' duplicate throws and leaves the current list, selection and motion
                    ' untouched.
                    ValidateUniqueId(seenIds, item.Id)
                    snapshot.Add(item)
                Next
            End If

            ' The underline slide refers to indices of the old list, so it is cancelled before the
            ' list is replaced.
            Me.StopSelectionMotion()
            Me.__items.Clear()
            Me.__items.AddRange(snapshot)
            ' The selection keeps its old index, not its old id. With index 5 selected and three
            ' new items, the selection becomes 2. An empty list gives -1.
            Me.__selectedIndex = Me.ClampIndex(Me.__selectedIndex)
            Me.__hoverIndex = -1
            Me.__pressedIndex = -1

            Dim currentSelectedId = Me.CurrentSelectedId()
            ' The event fires when the index moved, or when the same index now holds a different
            ' id. Keeping index 1 while item 1 changes from "a" to "b" still raises it.
            If previousIndex <> Me.__selectedIndex OrElse
               Not String.Equals(previousSelectedId, currentSelectedId, StringComparison.OrdinalIgnoreCase) Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If

            Me.SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Appends a single item.
        ''' </summary>
        Friend Sub AddItem(item As DRAVOLIOSelectorItemEntry)
            If Me.__disposed Then
                Return
            End If

            If item Is Nothing Then
                Throw New ArgumentNullException(NameOf(item))
            End If

            ' Every existing id is revalidated along with the new one, so each add costs a pass
            ' over the list. A duplicate throws before anything is added. The selection is left
            ' unchanged, so adding to an empty list keeps it at -1.
            Me.EnsureIdNotAlreadyUsed(item.Id)
            Me.StopSelectionMotion()
            Me.__items.Add(item)
            Me.__hoverIndex = -1
            Me.__pressedIndex = -1
            Me.SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Removes every item.
        ''' </summary>
        Friend Sub ClearItems()
            Me.SetItems(Nothing)
        End Sub

        ''' <summary>
        ''' Returns False and raises nothing when the clamped value equals the current selection.
        ''' The slide starts before SelectionChanged is raised, so handlers already see the new
        ''' motion state.
        ''' </summary>
        Private Function SetSelectedIndexCore(value As Integer, raiseChanged As Boolean, invalidate As Boolean) As Boolean
            Dim resolved = Me.ClampIndex(value)
            If resolved = Me.__selectedIndex Then
                Return False
            End If

            Dim previousIndex = Me.__selectedIndex
            Me.__selectedIndex = resolved
            Me.StartSelectionMotion(previousIndex, resolved)

            If raiseChanged Then
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            End If
            If invalidate Then
                Me.SafeInvalidate()
            End If

            Return True
        End Function

        Private Function ClampIndex(value As Integer) As Integer
            If Me.__items.Count <= 0 Then
                Return -1
            End If
            ' Any negative value clears the selection, and values past the end pick the last item.
            ' With three items, -5 gives -1 and 99 gives 2.
            If value < 0 Then
                Return -1
            End If
            If value >= Me.__items.Count Then
                Return Me.__items.Count - 1
            End If
            Return value
        End Function

        Private Function CurrentSelectedId() As String
            If Me.__selectedIndex < 0 OrElse Me.__selectedIndex >= Me.__items.Count Then
                Return String.Empty
            End If

            Dim item = Me.__items(Me.__selectedIndex)
            Return If(item Is Nothing, String.Empty, item.Id)
        End Function

        Private Shared Sub ValidateUniqueId(ids As HashSet(Of String), id As String)
            If ids Is Nothing Then
                Throw New ArgumentNullException(NameOf(ids))
            End If

            Dim normalized = (If(id, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Throw New ArgumentException("Selector item id cannot be empty.", NameOf(id))
            End If

            If Not ids.Add(normalized) Then
                Throw New ArgumentException("Duplicate selector item id: " & normalized, NameOf(id))
            End If
        End Sub

        Private Sub EnsureIdNotAlreadyUsed(id As String)
            Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each item In Me.__items
                If item Is Nothing Then
                    Continue For
                End If
                ValidateUniqueId(ids, item.Id)
            Next

            ValidateUniqueId(ids, id)
        End Sub

        '------------------------------------------------------------------------------
        ' Layout tuning (DIP)
        '------------------------------------------------------------------------------
        Private __outerPaddingDip As Single = 12.0F
        Private __contentPadXDip As Single = 24.0F
        Private __chipPreferredRowDip As Single = 42.0F
        Private __chipMinRowDip As Single = 36.0F
        Private __chipMaxRowDip As Single = 50.0F
        Private __surfaceVisible As Boolean = True

        ''' <summary>
        ''' Inner padding between the control bounds and the dropdown widget
        ''' (DIP, multiplied by Dpi at render time).
        ''' </summary>
        Friend Property OuterPadding As Single
            Get
                Return Me.__outerPaddingDip
            End Get
            Set(ByVal value As Single)
                Me.__outerPaddingDip = NormalizeDip(value, 0.0F, 48.0F, 12.0F)
            End Set
        End Property

        ''' <summary>
        ''' Horizontal padding base forwarded to the layout helper (DIP, multiplied
        ''' by Dpi at render time).
        ''' </summary>
        Friend Property ContentPadX As Single
            Get
                Return Me.__contentPadXDip
            End Get
            Set(ByVal value As Single)
                Me.__contentPadXDip = NormalizeDip(value, 0.0F, 96.0F, 24.0F)
            End Set
        End Property

        ''' <summary>
        ''' Preferred list row height used by the shared layout helper (DIP).
        ''' </summary>
        Friend Property ChipPreferredRowDp As Single
            Get
                Return Me.__chipPreferredRowDip
            End Get
            Set(ByVal value As Single)
                Me.__chipPreferredRowDip = NormalizeDip(value, 28.0F, 88.0F, 42.0F)
                Me.NormalizeRowRange()
            End Set
        End Property

        ''' <summary>
        ''' Minimum list row height used by the shared layout helper (DIP).
        ''' </summary>
        Friend Property ChipMinRowDp As Single
            Get
                Return Me.__chipMinRowDip
            End Get
            Set(ByVal value As Single)
                Me.__chipMinRowDip = NormalizeDip(value, 24.0F, 88.0F, 36.0F)
                Me.NormalizeRowRange()
            End Set
        End Property

        ''' <summary>
        ''' Maximum list row height used by the shared layout helper (DIP).
        ''' </summary>
        Friend Property ChipMaxRowDp As Single
            Get
                Return Me.__chipMaxRowDip
            End Get
            Set(ByVal value As Single)
                Me.__chipMaxRowDip = NormalizeDip(value, 28.0F, 88.0F, 50.0F)
                Me.NormalizeRowRange()
            End Set
        End Property

        ''' <summary>
        ''' When true, draws the outer container surface. Set to false when an
        ''' embedding popup already provides its own surface.
        ''' </summary>
        Friend Property SurfaceVisible As Boolean
            Get
                Return Me.__surfaceVisible
            End Get
            Set(ByVal value As Boolean)
                Me.__surfaceVisible = value
            End Set
        End Property

        ''' <summary>
        ''' The minimum wins over the other two bounds. Setting the minimum to 60 while the maximum
        ''' is 50 and the preferred height is 42 makes both 60. Setting the maximum below the
        ''' minimum is therefore undone.
        ''' </summary>
        Private Sub NormalizeRowRange()
            If Me.__chipMaxRowDip < Me.__chipMinRowDip Then
                Me.__chipMaxRowDip = Me.__chipMinRowDip
            End If

            If Me.__chipPreferredRowDip < Me.__chipMinRowDip Then
                Me.__chipPreferredRowDip = Me.__chipMinRowDip
                Return
            End If

            If Me.__chipPreferredRowDip > Me.__chipMaxRowDip Then
                Me.__chipPreferredRowDip = Me.__chipMaxRowDip
            End If
        End Sub

        ''' <summary>
        ''' NaN and infinities fall back to the default. Every other value is clamped into
        ''' [minValue, maxValue].
        ''' </summary>
        Private Shared Function NormalizeDip(value As Single, minValue As Single, maxValue As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return fallback
            End If
            If value < minValue Then
                Return minValue
            End If
            If value > maxValue Then
                Return maxValue
            End If
            Return value
        End Function

        Private ReadOnly __invalidate As Action
        Private ReadOnly __bg As New SelectorItemBackground() With {.Palette = SelectorItemBackground.CardPaletteType.Default}
        Private ReadOnly __layout As New SelectorItemLayout()
        Private ReadOnly __primitives As New DRAVOLIOVisualPrimitivesPainter()
        Private ReadOnly __renderer As SelectorItemRenderer

        '------------------------------------------------------------------------------
        ' State
        '------------------------------------------------------------------------------
        Private __selectedIndex As Integer = -1

        Private __hoverIndex As Integer = -1
        Private __pressedIndex As Integer = -1

        ''' <summary>
        ''' Last-frame layout. Persisted on every <see cref="Render"/> so interaction
        ''' handlers (hit-testing, scrollbar geometry) always reflect what is on screen.
        ''' </summary>
        Private __lastLayout As SelectorItemLayout.Metrics

        ''' <summary>
        ''' Most recent mouse position seen by either move or down handlers. Used
        ''' at draw time to retain the scrollbar's visibility while the cursor is
        ''' still anywhere on the component.
        ''' </summary>
        Private __lastMousePos As New SKPoint(Single.MinValue, Single.MinValue)

        '------------------------------------------------------------------------------
        ' Scrollbar routing (state driven by SkiaScrollAdapter during Render)
        '------------------------------------------------------------------------------
        Private __scroll As SkiaScrollAdapter = Nothing
        Private __scrollVisible As Boolean = False
        Private __scrollHostR As SKRect = SKRect.Empty

        ''' <summary>
        ''' Cached "need scroll" decision with hysteresis: enter when the content is
        ''' taller than the viewport plus <c>0.9 * dpi</c>, leave when it is no taller
        ''' than the viewport minus <c>1.2 * dpi</c>.
        ''' </summary>
        Private __needScroll As Boolean = False

        '------------------------------------------------------------------------------
        ' Runtime motion state: selection underline slide.

        Private __selectionMotionRunner As DRAVOLIOMotionTimelineRunner
        Private __selectionMotionFromIndex As Integer = -1
        Private __selectionMotionToIndex As Integer = -1
        Private __selectionMotionProgress As Single = 1.0F
        Private __hasSelectionMotion As Boolean

        Private __disposed As Boolean

        ''' <summary>
        ''' Current hover index, -1 for none.
        ''' </summary>
        Friend ReadOnly Property HoverIndex As Integer
            Get
                Return Me.__hoverIndex
            End Get
        End Property

        ''' <summary>
        ''' Current pressed index, -1 for none.
        ''' </summary>
        Friend ReadOnly Property PressedIndex As Integer
            Get
                Return Me.__pressedIndex
            End Get
        End Property

        Friend ReadOnly Property SelectionMotionFromIndex As Integer
            Get
                Return Me.__selectionMotionFromIndex
            End Get
        End Property

        Friend ReadOnly Property SelectionMotionToIndex As Integer
            Get
                Return Me.__selectionMotionToIndex
            End Get
        End Property

        Friend ReadOnly Property SelectionMotionProgress As Single
            Get
                Return Me.__selectionMotionProgress
            End Get
        End Property

        Friend Function IsSelectionMotionActive() As Boolean
            Return Me.__hasSelectionMotion AndAlso Me.__selectionMotionRunner IsNot Nothing AndAlso Me.__selectionMotionRunner.IsRunning
        End Function

        ''' <summary>
        ''' Starts the selection underline slide from the previous to the next index.
        ''' </summary>
        Private Sub StartSelectionMotion(previousIndex As Integer, nextIndex As Integer)
            ' Any running slide is discarded, so the new slide starts from the previously selected
            ' index, not from where the underline was drawn mid-motion.
            Me.StopSelectionMotion()

            ' There is no slide into or out of "nothing selected". Progress 1 means the underline
            ' sits at rest on the selected row.
            If previousIndex < 0 OrElse nextIndex < 0 OrElse previousIndex = nextIndex Then
                Me.__hasSelectionMotion = False
                Me.__selectionMotionProgress = 1.0F
                Return
            End If

            Me.__selectionMotionFromIndex = previousIndex
            Me.__selectionMotionToIndex = nextIndex
            Me.__selectionMotionProgress = 0.0F
            Me.__hasSelectionMotion = True

            Dim plan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.RowSelectionMove, 0.0F, 1.0F)
            ' When the motion system declines to animate, the completion handler runs at once and
            ' the underline jumps to the target.
            If Not plan.ShouldAnimate Then
                Me.CompleteSelectionMotionFrame(Nothing)
                Return
            End If

            Me.__selectionMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                "DRAVOLIOSelectorItem.Selection",
                plan,
                AddressOf Me.SafeInvalidate,
                AddressOf Me.ApplySelectionMotionFrame,
                AddressOf Me.CompleteSelectionMotionFrame,
                Nothing)
            Me.__selectionMotionRunner.Start()
        End Sub

        Private Sub ApplySelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then
                Return
            End If

            Me.__selectionMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            Me.SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Also called directly with Nothing, so the frame argument is never read.
        ''' </summary>
        Private Sub CompleteSelectionMotionFrame(frame As DRAVOLIOMotionFrame)
            Me.__selectionMotionProgress = 1.0F
            Me.__hasSelectionMotion = False
            Me.__selectionMotionRunner = Nothing
            Me.SafeInvalidate()
        End Sub

        ''' <summary>
        ''' Leaves the from/to indices at -1 and progress at 1, which the renderer sees as no slide
        ''' in progress.
        ''' </summary>
        Private Sub StopSelectionMotion()
            If Me.__selectionMotionRunner IsNot Nothing Then
                Me.__selectionMotionRunner.Dispose()
                Me.__selectionMotionRunner = Nothing
            End If

            Me.__hasSelectionMotion = False
            Me.__selectionMotionFromIndex = -1
            Me.__selectionMotionToIndex = -1
            Me.__selectionMotionProgress = 1.0F
        End Sub

        ''' <summary>
        ''' Calls the owner redraw callback while isolating optional diagnostic
        ''' subscribers from editor/runtime interaction state.
        ''' </summary>
        Private Sub SafeInvalidate()
            If Me.__invalidate Is Nothing Then
                Return
            End If

            ' Exceptions from the owner's redraw callback go to DRAVOLIOExceptionSilencer instead of
            ' propagating into input handlers or motion callbacks.
            Try
                Me.__invalidate()
            Catch ex As Exception
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowRecoverable(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Only button indices 0 and 1 (left mouse button) trigger selection.
        ''' </summary>
        Private Shared Function IsLeftButton(button As Integer) As Boolean
            ' Both 0 and 1 are accepted as the left-button code.
            Return button = 0 OrElse button = 1
        End Function

        '==============================================================================
        ' SCROLL OFFSET PASS-THROUGH
        '==============================================================================

        ''' <summary>
        ''' Current scroll offset in pixels, or 0 when the scrollbar is hidden.
        ''' </summary>
        Friend Function CurrentScrollOffset() As Single
            ' Negative adapter offsets are floored to zero.
            If Not Me.__scrollVisible OrElse Me.__scroll Is Nothing Then Return 0.0F
            Return Math.Max(0.0F, Me.__scroll.Offset)
        End Function

        ''' <summary>
        ''' Forwards the editor-tunable row height bounds to the shared layout
        ''' helper just before <see cref="SelectorItemLayout.Compute"/>.
        ''' </summary>
        Private Sub ApplyLayoutTuning()
            Me.__layout.PrefRowDp = Me.ChipPreferredRowDp
            Me.__layout.MinRowDp = Me.ChipMinRowDp
            Me.__layout.MaxRowDp = Me.ChipMaxRowDp
        End Sub

        '==============================================================================
        ' INPUT ROUTING — the component forwards events to two discrete regions:
        '   - scrollbar column (delegated to SkiaScrollAdapter, owns its own drag state)
        '   - item list       (owned here, the ComboBox-style click model)
        '==============================================================================

        ''' <summary>
        ''' Updates hover highlight and forwards drag input to the scrollbar.
        ''' </summary>
        Friend Function OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If Me.__disposed OrElse ctx Is Nothing Then
                Return False
            End If

            Me.__lastMousePos = ptPx

            Dim handled As Boolean = False

            ' The update call is placed before OrElse so it always runs. Writing "handled OrElse
            ' Update..." would skip the list hover update whenever the scrollbar reported
            ' handling.
            handled = Me.UpdateScrollHover(ptPx) OrElse handled
            handled = Me.UpdateListHover(ptPx) OrElse handled

            Return handled
        End Function

        ''' <summary>
        ''' Routes mouse down to the scrollbar or the item list.
        ''' </summary>
        Friend Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If Me.__disposed OrElse ctx Is Nothing Then
                Return False
            End If

            Me.__lastMousePos = ptPx

            ' The scrollbar gets the first chance at the press, so a press on the strip never arms
            ' a row.
            If Me.HandleScrollMouseDown(ptPx) Then
                Return True
            End If

            If Me.HandleListMouseDown(ptPx, button) Then
                Return True
            End If

            ' A press outside the scrollbar and every row, or with another button, disarms any
            ' pending row press.
            Me.__pressedIndex = -1
            Return False
        End Function

        ''' <summary>
        ''' Releases the active drag.
        ''' </summary>
        Friend Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If Me.__disposed Then
                Return False
            End If

            Dim handled As Boolean = False

            ' Same ordering as in OnMouseMove: both releases always run, so a scrollbar drag and a
            ' list press are both ended.
            handled = Me.HandleScrollMouseUp() OrElse handled
            handled = Me.HandleListMouseUp(ptPx) OrElse handled

            Return handled
        End Function

        ''' <summary>
        ''' True when the wheel event lands on the scroll viewport.
        ''' </summary>
        Friend Function WantsMouseWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            If Me.__disposed OrElse ctx Is Nothing Then
                Return False
            End If
            ' Wheel input is only claimed while the scrollbar is visible and the pointer is inside
            ' the list viewport. Otherwise it is left to the host.
            If Not Me.__scrollVisible OrElse Me.__scroll Is Nothing Then
                Return False
            End If
            If Me.__lastLayout.ListR.IsEmpty Then
                Return False
            End If
            Return Me.__lastLayout.ListR.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' True when the wheel has room to consume the event.
        ''' </summary>
        Friend Function CanHandleMouseWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, delta As Integer) As Boolean
            If Not Me.WantsMouseWheel(ctx, ptPx) Then Return False
            If Me.__scroll Is Nothing Then Return False

            ' One wheel step is 90% of a row stride from the last rendered layout. A 44 px stride
            ' scrolls 39.6 px per step.
            Dim stepPx As Single = Me.__lastLayout.Stride * 0.9F
            Return Me.__scroll.CanMouseWheel(delta, stepPx)
        End Function

        ''' <summary>
        ''' Scrolls the item list with the canonical SkiaScroll wheel contract.
        ''' </summary>
        Friend Function OnMouseWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, delta As Integer) As Boolean
            If Not Me.CanHandleMouseWheel(ctx, ptPx, delta) Then Return False

            Dim stepPx As Single = Me.__lastLayout.Stride * 0.9F
            Return Me.__scroll.MouseWheel(delta, stepPx)
        End Function

        ''' <summary>
        ''' Mouse-leave clears hover and pressed state and forwards the leave to the
        ''' visible scrollbar.
        ''' </summary>
        Friend Function OnMouseLeave() As Boolean
            If Me.__disposed Then
                Return False
            End If

            ' Reports handled only when there was hover or press state to clear, or a visible
            ' scrollbar to notify.
            Dim handled As Boolean = Me.__hoverIndex <> -1 OrElse Me.__pressedIndex <> -1
            Me.__hoverIndex = -1
            Me.__pressedIndex = -1
            ' The MinValue point lies outside every rect, so the scrollbar is drawn as not hovered
            ' after the pointer leaves.
            Me.__lastMousePos = New SKPoint(Single.MinValue, Single.MinValue)

            If Me.__scrollVisible AndAlso Me.__scroll IsNot Nothing Then
                Me.__scroll.MouseLeave()
                handled = True
            End If

            Return handled
        End Function

        ''' <summary>
        ''' Mouse-cancel clears both hover and pressed state immediately.
        ''' </summary>
        Friend Function OnMouseCancel() As Boolean
            If Me.__disposed Then
                Return False
            End If

            Dim handled As Boolean = Me.__hoverIndex <> -1 OrElse Me.__pressedIndex <> -1
            Me.__hoverIndex = -1
            Me.__pressedIndex = -1
            Me.__lastMousePos = New SKPoint(Single.MinValue, Single.MinValue)

            ' Unlike mouse-leave, cancel reaches the adapter even while the scrollbar is hidden,
            ' so a drag started earlier is also dropped.
            If Me.__scroll IsNot Nothing Then
                Me.__scroll.CancelInteraction()
                handled = True
            End If

            Return handled
        End Function

        ''' <summary>
        ''' Forwards pointer movement to the scrollbar adapter.
        ''' </summary>
        Private Function UpdateScrollHover(ptPx As SKPoint) As Boolean
            If Not Me.__scrollVisible OrElse Me.__scroll Is Nothing Then
                Return False
            End If

            Return Me.__scroll.MouseMove(ptPx)
        End Function

        ''' <summary>
        ''' Updates list hover state while keeping scroll-strip geometry out of item hit testing.
        ''' </summary>
        Private Function UpdateListHover(ptPx As SKPoint) As Boolean
            If Me.__items.Count <= 0 Then
                Return False
            End If

            If Me.__lastLayout.ListR.IsEmpty Then
                Return False
            End If

            Dim handled As Boolean = False

            ' Pointer movement over the scroll strip clears row hover, so a row under the strip
            ' never looks hovered.
            If Me.IsPointOverScrollStrip(ptPx) Then
                If Me.__hoverIndex <> -1 Then
                    Me.__hoverIndex = -1
                    handled = True
                End If
                Return handled
            End If

            Dim index = Me.HitListIndex(ptPx)
            ' The selected row never shows hover styling.
            If index = Me.__selectedIndex Then
                index = -1
            End If
            If index <> Me.__hoverIndex Then
                Me.__hoverIndex = index
                handled = True
            End If

            ' Moving off the pressed row asks for a repaint but keeps the press armed. Moving back
            ' onto it before release still commits.
            If Me.__pressedIndex <> -1 AndAlso
               index <> Me.__pressedIndex Then
                handled = True
            End If

            Return handled
        End Function

        ''' <summary>
        ''' Routes mouse down through the scroll visibility flag and scroll-strip hit region.
        ''' </summary>
        Private Function HandleScrollMouseDown(ptPx As SKPoint) As Boolean
            If Not Me.__scrollVisible OrElse Me.__scroll Is Nothing Then
                Return False
            End If
            If Me.__scrollHostR.IsEmpty OrElse Not Me.__scrollHostR.Contains(ptPx.X, ptPx.Y) Then
                Return False
            End If
            Return Me.__scroll.MouseDown(ptPx, Me.__lastLayout.Stride, 0.9F)
        End Function

        ''' <summary>
        ''' Starts a list press only for left-button input inside a valid item hit index.
        ''' </summary>
        Private Function HandleListMouseDown(ptPx As SKPoint, button As Integer) As Boolean
            If Not IsLeftButton(button) Then
                Return False
            End If
            If Me.__items.Count <= 0 OrElse Me.__lastLayout.ListR.IsEmpty Then
                Return False
            End If

            Dim clickIndex As Integer = Me.HitListIndex(ptPx)

            If clickIndex < 0 OrElse clickIndex >= Me.__items.Count Then
                Return False
            End If

            ' Repeated presses on the same armed row report handled without another redraw.
            If Me.__pressedIndex = clickIndex Then Return True

            Me.__pressedIndex = clickIndex
            Me.SafeInvalidate()

            Return True
        End Function

        ''' <summary>
        ''' Releases scrollbar interaction through the custom SkiaScroll adapter.
        ''' </summary>
        Private Function HandleScrollMouseUp() As Boolean
            If Not Me.__scrollVisible OrElse Me.__scroll Is Nothing Then
                Return False
            End If
            Return Me.__scroll.MouseUp()
        End Function

        ''' <summary>
        ''' Commits selection only when release still hits the same row that was pressed.
        ''' </summary>
        Private Function HandleListMouseUp(ptPx As SKPoint) As Boolean
            If Me.__pressedIndex = -1 Then Return False

            ' The press is disarmed before anything else, so every exit path leaves no row
            ' pressed.
            Dim armed As Integer = Me.__pressedIndex
            Me.__pressedIndex = -1

            If Me.__items.Count <= 0 OrElse Me.__lastLayout.ListR.IsEmpty Then
                Me.SafeInvalidate()
                Return True
            End If

            Dim upIndex = Me.HitListIndex(ptPx)
            Dim didChange As Boolean = False
            ' The selection only changes when the release lands on the row that was pressed.
            ' Releasing on another row cancels. Releasing on the already selected row changes
            ' nothing.
            If upIndex = armed Then
                didChange = Me.SetSelectedIndexCore(upIndex, raiseChanged:=True, invalidate:=True)
            End If

            ' Always redraw once a press ends, so the pressed styling is removed even when the
            ' selection did not change.
            If Not didChange Then Me.SafeInvalidate()
            Return True
        End Function

        ''' <summary>
        ''' Resolves a list hit inside the visible item viewport and scroll offset.
        ''' </summary>
        Private Function HitListIndex(ptPx As SKPoint) As Integer
            ' The strip width is excluded from hit testing only while the scrollbar is visible.
            ' Hits use the layout from the last Render, so they match what is on screen.
            Dim scrollStripW As Single = If(Me.__scrollVisible, Me.__lastLayout.ScrollStripW + Me.__lastLayout.ScrollStripGap, 0.0F)
            Return Me.__renderer.HitIndex(
                                                Me.__lastLayout,
                                                ptPx,
                                                Me.CurrentScrollOffset(),
                                                Me.__items.Count,
                                                Me.__needScroll,
                                                scrollStripW)
        End Function

        ''' <summary>
        ''' Distinguishes scrollbar ownership from item-list ownership.
        ''' </summary>
        Private Function IsPointOverScrollStrip(ptPx As SKPoint) As Boolean
            Return Me.__scrollVisible AndAlso
                   Not Me.__scrollHostR.IsEmpty AndAlso
                   Me.__scrollHostR.Contains(ptPx.X, ptPx.Y)
        End Function

        '==============================================================================
        '                              RENDER PIPELINE
        '==============================================================================

        ''' <summary>
        ''' Main render entry. Draws the optional surface, computes the inner bounds
        ''' and the list layout, decides whether the scrollbar is needed, then paints
        ''' the item list and the scrollbar on top.
        ''' </summary>
        Friend Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, fullBoundsPx As SKRect)
            If Me.__disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
            If fullBoundsPx.IsEmpty OrElse fullBoundsPx.Width <= 1.0F OrElse fullBoundsPx.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim activeTheme = ctx.Theme
            ' Without a SelectorItem theme family nothing is drawn at all, not even the surface.
            If activeTheme Is Nothing OrElse
               DRAVOLIOAppThemeContracts.Families(activeTheme).SelectorItem Is Nothing Then
                Return
            End If

            ' The row bounds must be copied into the layout helper before Compute, or the layout
            ' uses stale bounds.
            Me.ApplyLayoutTuning()
            If Me.SurfaceVisible Then
                Me.__bg.Draw(ctx, canvas, fullBoundsPx, dpi)
            End If

            Dim innerBounds = Me.ComputeInnerBounds(fullBoundsPx, dpi)
            If innerBounds.Width <= 1.0F OrElse innerBounds.Height <= 1.0F Then
                Return
            End If

            Me.PrepareLayout(innerBounds, dpi)
            ' Scrollbar visibility is recomputed every frame. Input handled after an early return
            ' below therefore treats the scrollbar as hidden.
            Me.ResetScrollState()

            ' With no rows to show, interaction state and any slide are dropped, since their
            ' indices no longer point at drawn rows.
            If Me.__items.Count <= 0 OrElse Me.__lastLayout.ListR.IsEmpty Then
                Me.__hoverIndex = -1
                Me.__pressedIndex = -1
                Me.StopSelectionMotion()
                Return
            End If

            Me.UpdateScrollNeed(dpi)
            Me.EnsureScrollAdapter(ctx, dpi)

            Dim scrollStripW = If(Me.__scrollVisible, Me.__lastLayout.ScrollStripW + Me.__lastLayout.ScrollStripGap, 0.0F)
            Dim scrollOffset = If(Me.__scrollVisible, Math.Max(0.0F, Me.__scroll.Offset), 0.0F)

            ' The list is painted before the scrollbar, so the scrollbar overlays the rows.
            Me.__renderer.RenderList(canvas, ctx, Me.__lastLayout, Me, scrollOffset, scrollStripW, Me.__needScroll)

            Me.DrawScrollOnTop(canvas)
        End Sub

        Private Function ComputeInnerBounds(fullBoundsPx As SKRect, dpi As Single) As SKRect
            ' Inner rect is the full bounds deflated by the outer padding.
            Dim outerPadPx = Math.Max(0.0F, Me.OuterPadding) * dpi
            ' With OuterPadding 12 at dpi 1.5, 18 px is removed from each side, so a 300x200 area
            ' becomes 264x164 before snapping.
            Dim innerBounds = fullBoundsPx
            innerBounds.Inflate(-outerPadPx, -outerPadPx)
            Return PixelSnap.SnapRectHalf(innerBounds)
        End Function

        Private Sub PrepareLayout(inner As SKRect, dpi As Single)
            Me.__lastLayout = Me.__layout.Compute(inner, dpi, Me.__items.Count, Me.ContentPadX)
        End Sub

        Private Sub ResetScrollState()
            Me.__scrollVisible = False
            Me.__scrollHostR = SKRect.Empty
        End Sub

        Private Sub UpdateScrollNeed(dpi As Single)
            ' Hysteresis: enter on contentH > viewportH + 0.9*dpi, stay while
            ' contentH > viewportH - 1.2*dpi.
            '
            '   viewportH = LastLayout.ListR.Height — the selector has no outer vertical padding
            '                                         above/below the list.
            Dim viewportH = Me.__lastLayout.ListR.Height
            ' With dpi 1.5 and a 300 px viewport, the scrollbar appears once content exceeds
            ' 301.35 px. It hides only when content drops to 298.2 px or less, which stops flicker
            ' near the edge.
            Dim scrollEnter As Single = 0.9F * dpi
            Dim scrollExit As Single = 1.2F * dpi
            If Me.__needScroll Then
                Me.__needScroll = Me.__lastLayout.ContentH > viewportH - scrollExit
            Else
                Me.__needScroll = Me.__lastLayout.ContentH > viewportH + scrollEnter
            End If
        End Sub

        Private Sub EnsureScrollAdapter(ctx As DRAVOLIOThemeContext, dpi As Single)
            ' The scrollbar is only shown when the content needs scrolling.
            If Not Me.__needScroll Then
                Return
            End If

            Me.__scrollVisible = True

            ' Scroll host
            Dim stripW As Single = Me.__lastLayout.ScrollStripW
            ' The scroll host covers the leftmost ScrollStripW pixels of the list, over the full
            ' list height.
            Me.__scrollHostR = New SKRect(Me.__lastLayout.ListR.Left, Me.__lastLayout.ListR.Top, Me.__lastLayout.ListR.Left + stripW, Me.__lastLayout.ListR.Bottom)
            Me.__scrollHostR = PixelSnap.SnapRectHalf(Me.__scrollHostR)

            ' A strip one pixel wide or narrower hides the scrollbar for this frame, even though
            ' __needScroll stays set.
            If Me.__scrollHostR.Width <= 1.0F OrElse Me.__scrollHostR.Height <= 1.0F Then
                Me.__scrollVisible = False
                Me.__scrollHostR = SKRect.Empty
                Return
            End If

            ' The adapter is created once and reused across frames. Later frames only refresh its
            ' theme.
            If Me.__scroll Is Nothing Then
                Me.__scroll = ScrollFactory.Create(ctx, Me.__invalidate, 10.0F, 36.0F, Nothing)
            Else
                Me.__scroll.UpdateThemeContext(ctx)
            End If

            ' Geometry and content height are pushed every frame, so the thumb follows resizes and
            ' item changes.
            Me.__scroll.Update(Me.__scrollHostR, dpi, Me.__lastLayout.ContentH)
        End Sub

        Private Sub DrawScrollOnTop(canvas As SKCanvas)
            If Not Me.__scrollVisible OrElse Me.__scroll Is Nothing Then
                Return
            End If

            ' Hover uses the last pointer position from move or down events, because Render
            ' receives no pointer position.
            Dim hovered As Boolean = Not Me.__scrollHostR.IsEmpty AndAlso
                                    Me.__scrollHostR.Contains(Me.__lastMousePos.X, Me.__lastMousePos.Y)
            Me.__scroll.Draw(canvas, hovered)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Me.__disposed Then
                Return
            End If

            ' The flag is set first, so calls that arrive during or after cleanup return early.
            Me.__disposed = True
            Try
                Me.StopSelectionMotion()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try

            ' Each resource is released in its own Try, so one failing Dispose does not skip the
            ' rest.
            Try
                Me.__scroll?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
            Me.__scroll = Nothing

            Try
                Me.__bg.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try

            Try
                Me.__primitives.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try

            Try
                Me.__renderer.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try
        End Sub

    End Class

End Namespace
