' Provides the splitter between the explorer's tree and list panes, drawn and driven through a
' controller object that holds hover and drag state. The owner feeds it pixel rectangles from the
' layout on each pass. The control sets its own bounds from the splitter rectangle and keeps the
' usable area and center line for dragging and drawing. Mouse events go to the controller's hover,
' drag and cancel methods; afterwards the horizontal resize cursor is refreshed, and a repaint is
' requested when the controller reports a change. It takes no keyboard focus and reports an
' intrinsic width of at most 12 with unlimited height.
Imports System
Imports System.Windows.Forms
Imports Privarex.UI.Architecture
Imports Privarex.UI.Builders
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOFileExplorerSplitterControl
    Inherits DRAVOLIOControlBase
    Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

    ''' <summary>
    ''' The controller is required because every input and render path dereferences it.
    ''' </summary>
    Friend Sub New(ByVal controller As DRAVOLIOFileExplorerSplitterController)
        If controller Is Nothing Then
            Throw New ArgumentNullException(NameOf(controller))
        End If

        _controller = controller
        Name = "ExplorerSplitter"
    End Sub

    ''' <summary>
    ''' Stores the pixel rectangles for hit testing, dragging and drawing, and converts the splitter
    ''' rectangle to local units by dividing by dpi. For example, 300 to 312 pixels at dpi 1.5
    ''' becomes 200 to 208. An invalid or non-positive dpi divides by 1.
    ''' </summary>
    Friend Sub UpdateLayout(ByVal usableRectPx As SKRect,
                            ByVal splitterRectPx As SKRect,
                            ByVal splitterCenterXPx As Single,
                            ByVal dpi As Single,
                            Optional ByVal layoutScale As Single = 1.0F)
        _usableRectPx = usableRectPx
        _splitterRectPx = splitterRectPx
        _splitterCenterXPx = splitterCenterXPx
        _layoutScale = NormalizeLayoutScale(layoutScale)
        If dpi <= 0.0F OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
            dpi = 1.0F
        End If

        SetLocalLayoutBoundsInternal(New SKRect(splitterRectPx.Left / dpi,
                                                splitterRectPx.Top / dpi,
                                                splitterRectPx.Right / dpi,
                                                splitterRectPx.Bottom / dpi))
    End Sub

    ''' <summary>
    ''' Both layout queries measure through the intrinsic-size contract with the control's current
    ''' size intent. A null measure context is replaced by an unbounded one.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(ByVal context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    ''' <summary>
    ''' Preferred and minimum sizes come from the shared metrics, and the maximum is 12 wide with no
    ''' height limit. The hit overflow inset is derived from the preferred size and density.
    ''' </summary>
    Friend Function MeasureIntrinsicSize(ByVal context As DRAVOLIOSizeContext,
                                         ByVal intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        Dim preferred As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveFileExplorerSplitterDesiredSize(sizeContext.AvailableSize)
        Dim minimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveFileExplorerSplitterMinimumSize()
        Return DRAVOLIOSizeResolver.FromMeasured(
            preferred,
            minimum,
            New SKSize(12.0F, Single.PositiveInfinity),
            DRAVOLIOSize.Normalize(intent),
            sizeContext,
            False,
            True,
            DRAVOLIOLayoutInset.Empty,
            DRAVOLIOIntrinsicControlSizeMetrics.DefaultVisualOverflowInset,
            DRAVOLIOIntrinsicControlSizeMetrics.CreateFileExplorerSplitterHitOverflowInset(preferred, sizeContext.Density),
            False)
    End Function

    ''' <summary>
    ''' Without a context, the measurement assumes infinite available size, default density and a
    ''' factor of 1.
    ''' </summary>
    Private Shared Function CreateSizeContext(ByVal context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                      DRAVOLIOControlDensity.Default,
                                      1.0F,
                                      Nothing)
        End If

        Return context.ToSizeContext()
    End Function

    Private Shared Function NormalizeLayoutScale(ByVal value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return 1.0F
        End If

        Return Math.Max(0.62F, Math.Min(1.22F, value))
    End Function

    ''' <summary>
    ''' Resolved once, when the type is first initialized, and shared by all instances.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileExplorerSplitterControl))

    Private ReadOnly _controller As DRAVOLIOFileExplorerSplitterController
    Private _usableRectPx As SKRect = SKRect.Empty
    Private _splitterRectPx As SKRect = SKRect.Empty
    Private _splitterCenterXPx As Single = 0.0F
    Private _layoutScale As Single = 1.0F

    ''' <summary>
    ''' Shows the resize cursor while the controller is hovering or dragging, and clears it
    ''' otherwise.
    ''' </summary>
    Private Sub UpdateSplitterCursor()
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(_controller IsNot Nothing AndAlso
                                                               (_controller.IsHover OrElse _controller.IsDragging))
    End Sub

    Private Shared Sub ResetSplitterCursor()
        DRAVOLIOResizeInteractionPolicy.ApplyHorizontalResizeCursor(False)
    End Sub

    Protected Overrides Function WantsKeyboardFocus() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' A disabled splitter never hits. Otherwise the controller decides from the splitter
    ''' rectangle, using dpi 1 when no theme context is given.
    ''' </summary>
    Protected Overrides Function HitTest(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint) As Boolean
        If Not Enabled Then
            Return False
        End If

        Return _controller.HitTest(_splitterRectPx,
                                   ptPx,
                                   If(ctx Is Nothing, 1.0F, ctx.Dpi))
    End Function

    ''' <summary>
    ''' While dragging, moves are passed with the usable rectangle and layout scale; otherwise they
    ''' only update hover. The cursor is refreshed on every move, but a repaint is requested only
    ''' when the controller reports a change.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint)
        If ctx Is Nothing OrElse Not Enabled Then
            Return
        End If

        Dim changed As Boolean
        If _controller.IsDragging Then
            changed = _controller.UpdateDrag(_usableRectPx,
                                             PixelSnap.SafeDpi(ctx.Dpi),
                                             ptPx,
                                             _layoutScale)
        Else
            changed = _controller.UpdateHover(_splitterRectPx,
                                              ptPx,
                                              PixelSnap.SafeDpi(ctx.Dpi))
        End If

        UpdateSplitterCursor()

        If changed Then
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Only the left button starts a drag, and the result reports whether the controller accepted
    ''' it.
    ''' </summary>
    Protected Overrides Function OnMouseDown(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        If ctx Is Nothing OrElse Not Enabled OrElse button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        If _controller.BeginDrag(_splitterRectPx,
                                 ptPx,
                                 PixelSnap.SafeDpi(ctx.Dpi)) Then
            UpdateSplitterCursor()
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Ends the drag at the release point. Other buttons and a missing context leave the drag
    ''' running.
    ''' </summary>
    Protected Overrides Function OnMouseUp(ByVal ctx As DRAVOLIOThemeContext, ByVal ptPx As SKPoint, ByVal button As Integer) As Boolean
        If ctx Is Nothing OrElse Not Enabled OrElse button <> CInt(MouseButtons.Left) Then
            Return False
        End If

        If _controller.EndDrag(_splitterRectPx,
                               ptPx,
                               PixelSnap.SafeDpi(ctx.Dpi)) Then
            UpdateSplitterCursor()
            InvalidateVisual()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Leaving during a drag keeps the drag alive so it can continue outside the splitter; only a
    ''' plain hover is cleared.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ByVal ctx As DRAVOLIOThemeContext)
        If _controller.IsDragging Then
            Return
        End If

        If _controller.IsHover Then
            _controller.ResetInteraction()
            ResetSplitterCursor()
            InvalidateVisual()
        End If
    End Sub

    ''' <summary>
    ''' Cancel and host focus loss both abandon any hover or drag and reset the cursor
    ''' unconditionally.
    ''' </summary>
    Protected Overrides Sub OnMouseCancel(ByVal ctx As DRAVOLIOThemeContext)
        _controller.CancelInteraction()
        ResetSplitterCursor()
        InvalidateVisual()
    End Sub

    Protected Overrides Sub OnHostLostFocus(ByVal ctx As DRAVOLIOThemeContext)
        _controller.CancelInteraction()
        ResetSplitterCursor()
        InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Drawing is delegated to the controller with the usable rectangle and center line, not the
    ''' control's own bounds.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As SKCanvas,
                                   ByVal ctx As DRAVOLIOThemeContext,
                                   ByVal pixelBounds As SKRect)
        If canvas Is Nothing OrElse ctx Is Nothing Then
            Return
        End If

        _controller.Draw(canvas,
                         ctx,
                         PixelSnap.SafeDpi(ctx.Dpi),
                         _usableRectPx,
                         _splitterCenterXPx)
    End Sub

    ''' <summary>
    ''' The fluent size setters hide the base versions so chained calls keep this control's type.
    ''' </summary>
    Friend Shadows Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOFileExplorerSplitterControl
        SetSize(sizeIntent)
        Return Me
    End Function

    Friend Shadows Function WithDefaultSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.Default)
        Return Me
    End Function

    Friend Shadows Function WithCompactSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.Compact)
        Return Me
    End Function

    Friend Shadows Function WithLargeSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.Large)
        Return Me
    End Function

    Friend Shadows Function WithFillWidthSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.FillWidth)
        Return Me
    End Function

    Friend Shadows Function WithHugContentSize() As DRAVOLIOFileExplorerSplitterControl
        SetSize(DRAVOLIOSize.HugContent)
        Return Me
    End Function

End Class
End Namespace
