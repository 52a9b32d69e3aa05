' Draws a three-pane split surface with SkiaSharp inside a card: a header with the title and a
' summary, a body holding left, content and right panes separated by two draggable dividers, and a
' footer note. Pane widths come from two side ratios and two collapsed flags. The ratio and
' collapse setters, pointer dragging, keyboard commands, reset and snapshot restore all write
' those four fields, run them through DRAVOLIOSplitViewPolicy, then request layout, repaint and
' raise SplitViewChanged. Render caches the body rectangle and metric dpi so that hit testing
' between paints can rebuild the same geometry. Child controls can be hosted in the three pane
' slots and are positioned while the panes are painted, and Friend snapshot and self-check members
' expose this state to tests.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Layout
Imports Privarex.UI.General
Imports Privarex.UI.Motion
Imports Privarex.UI.Rendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography

Namespace Components
    ''' <summary>
    '''     DRAVOLIOSplitView is an independent Rendering visual primitive for resizable panes.
    ''' It owns visual split-surface state: title, pane titles, pane texts,
    ''' pane ratios, collapsed flags, drag interaction, and visual hit bounds.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSplitView
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Painter used by Render for the card background that sits behind the header, body and
        ''' footer.
        ''' </summary>
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()

        ''' <summary>
        ''' Default display strings. The pane text setters pass these same strings as their
        ''' normalization fallbacks, so clearing a pane text brings back the value the control
        ''' started with.
        ''' </summary>
        Private _title As String = "Split view"
        Private _leftPaneTitle As String = "Navigation"
        Private _contentPaneTitle As String = "Content"
        Private _rightPaneTitle As String = "Details"
        Private _leftPaneText As String = "Use this pane for filters, sections, or navigation context."
        Private _contentPaneText As String = "Primary workspace content belongs here."
        Private _rightPaneText As String = "Use this pane for preview, properties, or supporting detail."

        ''' <summary>
        ''' Fractions of the body width requested for the side panes. BuildGeometry multiplies them
        ''' by the body width and may scale them down so the content pane keeps room.
        ''' ResetPaneLayout restores these exact values.
        ''' </summary>
        Private _leftPaneRatio As Single = 0.26F
        Private _rightPaneRatio As Single = 0.28F
        ''' <summary>
        ''' A collapsed pane is drawn at a fixed 46 px times dpi, whatever its ratio. The ratio is
        ''' kept, so expanding the pane brings back its earlier width.
        ''' </summary>
        Private _leftPaneCollapsed As Boolean
        Private _rightPaneCollapsed As Boolean

        ''' <summary>
        ''' Rectangles from the most recent Render. _bodyRect is read by hit testing and dragging;
        ''' while it is still empty, no divider can be hit and no drag moves anything.
        ''' </summary>
        Private _contentRect As SKRect = SKRect.Empty
        Private _bodyRect As SKRect = SKRect.Empty
        Private _leftDividerRect As SKRect = SKRect.Empty
        Private _rightDividerRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' _hoverDivider drives the grip highlight, and a non-None _activeDivider means a pointer
        ''' drag is in progress. _keyboardDivider picks the divider that keyboard commands act on
        ''' and starts on the left one.
        ''' </summary>
        Private _hoverDivider As SplitDividerSide = SplitDividerSide.None
        Private _activeDivider As SplitDividerSide = SplitDividerSide.None
        Private _keyboardDivider As SplitDividerSide = SplitDividerSide.Left
        ''' <summary>
        ''' State captured when a drag begins. Every pointer move is measured against these values
        ''' and not against the previous move, so rounding never builds up over a long drag.
        ''' </summary>
        Private _dragStartPointerXPx As Single
        Private _dragStartLeftRatio As Single
        Private _dragStartRightRatio As Single
        Private _dragStartLeftCollapsed As Boolean
        Private _dragStartRightCollapsed As Boolean
        ''' <summary>
        ''' Starts at 1 so that the drag delta division has a non-zero divisor even before a drag
        ''' has begun.
        ''' </summary>
        Private _dragStartBodyWidthPx As Single = 1.0F
        Private _dragStartIsRtl As Boolean
        ''' <summary>
        ''' Metric dpi from the last Render, reused by hit testing so that its rebuilt geometry
        ''' matches what was painted.
        ''' </summary>
        Private _lastDpi As Single = 1.0F

        ''' <summary>
        ''' Raised through RaiseSplitViewChangedSafe after each accepted change to titles, texts,
        ''' ratios or collapsed flags.
        ''' </summary>
        Public Event SplitViewChanged As EventHandler

        ''' <summary>
        ''' Pane reveal animation state: the runner exists only while an animation plays, progress
        ''' runs from 0 to 1, and the side names the pane covered by the fading veil.
        ''' </summary>
        Private _paneMotionRunner As DRAVOLIOMotionTimelineRunner
        Private _paneMotionSide As SplitDividerSide = SplitDividerSide.None
        Private _paneMotionProgress As Single = 1.0F
        Private _hasPaneMotion As Boolean

        ''' <summary>
        ''' Writes the field directly instead of going through the Title setter, so creating the
        ''' control raises no event and requests no layout refresh.
        ''' </summary>
        Public Shared Function Create(Optional ByVal title As String = Nothing) As DRAVOLIOSplitView
            Return New DRAVOLIOSplitView() With {._title = DRAVOLIOSplitViewPolicy.NormalizeTitle(title)}
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(ByVal value As String)
                ' The value is normalized before the ordinal comparison, so setting a value that
                ' normalizes to the current title does nothing.
                Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizeTitle(value)
                If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    _title = normalized
                    ' Only the main title requests a size-affecting layout refresh; the pane title
                    ' and text setters below only repaint.
                    RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".Title")
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public Property LeftPaneTitle As String
            Get
                Return _leftPaneTitle
            End Get
            Set(ByVal value As String)
                ' Each pane title falls back to its own default label when the policy rejects the
                ' value passed in.
                Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneTitle(value, "Navigation")
                If Not String.Equals(_leftPaneTitle, normalized, StringComparison.Ordinal) Then
                    _leftPaneTitle = normalized
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public Property ContentPaneTitle As String
            Get
                Return _contentPaneTitle
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneTitle(value, "Content")
                If Not String.Equals(_contentPaneTitle, normalized, StringComparison.Ordinal) Then
                    _contentPaneTitle = normalized
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public Property RightPaneTitle As String
            Get
                Return _rightPaneTitle
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneTitle(value, "Details")
                If Not String.Equals(_rightPaneTitle, normalized, StringComparison.Ordinal) Then
                    _rightPaneTitle = normalized
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public Property LeftPaneText As String
            Get
                Return _leftPaneText
            End Get
            Set(ByVal value As String)
                ' The fallback text matches the field initializer, so an empty or rejected value
                ' returns the pane to its starting text.
                Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneText(value, "Use this pane for filters, sections, or navigation context.")
                If Not String.Equals(_leftPaneText, normalized, StringComparison.Ordinal) Then
                    _leftPaneText = normalized
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public Property ContentPaneText As String
            Get
                Return _contentPaneText
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneText(value, "Primary workspace content belongs here.")
                If Not String.Equals(_contentPaneText, normalized, StringComparison.Ordinal) Then
                    _contentPaneText = normalized
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public Property RightPaneText As String
            Get
                Return _rightPaneText
            End Get
            Set(ByVal value As String)
                Dim normalized As String = DRAVOLIOSplitViewPolicy.NormalizePaneText(value, "Use this pane for preview, properties, or supporting detail.")
                If Not String.Equals(_rightPaneText, normalized, StringComparison.Ordinal) Then
                    _rightPaneText = normalized
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public Property LeftPaneRatio As Single
            Get
                Return _leftPaneRatio
            End Get
            Set(ByVal value As Single)
                ' Both old ratios are kept because the normalization call receives both fields and
                ' may change the right one when the left is set.
                Dim previousLeft As Single = _leftPaneRatio
                Dim previousRight As Single = _rightPaneRatio
                _leftPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(value)
                DRAVOLIOSplitViewPolicy.NormalizeSideRatios(_leftPaneRatio, _rightPaneRatio)
                ' A change counts only when either ratio moves by at least 0.001. For example,
                ' setting 0.2605 while the ratio is 0.26 leaves collapse, motion and events
                ' untouched, although the field itself still takes the clamped value.
                If Math.Abs(previousLeft - _leftPaneRatio) >= 0.001F OrElse Math.Abs(previousRight - _rightPaneRatio) >= 0.001F Then
                    ' Giving a pane a new width expands it, so the size takes effect instead of
                    ' staying hidden behind the collapsed width.
                    _leftPaneCollapsed = False
                    StartPaneRevealMotion(SplitDividerSide.Left)
                    RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".LeftPaneRatio")
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public Property RightPaneRatio As Single
            Get
                Return _rightPaneRatio
            End Get
            Set(ByVal value As Single)
                Dim previousLeft As Single = _leftPaneRatio
                Dim previousRight As Single = _rightPaneRatio
                _rightPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(value)
                DRAVOLIOSplitViewPolicy.NormalizeSideRatios(_leftPaneRatio, _rightPaneRatio)
                If Math.Abs(previousLeft - _leftPaneRatio) >= 0.001F OrElse Math.Abs(previousRight - _rightPaneRatio) >= 0.001F Then
                    _rightPaneCollapsed = False
                    StartPaneRevealMotion(SplitDividerSide.Right)
                    RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".RightPaneRatio")
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Collapsing leaves _leftPaneRatio as it is, so expanding later returns the pane to the
        ''' same proportion.
        ''' </summary>
        Public Property IsLeftPaneCollapsed As Boolean
            Get
                Return _leftPaneCollapsed
            End Get
            Set(ByVal value As Boolean)
                If _leftPaneCollapsed <> value Then
                    _leftPaneCollapsed = value
                    StartPaneRevealMotion(SplitDividerSide.Left)
                    RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".IsLeftPaneCollapsed")
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public Property IsRightPaneCollapsed As Boolean
            Get
                Return _rightPaneCollapsed
            End Get
            Set(ByVal value As Boolean)
                If _rightPaneCollapsed <> value Then
                    _rightPaneCollapsed = value
                    StartPaneRevealMotion(SplitDividerSide.Right)
                    RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".IsRightPaneCollapsed")
                    InvalidateVisual()
                    RaiseSplitViewChangedSafe()
                End If
            End Set
        End Property

        Public ReadOnly Property SummaryText As String
            Get
                ' Built fresh from the four layout fields on every read; DrawHeader reads it once
                ' per paint.
                Return DRAVOLIOSplitViewPolicy.BuildSummary(_leftPaneCollapsed, _rightPaneCollapsed, _leftPaneRatio, _rightPaneRatio)
            End Get
        End Property

        ''' <summary>
        ''' Each assignment runs its own setter, so up to three SplitViewChanged events fire, one
        ''' for each text that actually changed.
        ''' </summary>
        Public Function SetPaneTexts(ByVal leftText As String,
                                     ByVal contentText As String,
                                     ByVal rightText As String) As DRAVOLIOSplitView
            LeftPaneText = leftText
            ContentPaneText = contentText
            RightPaneText = rightText
            Return Me
        End Function

        Public Function CollapseLeft(Optional ByVal collapsed As Boolean = True) As DRAVOLIOSplitView
            IsLeftPaneCollapsed = collapsed
            Return Me
        End Function

        Public Function CollapseRight(Optional ByVal collapsed As Boolean = True) As DRAVOLIOSplitView
            IsRightPaneCollapsed = collapsed
            Return Me
        End Function

        ''' <summary>
        ''' Each setter that changes something restarts the reveal animation, so when both panes
        ''' were collapsed only the right pane's veil remains once this returns.
        ''' </summary>
        Public Function ExpandAll() As DRAVOLIOSplitView
            IsLeftPaneCollapsed = False
            IsRightPaneCollapsed = False
            Return Me
        End Function

        Public Function WithTitle(ByVal value As String) As DRAVOLIOSplitView
            Title = value
            Return Me
        End Function

        Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOSplitView
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Restarts the fading veil over one side pane. The previous runner is disposed without a
        ''' reset because the side and progress fields are overwritten right after.
        ''' </summary>
        Private Sub StartPaneRevealMotion(ByVal side As SplitDividerSide)
            If side = SplitDividerSide.None Then Return
            StopPaneRevealMotion(False)
            _paneMotionSide = side
            _paneMotionProgress = 0.0F
            _hasPaneMotion = True
            Dim plan As DRAVOLIOMotionTransitionPlan = DRAVOLIOMotionSystem.CreateTransitionPlan(DRAVOLIOMotionTokenId.PanelReveal, 0.0F, 1.0F)
            ' When the motion system declines to animate, completion runs at once, so the veil is
            ' never drawn and the state ends as after a finished animation.
            If Not plan.ShouldAnimate Then
                CompletePaneRevealMotionFrame(Nothing)
                Return
            End If
            ' The runner is given three callbacks: plain repaint, a per-frame progress update, and
            ' completion that clears the motion state.
            _paneMotionRunner = DRAVOLIOMotionSystem.CreateTimelineRunner(
                Me,
                NameOf(DRAVOLIOSplitView) & ".PaneReveal",
                plan,
                AddressOf InvalidateVisual,
                AddressOf ApplyPaneRevealMotionFrame,
                AddressOf CompletePaneRevealMotionFrame,
                Nothing)
            _paneMotionRunner.Start()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Stores the eased frame value clamped to the 0 to 1 range; the overlay turns it into veil
        ''' opacity on the next paint.
        ''' </summary>
        Private Sub ApplyPaneRevealMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            If frame Is Nothing Then Return
            _paneMotionProgress = DRAVOLIOMotionSystem.ClampProgress(frame.Value)
            _hasPaneMotion = True
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Also called directly with Nothing when no animation runs, so the frame argument is not
        ''' used.
        ''' </summary>
        Private Sub CompletePaneRevealMotionFrame(ByVal frame As DRAVOLIOMotionFrame)
            _paneMotionProgress = 1.0F
            _paneMotionSide = SplitDividerSide.None
            _hasPaneMotion = False
            _paneMotionRunner = Nothing
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Disposes any running timeline. With reset False the veil fields are left for the caller
        ''' to overwrite; with True the control returns to its no-motion state.
        ''' </summary>
        Private Sub StopPaneRevealMotion(ByVal reset As Boolean)
            If _paneMotionRunner IsNot Nothing Then
                _paneMotionRunner.Dispose()
                _paneMotionRunner = Nothing
            End If
            If reset Then
                _paneMotionProgress = 1.0F
                _paneMotionSide = SplitDividerSide.None
                _hasPaneMotion = False
            End If
        End Sub

        ''' <summary>
        ''' All four conditions must hold, so a completed, disposed or sideless animation draws
        ''' nothing even if one flag is left over.
        ''' </summary>
        Private Function IsPaneRevealMotionActive() As Boolean
            Return _hasPaneMotion AndAlso _paneMotionRunner IsNot Nothing AndAlso _paneMotionRunner.IsRunning AndAlso _paneMotionSide <> SplitDividerSide.None
        End Function

        ''' <summary>
        ''' Draws an accent-colored rounded rectangle over the side pane being revealed; it fades as
        ''' progress approaches 1.
        ''' </summary>
        Private Sub DrawPaneRevealMotionOverlay(ByVal canvas As SKCanvas,
                                                ByVal geometry As SplitViewGeometry,
                                                ByVal dpi As Single,
                                                ByVal accent As SKColor)
            If canvas Is Nothing Then Return
            If Not IsPaneRevealMotionActive() Then Return
            Dim target As SKRect = SKRect.Empty
            If _paneMotionSide = SplitDividerSide.Left Then
                target = geometry.LeftPane
            ElseIf _paneMotionSide = SplitDividerSide.Right Then
                target = geometry.RightPane
            End If
            If target.Width <= 1.0F OrElse target.Height <= 1.0F Then Return
            ' Opacity falls as progress rises. For example, progress 0.4 gives attention 0.6 and
            ' alpha CInt(50 * 0.6) = 30; at progress 1 nothing is drawn.
            Dim attention As Single = 1.0F - DRAVOLIOMotionSystem.ClampProgress(_paneMotionProgress)
            If attention <= 0.001F Then Return
            Dim alpha As Integer = CInt(50.0 * attention)
            If alpha < 0 Then alpha = 0
            If alpha > 96 Then alpha = 96
            Dim snapped As SKRect = PixelSnap.SnapRect(target, dpi)
            Using veil As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = accent.WithAlpha(CByte(alpha))
            }
                ' Uses the same 18 px times dpi corner radius as DrawPane, so the veil follows the
                ' pane's outline.
                canvas.DrawRoundRect(snapped, 18.0F * dpi, 18.0F * dpi, veil)
            End Using
        End Sub

        ''' <summary>
        ''' Stops and resets the reveal animation before base disposal so the runner cannot call
        ''' back into a disposed control.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            StopPaneRevealMotion(True)
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Strings are captured as they are stored, already normalized by the setters; the leading
        ''' 1 is passed to the snapshot constructor as given.
        ''' </summary>
        Public Function CreateLayoutSnapshot() As DRAVOLIOSplitViewLayoutSnapshot
            ' Captures visual split-view state only: pane texts, ratios, and collapsed flags.
            ' Drag/hover state and hit bounds intentionally stay runtime-only.
            Return New DRAVOLIOSplitViewLayoutSnapshot(1, _title, _leftPaneTitle, _contentPaneTitle, _rightPaneTitle,
                                                  _leftPaneText, _contentPaneText, _rightPaneText,
                                                  _leftPaneRatio, _rightPaneRatio,
                                                  _leftPaneCollapsed, _rightPaneCollapsed)
        End Function

        ''' <summary>
        ''' Returns False only for Nothing. Titles and texts are taken from the snapshot as they
        ''' are, and only the ratio pair is normalized again.
        ''' </summary>
        Public Function RestoreLayoutSnapshot(ByVal snapshot As DRAVOLIOSplitViewLayoutSnapshot) As Boolean
            If snapshot Is Nothing Then Return False
            _title = snapshot.Title
            _leftPaneTitle = snapshot.LeftPaneTitle
            _contentPaneTitle = snapshot.ContentPaneTitle
            _rightPaneTitle = snapshot.RightPaneTitle
            _leftPaneText = snapshot.LeftPaneText
            _contentPaneText = snapshot.ContentPaneText
            _rightPaneText = snapshot.RightPaneText
            _leftPaneRatio = snapshot.LeftPaneRatio
            _rightPaneRatio = snapshot.RightPaneRatio
            DRAVOLIOSplitViewPolicy.NormalizeSideRatios(_leftPaneRatio, _rightPaneRatio)
            _leftPaneCollapsed = snapshot.LeftPaneCollapsed
            _rightPaneCollapsed = snapshot.RightPaneCollapsed
            ' Clears hover and drag highlights so a restored layout never shows a grip as hovered
            ' or pressed from the earlier state.
            _activeDivider = SplitDividerSide.None
            _hoverDivider = SplitDividerSide.None
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".RestoreLayoutSnapshot")
            InvalidateVisual()
            RaiseSplitViewChangedSafe()
            Return True
        End Function

        ''' <summary>
        ''' Returns both side panes to their default ratios and expands them. It always raises
        ''' SplitViewChanged and requests layout, even when nothing differed.
        ''' </summary>
        Public Function ResetPaneLayout() As DRAVOLIOSplitView
            _leftPaneRatio = 0.26F
            _rightPaneRatio = 0.28F
            DRAVOLIOSplitViewPolicy.NormalizeSideRatios(_leftPaneRatio, _rightPaneRatio)
            _leftPaneCollapsed = False
            _rightPaneCollapsed = False
            _activeDivider = SplitDividerSide.None
            _hoverDivider = SplitDividerSide.None
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".ResetPaneLayout")
            InvalidateVisual()
            RaiseSplitViewChangedSafe()
            Return Me
        End Function

        ''' <summary>
        ''' Self-check helper: it passes only when both stored ratios are at least 0.14 in a freshly
        ''' built snapshot.
        ''' </summary>
        Friend Function HasLayoutSnapshotForTests() As Boolean
            Dim snapshot As DRAVOLIOSplitViewLayoutSnapshot = CreateLayoutSnapshot()
            Return snapshot IsNot Nothing AndAlso snapshot.LeftPaneRatio >= 0.14F AndAlso snapshot.RightPaneRatio >= 0.14F
        End Function

        ''' <summary>
        ''' The preferred and minimum sizes both come from the one intrinsic measurement below,
        ''' taking DesiredSize and MinSize respectively.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' A missing layout context is replaced by the metrics helper's default context instead of
        ''' failing.
        ''' </summary>
        Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Sizes are fixed and do not depend on text: 900 by 460 desired, 520 by 280 minimum, at
        ''' most 1400 wide with no height limit, and an 18 px inset on every side, resolved against
        ''' the size intent.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext, ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(900.0F, 460.0F),
                New SKSize(520.0F, 280.0F),
                New SKSize(1400.0F, Single.PositiveInfinity),
                intent,
                sizeContext,
                True, True,
                New DRAVOLIOLayoutInset(18.0F, 18.0F, 18.0F, 18.0F),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        ''' <summary>
        ''' Painting runs in a fixed order: card surface, content rectangle, header, panes, footer.
        ''' DrawPanes also refreshes the body and divider rectangles that input handling reads.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As SKCanvas,
                                       ByVal ctx As DRAVOLIOThemeContext,
                                       ByVal pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' Bounds one pixel or smaller are skipped before anything is cached, so the previous
            ' body rectangle stays in use for hit testing.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Updated again below once the layout plan supplies its metric dpi; the panes and the
            ' hit tests use that second value.
            _lastDpi = dpi

            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return

            Dim layoutPlan As DRAVOLIOSplitViewLayoutPlan = DRAVOLIOSplitViewLayoutPlan.Create(ctx, bounds, SizeIntent)
            Dim metricDpi As Single = layoutPlan.MetricDpi
            ' The card surface is snapped with the device dpi, but everything inside is sized with
            ' the plan's metric dpi, and _lastDpi keeps that metric value for HitTestDivider.
            _lastDpi = metricDpi

            _primitives.DrawCardSurface(canvas, ctx, bounds, dpi, ArchitectureContract, DRAVOLIOCardVisualStyle.Secondary)

            ' Content is the snapped bounds minus the plan's padding; when the padding leaves no
            ' room, header, panes and footer are all skipped.
            _contentRect = PixelSnap.SnapRect(Inset(bounds, layoutPlan.PaddingPx), dpi)
            If _contentRect.Width <= 1.0F OrElse _contentRect.Height <= 1.0F Then Return

            ' Direction is looked up on each paint; a drag instead keeps the direction it captured
            ' when it began.
            Dim isRtl As Boolean = DRAVOLIOSplitViewPolicy.ResolveRightToLeft()
            Dim accent As SKColor = DRAVOLIOSplitViewPolicy.ResolveAccentColor(ctx)
            DrawHeader(canvas, ctx, _contentRect, metricDpi, isRtl)
            DrawPanes(canvas, ctx, _contentRect, metricDpi, accent, isRtl)
            DrawFooter(canvas, ctx, _contentRect, metricDpi, isRtl)
        End Sub

        ''' <summary>
        ''' Splits a 38 px times dpi header row into title and summary. With a 600 px row at dpi 1
        ''' the summary gets Min(320, 264) = 264 px on the right and the title the other 336 px;
        ''' right-to-left swaps the sides and the alignments.
        ''' </summary>
        Private Sub DrawHeader(ByVal canvas As SKCanvas,
                               ByVal ctx As DRAVOLIOThemeContext,
                               ByVal content As SKRect,
                               ByVal dpi As Single,
                               ByVal isRtl As Boolean)
            Dim headerRect As New SKRect(content.Left, content.Top, content.Right, content.Top + 38.0F * dpi)
            Dim summaryWidth As Single = Math.Min(320.0F * dpi, headerRect.Width * 0.44F)
            Dim titleRect As SKRect = If(isRtl,
                                         New SKRect(headerRect.Left + summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom),
                                         New SKRect(headerRect.Left, headerRect.Top, headerRect.Right - summaryWidth, headerRect.Bottom))
            Dim summaryRect As SKRect = If(isRtl,
                                           New SKRect(headerRect.Left, headerRect.Top, headerRect.Left + summaryWidth, headerRect.Bottom),
                                           New SKRect(headerRect.Right - summaryWidth, headerRect.Top, headerRect.Right, headerRect.Bottom))

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, titleRect, dpi, DRAVOLIOTextStyle.Title,
                                                        DRAVOLIOSplitViewPolicy.ResolvePrimaryTextColor(ctx),
                                                        If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, SummaryText, summaryRect, dpi, DRAVOLIOTextStyle.Micro,
                                                        DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx),
                                                        If(isRtl, TypographyTextPrimitives.TextAlign.Left, TypographyTextPrimitives.TextAlign.Right),
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawPanes(ByVal canvas As SKCanvas,
                              ByVal ctx As DRAVOLIOThemeContext,
                              ByVal content As SKRect,
                              ByVal dpi As Single,
                              ByVal accent As SKColor,
                              ByVal isRtl As Boolean)
            ' The body sits between the 38 px header and the 30 px footer, with a 12 px gap on
            ' each side, all scaled by dpi.
            Dim bodyTop As Single = content.Top + 38.0F * dpi + 12.0F * dpi
            Dim bodyBottom As Single = content.Bottom - 30.0F * dpi - 12.0F * dpi
            _bodyRect = PixelSnap.SnapRect(New SKRect(content.Left, bodyTop, content.Right, bodyBottom), dpi)
            ' If header and footer take up the whole height, the body is left collapsed and
            ' HitTestDivider reports no dividers until a taller paint.
            If _bodyRect.Width <= 1.0F OrElse _bodyRect.Height <= 1.0F Then Return

            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                fill.Color = accent.WithAlpha(34)
                canvas.DrawRoundRect(_bodyRect, 18.0F * dpi, 18.0F * dpi, fill)
            End Using
            Using border As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi)}
                border.Color = accent.WithAlpha(44)
                canvas.DrawRoundRect(_bodyRect, 18.0F * dpi, 18.0F * dpi, border)
            End Using

            ' Divider rectangles are stored from the same geometry that is drawn; HitTestDivider
            ' rebuilds geometry the same way instead of reading them.
            Dim geometry As SplitViewGeometry = BuildGeometry(_bodyRect, dpi, isRtl)
            _leftDividerRect = geometry.LeftDivider
            _rightDividerRect = geometry.RightDivider

            ' Panes and dividers are drawn left pane, left divider, content, right divider, right
            ' pane, and the reveal veil last so that it lies above the pane it covers.
            DrawPane(canvas, ctx, geometry.LeftPane, _leftPaneTitle, _leftPaneText, _leftPaneCollapsed, dpi, accent, isRtl, "L",
                     SplitSlotLeft, DRAVOLIOHostedContentSlotKind.SplitViewLeftPane)
            DrawDivider(canvas, geometry.LeftDivider, dpi, accent, SplitDividerSide.Left)
            DrawPane(canvas, ctx, geometry.ContentPane, _contentPaneTitle, _contentPaneText, False, dpi, accent, isRtl, "C",
                     SplitSlotContent, DRAVOLIOHostedContentSlotKind.SplitViewContentPane)
            DrawDivider(canvas, geometry.RightDivider, dpi, accent, SplitDividerSide.Right)
            DrawPane(canvas, ctx, geometry.RightPane, _rightPaneTitle, _rightPaneText, _rightPaneCollapsed, dpi, accent, isRtl, "R",
                     SplitSlotRight, DRAVOLIOHostedContentSlotKind.SplitViewRightPane)
            DrawPaneRevealMotionOverlay(canvas, geometry, dpi, accent)
        End Sub

        ''' <summary>
        ''' Paints one pane card and positions any hosted child for its slot. The content pane is
        ''' passed collapsed False, but it still takes the compact layout when it is narrow.
        ''' </summary>
        Private Sub DrawPane(ByVal canvas As SKCanvas,
                             ByVal ctx As DRAVOLIOThemeContext,
                             ByVal rect As SKRect,
                             ByVal title As String,
                             ByVal text As String,
                             ByVal collapsed As Boolean,
                             ByVal dpi As Single,
                             ByVal accent As SKColor,
                             ByVal isRtl As Boolean,
                             ByVal glyph As String,
                             ByVal paneKey As String,
                             ByVal slotKind As DRAVOLIOHostedContentSlotKind)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            Dim snapped As SKRect = PixelSnap.SnapRect(rect, dpi)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                ' Collapsed panes get a slightly stronger fill (alpha 34 instead of 24) so the
                ' thin strip still shows.
                fill.Color = accent.WithAlpha(If(collapsed, CByte(34), CByte(24)))
                canvas.DrawRoundRect(snapped, 18.0F * dpi, 18.0F * dpi, fill)
            End Using
            Using border As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi)}
                border.Color = accent.WithAlpha(46)
                canvas.DrawRoundRect(snapped, 18.0F * dpi, 18.0F * dpi, border)
            End Using

            Dim padding As Single = 14.0F * dpi
            Dim inner As SKRect = Inset(snapped, padding)
            ' When the 14 px padding leaves no inner room the method returns before placing hosted
            ' content, so such a child keeps its previous bounds and visibility.
            If inner.Width <= 1.0F OrElse inner.Height <= 1.0F Then Return
            Dim textAlign As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)

            ' The compact form is used when the pane is collapsed or its inner width is under 90
            ' px times dpi. For example, at dpi 1 a 100 px wide pane has 72 px inside, so it shows
            ' the badge even when expanded.
            If collapsed OrElse inner.Width < 90.0F * dpi Then
                Dim badge As New SKRect(inner.Left, inner.Top, inner.Right, Math.Min(inner.Bottom, inner.Top + 22.0F * dpi))
                Using pill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                    pill.Color = accent.WithAlpha(28)
                    ' A 999 px corner radius is larger than any badge height here, which turns the
                    ' rectangle into a pill with fully rounded ends.
                    canvas.DrawRoundRect(badge, 999.0F, 999.0F, pill)
                End Using
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, glyph, badge, dpi, DRAVOLIOTextStyle.Micro,
                                                            DRAVOLIOSplitViewPolicy.ResolvePrimaryTextColor(ctx),
                                                            TypographyTextPrimitives.TextAlign.Center,
                                                            False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
                Dim titleRectCollapsed As New SKRect(inner.Left, badge.Bottom + 8.0F * dpi, inner.Right, Math.Min(inner.Bottom, badge.Bottom + 34.0F * dpi))
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, title, titleRectCollapsed, dpi, DRAVOLIOTextStyle.Micro,
                                                            DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx),
                                                            TypographyTextPrimitives.TextAlign.Center,
                                                            False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
                ' In compact form the hosted child is hidden rather than squeezed into the narrow
                ' strip.
                PlaceSplitViewHostedContent(paneKey, inner, dpi, False)
                Return
            End If

            ' Rows below the inner top: title 0 to 30, pane text 36 to 62, footer caption 70 to
            ' 92, all in px times dpi. Rows that overflow the pane are not clipped here.
            Dim titleRect As New SKRect(inner.Left, inner.Top, inner.Right, inner.Top + 30.0F * dpi)
            Dim textRect As New SKRect(inner.Left, titleRect.Bottom + 6.0F * dpi, inner.Right, titleRect.Bottom + 32.0F * dpi)
            Dim footerRect As New SKRect(inner.Left, textRect.Bottom + 8.0F * dpi, inner.Right, textRect.Bottom + 30.0F * dpi)

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, title, titleRect, dpi, DRAVOLIOTextStyle.Body,
                                                        DRAVOLIOSplitViewPolicy.ResolvePrimaryTextColor(ctx), textAlign,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, text, textRect, dpi, DRAVOLIOTextStyle.Micro,
                                                        DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx), textAlign,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Resizable surface", footerRect, dpi, DRAVOLIOTextStyle.Micro,
                                                        DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(150), textAlign,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

            ' The hint bars use the whole snapped pane instead of the inner rectangle; the hosted
            ' child is placed over the inner area and made visible.
            DrawPaneContentHints(canvas, snapped, dpi, accent)
            PlaceSplitViewHostedContent(paneKey, inner, dpi, True)
        End Sub

        ''' <summary>
        ''' Draws a thin centered rule and a thicker grip within the divider strip. The grip reaches
        ''' Min(38% of the strip height, 120 px times dpi) above and below the middle.
        ''' </summary>
        Private Sub DrawDivider(ByVal canvas As SKCanvas,
                                ByVal rect As SKRect,
                                ByVal dpi As Single,
                                ByVal accent As SKColor,
                                ByVal side As SplitDividerSide)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            Dim gripThickness As Single = 5.0F * dpi
            Dim centerLeft As Single = rect.MidX
            ' The rule is about two device pixels wide and stops 16 px times dpi short of each end
            ' of the divider.
            Dim lineRect As New SKRect(centerLeft - Math.Max(1.0F, dpi), rect.Top + 16.0F * dpi, centerLeft + Math.Max(1.0F, dpi), rect.Bottom - 16.0F * dpi)
            Using base As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                base.Color = accent.WithAlpha(34)
                canvas.DrawRoundRect(lineRect, 999.0F, 999.0F, base)
            End Using

            Dim gripRect As New SKRect(centerLeft - gripThickness * 0.5F, rect.MidY - Math.Min(rect.Height * 0.38F, 120.0F * dpi),
                                       centerLeft + gripThickness * 0.5F, rect.MidY + Math.Min(rect.Height * 0.38F, 120.0F * dpi))
            ' Idle grips use alpha 105 and hovered grips 160; the drag check comes last, so a
            ' dragged divider shows 210 even while hovered.
            Dim alpha As Byte = 105
            If _hoverDivider = side Then alpha = 160
            If _activeDivider = side Then alpha = 210
            Using grip As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                grip.Color = accent.WithAlpha(alpha)
                canvas.DrawRoundRect(gripRect, 999.0F, 999.0F, grip)
            End Using
        End Sub

        Private Sub DrawFooter(ByVal canvas As SKCanvas,
                               ByVal ctx As DRAVOLIOThemeContext,
                               ByVal content As SKRect,
                               ByVal dpi As Single,
                               ByVal isRtl As Boolean)
            Dim footerRect As SKRect = PixelSnap.SnapRect(New SKRect(content.Left, content.Bottom - 30.0F * dpi, content.Right, content.Bottom), dpi)
            Dim accent As SKColor = DRAVOLIOSplitViewPolicy.ResolveAccentColor(ctx)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                fill.Color = accent.WithAlpha(18)
                canvas.DrawRoundRect(footerRect, 12.0F * dpi, 12.0F * dpi, fill)
            End Using
            Using border As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi)}
                border.Color = accent.WithAlpha(34)
                canvas.DrawRoundRect(footerRect, 12.0F * dpi, 12.0F * dpi, border)
            End Using

            Dim textRect As New SKRect(footerRect.Left + 10.0F * dpi, footerRect.Top, footerRect.Right - 10.0F * dpi, footerRect.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx,
                                                        "Visual split surface only — content hosting, routing, persistence, and dock engines stay outside.",
                                                        textRect, dpi, DRAVOLIOTextStyle.Micro,
                                                        DRAVOLIOSplitViewPolicy.ResolveMutedTextColor(ctx).WithAlpha(150),
                                                        If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Draws two placeholder bars near the bottom of a pane. The pane must be at least 120 by
        ''' 118 px times dpi, and the bars' top, 46 px times dpi above the bottom, must sit more
        ''' than 84 px times dpi below the top.
        ''' </summary>
        Private Sub DrawPaneContentHints(ByVal canvas As SKCanvas,
                                         ByVal rect As SKRect,
                                         ByVal dpi As Single,
                                         ByVal accent As SKColor)
            If rect.Width < 120.0F * dpi OrElse rect.Height < 118.0F * dpi Then Return
            Dim left As Single = rect.Left + 14.0F * dpi
            Dim right As Single = rect.Right - 14.0F * dpi
            Dim top As Single = rect.Bottom - 46.0F * dpi
            If top <= rect.Top + 84.0F * dpi Then Return
            Dim width As Single = right - left
            ' Bar widths follow the pane but are capped: the first at Min(62% of width, 170 px
            ' times dpi), the second at Min(44%, 128 px times dpi), both 9 px times dpi tall.
            Dim line1 As New SKRect(left, top, left + Math.Min(width * 0.62F, 170.0F * dpi), top + 9.0F * dpi)
            Dim line2 As New SKRect(left, line1.Bottom + 8.0F * dpi, left + Math.Min(width * 0.44F, 128.0F * dpi), line1.Bottom + 17.0F * dpi)

            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill}
                fill.Color = accent.WithAlpha(28)
                canvas.DrawRoundRect(line1, 999.0F, 999.0F, fill)
                fill.Color = accent.WithAlpha(CByte(Math.Max(12, 18)))
                canvas.DrawRoundRect(line2, 999.0F, 999.0F, fill)
            End Using
        End Sub

        ''' <summary>
        ''' During a drag each move resizes and hover tracking is skipped; otherwise the hover side
        ''' is recomputed and a repaint happens only when it changed.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint)
            If _activeDivider <> SplitDividerSide.None Then
                UpdateActiveDividerFromPoint(ptPx)
                UpdateDividerCursor()
                Return
            End If

            Dim nextHover As SplitDividerSide = HitTestDivider(ptPx)
            If nextHover <> _hoverDivider Then
                _hoverDivider = nextHover
                UpdateDividerCursor()
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Only a left-button press on a divider grip starts a drag; returning True claims the
        ''' press, and presses elsewhere are left to other handlers.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ByVal ctx As DRAVOLIOThemeContext,
                                                 ByVal ptPx As SKPoint,
                                                 ByVal button As Integer) As Boolean
            If button <> MouseButtons.Left Then Return False
            Dim side As SplitDividerSide = HitTestDivider(ptPx)
            If side = SplitDividerSide.None Then Return False
            BeginDividerDrag(side, ptPx)
            UpdateDividerCursor()
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Reports the release as handled only when a drag was in progress, then recomputes hover
        ''' from the release point so the grip highlight matches where the pointer ended.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ByVal ctx As DRAVOLIOThemeContext,
                                               ByVal ptPx As SKPoint,
                                               ByVal button As Integer) As Boolean
            If button <> MouseButtons.Left Then Return False
            Dim handled As Boolean = _activeDivider <> SplitDividerSide.None
            EndDividerDrag()
            _hoverDivider = HitTestDivider(ptPx)
            UpdateDividerCursor()
            InvalidateVisual()
            Return handled
        End Function

        ''' <summary>
        ''' While dragging, leaving the control keeps the drag alive so that moves outside still
        ''' resize; otherwise hover is cleared.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ByVal ctx As DRAVOLIOThemeContext)
            If _activeDivider <> SplitDividerSide.None Then
                UpdateDividerCursor()
                Return
            End If
            _hoverDivider = SplitDividerSide.None
            ResetDividerCursor()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' A cancel ends any drag at the current ratios, without going back to where the drag
        ''' started, and drops hover and the resize cursor.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ByVal ctx As DRAVOLIOThemeContext)
            EndDividerDrag()
            _hoverDivider = SplitDividerSide.None
            ResetDividerCursor()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Losing host focus ends any drag in the same way as a pointer cancel.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ByVal ctx As DRAVOLIOThemeContext)
            EndDividerDrag()
            _hoverDivider = SplitDividerSide.None
            ResetDividerCursor()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Arrow keys nudge the focused divider by 0.02, page keys by 0.06, and Home and End
        ''' collapse and expand its pane. Focus between dividers changes only through the Friend
        ''' command method.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ByVal ctx As DRAVOLIOThemeContext, ByVal keyCode As Keys) As Boolean

            ' Escape only ends an active drag; the ratios stay where the drag left them.
            If keyCode = Keys.Escape AndAlso _activeDivider <> SplitDividerSide.None Then
                EndDividerDrag()
                _hoverDivider = SplitDividerSide.None
                ResetDividerCursor()
                InvalidateVisual()
                Return True
            End If

            Select Case keyCode
                ' Tracing the condition, in left-to-right layout with the left divider, Left sends
                ' MoveNegativeSmall and shrinks the left pane; with the right divider it sends
                ' MovePositiveSmall, widening the right pane, which also moves its divider left.
                Case Keys.Left
                    ' Left and Right arrows swap commands in right-to-left and again for the right
                    ' divider, so the divider moves in the arrow's screen direction. Page keys are
                    ' not mirrored.
                    Return ApplyKeyboardSplitterCommand(If(DRAVOLIOSplitViewPolicy.ResolveRightToLeft() <> (_keyboardDivider = SplitDividerSide.Right),
                                                           DRAVOLIOSplitViewKeyboardSplitterCommand.MovePositiveSmall,
                                                           DRAVOLIOSplitViewKeyboardSplitterCommand.MoveNegativeSmall))
                Case Keys.Right
                    Return ApplyKeyboardSplitterCommand(If(DRAVOLIOSplitViewPolicy.ResolveRightToLeft() <> (_keyboardDivider = SplitDividerSide.Right),
                                                           DRAVOLIOSplitViewKeyboardSplitterCommand.MoveNegativeSmall,
                                                           DRAVOLIOSplitViewKeyboardSplitterCommand.MovePositiveSmall))
                Case Keys.PageUp, Keys.Prior
                    Return ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.MoveNegativeLarge)
                Case Keys.PageDown, Keys.Next
                    Return ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.MovePositiveLarge)
                ' Home collapses and End expands the pane on the side of the keyboard divider;
                ' each returns False when the pane was already in that state.
                Case Keys.Home
                    Return ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.CollapseFocusedPane)

                Case Keys.End
                    Return ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.ExpandFocusedPane)
            End Select
            ' Keys not handled here, including Up and Down, return False so that they can be
            ' handled elsewhere.
            Return False
        End Function

        ''' <summary>
        ''' The control accepts keyboard focus for splitter commands but does not ask to take focus
        ''' on pointer presses.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The horizontal resize cursor shows while a divider is hovered or dragged.
        ''' </summary>
        Private Sub UpdateDividerCursor()
            DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(_activeDivider <> SplitDividerSide.None OrElse _hoverDivider <> SplitDividerSide.None)
        End Sub

        Private Sub ResetDividerCursor()
            DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(False)
        End Sub

        ''' <summary>
        ''' Lays out the two side panes at the body edges, each with a divider inside it, and the
        ''' content pane between them. At dpi 1 with width 1000 and the default ratios, left is 260,
        ''' right 280, dividers 16, gaps 12, leaving content 380 px.
        ''' </summary>
        Private Function BuildGeometry(ByVal body As SKRect,
                                       ByVal dpi As Single,
                                       ByVal isRtl As Boolean) As SplitViewGeometry
            Dim gap As Single = 12.0F * dpi
            Dim dividerThickness As Single = 16.0F * dpi
            Dim collapsedWidth As Single = 46.0F * dpi

            ' A collapsed side always asks for the fixed 46 px times dpi, whatever its ratio.
            Dim requestedLeftWidth As Single = If(_leftPaneCollapsed, collapsedWidth, body.Width * _leftPaneRatio)
            Dim requestedRightWidth As Single = If(_rightPaneCollapsed, collapsedWidth, body.Width * _rightPaneRatio)
            Dim minimumContentWidth As Single = Math.Min(260.0F * dpi, body.Width * 0.46F)
            ' Width left for both side panes after reserving content, four gaps and two dividers,
            ' but never less than two collapsed strips. For width 1000 at dpi 1 this is 1000 - 260
            ' - 48 - 32 = 660.
            Dim availableSideWidth As Single = Math.Max(collapsedWidth * 2.0F, body.Width - minimumContentWidth - gap * 4.0F - dividerThickness * 2.0F)
            If requestedLeftWidth + requestedRightWidth > availableSideWidth Then
                ' When the sides ask for too much, only expanded panes shrink, by the same factor.
                ' For width 600 the requests 156 + 168 = 324 exceed 260, so both scale by about
                ' 0.802 to about 125 and 135.
                Dim scale As Single = availableSideWidth / Math.Max(1.0F, requestedLeftWidth + requestedRightWidth)
                If Not _leftPaneCollapsed Then requestedLeftWidth *= scale
                If Not _rightPaneCollapsed Then requestedRightWidth *= scale
            End If

            Dim geometry As New SplitViewGeometry()
            Dim top As Single = body.Top + gap
            Dim bottom As Single = body.Bottom - gap
            ' Right-to-left mirrors the layout: the left pane goes to the right edge with its
            ' divider to its left, and the right pane goes to the left edge.
            If isRtl Then
                geometry.LeftPane = PixelSnap.SnapRect(New SKRect(body.Right - gap - requestedLeftWidth, top, body.Right - gap, bottom), dpi)
                geometry.LeftDivider = PixelSnap.SnapRect(New SKRect(geometry.LeftPane.Left - dividerThickness, top, geometry.LeftPane.Left, bottom), dpi)
                geometry.RightPane = PixelSnap.SnapRect(New SKRect(body.Left + gap, top, body.Left + gap + requestedRightWidth, bottom), dpi)
                geometry.RightDivider = PixelSnap.SnapRect(New SKRect(geometry.RightPane.Right, top, geometry.RightPane.Right + dividerThickness, bottom), dpi)
                geometry.ContentPane = PixelSnap.SnapRect(New SKRect(geometry.RightDivider.Right + gap,
                                                                     top,
                                                                     geometry.LeftDivider.Left - gap,
                                                                     bottom), dpi)
            Else
                geometry.LeftPane = PixelSnap.SnapRect(New SKRect(body.Left + gap, top, body.Left + gap + requestedLeftWidth, bottom), dpi)
                geometry.LeftDivider = PixelSnap.SnapRect(New SKRect(geometry.LeftPane.Right, top, geometry.LeftPane.Right + dividerThickness, bottom), dpi)
                geometry.RightPane = PixelSnap.SnapRect(New SKRect(body.Right - gap - requestedRightWidth, top, body.Right - gap, bottom), dpi)
                geometry.RightDivider = PixelSnap.SnapRect(New SKRect(geometry.RightPane.Left - dividerThickness, top, geometry.RightPane.Left, bottom), dpi)
                geometry.ContentPane = PixelSnap.SnapRect(New SKRect(geometry.LeftDivider.Right + gap,
                                                                     top,
                                                                     geometry.RightDivider.Left - gap,
                                                                     bottom), dpi)
            End If

            ' If snapping or extreme ratios leave the content pane with no width, it falls back to
            ' spanning the whole inner body under the side panes.
            If geometry.ContentPane.Width < 1.0F Then
                geometry.ContentPane = New SKRect(body.Left + gap, top, body.Right - gap, bottom)
            End If
            Return geometry
        End Function

        ''' <summary>
        ''' Rebuilds geometry from the cached body, metric dpi and current ratios, so the grip that
        ''' is hit matches what the last paint showed. The left divider is tested first.
        ''' </summary>
        Private Function HitTestDivider(ByVal point As SKPoint) As SplitDividerSide
            If _bodyRect.Width <= 1.0F OrElse _bodyRect.Height <= 1.0F Then Return SplitDividerSide.None
            Dim geometry As SplitViewGeometry = BuildGeometry(_bodyRect, DRAVOLIOResizeInteractionPolicy.SafeDpi(_lastDpi), DRAVOLIOSplitViewPolicy.ResolveRightToLeft())

            If HitTestDividerGrip(geometry.LeftDivider, point, _hoverDivider = SplitDividerSide.Left) Then Return SplitDividerSide.Left
            If HitTestDividerGrip(geometry.RightDivider, point, _hoverDivider = SplitDividerSide.Right) Then Return SplitDividerSide.Right

            Return SplitDividerSide.None
        End Function

        ''' <summary>
        ''' Tests a point against a narrow vertical band centered on the divider and cut to the
        ''' divider's own rectangle.
        ''' </summary>
        Private Function HitTestDividerGrip(ByVal dividerRect As SKRect,
                                            ByVal point As SKPoint,
                                            ByVal retainExistingHover As Boolean) As Boolean
            If dividerRect.Width <= 1.0F OrElse dividerRect.Height <= 1.0F Then Return False

            ' Hysteresis: a divider that is already hovered keeps a 8.5 wide half band instead of
            ' 7, so a pointer near the edge does not flicker between hovered and not hovered.
            Dim halfHitWidth As Single = If(retainExistingHover, 8.5F, 7.0F)
            Dim hitRect As SKRect = DRAVOLIOResizeInteractionPolicy.ResolveVerticalGripRect(
                dividerRect.MidX,
                dividerRect.Top,
                dividerRect.Bottom,
                DRAVOLIOResizeInteractionPolicy.SafeDpi(_lastDpi),
                halfHitWidth)

            ' Keep neighboring split handles mutually exclusive by limiting the hit area
            ' to the divider's own bounds.
            Dim bounded As New SKRect(Math.Max(hitRect.Left, dividerRect.Left),
                                      hitRect.Top,
                                      Math.Min(hitRect.Right, dividerRect.Right),
                                      hitRect.Bottom)
            Return bounded.Contains(point.X, point.Y)
        End Function

        ''' <summary>
        ''' Records the starting pointer x, ratios, collapsed flags, body width and direction; later
        ''' moves are computed only from these and the current pointer.
        ''' </summary>
        Private Sub BeginDividerDrag(ByVal side As SplitDividerSide, ByVal point As SKPoint)
            _activeDivider = side
            _hoverDivider = side
            _dragStartPointerXPx = point.X
            _dragStartLeftRatio = _leftPaneRatio
            _dragStartRightRatio = _rightPaneRatio
            _dragStartLeftCollapsed = _leftPaneCollapsed
            _dragStartRightCollapsed = _rightPaneCollapsed
            ' Keeps the body width fixed for the whole drag, so a relayout during the drag does
            ' not change how far the divider moves per pixel.
            _dragStartBodyWidthPx = Math.Max(1.0F, _bodyRect.Width)
            _dragStartIsRtl = DRAVOLIOSplitViewPolicy.ResolveRightToLeft()
        End Sub

        ''' <summary>
        ''' Sets the start fields back to the current state and the width to 1, so a stray move
        ''' after the drag computes nothing from stale values.
        ''' </summary>
        Private Sub EndDividerDrag()
            _activeDivider = SplitDividerSide.None
            _dragStartPointerXPx = 0.0F
            _dragStartLeftRatio = _leftPaneRatio
            _dragStartRightRatio = _rightPaneRatio
            _dragStartLeftCollapsed = _leftPaneCollapsed
            _dragStartRightCollapsed = _rightPaneCollapsed
            _dragStartBodyWidthPx = 1.0F
            _dragStartIsRtl = False
        End Sub

        ''' <summary>
        ''' Turns pointer travel into a ratio change for the dragged divider, expanding its pane,
        ''' and commits only when something changed meaningfully.
        ''' </summary>
        Private Sub UpdateActiveDividerFromPoint(ByVal point As SKPoint)
            If _bodyRect.Width <= 1.0F OrElse _activeDivider = SplitDividerSide.None Then Return

            ' Travel is taken as a fraction of the starting body width. For example, moving right
            ' 50 px on a 1000 px body gives 0.05, so the left ratio goes from 0.26 to 0.31 before
            ' clamping and normalization.
            Dim normalizedDelta As Single = (point.X - _dragStartPointerXPx) / Math.Max(1.0F, _dragStartBodyWidthPx)
            Dim nextLeftRatio As Single = _dragStartLeftRatio
            Dim nextRightRatio As Single = _dragStartRightRatio
            Dim nextLeftCollapsed As Boolean = _dragStartLeftCollapsed
            Dim nextRightCollapsed As Boolean = _dragStartRightCollapsed

            ' In left-to-right layout dragging the left divider right widens the left pane, while
            ' dragging the right divider right narrows the right pane; right-to-left reverses both
            ' signs.
            If _activeDivider = SplitDividerSide.Left Then
                nextLeftCollapsed = False
                nextLeftRatio = DRAVOLIOSplitViewPolicy.ClampRatio(_dragStartLeftRatio + If(_dragStartIsRtl, -normalizedDelta, normalizedDelta))
            ElseIf _activeDivider = SplitDividerSide.Right Then
                nextRightCollapsed = False
                nextRightRatio = DRAVOLIOSplitViewPolicy.ClampRatio(_dragStartRightRatio + If(_dragStartIsRtl, normalizedDelta, -normalizedDelta))
            End If

            DRAVOLIOSplitViewPolicy.NormalizeSideRatios(nextLeftRatio, nextRightRatio)
            Dim ratioChanged As Boolean = DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(_leftPaneRatio, nextLeftRatio) OrElse
                                          DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(_rightPaneRatio, nextRightRatio)
            If nextLeftCollapsed <> _leftPaneCollapsed OrElse nextRightCollapsed <> _rightPaneCollapsed OrElse ratioChanged Then
                _leftPaneCollapsed = nextLeftCollapsed
                _rightPaneCollapsed = nextRightCollapsed
                _leftPaneRatio = nextLeftRatio
                _rightPaneRatio = nextRightRatio
                ' The reveal veil is cleared at once during pointer resizing instead of animating
                ' on each move.
                StopPaneRevealMotion(True)
                RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".PointerResize")
                InvalidateVisual()
                RaiseSplitViewChangedSafe()
            End If
        End Sub

        ''' <summary>
        ''' Moves the left ratio by delta and the right by minus delta, skipping collapsed sides,
        ''' then normalizes and animates the keyboard divider's side. With delta 0.02 the defaults
        ''' become 0.28 and 0.26 before clamping. Nothing changes when both panes are collapsed.
        ''' </summary>
        Private Sub AdjustKeyboardRatio(ByVal delta As Single)
            If _leftPaneCollapsed AndAlso _rightPaneCollapsed Then Return
            If Not _leftPaneCollapsed Then _leftPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(_leftPaneRatio + delta)
            If Not _rightPaneCollapsed Then _rightPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(_rightPaneRatio - delta)
            DRAVOLIOSplitViewPolicy.NormalizeSideRatios(_leftPaneRatio, _rightPaneRatio)
            StartPaneRevealMotion(If(_keyboardDivider = SplitDividerSide.Right, SplitDividerSide.Right, SplitDividerSide.Left))
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".KeyboardResize")
            InvalidateVisual()
            RaiseSplitViewChangedSafe()
        End Sub

        ''' <summary>
        ''' An amount larger than half the rectangle gives negative width or height; callers compare
        ''' the result against one pixel afterwards.
        ''' </summary>
        Private Shared Function Inset(ByVal rect As SKRect, ByVal amount As Single) As SKRect
            Return New SKRect(rect.Left + amount, rect.Top + amount, rect.Right - amount, rect.Bottom - amount)
        End Function

        ''' <summary>
        ''' Exceptions thrown by SplitViewChanged handlers are caught and passed to the exception
        ''' silencer, so a failing subscriber cannot break setters or input handlers.
        ''' </summary>
        Private Sub RaiseSplitViewChangedSafe()
            Try
                RaiseEvent SplitViewChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, NameOf(DRAVOLIOSplitView) & ".SplitViewChanged",
                                                          NameOf(RaiseSplitViewChangedSafe),
                                                          "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\Component\Container\SplitView\DRAVOLIOSplitView.Events.vb",
                                                          27)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the manifest's default instance; nothing from this control's state goes into it.
        ''' </summary>
        Friend Function CreateSplitViewReadinessManifest() As DRAVOLIOSplitViewReadinessManifest
            Return DRAVOLIOSplitViewReadinessManifest.CreateDefault()
        End Function

        ''' <summary>
        ''' Attaches a child to a pane slot. Keys are normalized first and unknown keys return
        ''' False. Hosting the same child again is a no-op that returns True.
        ''' </summary>
        Friend Function HostPaneContent(ByVal paneKey As String, ByVal child As DRAVOLIOControlBase) As Boolean
            ' Keeps split-pane hosting as a visual slot replacement contract only.
            ' DRAVOLIO owns bounds/layering; external systems own the content meaning.
            If child Is Nothing Then Return False
            Dim normalizedKey As String = NormalizeSplitPaneKey(paneKey)
            If normalizedKey.Length = 0 Then Return False

            Dim existing As DRAVOLIOControlBase = Nothing
            ' A different child already in the slot is unregistered and removed but not disposed;
            ' the caller still owns it.
            If _hostedSplitPaneContent.TryGetValue(normalizedKey, existing) Then
                If Object.ReferenceEquals(existing, child) Then Return True
                If existing IsNot Nothing Then UnregisterChild(existing)
                _hostedSplitPaneContent.Remove(normalizedKey)
            End If

            RegisterChild(child)
            ' An unnamed child gets a slot-based name such as SplitViewPaneHost_left.
            If String.IsNullOrWhiteSpace(child.Name) Then child.Name = "SplitViewPaneHost_" & normalizedKey
            _hostedSplitPaneContent.Add(normalizedKey, child)
            ' The generation number goes up on each hosting change and is copied into every slot
            ' snapshot.
            _hostedSplitPaneLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Returns False when the key is unknown or the slot is empty. The child is disposed only
        ''' when disposeChild is True.
        ''' </summary>
        Friend Function UnhostPaneContent(ByVal paneKey As String, Optional ByVal disposeChild As Boolean = False) As Boolean
            Dim normalizedKey As String = NormalizeSplitPaneKey(paneKey)
            If normalizedKey.Length = 0 Then Return False

            Dim existing As DRAVOLIOControlBase = Nothing
            If Not _hostedSplitPaneContent.TryGetValue(normalizedKey, existing) Then Return False

            _hostedSplitPaneContent.Remove(normalizedKey)
            If existing IsNot Nothing Then
                UnregisterChild(existing)
                If disposeChild Then existing.Dispose()
            End If
            _hostedSplitPaneLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Returns True even when nothing was hosted, and in that case leaves the generation
        ''' unchanged.
        ''' </summary>
        Friend Function ClearHostedPaneContent(Optional ByVal disposeChildren As Boolean = False) As Boolean
            If _hostedSplitPaneContent.Count = 0 Then Return True
            ' The children are copied before the dictionary is cleared, so unregistering or
            ' disposing them does not go through a collection that is being changed.
            Dim children As List(Of DRAVOLIOControlBase) = New List(Of DRAVOLIOControlBase)(_hostedSplitPaneContent.Values)
            _hostedSplitPaneContent.Clear()
            For Each child As DRAVOLIOControlBase In children
                If child Is Nothing Then Continue For
                UnregisterChild(child)
                If disposeChildren Then child.Dispose()
            Next
            _hostedSplitPaneLifecycleGeneration += 1
            InvalidateVisual()
            Return True
        End Function

        Friend Function CreateHostedPaneContentSnapshot() As DRAVOLIOHostedContentContractSnapshot
            ' Exposes split-pane slot state for tests and later host orchestration.
            ' Hidden slots remain present so collapse/placeholder behavior can remain hosted.
            Dim slots As New List(Of DRAVOLIOHostedContentSlotSnapshot)()
            ' Slots are listed in left, content, right order; the side slots are visible only
            ' while expanded and the content slot always is.
            AddSplitPaneSnapshot(slots, SplitSlotLeft, DRAVOLIOHostedContentSlotKind.SplitViewLeftPane, Not _leftPaneCollapsed)
            AddSplitPaneSnapshot(slots, SplitSlotContent, DRAVOLIOHostedContentSlotKind.SplitViewContentPane, True)
            AddSplitPaneSnapshot(slots, SplitSlotRight, DRAVOLIOHostedContentSlotKind.SplitViewRightPane, Not _rightPaneCollapsed)
            Return New DRAVOLIOHostedContentContractSnapshot("splitview", _hostedSplitPaneLifecycleGeneration, slots)
        End Function

        ''' <summary>
        ''' Self-check that hosts two buttons, places them, checks that both show as hosted and
        ''' visible, then unhosts and disposes them and checks that both slots are empty.
        ''' </summary>
        Friend Function HasPaneHostingContractForTests() As Boolean
            Dim left As DRAVOLIOControlBase = DRAVOLIOButton.Create("Left host")
            Dim content As DRAVOLIOControlBase = DRAVOLIOButton.Create("Content host")
            If Not HostPaneContent(SplitSlotLeft, left) Then Return False
            If Not HostPaneContent(SplitSlotContent, content) Then Return False

            PlaceSplitViewHostedContent(SplitSlotLeft, New SKRect(0.0F, 0.0F, 160.0F, 240.0F), 1.0F, True)
            PlaceSplitViewHostedContent(SplitSlotContent, New SKRect(168.0F, 0.0F, 420.0F, 240.0F), 1.0F, True)
            Dim activeSnapshot As DRAVOLIOHostedContentContractSnapshot = CreateHostedPaneContentSnapshot()
            Dim activeOk As Boolean = activeSnapshot IsNot Nothing AndAlso activeSnapshot.IsStructurallyValid AndAlso
                                      activeSnapshot.HasHostedSlot(SplitSlotLeft) AndAlso activeSnapshot.HasVisibleHostedSlot(SplitSlotLeft) AndAlso
                                      activeSnapshot.HasHostedSlot(SplitSlotContent) AndAlso activeSnapshot.HasVisibleHostedSlot(SplitSlotContent)

            ' The second removal runs before the AndAlso, so both slots are cleaned up even if the
            ' first removal failed.
            Dim removed As Boolean = UnhostPaneContent(SplitSlotLeft, True)
            removed = UnhostPaneContent(SplitSlotContent, True) AndAlso removed
            Dim clearedSnapshot As DRAVOLIOHostedContentContractSnapshot = CreateHostedPaneContentSnapshot()
            Return activeOk AndAlso removed AndAlso clearedSnapshot IsNot Nothing AndAlso
                   Not clearedSnapshot.HasHostedSlot(SplitSlotLeft) AndAlso Not clearedSnapshot.HasHostedSlot(SplitSlotContent)
        End Function

        ''' <summary>
        ''' Builds one slot entry. It is visible only when the slot is visible, a child is hosted,
        ''' and that child's Visible is True; an empty slot reports empty bounds and no clip.
        ''' </summary>
        Private Sub AddSplitPaneSnapshot(ByVal slots As List(Of DRAVOLIOHostedContentSlotSnapshot),
                                         ByVal paneKey As String,
                                         ByVal slotKind As DRAVOLIOHostedContentSlotKind,
                                         ByVal isVisible As Boolean)
            Dim child As DRAVOLIOControlBase = Nothing
            _hostedSplitPaneContent.TryGetValue(paneKey, child)
            slots.Add(DRAVOLIOHostedContentContractPolicy.CreateSnapshot("splitview", paneKey, slotKind, child,
                                                                    isVisible AndAlso child IsNot Nothing AndAlso child.Visible,
                                                                    If(child Is Nothing, SKRect.Empty, child.BoundsLogical),
                                                                    ResolveHostedContentClip(child),
                                                                    _hostedSplitPaneLifecycleGeneration))
        End Sub

        ''' <summary>
        ''' Called from DrawPane on each paint. A hidden slot only clears the child's Visible flag;
        ''' a visible one places the child with the pane bounds also used as its clip.
        ''' </summary>
        Private Sub PlaceSplitViewHostedContent(ByVal paneKey As String,
                                                ByVal boundsPx As SKRect,
                                                ByVal dpi As Single,
                                                ByVal isVisible As Boolean)
            Dim normalizedKey As String = NormalizeSplitPaneKey(paneKey)
            If normalizedKey.Length = 0 Then Return

            Dim host As DRAVOLIOControlBase = Nothing
            If _hostedSplitPaneContent.TryGetValue(normalizedKey, host) Then
                If Not isVisible Then
                    host.Visible = False
                    Return
                End If
                DRAVOLIOHostedContentContractPolicy.PlaceChild(host, boundsPx, dpi, boundsPx)
            End If
        End Sub

        ''' <summary>
        ''' Maps aliases to the three canonical keys; for example, "Middle" becomes "content" and
        ''' "R" becomes "right", while any other text gives an empty string that callers reject.
        ''' </summary>
        Private Shared Function NormalizeSplitPaneKey(ByVal paneKey As String) As String
            Select Case DRAVOLIOHostedContentContractPolicy.NormalizeSlotKey(paneKey, String.Empty).ToLowerInvariant()
                Case SplitSlotLeft, "l" : Return SplitSlotLeft
                Case SplitSlotContent, "center", "middle", "c" : Return SplitSlotContent
                Case SplitSlotRight, "r" : Return SplitSlotRight
                Case Else : Return String.Empty
            End Select
        End Function

        ''' <summary>
        ''' Returns Nothing for an empty slot, otherwise the child's internal logical clip.
        ''' </summary>
        Private Shared Function ResolveHostedContentClip(ByVal child As DRAVOLIOControlBase) As SKRect?
            If child Is Nothing Then Return Nothing
            Return child.ClipBoundsLogicalInternal
        End Function

        ''' <summary>
        ''' The 0.02 and 0.06 values are the small and large steps that ApplyKeyboardSplitterCommand
        ''' uses.
        ''' </summary>
        Friend Function CreateKeyboardSplitterSnapshot() As DRAVOLIOSplitViewKeyboardSplitterSnapshot
            Return New DRAVOLIOSplitViewKeyboardSplitterSnapshot(1,
                                                            ResolveKeyboardSplitterTarget(),
                                                            _leftPaneRatio,
                                                            _rightPaneRatio,
                                                            _leftPaneCollapsed,
                                                            _rightPaneCollapsed,
                                                            0.02F,
                                                            0.06F)
        End Function

        ''' <summary>
        ''' Single entry point for keyboard splitter actions. Focus commands succeed for both
        ''' dividers, and move and collapse commands return False when they change nothing.
        ''' </summary>
        Friend Function ApplyKeyboardSplitterCommand(ByVal command As DRAVOLIOSplitViewKeyboardSplitterCommand) As Boolean
            Select Case command
                Case DRAVOLIOSplitViewKeyboardSplitterCommand.FocusLeftDivider
                    Return SetKeyboardDivider(SplitDividerSide.Left)
                Case DRAVOLIOSplitViewKeyboardSplitterCommand.FocusRightDivider
                    Return SetKeyboardDivider(SplitDividerSide.Right)
                Case DRAVOLIOSplitViewKeyboardSplitterCommand.MoveNegativeSmall
                    Return ApplyKeyboardSplitterDelta(-0.02F)
                Case DRAVOLIOSplitViewKeyboardSplitterCommand.MovePositiveSmall
                    Return ApplyKeyboardSplitterDelta(0.02F)
                Case DRAVOLIOSplitViewKeyboardSplitterCommand.MoveNegativeLarge
                    Return ApplyKeyboardSplitterDelta(-0.06F)
                Case DRAVOLIOSplitViewKeyboardSplitterCommand.MovePositiveLarge
                    Return ApplyKeyboardSplitterDelta(0.06F)
                Case DRAVOLIOSplitViewKeyboardSplitterCommand.CollapseFocusedPane
                    Return SetKeyboardSplitterCollapsed(True)
                Case DRAVOLIOSplitViewKeyboardSplitterCommand.ExpandFocusedPane
                    Return SetKeyboardSplitterCollapsed(False)
                ' Resets the layout and returns True only when a snapshot was built before the
                ' reset and the one built after it reports the keyboard contract.
                Case DRAVOLIOSplitViewKeyboardSplitterCommand.ResetLayout
                    Dim ignored As DRAVOLIOSplitViewKeyboardSplitterSnapshot = CreateKeyboardSplitterSnapshot()
                    ResetPaneLayout()
                    Return ignored IsNot Nothing AndAlso CreateKeyboardSplitterSnapshot().HasKeyboardSplitterContract
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Self-check that resets the layout, then runs the commands and checks each effect. At
        ''' defaults the left ratio goes 0.26 to 0.28 and then down by 0.06, subject to clamping,
        ''' followed by collapse and expand on each side. It leaves the control changed.
        ''' </summary>
        Friend Function HasKeyboardSplitterContractForTests() As Boolean
            ResetPaneLayout()
            If Not DRAVOLIOSplitViewPolicy.HasKeyboardSplitterContractPath() Then Return False

            Dim initial As DRAVOLIOSplitViewKeyboardSplitterSnapshot = CreateKeyboardSplitterSnapshot()
            If initial Is Nothing OrElse Not initial.HasKeyboardSplitterContract Then Return False

            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.FocusLeftDivider) Then Return False
            Dim before As Single = _leftPaneRatio
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.MovePositiveSmall) Then Return False
            Dim increased As DRAVOLIOSplitViewKeyboardSplitterSnapshot = CreateKeyboardSplitterSnapshot()
            If increased Is Nothing OrElse Not increased.HasKeyboardSplitterContract OrElse _leftPaneRatio <= before Then Return False
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.MoveNegativeLarge) Then Return False
            Dim decreased As DRAVOLIOSplitViewKeyboardSplitterSnapshot = CreateKeyboardSplitterSnapshot()
            If decreased Is Nothing OrElse Not decreased.HasKeyboardSplitterContract OrElse _leftPaneRatio >= increased.LeftPaneRatio Then Return False
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.CollapseFocusedPane) Then Return False
            If Not _leftPaneCollapsed Then Return False
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.ExpandFocusedPane) Then Return False
            If _leftPaneCollapsed Then Return False

            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.FocusRightDivider) Then Return False
            Dim rightBefore As Single = _rightPaneRatio
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.MovePositiveSmall) Then Return False
            If _rightPaneRatio <= rightBefore Then Return False
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.CollapseFocusedPane) Then Return False
            If Not _rightPaneCollapsed Then Return False
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.ExpandFocusedPane) Then Return False
            If _rightPaneCollapsed Then Return False

            Dim focusedRight As DRAVOLIOSplitViewKeyboardSplitterSnapshot = CreateKeyboardSplitterSnapshot()
            Return focusedRight IsNot Nothing AndAlso focusedRight.HasKeyboardSplitterContract
        End Function

        ''' <summary>
        ''' Sets the keyboard divider and also the hover divider, so the chosen grip shows the hover
        ''' highlight. It returns True even when the side did not change.
        ''' </summary>
        Private Function SetKeyboardDivider(ByVal side As SplitDividerSide) As Boolean
            If side <> SplitDividerSide.Left AndAlso side <> SplitDividerSide.Right Then Return False
            Dim changed As Boolean = _keyboardDivider <> side
            _keyboardDivider = side
            _hoverDivider = side
            If changed Then InvalidateVisual()
            Return True
        End Function

        ''' <summary>
        ''' Applies a signed step to the focused divider's pane, expanding that pane first. A zero
        ''' delta, or a step that changes nothing, for example at the clamp limit, returns False.
        ''' </summary>
        Private Function ApplyKeyboardSplitterDelta(ByVal delta As Single) As Boolean
            If delta = 0.0F Then Return False
            Dim beforeLeft As Single = _leftPaneRatio
            Dim beforeRight As Single = _rightPaneRatio
            Dim beforeLeftCollapsed As Boolean = _leftPaneCollapsed
            Dim beforeRightCollapsed As Boolean = _rightPaneCollapsed

            ' A positive delta widens the focused side pane. Any focus value other than Right is
            ' treated as Left and written back.
            If _keyboardDivider = SplitDividerSide.Right Then
                _rightPaneCollapsed = False
                _rightPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(_rightPaneRatio + delta)
            Else
                _keyboardDivider = SplitDividerSide.Left
                _leftPaneCollapsed = False
                _leftPaneRatio = DRAVOLIOSplitViewPolicy.ClampRatio(_leftPaneRatio + delta)
            End If

            DRAVOLIOSplitViewPolicy.NormalizeSideRatios(_leftPaneRatio, _rightPaneRatio)
            ' Without a flag change or a meaningful ratio change, no layout request or event is
            ' raised.
            If beforeLeftCollapsed = _leftPaneCollapsed AndAlso beforeRightCollapsed = _rightPaneCollapsed AndAlso
               Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(beforeLeft, _leftPaneRatio) AndAlso
               Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(beforeRight, _rightPaneRatio) Then Return False

            ' Unlike the ratio setters, keyboard steps start no reveal animation.
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".KeyboardSplitter")
            InvalidateVisual()
            RaiseSplitViewChangedSafe()
            Return True
        End Function

        ''' <summary>
        ''' Collapses or expands the pane on the keyboard divider's side; it returns False when the
        ''' pane was already in the requested state.
        ''' </summary>
        Private Function SetKeyboardSplitterCollapsed(ByVal collapsed As Boolean) As Boolean
            Dim changed As Boolean = False
            If _keyboardDivider = SplitDividerSide.Right Then
                changed = _rightPaneCollapsed <> collapsed
                _rightPaneCollapsed = collapsed
            Else
                _keyboardDivider = SplitDividerSide.Left
                changed = _leftPaneCollapsed <> collapsed
                _leftPaneCollapsed = collapsed
            End If

            If Not changed Then Return False
            RequestSizeLayoutRefreshForSizeAffectingChange(NameOf(DRAVOLIOSplitView) & ".KeyboardSplitterCollapse")
            InvalidateVisual()
            RaiseSplitViewChangedSafe()
            Return True
        End Function

        ''' <summary>
        ''' Maps the internal side to the public target enum; None is reported as LeftDivider.
        ''' </summary>
        Private Function ResolveKeyboardSplitterTarget() As DRAVOLIOSplitViewKeyboardSplitterTarget
            If _keyboardDivider = SplitDividerSide.Right Then Return DRAVOLIOSplitViewKeyboardSplitterTarget.RightDivider
            Return DRAVOLIOSplitViewKeyboardSplitterTarget.LeftDivider
        End Function

        ''' <summary>
        ''' Built entirely by the boundary policy; no state from this instance goes into it.
        ''' </summary>
        Friend Function CreateShellIntegrationBoundarySnapshot() As DRAVOLIORouteShellBoundarySnapshot
            Return DRAVOLIORouteShellBoundaryPolicy.CreateSplitViewBoundary()
        End Function

        ''' <summary>
        ''' Passes only when the policy accepts the boundary for this id and kind and the boundary
        ''' owns no router, page host or native shell, exposes no adapter, observes no route, and is
        ''' purely visual.
        ''' </summary>
        Friend Function HasShellIntegrationBoundaryForTests() As Boolean
            Dim boundary As DRAVOLIORouteShellBoundarySnapshot = CreateShellIntegrationBoundarySnapshot()
            If Not DRAVOLIORouteShellBoundaryPolicy.IsSafeClosedBoundary(boundary,
                                                                    "splitview",
                                                                    "SplitView.ShellIntegration",
                                                                    DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary) Then Return False
            If boundary.OwnsRouter OrElse boundary.OwnsPageHost OrElse boundary.OwnsNativeShell Then Return False
            If boundary.ExposesPublicAdapter OrElse boundary.ObservesExternalRoute Then Return False
            Return boundary.IsPureVisualBoundary
        End Function

        ''' <summary>
        ''' Combines the boundary with the current layout, hosting and keyboard snapshots, so
        ''' results depend on what is hosted and focused when it is called.
        ''' </summary>
        Friend Function CreateHostAdoptionProofSnapshot() As DRAVOLIORouteShellHostAdoptionSnapshot
            Return DRAVOLIORouteShellHostAdoptionPolicy.CreateSplitViewAdoption(
                CreateShellIntegrationBoundarySnapshot(),
                CreateLayoutSnapshot(),
                CreateHostedPaneContentSnapshot(),
                CreateKeyboardSplitterSnapshot())
        End Function

        ''' <summary>
        ''' Self-check that resets the layout, hosts two buttons, nudges the left divider, validates
        ''' the adoption snapshot, then unhosts and disposes the buttons.
        ''' </summary>
        Friend Function HasHostAdoptionProofForTests() As Boolean
            ResetPaneLayout()
            Dim leftPane As DRAVOLIOControlBase = DRAVOLIOButton.Create("Split host left")
            Dim middlePane As DRAVOLIOControlBase = DRAVOLIOButton.Create("Split host content")
            If Not HostPaneContent(SplitSlotLeft, leftPane) Then Return False
            If Not HostPaneContent(SplitSlotContent, middlePane) Then Return False

            PlaceSplitViewHostedContent(SplitSlotLeft, New SKRect(0.0F, 0.0F, 180.0F, 280.0F), 1.0F, True)
            PlaceSplitViewHostedContent(SplitSlotContent, New SKRect(188.0F, 0.0F, 520.0F, 280.0F), 1.0F, True)
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.FocusLeftDivider) Then Return False
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.MovePositiveSmall) Then Return False
            Dim snapshot As DRAVOLIORouteShellHostAdoptionSnapshot = CreateHostAdoptionProofSnapshot()
            Dim ok As Boolean = DRAVOLIORouteShellHostAdoptionPolicy.IsSafeHostAdoption(
                    snapshot,
                    "splitview",
                    "SplitView.HostAdoptionProof",
                    DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary) AndAlso
                snapshot.HasInteractionSnapshot AndAlso snapshot.CapturesFocusIntent AndAlso
                snapshot.CapturesAnnouncementIntent AndAlso snapshot.KeepsNativeShellExternal

            Dim cleanup As Boolean = UnhostPaneContent(SplitSlotLeft, True)
            cleanup = UnhostPaneContent(SplitSlotContent, True) AndAlso cleanup
            Return ok AndAlso cleanup
        End Function

        ''' <summary>
        ''' Builds the adoption snapshot and then fresh copies of the other snapshots, so the sample
        ''' holds two captures of the same state.
        ''' </summary>
        Friend Function CreateRealHostAdoptionSampleSnapshot() As DRAVOLIORouteShellHostAdoptionSampleSnapshot
            Dim boundary As DRAVOLIORouteShellBoundarySnapshot = CreateShellIntegrationBoundarySnapshot()
            Dim adoption As DRAVOLIORouteShellHostAdoptionSnapshot = CreateHostAdoptionProofSnapshot()
            Return DRAVOLIORouteShellHostAdoptionSamplePolicy.CreateSplitViewSample(
                boundary,
                adoption,
                CreateLayoutSnapshot(),
                CreateHostedPaneContentSnapshot(),
                CreateKeyboardSplitterSnapshot(),
                True,
                True)
        End Function

        ''' <summary>
        ''' Self-check that hosts buttons in all three slots, nudges the left divider and validates
        ''' one sample; it then collapses and re-expands the right pane and checks a second sample
        ''' before disposing the buttons.
        ''' </summary>
        Friend Function HasRealHostAdoptionSampleForTests() As Boolean
            ResetPaneLayout()
            Dim leftPane As DRAVOLIOControlBase = DRAVOLIOButton.Create("Host sample left")
            Dim middlePane As DRAVOLIOControlBase = DRAVOLIOButton.Create("Host sample content")
            Dim rightPane As DRAVOLIOControlBase = DRAVOLIOButton.Create("Host sample right")
            If Not HostPaneContent(SplitSlotLeft, leftPane) Then Return False
            If Not HostPaneContent(SplitSlotContent, middlePane) Then Return False
            If Not HostPaneContent(SplitSlotRight, rightPane) Then Return False

            PlaceSplitViewHostedContent(SplitSlotLeft, New SKRect(0.0F, 0.0F, 176.0F, 320.0F), 1.0F, True)
            PlaceSplitViewHostedContent(SplitSlotContent, New SKRect(184.0F, 0.0F, 560.0F, 320.0F), 1.0F, True)
            PlaceSplitViewHostedContent(SplitSlotRight, New SKRect(568.0F, 0.0F, 760.0F, 320.0F), 1.0F, True)
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.FocusLeftDivider) Then Return False
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.MovePositiveSmall) Then Return False
            Dim sample As DRAVOLIORouteShellHostAdoptionSampleSnapshot = CreateRealHostAdoptionSampleSnapshot()
            Dim ok As Boolean = DRAVOLIORouteShellHostAdoptionSamplePolicy.IsSafeRealHostAdoptionSample(
                    sample,
                    "splitview",
                    "SplitView.RealHostAdoptionSample",
                    DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary) AndAlso
                sample.ChecksFocusHandoff AndAlso sample.KeepsNativeShellExternal
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.FocusRightDivider) Then Return False
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.CollapseFocusedPane) Then Return False
            If Not ApplyKeyboardSplitterCommand(DRAVOLIOSplitViewKeyboardSplitterCommand.ExpandFocusedPane) Then Return False
            Dim collapsedSample As DRAVOLIORouteShellHostAdoptionSampleSnapshot = CreateRealHostAdoptionSampleSnapshot()
            ' The second sample is taken after the right pane has been expanded again, and it must
            ' report at least two host scenarios.
            Dim collapseOk As Boolean = DRAVOLIORouteShellHostAdoptionSamplePolicy.IsSafeRealHostAdoptionSample(
                    collapsedSample,
                    "splitview",
                    "SplitView.RealHostAdoptionSample",
                    DRAVOLIORouteShellBoundaryKind.SplitViewShellIntegrationBoundary) AndAlso
                collapsedSample.ChecksAnnouncementIntent AndAlso collapsedSample.HostScenarioCount >= 2

            Dim cleanup As Boolean = UnhostPaneContent(SplitSlotLeft, True)
            cleanup = UnhostPaneContent(SplitSlotContent, True) AndAlso cleanup
            cleanup = UnhostPaneContent(SplitSlotRight, True) AndAlso cleanup
            Return ok AndAlso collapseOk AndAlso cleanup
        End Function

        ''' <summary>
        ''' Canonical slot keys; NormalizeSplitPaneKey returns only these, and drawing and snapshots
        ''' use them directly.
        ''' </summary>
        Private Const SplitSlotLeft As String = "left"
        Private Const SplitSlotContent As String = "content"
        Private Const SplitSlotRight As String = "right"
        ''' <summary>
        ''' Holds at most one child for each canonical key; the comparer ignores case, although keys
        ''' are lowercased before lookup anyway.
        ''' </summary>
        Private ReadOnly _hostedSplitPaneContent As New Dictionary(Of String, DRAVOLIOControlBase)(StringComparer.OrdinalIgnoreCase)
        Private _hostedSplitPaneLifecycleGeneration As Integer

        ''' <summary>
        ''' None means no divider, which is the idle value for hover and drag; keyboard focus uses
        ''' only Left and Right.
        ''' </summary>
        Private Enum SplitDividerSide
            None = 0
            Left = 1
            Right = 2
        End Enum

        ''' <summary>
        ''' Pane and divider rectangles for one layout pass, produced by BuildGeometry for painting
        ''' and for hit testing.
        ''' </summary>
        Private Structure SplitViewGeometry
            Friend LeftPane As SKRect
            Friend LeftDivider As SKRect
            Friend ContentPane As SKRect
            Friend RightDivider As SKRect
            Friend RightPane As SKRect
        End Structure
    End Class
End Namespace
