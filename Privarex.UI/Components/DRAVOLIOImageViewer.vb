' Implements an image viewer control drawn with SkiaSharp inside a themed panel shell, with a
' toolbar, an optional footer, and mouse and keyboard navigation. On each paint, Render lays out
' the frame, viewport, toolbar and footer, and caches the resulting rectangles, the fit zoom and
' the toolbar buttons in fields. The input handlers hit-test against those cached values, so they
' reflect the last frame drawn. The view state (zoom, pan, rotation, flips and the fit-mode flag)
' is changed through the view commands, which clamp values, return to fit mode at or below the fit
' zoom, raise ViewChanged and repaint. Toolbar buttons carry their ImageViewerAction as an integer
' id, which is cast back on drawing and hit testing.
Option Strict On
Option Explicit On

Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Controls
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Rendering
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Values
Imports SkiaSharp
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms

Namespace Components
    Partial Public NotInheritable Class DRAVOLIOImageViewer
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

#Region "State"

        ''' <summary>
        ''' Resolved once, when the type is first used. Render asserts it on every paint, and the
        ''' keyboard and pointer focus checks pass it to the focus policy.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOImageViewer))

        ''' <summary>
        ''' The numeric order matters. ResolveToolbarGroup uses the value ranges ZoomOut..Actual and
        ''' RotateLeft..FlipVertical, and button specs store CInt of the value as their action id.
        ''' Inserting or reordering members therefore changes toolbar grouping and hit-test results.
        ''' </summary>
        Private Enum ImageViewerAction
            None = 0
            ZoomOut
            ZoomIn
            Fit
            Actual
            RotateLeft
            RotateRight
            FlipHorizontal
            FlipVertical
            Reset
            Export
        End Enum

        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        Private _disposedLocal As Boolean

        ''' <summary>
        ''' The shown bitmap. The viewer disposes it only while _ownsBitmap is True.
        ''' </summary>
        Private _bitmap As SKBitmap
        Private _ownsBitmap As Boolean
        Private _title As String = "Image viewer"
        Private _subtitle As String = String.Empty

        ''' <summary>
        ''' Scale from bitmap pixels to screen pixels. SetZoomInternal and SetZoomAroundPoint keep
        ''' it between the fit zoom and 8.
        ''' </summary>
        Private _zoom As Single = 1.0F
        Private _rotationDegrees As Integer
        Private _flippedHorizontal As Boolean
        Private _flippedVertical As Boolean
        ''' <summary>
        ''' Offset in pixels of the image centre from the zoom window centre. It is reset to zero in
        ''' fit mode and otherwise limited by ClampPanToViewport.
        ''' </summary>
        Private _panX As Single
        Private _panY As Single

        Private _chromeMode As DRAVOLIOImageViewerChromeMode = DRAVOLIOImageViewerChromeMode.Pinned
        Private _showFooter As Boolean = True
        ''' <summary>
        ''' In AutoHide mode, whether the toolbar is currently revealed. The ChromeMode setter sets
        ''' it True for Pinned, and ClearInteractionState does not clear it there.
        ''' </summary>
        Private _chromeHot As Boolean

        ''' <summary>
        ''' Rectangles from the most recent Render, read by the input handlers and by
        ''' ResolveFitZoom. Before the first paint they are empty, so hit tests find nothing.
        ''' </summary>
        Private _lastViewerFrameRect As SKRect = SKRect.Empty
        Private _lastToolbarRect As SKRect = SKRect.Empty
        Private _lastViewportRect As SKRect = SKRect.Empty
        ''' <summary>
        ''' Holds the zoom window when an image is shown, otherwise the viewport content rect. Fit
        ''' zoom, pan clamping, wheel routing and drag start all use it.
        ''' </summary>
        Private _lastContentRect As SKRect = SKRect.Empty
        Private _lastFitZoom As Single = 1.0F
        ''' <summary>
        ''' While True, each render recomputes _zoom as the fit zoom and zeroes the pan, so the
        ''' image follows control resizes.
        ''' </summary>
        Private _fitMode As Boolean = True
        Private _imageFitMode As DRAVOLIOImageViewerImageFitMode = DRAVOLIOImageViewerImageFitMode.Cover

        ''' <summary>
        ''' The toolbar action under the pointer and the one held down. Both stay None for disabled
        ''' buttons, because HitTestToolbar filters those out.
        ''' </summary>
        Private _hoverAction As ImageViewerAction = ImageViewerAction.None
        Private _pressedAction As ImageViewerAction = ImageViewerAction.None

        ''' <summary>
        ''' A drag pan is computed from the pointer position and pan at mouse down, not accumulated
        ''' move by move.
        ''' </summary>
        Private _draggingPan As Boolean
        Private _dragStartPt As SKPoint
        Private _dragStartPanX As Single
        Private _dragStartPanY As Single

        ''' <summary>
        ''' Button models, with their rectangles, built by the last toolbar draw. The array is
        ''' emptied whenever the toolbar is not drawn, so stale buttons cannot be hit.
        ''' </summary>
        Private _buttons() As DRAVOLIOMediaButtonModel = Array.Empty(Of DRAVOLIOMediaButtonModel)()

        Public Event ImageChanged As EventHandler
        Public Event ViewChanged As EventHandler
        Public Event ExportRequested As EventHandler
        Public Event ImageExported As EventHandler

#End Region

#Region "Factory and properties"

        ''' <summary>
        ''' Assigns the fields directly, so no layout refresh or repaint is requested during
        ''' construction. A Nothing title becomes the "Image viewer" fallback.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing, Optional subtitle As String = Nothing) As DRAVOLIOImageViewer
            Return New DRAVOLIOImageViewer() With {
                ._title = DRAVOLIOImageViewerVisualPolicy.NormalizeText(title, "Image viewer"),
                ._subtitle = DRAVOLIOImageViewerVisualPolicy.NormalizeText(subtitle, String.Empty)
            }
        End Function

        ''' <summary>
        ''' Setting a value that normalizes to the current text does nothing. A real change requests
        ''' a size layout refresh as well as a repaint.
        ''' </summary>
        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOImageViewerVisualPolicy.NormalizeText(value, "Image viewer")
                If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    _title = normalized
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOImageViewer.Title")
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property Subtitle As String
            Get
                Return _subtitle
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOImageViewerVisualPolicy.NormalizeText(value, String.Empty)
                If Not String.Equals(_subtitle, normalized, StringComparison.Ordinal) Then
                    _subtitle = normalized
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOImageViewer.Subtitle")
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' A bitmap with zero width or height counts as no image, so drawing, export and the view
        ''' commands treat it as empty.
        ''' </summary>
        Public ReadOnly Property HasImage As Boolean
            Get
                Return _bitmap IsNot Nothing AndAlso _bitmap.Width > 0 AndAlso _bitmap.Height > 0
            End Get
        End Property

        ''' <summary>
        ''' Reports the raw width even for a zero-sized bitmap that HasImage rejects.
        ''' </summary>
        Public ReadOnly Property ImageWidth As Integer
            Get
                If _bitmap Is Nothing Then Return 0
                Return _bitmap.Width
            End Get
        End Property

        Public ReadOnly Property ImageHeight As Integer
            Get
                If _bitmap Is Nothing Then Return 0
                Return _bitmap.Height
            End Get
        End Property

        ''' <summary>
        ''' In fit mode the zoom is recomputed for the new fit mode and the pan is zeroed. Otherwise
        ''' the current zoom is kept and the pan is clamped again.
        ''' </summary>
        Friend Property ImageFitMode As DRAVOLIOImageViewerImageFitMode
            Get
                Return _imageFitMode
            End Get
            Set(value As DRAVOLIOImageViewerImageFitMode)
                If _imageFitMode <> value Then
                    _imageFitMode = value
                    If _fitMode Then
                        _zoom = ResolveFitZoom()
                        _panX = 0.0F
                        _panY = 0.0F
                    Else
                        ClampPanToViewport()
                    End If
                    RaiseViewChangedSafe()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Friend Function WithImageFitMode(value As DRAVOLIOImageViewerImageFitMode) As DRAVOLIOImageViewer
            ImageFitMode = value
            Return Me
        End Function

        ''' <summary>
        ''' Assigning clears fit mode first, so a value at or below the fit zoom puts the viewer
        ''' back into fit mode inside SetZoomInternal.
        ''' </summary>
        Public Property Zoom As Single
            Get
                Return _zoom
            End Get
            Set(value As Single)
                _fitMode = False
                SetZoomInternal(value, True)
            End Set
        End Property

        Public Property RotationDegrees As Integer
            Get
                Return _rotationDegrees
            End Get
            Set(value As Integer)
                ' The value is normalized through the visual policy before the comparison, so two
                ' inputs that normalize alike raise no event.
                Dim normalized As Integer = DRAVOLIOImageViewerVisualPolicy.NormalizeRotation(value)
                If _rotationDegrees <> normalized Then
                    _rotationDegrees = normalized
                    ' A rotation changes which side of the image is fitted to which side of the
                    ' window, so fit mode needs a fresh fit zoom.
                    If _fitMode Then
                        _zoom = ResolveFitZoom()
                        _panX = 0.0F
                        _panY = 0.0F
                    Else
                        ClampPanToViewport()
                    End If
                    RaiseViewChangedSafe()
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Flips do not change the fitted size, so zoom and pan are left alone.
        ''' </summary>
        Public Property FlippedHorizontal As Boolean
            Get
                Return _flippedHorizontal
            End Get
            Set(value As Boolean)
                If _flippedHorizontal <> value Then
                    _flippedHorizontal = value
                    RaiseViewChangedSafe()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property FlippedVertical As Boolean
            Get
                Return _flippedVertical
            End Get
            Set(value As Boolean)
                If _flippedVertical <> value Then
                    _flippedVertical = value
                    RaiseViewChangedSafe()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property ChromeMode As DRAVOLIOImageViewerChromeMode
            Get
                Return _chromeMode
            End Get
            Set(value As DRAVOLIOImageViewerChromeMode)
                ' Values outside the enum fall back to AutoHide instead of being rejected.
                If Not [Enum].IsDefined(GetType(DRAVOLIOImageViewerChromeMode), value) Then
                    value = DRAVOLIOImageViewerChromeMode.AutoHide
                End If
                If _chromeMode <> value Then
                    _chromeMode = value
                    ' Switching modes drops hover and press state. Pinned starts revealed and the
                    ' other modes start hidden. A layout refresh is needed because only Pinned
                    ' reserves space for the toolbar.
                    _chromeHot = (value = DRAVOLIOImageViewerChromeMode.Pinned)
                    _hoverAction = ImageViewerAction.None
                    _pressedAction = ImageViewerAction.None
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOImageViewer.ChromeMode")
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Footer visibility changes the layout plan, so a size refresh is requested along with the
        ''' repaint.
        ''' </summary>
        Public Property ShowFooter As Boolean
            Get
                Return _showFooter
            End Get
            Set(value As Boolean)
                If _showFooter <> value Then
                    _showFooter = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOImageViewer.ShowFooter")
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Function WithFooter(Optional visible As Boolean = True) As DRAVOLIOImageViewer
            ShowFooter = visible
            Return Me
        End Function

        Public Function WithChromeMode(mode As DRAVOLIOImageViewerChromeMode) As DRAVOLIOImageViewer
            ChromeMode = mode
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOImageViewer
            SetSize(sizeIntent)
            Return Me
        End Function

#End Region

#Region "Layout"

        ''' <summary>
        ''' Both layout queries run the same intrinsic measurement and read different parts of its
        ''' result.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Desired size 920×636 and minimum 320×220, with width capped at 1240 and height
        ''' unbounded. The remaining flags and insets go unchanged to
        ''' DRAVOLIOSizeResolver.FromMeasured. The measured size does not depend on the image.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim sizeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim desiredSize As New SKSize(920.0F, 636.0F)
            Dim minSize As New SKSize(320.0F, 220.0F)
            Dim chromeInset As New DRAVOLIOLayoutInset(0.0F, 0.0F, 0.0F, 0.0F)
            Return DRAVOLIOSizeResolver.FromMeasured(desiredSize, minSize, New SKSize(1240.0F, Single.PositiveInfinity), intent, sizeContext, True, False, chromeInset, DRAVOLIOLayoutInset.Empty, DRAVOLIOLayoutInset.Empty, False)
        End Function

        ''' <summary>
        ''' A missing measure context falls back to the metrics' default size context.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

#End Region

#Region "Rendering"

        ''' <summary>
        ''' Draw order, inside a clip to the panel shell: the preview frame surface, the viewport
        ''' with the image, a docked toolbar, the footer and its divider, the frame outline, and
        ''' last a floating toolbar, so that it lies over the image and the outline. Each stage
        ''' returns early when its rectangle is 1 pixel or smaller.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            _contract.AssertConsumable()
            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            Dim bounds As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            Dim chromeScale As Single = ResolveResponsiveLayoutProfile(ctx, bounds).ChromeScale
            Dim surfaceComposition As DRAVOLIOComponentSurfaceMaterialComposition = DRAVOLIOImageViewerSurfacePolicy.CreateComposition()
            Dim shellSpec As DRAVOLIOPanelShellSpec = CreatePanelShellSpec(bounds, dpi)
            Dim shellResult As DRAVOLIOPanelShellResult = DRAVOLIOPanelShellRenderer.Draw(canvas, ctx, dpi, shellSpec)
            If shellResult Is Nothing Then Return
            If shellResult.ContentRectPx.Width <= 1.0F OrElse shellResult.ContentRectPx.Height <= 1.0F Then Return

            ' The layout is resolved inside the shell's content rect, not the full control bounds.
            Dim plan As DRAVOLIOMediaContainerLayoutPlan = ResolveLayout(shellResult.ContentRectPx, dpi, chromeScale)
            If plan.Surface.Width <= 1.0F OrElse plan.Surface.Height <= 1.0F Then Return

            ' plan.Toolbar can be empty when the layout leaves no room, and then nothing is drawn
            ' even in Pinned mode.
            Dim renderToolbar As Boolean = ShouldRenderToolbarChrome() AndAlso plan.Toolbar.Width > 1.0F AndAlso plan.Toolbar.Height > 1.0F
            _lastViewerFrameRect = plan.PreviewFrame
            ' Recorded even when AutoHide leaves the toolbar undrawn, so UpdateChromeHotState can
            ' detect the pointer entering that area and reveal it.
            _lastToolbarRect = If(ToolbarChromeAllowed(), plan.Toolbar, SKRect.Empty)
            _lastViewportRect = plan.Stage

            canvas.Save()
            ClipToPanelShell(canvas, shellResult)
            Try
                Dim railCornerRadius As Single = ResolvePanelShellRailCornerRadius(shellResult, plan.Surface, dpi)
                Dim frameCornerRadius As Single = ResolvePreviewFrameCornerRadius(plan.PreviewFrame, dpi)
                Dim innerCornerRadius As Single = PixelSnap.RadiusMinus(frameCornerRadius, 1.0F * dpi)
                ' With no toolbar drawn, the old buttons are dropped before hit testing can see
                ' them.
                If Not renderToolbar Then
                    _buttons = Array.Empty(Of DRAVOLIOMediaButtonModel)()
                End If
                DrawPreviewFrameSurface(canvas, ctx, plan.PreviewFrame, dpi, surfaceComposition, frameCornerRadius)
                ' innerCornerRadius is the frame radius minus 1 × dpi, so the stage's rounded top
                ' sits inside the frame outline.
                DrawViewport(canvas, ctx, plan.Stage, plan.Viewport, dpi, surfaceComposition, innerCornerRadius)
                If renderToolbar AndAlso Not plan.ToolbarFloating Then
                    DrawToolbar(canvas, ctx, plan.Toolbar, dpi, DRAVOLIOImageViewerVisualPolicy.ResolveRightToLeft(), False, surfaceComposition, railCornerRadius, chromeScale)
                End If
                If _showFooter AndAlso plan.Footer.Width > 1.0F AndAlso plan.Footer.Height > 1.0F Then
                    DrawFooter(canvas, ctx, plan.Footer, dpi, surfaceComposition, innerCornerRadius, chromeScale)
                    DrawPreviewFrameFooterDivider(canvas, ctx, plan.Footer, dpi)
                End If
                DrawPreviewFrameOutline(canvas, ctx, plan.PreviewFrame, dpi, frameCornerRadius)
                If renderToolbar AndAlso plan.ToolbarFloating Then
                    DrawToolbar(canvas, ctx, plan.Toolbar, dpi, DRAVOLIOImageViewerVisualPolicy.ResolveRightToLeft(), True, surfaceComposition, railCornerRadius, chromeScale)
                End If
            Finally
                ' Runs in Finally so that an exception in a draw helper cannot leave the shell
                ' clip on the canvas.
                canvas.Restore()
            End Try
        End Sub

        Private Function ResolveResponsiveLayoutProfile(ctx As DRAVOLIOThemeContext, pixelBounds As SKRect) As DRAVOLIOResponsiveLayoutProfile
            Return DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, pixelBounds, SizeIntent, Nothing)
        End Function

        ''' <summary>
        ''' Passes the button count and group-break count of the fixed spec list, so the layout
        ''' resolver can size the toolbar before any buttons exist.
        ''' </summary>
        Private Function ResolveLayout(bounds As SKRect, dpi As Single, chromeScale As Single) As DRAVOLIOMediaContainerLayoutPlan
            Dim specs As DRAVOLIOMediaButtonSpec() = ResolveToolbarButtonSpecs()
            Return DRAVOLIOMediaContainerLayoutResolver.Resolve(bounds, dpi, ToolbarChromeAllowed(), ShouldReserveToolbarChrome(), _showFooter, specs.Length, DRAVOLIOMediaButtonStripLayoutResolver.CountGroupBreaks(specs), chromeScale)
        End Function

        ''' <summary>
        ''' A shell with no header, normal density, padding 1, Level5 for both strengths, and a
        ''' material key from the surface policy.
        ''' </summary>
        Private Shared Function CreatePanelShellSpec(bounds As SKRect, dpi As Single) As DRAVOLIOPanelShellSpec
            Return DRAVOLIOPanelShellSpec.Create(ResolvePanelShellBounds(bounds, dpi)).
                WithoutHeader().
                WithDensity(DRAVOLIOPanelShellDensity.Normal).
                WithPadding(1.0F).
                WithStrengths(DRAVOLIOPanelShellStrength.Level5, DRAVOLIOPanelShellStrength.Level5).
                WithSurfaceMaterialKey(DRAVOLIOImageViewerSurfacePolicy.ResolveRootMaterialKey()).
                Build()
        End Function

        ''' <summary>
        ''' Insets 4 × dpi on every side. At dpi 1.5 that is 6 px, so a 10 px wide bounds would
        ''' shrink to −2. When the inset rect is 1 px or smaller, the snapped full bounds are used
        ''' instead.
        ''' </summary>
        Private Shared Function ResolvePanelShellBounds(bounds As SKRect, dpi As Single) As SKRect
            dpi = PixelSnap.SafeDpi(dpi)
            Dim inset As Single = Math.Max(0.0F, 4.0F * dpi)
            Dim insetRect As SKRect = PixelSnap.SnapRectHalf(New SKRect(bounds.Left + inset, bounds.Top + inset, bounds.Right - inset, bounds.Bottom - inset))
            If insetRect.Width <= 1.0F OrElse insetRect.Height <= 1.0F Then
                Return PixelSnap.SnapRectHalf(bounds)
            End If
            Return insetRect
        End Function

        ''' <summary>
        ''' Clips with the shell's own corner radius, so later drawing, including the image, stays
        ''' inside the rounded shell. A zero radius uses a plain rectangle clip.
        ''' </summary>
        Private Shared Sub ClipToPanelShell(canvas As SKCanvas, shellResult As DRAVOLIOPanelShellResult)
            If canvas Is Nothing OrElse shellResult Is Nothing Then Return
            If shellResult.BaseRectPx.Width <= 1.0F OrElse shellResult.BaseRectPx.Height <= 1.0F Then Return

            Dim radius As Single = Math.Max(0.0F, shellResult.RadiusPx)
            If radius <= 0.0F Then
                canvas.ClipRect(shellResult.BaseRectPx, SKClipOperation.Intersect, True)
                Return
            End If
            Using path As New SKPath()
                path.AddRoundRect(shellResult.BaseRectPx, radius, radius, SKPathDirection.Clockwise)
                canvas.ClipPath(path, SKClipOperation.Intersect, True)
            End Using
        End Sub

        Private Function ToolbarChromeAllowed() As Boolean
            Return _chromeMode <> DRAVOLIOImageViewerChromeMode.Hidden
        End Function

        ''' <summary>
        ''' Only Pinned asks the layout to reserve space. AutoHide allows a toolbar but lays it out
        ''' without reserving room.
        ''' </summary>
        Private Function ShouldReserveToolbarChrome() As Boolean
            Return ToolbarChromeAllowed() AndAlso _chromeMode = DRAVOLIOImageViewerChromeMode.Pinned
        End Function

        ''' <summary>
        ''' In AutoHide, the toolbar shows while the pointer has revealed it or while any button is
        ''' hovered or pressed. Hidden never shows it.
        ''' </summary>
        Private Function ShouldRenderToolbarChrome() As Boolean
            If Not ToolbarChromeAllowed() Then Return False
            If _chromeMode = DRAVOLIOImageViewerChromeMode.Pinned Then Return True
            Return _chromeHot OrElse _hoverAction <> ImageViewerAction.None OrElse _pressedAction <> ImageViewerAction.None
        End Function

        ''' <summary>
        ''' The smaller of 16 × dpi and half the frame's shorter side. At dpi 1.25, a 600×30 frame
        ''' gets min(20, 15) = 15.
        ''' </summary>
        Private Shared Function ResolvePreviewFrameCornerRadius(previewFrame As SKRect, dpi As Single) As Single
            If previewFrame.Width <= 1.0F OrElse previewFrame.Height <= 1.0F Then Return 0.0F
            dpi = PixelSnap.SafeDpi(dpi)
            Return PixelSnap.SafeRadius(Math.Min(Math.Max(0.0F, 16.0F * dpi), Math.Min(previewFrame.Width, previewFrame.Height) * 0.5F))
        End Function

        ''' <summary>
        ''' Draws the frame surface in the Viewport region with default levels 2 and 2 and frame
        ''' strength Level1, each passed through the surface policy.
        ''' </summary>
        Private Shared Sub DrawPreviewFrameSurface(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, frameRect As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, cornerRadiusPx As Single)
            If canvas Is Nothing OrElse frameRect.Width <= 1.0F OrElse frameRect.Height <= 1.0F Then Return
            Dim surfaceLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveSurfaceStrengthLevel(DRAVOLIOComponentSurfaceRegion.Viewport, 2)
            Dim borderLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveBorderStrengthLevel(DRAVOLIOComponentSurfaceRegion.Viewport, 2)
            Dim frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOImageViewerSurfacePolicy.ResolveFrameStrength(DRAVOLIOComponentSurfaceRegion.Viewport, DRAVOLIOSurfaceFrameStrength.Level1)
            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedMediaStageSurface(canvas, ctx, frameRect, composition, DRAVOLIOComponentSurfaceRegion.Viewport, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Viewport), dpi, cornerRadiusPx, 1.0F, surfaceLevel, borderLevel, frameStrength)
        End Sub

        ''' <summary>
        ''' The stroke is inset by half its width so it lies fully inside the frame, and the radius
        ''' shrinks by the same half width to stay concentric. At dpi 2 the stroke is 2, the inset
        ''' is 1, and a 32 px corner becomes 31.
        ''' </summary>
        Private Shared Sub DrawPreviewFrameOutline(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, frameRect As SKRect, dpi As Single, cornerRadiusPx As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse frameRect.Width <= 1.0F OrElse frameRect.Height <= 1.0F Then Return
            dpi = PixelSnap.SafeDpi(dpi)
            Dim strokeWidth As Single = Math.Max(1.0F, 1.0F * dpi)
            Dim outlineRect As New SKRect(frameRect.Left + strokeWidth * 0.5F, frameRect.Top + strokeWidth * 0.5F, frameRect.Right - strokeWidth * 0.5F, frameRect.Bottom - strokeWidth * 0.5F)
            If outlineRect.Width <= 1.0F OrElse outlineRect.Height <= 1.0F Then Return

            Dim radius As Single = PixelSnap.SafeRadius(Math.Max(0.0F, cornerRadiusPx - strokeWidth * 0.5F))
            Dim style As DRAVOLIOMediaVisualStyle = DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .Color = ColorMath.WithAlpha(style.Stage.BorderOuter, CByte(118))
            }
                canvas.DrawRoundRect(outlineRect, radius, radius, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Draws a faint line along the footer's top edge, inset by at least 1 px at each end and
        ''' snapped with SnapHalf. Nothing is drawn when the insets leave no length.
        ''' </summary>
        Private Shared Sub DrawPreviewFrameFooterDivider(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, footerRect As SKRect, dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return
            dpi = PixelSnap.SafeDpi(dpi)
            Dim strokeWidth As Single = Math.Max(1.0F, 1.0F * dpi)
            Dim y As Single = PixelSnap.SnapHalf(footerRect.Top + strokeWidth * 0.5F)
            Dim inset As Single = Math.Max(1.0F, 1.0F * dpi)
            Dim left As Single = PixelSnap.SnapHalf(footerRect.Left + inset)
            Dim right As Single = PixelSnap.SnapHalf(footerRect.Right - inset)
            If right <= left Then Return

            Dim style As DRAVOLIOMediaVisualStyle = DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = strokeWidth,
                .Color = ColorMath.WithAlpha(style.Stage.BorderOuter, CByte(68))
            }
                canvas.DrawLine(left, y, right, y, paint)
            End Using
        End Sub

        ''' <summary>
        ''' The surface is drawn with zero corner radius. Its rounding comes only from clipping the
        ''' top two corners, so the bottom edge stays square.
        ''' </summary>
        Private Sub DrawMediaStageSurface(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, topCornerRadiusPx As Single)
            If bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return
            Dim surfaceLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveSurfaceStrengthLevel(DRAVOLIOComponentSurfaceRegion.Viewport, 2)
            Dim borderLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveBorderStrengthLevel(DRAVOLIOComponentSurfaceRegion.Viewport, 1)
            Dim frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOImageViewerSurfacePolicy.ResolveFrameStrength(DRAVOLIOComponentSurfaceRegion.Viewport, DRAVOLIOSurfaceFrameStrength.Level1)
            canvas.Save()
            ClipToPanelShellTopRail(canvas, bounds, topCornerRadiusPx)
            Try
                DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedMediaStageSurface(canvas, ctx, bounds, composition, DRAVOLIOComponentSurfaceRegion.Viewport, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Viewport), dpi, 0.0F, 1.0F, surfaceLevel, borderLevel, frameStrength)
            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' A docked toolbar first tries to fit its buttons beside the "Preview" title. When none
        ''' fit and a title rect existed, it retries without the title so the buttons get the whole
        ''' lane. The title and the floating surface are drawn only when at least one button fits.
        ''' </summary>
        Private Sub DrawToolbar(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, toolbarRect As SKRect, dpi As Single, isRtl As Boolean, floating As Boolean, composition As DRAVOLIOComponentSurfaceMaterialComposition, railCornerRadiusPx As Single, chromeScale As Single)
            If toolbarRect.Width <= 1.0F OrElse toolbarRect.Height <= 1.0F Then
                _buttons = Array.Empty(Of DRAVOLIOMediaButtonModel)()
                Return
            End If

            If floating Then
                _buttons = BuildToolbarButtons(toolbarRect, SKRect.Empty, dpi, isRtl, True, chromeScale)
                If _buttons.Length <> 0 Then
                    DrawFloatingToolbarSurface(canvas, ctx, toolbarRect, dpi, composition)
                    For i As Integer = 0 To _buttons.Length - 1
                        DrawToolbarButton(canvas, ctx, _buttons(i), dpi)
                    Next
                End If
            Else
                Dim titleRect As SKRect = DRAVOLIOMediaToolbarLayoutResolver.ResolveTitleRect(toolbarRect, dpi, isRtl, chromeScale)
                _buttons = BuildToolbarButtons(toolbarRect, titleRect, dpi, isRtl, False, chromeScale)
                If _buttons.Length = 0 AndAlso titleRect.Width > 1.0F Then
                    titleRect = SKRect.Empty
                    _buttons = BuildToolbarButtons(toolbarRect, titleRect, dpi, isRtl, False, chromeScale)
                End If
                If _buttons.Length <> 0 Then
                    DrawToolbarTitleBlock(canvas, ctx, titleRect, dpi, isRtl)
                    For i As Integer = 0 To _buttons.Length - 1
                        DrawToolbarButton(canvas, ctx, _buttons(i), dpi)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' The command lane leaves room for the title rect, and an empty lane yields no buttons.
        ''' The spacing argument is 2 × dpi × chromeScale, for example 3 at dpi 1.5 and scale 1.
        ''' </summary>
        Private Function BuildToolbarButtons(toolbarRect As SKRect, titleRect As SKRect, dpi As Single, isRtl As Boolean, floating As Boolean, chromeScale As Single) As DRAVOLIOMediaButtonModel()
            Dim commandLane As SKRect = DRAVOLIOMediaToolbarLayoutResolver.ResolveCommandLane(toolbarRect, titleRect, dpi, isRtl, floating, chromeScale)
            If commandLane.Width <= 1.0F OrElse commandLane.Height <= 1.0F Then
                Return Array.Empty(Of DRAVOLIOMediaButtonModel)()
            End If
            Return DRAVOLIOMediaButtonStripLayoutResolver.Build(ResolveToolbarButtonSpecs(), commandLane, toolbarRect, dpi, isRtl, floating, 2.0F * PixelSnap.SafeDpi(dpi) * chromeScale, chromeScale)
        End Function

        Private Sub DrawToolbarTitleBlock(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, titleRect As SKRect, dpi As Single, isRtl As Boolean)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse titleRect.Width <= 1.0F OrElse titleRect.Height <= 1.0F Then Return
            Dim align As TypographyTextPrimitives.TextAlign = If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left)
            ' Math.Min(255, 242) is 242, so the title is drawn at about 95% opacity.
            Dim titleColor As SKColor = ResolvePrimaryTextColor(ctx).WithAlpha(CByte(Math.Min(255, 242)))
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Preview", titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, titleColor, align, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Fixed toolbar order: ZoomIn, ZoomOut and Fit in group 0; RotateRight and FlipHorizontal
        ''' in group 1; Export and Reset in group 2. Each spec carries CInt(action) as its id, which
        ''' DrawToolbarButton and HitTestToolbar cast back.
        ''' </summary>
        Private Shared Function ResolveToolbarButtonSpecs() As DRAVOLIOMediaButtonSpec()
            Dim actions As ImageViewerAction() = {
                ImageViewerAction.ZoomIn,
                ImageViewerAction.ZoomOut,
                ImageViewerAction.Fit,
                ImageViewerAction.RotateRight,
                ImageViewerAction.FlipHorizontal,
                ImageViewerAction.Export,
                ImageViewerAction.Reset
            }
            Dim specs(actions.Length - 1) As DRAVOLIOMediaButtonSpec
            For i As Integer = 0 To actions.Length - 1
                Dim action As ImageViewerAction = actions(i)
                specs(i) = New DRAVOLIOMediaButtonSpec(CInt(action), ResolveToolbarLabel(action), ResolveToolbarGroup(action), ResolveToolbarGlyphKind(action))
            Next
            Return specs
        End Function

        ''' <summary>
        ''' Groups by enum value: 1 to 4 give 0, 5 to 8 give 1, and every other value, including
        ''' Reset, Export and None, gives 2.
        ''' </summary>
        Private Shared Function ResolveToolbarGroup(action As ImageViewerAction) As Integer
            Select Case action
                Case ImageViewerAction.ZoomOut To ImageViewerAction.Actual
                    Return 0
                Case ImageViewerAction.RotateLeft To ImageViewerAction.FlipVertical
                    Return 1
                Case Else
                    Return 2
            End Select
        End Function

        ''' <summary>
        ''' Actions without a label here get an empty string.
        ''' </summary>
        Private Shared Function ResolveToolbarLabel(action As ImageViewerAction) As String
            Select Case action
                Case ImageViewerAction.ZoomOut
                    Return "Zoom out"
                Case ImageViewerAction.ZoomIn
                    Return "Zoom in"
                Case ImageViewerAction.Fit
                    Return "Fit"
                Case ImageViewerAction.RotateRight
                    Return "Rotate"
                Case ImageViewerAction.FlipHorizontal
                    Return "Flip"
                Case ImageViewerAction.Export
                    Return "Export"
                Case ImageViewerAction.Reset
                    Return "Reset"
                Case Else
                    Return String.Empty
            End Select
        End Function

        Private Shared Function ResolveToolbarGlyphKind(action As ImageViewerAction) As DRAVOLIOMediaButtonGlyphKind
            Select Case action
                Case ImageViewerAction.ZoomOut
                    Return DRAVOLIOMediaButtonGlyphKind.ZoomOut
                Case ImageViewerAction.ZoomIn
                    Return DRAVOLIOMediaButtonGlyphKind.ZoomIn
                Case ImageViewerAction.Fit
                    Return DRAVOLIOMediaButtonGlyphKind.Fit
                Case ImageViewerAction.Actual
                    Return DRAVOLIOMediaButtonGlyphKind.Actual
                Case ImageViewerAction.RotateLeft
                    Return DRAVOLIOMediaButtonGlyphKind.RotateLeft
                Case ImageViewerAction.RotateRight
                    Return DRAVOLIOMediaButtonGlyphKind.RotateRight
                Case ImageViewerAction.FlipHorizontal
                    Return DRAVOLIOMediaButtonGlyphKind.FlipHorizontal
                Case ImageViewerAction.FlipVertical
                    Return DRAVOLIOMediaButtonGlyphKind.FlipVertical
                Case ImageViewerAction.Reset
                    Return DRAVOLIOMediaButtonGlyphKind.Reset
                Case ImageViewerAction.Export
                    Return DRAVOLIOMediaButtonGlyphKind.Export
                Case Else
                    Return DRAVOLIOMediaButtonGlyphKind.None
            End Select
        End Function

        ''' <summary>
        ''' True when the view differs from a fresh fitted view. Pan counts only beyond half a
        ''' pixel, so rounding residue does not enable Reset.
        ''' </summary>
        Private Function IsViewMutated() As Boolean
            Return _rotationDegrees <> 0 OrElse _flippedHorizontal OrElse _flippedVertical OrElse
                   Math.Abs(_panX) > 0.5F OrElse Math.Abs(_panY) > 0.5F OrElse Not _fitMode
        End Function

        ''' <summary>
        ''' With no image every button is disabled. Zoom out stops just above the fit zoom and zoom
        ''' in just below 8, using the same tolerances as the zoom setters, so these buttons are
        ''' disabled when pressing them would not change the zoom.
        ''' </summary>
        Private Function IsToolbarActionEnabled(action As ImageViewerAction) As Boolean
            If Not HasImage Then Return False
            Select Case action
                Case ImageViewerAction.ZoomOut
                    Return _zoom > ResolveFitZoom() + 0.0001F
                Case ImageViewerAction.ZoomIn
                    Return _zoom < 7.9999F
                Case ImageViewerAction.Reset
                    Return IsViewMutated()
            End Select
            Return True
        End Function

        ''' <summary>
        ''' The floating toolbar gets a card surface with a 16 × dpi radius in the Overlay region,
        ''' default levels 4 and 3 with Level4 framing, and the ApplicationChrome role.
        ''' </summary>
        Private Shared Sub DrawFloatingToolbarSurface(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, toolbarRect As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition)
            If canvas Is Nothing OrElse toolbarRect.Width <= 1.0F OrElse toolbarRect.Height <= 1.0F Then Return
            Dim radius As Single = PixelSnap.SafeRadius(16.0F * PixelSnap.SafeDpi(dpi))
            Dim surfaceLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveSurfaceStrengthLevel(DRAVOLIOComponentSurfaceRegion.Overlay, 4)
            Dim borderLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveBorderStrengthLevel(DRAVOLIOComponentSurfaceRegion.Overlay, 3)
            Dim frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOImageViewerSurfacePolicy.ResolveFrameStrength(DRAVOLIOComponentSurfaceRegion.Overlay, DRAVOLIOSurfaceFrameStrength.Level4)
            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedCardSurface(canvas, ctx, toolbarRect, composition, DRAVOLIOComponentSurfaceRegion.Overlay, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Overlay), dpi, radius, 1.0F, surfaceLevel, borderLevel, frameStrength, DRAVOLIOSurfaceRole.ApplicationChrome)
        End Sub

        ''' <summary>
        ''' A disabled button never shows hover or press. The fourth state flag marks the Fit button
        ''' while the viewer is in fit mode.
        ''' </summary>
        Private Sub DrawToolbarButton(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, button As DRAVOLIOMediaButtonModel, dpi As Single)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse button.Rect.Width <= 1.0F OrElse button.Rect.Height <= 1.0F Then Return
            Dim action As ImageViewerAction = CType(button.ActionId, ImageViewerAction)
            Dim enabled As Boolean = IsToolbarActionEnabled(action)
            Dim style As DRAVOLIOMediaVisualStyle = ResolveMediaStyle(ctx, dpi)
            Dim state As New DRAVOLIOMediaButtonState(enabled,
                                                 enabled AndAlso _hoverAction = action,
                                                 enabled AndAlso _pressedAction = action,
                                                 enabled AndAlso action = ImageViewerAction.Fit AndAlso _fitMode)
            DRAVOLIOMediaButtonRenderer.Draw(canvas, ctx, style, button, state, dpi)
        End Sub

        ''' <summary>
        ''' The stage surface is drawn even without an image. _lastContentRect is set to the content
        ''' rect first, so input still has an area, and is narrowed to the zoom window once an image
        ''' is present.
        ''' </summary>
        Private Sub DrawViewport(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, stage As SKRect, viewport As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, stageTopCornerRadiusPx As Single)
            If stage.Width <= 1.0F OrElse stage.Height <= 1.0F OrElse viewport.Width <= 1.0F OrElse viewport.Height <= 1.0F Then Return

            DrawMediaStageSurface(canvas, ctx, stage, dpi, composition, stageTopCornerRadiusPx)
            Dim contentRect As SKRect = ResolveViewportContentRect(viewport, dpi)
            _lastContentRect = contentRect
            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then Return

            If Not HasImage Then
                DrawEmptyState(canvas, ctx, contentRect, dpi)
                Return
            End If

            Dim zoomWindow As SKRect = ResolveFixedZoomWindow(contentRect)
            _lastContentRect = zoomWindow
            If zoomWindow.Width <= 1.0F OrElse zoomWindow.Height <= 1.0F Then Return

            ' Recomputed on every paint, so resizes update the fit zoom. A manual zoom that the
            ' new fit zoom now meets or exceeds reverts to fit mode: at zoom 0.5, a window that
            ' grows to a fit zoom of 0.6 snaps to 0.6 with the pan cleared.
            _lastFitZoom = ResolveFitZoomForRect(zoomWindow)
            If _fitMode Then
                _zoom = _lastFitZoom
                _panX = 0.0F
                _panY = 0.0F
            ElseIf _zoom <= _lastFitZoom + 0.0001F Then
                _zoom = _lastFitZoom
                _fitMode = True
                _panX = 0.0F
                _panY = 0.0F
            Else
                ClampPanToViewport()
            End If
            DrawImage(canvas, ctx, zoomWindow, dpi)
        End Sub

        ''' <summary>
        ''' Translate, rotate and scale are issued in that order, so the bitmap is scaled and
        ''' flipped in its own axes, then rotated, then moved to the window centre plus pan.
        ''' CreateTransformedBitmap uses the same sequence without zoom and pan.
        ''' </summary>
        Private Sub DrawImage(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, zoomWindow As SKRect, dpi As Single)
            If _bitmap Is Nothing Then Return
            Dim displayedRect As SKRect = ResolveDisplayedImageRect(zoomWindow)
            If displayedRect.Width <= 1.0F OrElse displayedRect.Height <= 1.0F Then Return

            ' Without the footer, the image clip is rounded at all four corners and the image gets
            ' a shadow and a border. With the footer, only the top corners are rounded and neither
            ' extra is drawn.
            Dim roundedBottom As Boolean = Not _showFooter
            If roundedBottom Then
                DrawImageAura(canvas, ctx, zoomWindow, dpi)
            End If

            canvas.Save()
            ClipToImageRoundRect(canvas, zoomWindow, dpi, roundedBottom)
            Dim center As New SKPoint(zoomWindow.MidX + _panX, zoomWindow.MidY + _panY)
            canvas.Translate(center.X, center.Y)
            canvas.RotateDegrees(_rotationDegrees)
            ' A negative scale on an axis mirrors the image around its centre, because the canvas
            ' origin sits at the image centre at this point.
            canvas.Scale(If(_flippedHorizontal, -_zoom, _zoom), If(_flippedVertical, -_zoom, _zoom))
            Using paint As New SKPaint() With {.IsAntialias = True, .FilterQuality = SKFilterQuality.High}
                Dim dest As New SKRect(-_bitmap.Width / 2.0F, -_bitmap.Height / 2.0F, _bitmap.Width / 2.0F, _bitmap.Height / 2.0F)
                canvas.DrawBitmap(_bitmap, dest, paint)
            End Using
            canvas.Restore()

            If roundedBottom Then
                DrawImageBorder(canvas, ctx, zoomWindow, zoomWindow, dpi)
            End If
        End Sub

        ''' <summary>
        ''' SetRectRadii takes the corners as upper-left, upper-right, lower-right, lower-left, so
        ''' {rounded, rounded, square, square} rounds only the top edge.
        ''' </summary>
        Private Shared Sub ClipToImageRoundRect(canvas As SKCanvas, rect As SKRect, dpi As Single, bottomCornersRounded As Boolean)
            If canvas Is Nothing OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            Dim radius As Single = ResolveImageCornerRadius(rect, dpi)
            If radius <= 0.0F Then
                canvas.ClipRect(rect, SKClipOperation.Intersect, True)
                Return
            End If
            Using path As New SKPath()
                If bottomCornersRounded Then
                    path.AddRoundRect(rect, radius, radius, SKPathDirection.Clockwise)
                Else
                    Dim roundRect As New SKRoundRect()
                    Dim square As New SKPoint(0.0F, 0.0F)
                    Dim rounded As New SKPoint(radius, radius)
                    roundRect.SetRectRadii(rect, New SKPoint() {rounded, rounded, square, square})
                    path.AddRoundRect(roundRect, SKPathDirection.Clockwise)
                End If
                canvas.ClipPath(path, SKClipOperation.Intersect, True)
            End Using
        End Sub

        ''' <summary>
        ''' Uses the same rule as the frame radius: min(16 × dpi, half the shorter side).
        ''' </summary>
        Private Shared Function ResolveImageCornerRadius(rect As SKRect, dpi As Single) As Single
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return 0.0F
            dpi = PixelSnap.SafeDpi(dpi)
            Return PixelSnap.SafeRadius(Math.Min(16.0F * dpi, Math.Min(rect.Width, rect.Height) * 0.5F))
        End Function

        ''' <summary>
        ''' Draws a soft black shadow, alpha 24, of the image window shifted 2 × dpi down.
        ''' </summary>
        Private Sub DrawImageAura(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, imageRect As SKRect, dpi As Single)
            If canvas Is Nothing OrElse imageRect.Width <= 1.0F OrElse imageRect.Height <= 1.0F Then Return
            Dim radius As Single = ResolveImageCornerRadius(imageRect, dpi)
            Dim shadowRect As New SKRect(imageRect.Left, imageRect.Top + 2.0F * dpi, imageRect.Right, imageRect.Bottom + 2.0F * dpi)
            DRAVOLIOShadowPainter.DrawFlatRoundRectShadow(canvas, shadowRect, radius, SKColors.Black.WithAlpha(CByte(24)))
        End Sub

        ''' <summary>
        ''' Clipped to stage, so the half of the stroke lying outside imageRect is cut off.
        ''' DrawImage passes the zoom window for both rectangles.
        ''' </summary>
        Private Sub DrawImageBorder(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, stage As SKRect, imageRect As SKRect, dpi As Single)
            If canvas Is Nothing OrElse imageRect.Width <= 1.0F OrElse imageRect.Height <= 1.0F Then Return
            canvas.Save()
            canvas.ClipRect(stage, SKClipOperation.Intersect, True)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = ColorMath.WithAlpha(DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi).Stage.BorderOuter, CByte(58))
            }
                Dim radius As Single = ResolveImageCornerRadius(imageRect, dpi)
                canvas.DrawRoundRect(imageRect, radius, radius, paint)
            End Using
            canvas.Restore()
        End Sub

        ''' <summary>
        ''' Delegates to the viewport geometry with the raw bitmap size, rotation, zoom and pan.
        ''' </summary>
        Private Function ResolveDisplayedImageRect(content As SKRect) As SKRect
            If _bitmap Is Nothing Then Return SKRect.Empty
            Return DRAVOLIOImageViewerViewportGeometry.ResolveDisplayedRect(content, _bitmap.Width, _bitmap.Height, _rotationDegrees, _zoom, _panX, _panY)
        End Function

        Private Shared Function ResolveViewportContentRect(viewport As SKRect, dpi As Single) As SKRect
            Return DRAVOLIOMediaViewportLayoutResolver.ResolveContentRect(viewport, dpi)
        End Function

        ''' <summary>
        ''' Returns an empty rect when the content rect is too small, and the content rect unchanged
        ''' when there is no bitmap.
        ''' </summary>
        Private Function ResolveFixedZoomWindow(content As SKRect) As SKRect
            If _bitmap Is Nothing Then Return content
            If content.Width <= 1.0F OrElse content.Height <= 1.0F Then Return SKRect.Empty
            Return DRAVOLIOMediaViewportLayoutResolver.ResolveFixedContentWindow(content)
        End Function

        ''' <summary>
        ''' Placeholder layout: a 48 × dpi picture icon ending 4 × dpi above the centre, a title
        ''' line from 4 to 28 × dpi below the centre, and a hint line under that. At dpi 1 the icon
        ''' spans MidY − 52 to MidY − 4. The two strokes inside the icon meet in a peak 20 × dpi
        ''' from its left and 24 × dpi from its top.
        ''' </summary>
        Private Sub DrawEmptyState(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single)
            Dim iconSize As Single = 48.0F * dpi
            Dim iconRect As New SKRect(rect.MidX - iconSize / 2.0F, rect.MidY - iconSize - 4.0F * dpi, rect.MidX + iconSize / 2.0F, rect.MidY - 4.0F * dpi)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 2.0F * dpi),
                .Color = ResolveAccentColor(ctx).WithAlpha(CByte(184))
            }
                canvas.DrawRoundRect(iconRect, 10.0F * dpi, 10.0F * dpi, paint)
                canvas.DrawLine(iconRect.Left + 8.0F * dpi, iconRect.Bottom - 10.0F * dpi, iconRect.Left + 20.0F * dpi, iconRect.Top + 24.0F * dpi, paint)
                canvas.DrawLine(iconRect.Left + 20.0F * dpi, iconRect.Top + 24.0F * dpi, iconRect.Right - 8.0F * dpi, iconRect.Bottom - 10.0F * dpi, paint)
            End Using

            Dim titleRect As New SKRect(rect.Left, rect.MidY + 4.0F * dpi, rect.Right, rect.MidY + 28.0F * dpi)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "No image loaded", titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, ResolvePrimaryTextColor(ctx).WithAlpha(CByte(232)), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            Dim hintRect As New SKRect(rect.Left, titleRect.Bottom + 2.0F * dpi, rect.Right, titleRect.Bottom + 22.0F * dpi)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, "Drop in a preview image or load one from the host application.", hintRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, ResolveMutedTextColor(ctx).WithAlpha(CByte(184)), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Every point is a fraction of iconRect, so the glyph scales with the rect: a frame, a
        ''' small circle near the upper right, and a three-segment line across the lower part.
        ''' </summary>
        Private Sub DrawImageFileGlyph(canvas As SKCanvas, iconRect As SKRect, dpi As Single, color As SKColor)
            If canvas Is Nothing OrElse iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then Return
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.4F * dpi),
                .Color = color,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round
            }
                canvas.DrawRoundRect(iconRect, 4.0F * dpi, 4.0F * dpi, paint)
                canvas.DrawCircle(iconRect.Left + iconRect.Width * 0.68F, iconRect.Top + iconRect.Height * 0.32F, 2.2F * dpi, paint)
                canvas.DrawLine(iconRect.Left + iconRect.Width * 0.16F, iconRect.Bottom - iconRect.Height * 0.22F, iconRect.Left + iconRect.Width * 0.4F, iconRect.Top + iconRect.Height * 0.54F, paint)
                canvas.DrawLine(iconRect.Left + iconRect.Width * 0.4F, iconRect.Top + iconRect.Height * 0.54F, iconRect.Left + iconRect.Width * 0.58F, iconRect.Bottom - iconRect.Height * 0.32F, paint)
                canvas.DrawLine(iconRect.Left + iconRect.Width * 0.58F, iconRect.Bottom - iconRect.Height * 0.32F, iconRect.Right - iconRect.Width * 0.14F, iconRect.Bottom - iconRect.Height * 0.18F, paint)
            End Using
        End Sub

        Private Sub DrawZoomBadge(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, rect As SKRect, dpi As Single, accent As SKColor, textColor As SKColor)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return
            dpi = PixelSnap.SafeDpi(dpi)
            Dim style As DRAVOLIOMediaVisualStyle = DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi)
            DRAVOLIOMediaControlPainter.DrawChipSurface(canvas, rect, style, dpi, True)

            ' Rounded away from zero, so zoom 0.125 gives 12.5 and shows 13%.
            Dim zoomPercent As Integer = CInt(Math.Round(CDbl(_zoom * 100.0F), MidpointRounding.AwayFromZero))
            ' Half of max(6, 8 × dpi): radius 4 at dpi 1 and 8 at dpi 2, centred 17 × dpi from the
            ' badge's left edge.
            Dim dotRadius As Single = Math.Max(6.0F, 8.0F * dpi) * 0.5F
            Dim dotX As Single = rect.Left + 17.0F * dpi
            Dim dotY As Single = rect.MidY
            Dim dotColor As SKColor = ResolveFooterStatusDotColor(ctx, accent)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Fill,
                .Color = dotColor.WithAlpha(CByte(224))
            }
                canvas.DrawCircle(dotX, dotY, dotRadius, paint)
            End Using

            Dim textRect As New SKRect(rect.Left + 28.0F * dpi, rect.Top, rect.Right - 10.0F * dpi, rect.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, zoomPercent.ToString(CultureInfo.InvariantCulture) & "%", textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, textColor.WithAlpha(CByte(Math.Min(255, 236))), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Uses the theme's Success color when a semantic theme is present, otherwise the accent
        ''' passed in.
        ''' </summary>
        Private Shared Function ResolveFooterStatusDotColor(ctx As DRAVOLIOThemeContext, fallbackAccent As SKColor) As SKColor
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Success
            Return fallbackAccent
        End Function

        ''' <summary>
        ''' The rail surface rect is resolved from the footer rect, the last frame rect and the last
        ''' content rect, so it relies on values that Render stored earlier in the same paint. After
        ''' it come the icon chip, file glyph, title and metadata line, separator, zoom badge and
        ''' menu glyph, in that order.
        ''' </summary>
        Private Sub DrawFooter(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, footerRect As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, railCornerRadiusPx As Single, chromeScale As Single)
            If footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return
            Dim accent As SKColor = ResolveAccentColor(ctx)
            Dim primaryText As SKColor = ResolvePrimaryTextColor(ctx)
            Dim mutedText As SKColor = ResolveMutedTextColor(ctx)
            Dim surfaceRect As SKRect = DRAVOLIOMediaFooterLayoutResolver.ResolveVisualSurfaceRect(footerRect, _lastViewerFrameRect, _lastContentRect, dpi, chromeScale)
            DrawFooterRailSurface(canvas, ctx, surfaceRect, dpi, composition, railCornerRadiusPx)

            Dim footerPlan As DRAVOLIOMediaFooterLayoutPlan = DRAVOLIOMediaFooterLayoutResolver.Resolve(footerRect, dpi, chromeScale)
            DrawFooterIconChip(canvas, ctx, footerPlan.IconChip, dpi)
            DrawImageFileGlyph(canvas, footerPlan.IconGlyph, dpi, accent.WithAlpha(CByte(220)))
            If footerPlan.InfoLine.Width > 1.0F Then
                ' The metadata combines title, subtitle and the raw image dimensions, which are 0
                ' when no bitmap is set.
                Dim metadata As DRAVOLIOMediaFooterMetadata = DRAVOLIOMediaFooterMetadataResolver.Resolve(_title, _subtitle, "Image viewer", ImageWidth, ImageHeight)
                DrawFooterInfoLine(canvas, ctx, footerPlan, dpi, metadata.TitleText, metadata.MetadataText, primaryText, mutedText)
            End If
            DrawFooterRightSeparator(canvas, footerPlan.MenuSeparator, dpi, accent)
            DrawZoomBadge(canvas, ctx, footerPlan.ZoomBadge, dpi, accent, primaryText)
            DrawFooterMenuButton(canvas, footerPlan.MenuButton, footerPlan.MenuGlyph, dpi, accent)
        End Sub

        ''' <summary>
        ''' The title rect ends at the measured width plus 6 × dpi, capped at the layout's title
        ''' slot. Left 100, measured width 80 and dpi 1 give 186, inside a slot ending at 250. If
        ''' measuring returns 0, so the right edge would fall within 1 px of the left, the full slot
        ''' is used.
        ''' </summary>
        Private Sub DrawFooterInfoLine(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, layout As DRAVOLIOMediaFooterLayoutPlan, dpi As Single, titleText As String, metadataText As String, primaryText As SKColor, mutedText As SKColor)
            If canvas Is Nothing OrElse ctx Is Nothing OrElse layout.InfoLine.Width <= 1.0F OrElse layout.InfoLine.Height <= 1.0F Then Return

            titleText = DRAVOLIOImageViewerVisualPolicy.NormalizeText(titleText, "Image viewer")
            metadataText = DRAVOLIOImageViewerVisualPolicy.NormalizeText(metadataText, String.Empty)
            Dim titleWidth As Single = MeasureFooterTextWidth(ctx, titleText, DRAVOLIOTypography.DRAVOLIOTextStyle.Title)
            Dim titleRight As Single = Math.Min(layout.TitleText.Right, layout.InfoLine.Left + titleWidth + 6.0F * dpi)
            If titleRight <= layout.InfoLine.Left + 1.0F Then
                titleRight = layout.TitleText.Right
            End If

            Dim titleRect As New SKRect(layout.InfoLine.Left, layout.InfoLine.Top, Math.Min(layout.InfoLine.Right, titleRight), layout.InfoLine.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, titleText, titleRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, primaryText.WithAlpha(CByte(Math.Min(255, 242))), TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)

            ' Metadata is skipped when it is empty, or when its slot is 2 px wide or less, or 1 px
            ' tall or less.
            If metadataText.Length <> 0 AndAlso Not (layout.MetadataText.Width <= 2.0F) AndAlso Not (layout.MetadataText.Height <= 1.0F) Then
                Dim metadataRect As SKRect = layout.MetadataText
                If Not (metadataRect.Width <= 2.0F) Then
                    TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, metadataText, metadataRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Small, mutedText.WithAlpha(CByte(Math.Min(255, 198))), TypographyTextPrimitives.TextAlign.Left, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns 0 when the typography or the text is missing. Black is used only to obtain a
        ''' paint, since color does not affect measured width.
        ''' </summary>
        Private Shared Function MeasureFooterTextWidth(ctx As DRAVOLIOThemeContext, text As String, style As DRAVOLIOTypography.DRAVOLIOTextStyle) As Single
            If ctx Is Nothing OrElse ctx.Typography Is Nothing OrElse String.IsNullOrEmpty(text) Then Return 0.0F
            Dim paint As SKPaint = ctx.Typography.GetPaint(style, SKColors.Black)
            If paint Is Nothing Then Return 0.0F
            Return DRAVOLIOShapedText.MeasureWidth(text, paint)
        End Function

        Private Shared Sub DrawFooterIconChip(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, chip As SKRect, dpi As Single)
            If canvas Is Nothing OrElse chip.Width <= 1.0F OrElse chip.Height <= 1.0F Then Return
            Dim style As DRAVOLIOMediaVisualStyle = ResolveMediaStyle(ctx, dpi)
            DRAVOLIOMediaControlPainter.DrawChipSurface(canvas, chip, style, dpi, False)
        End Sub

        ''' <summary>
        ''' Rounds only the bottom corners through the rail clip and draws with border level 0, so
        ''' the footer merges into the frame's lower edge.
        ''' </summary>
        Private Shared Sub DrawFooterRailSurface(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, footerRect As SKRect, dpi As Single, composition As DRAVOLIOComponentSurfaceMaterialComposition, railCornerRadiusPx As Single)
            If canvas Is Nothing OrElse footerRect.Width <= 1.0F OrElse footerRect.Height <= 1.0F Then Return
            Dim surfaceLevel As Integer = DRAVOLIOImageViewerSurfacePolicy.ResolveSurfaceStrengthLevel(DRAVOLIOComponentSurfaceRegion.Footer, 2)
            Dim borderLevel As Integer = 0
            Dim frameStrength As DRAVOLIOSurfaceFrameStrength = DRAVOLIOSurfaceFrameStrength.Level1
            canvas.Save()
            ClipToPanelShellBottomRail(canvas, footerRect, railCornerRadiusPx)
            Try
                DRAVOLIOSurfaceMaterialComponentGateway.TryDrawComposedCardSurface(canvas, ctx, footerRect, composition, DRAVOLIOComponentSurfaceRegion.Footer, DRAVOLIOImageViewerSurfacePolicy.ResolveFallbackMaterialKey(DRAVOLIOComponentSurfaceRegion.Footer), dpi, 0.0F, 1.0F, surfaceLevel, borderLevel, frameStrength, DRAVOLIOSurfaceRole.ApplicationChrome)
            Finally
                canvas.Restore()
            End Try
        End Sub

        ''' <summary>
        ''' Draws a vertical line at the separator's left edge. Only the height is checked, so a
        ''' zero-width rect still marks a position.
        ''' </summary>
        Private Shared Sub DrawFooterRightSeparator(canvas As SKCanvas, separator As SKRect, dpi As Single, accent As SKColor)
            If canvas Is Nothing OrElse separator.Height <= 1.0F Then Return
            dpi = PixelSnap.SafeDpi(dpi)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, 1.0F * dpi),
                .Color = accent.WithAlpha(CByte(34))
            }
                canvas.DrawLine(separator.Left, separator.Top, separator.Left, separator.Bottom, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Only the glyph is drawn; the button rect serves just for the size check.
        ''' </summary>
        Private Shared Sub DrawFooterMenuButton(canvas As SKCanvas, buttonRect As SKRect, glyphRect As SKRect, dpi As Single, accent As SKColor)
            If canvas Is Nothing OrElse buttonRect.Width <= 1.0F OrElse buttonRect.Height <= 1.0F OrElse glyphRect.Width <= 1.0F OrElse glyphRect.Height <= 1.0F Then Return
            DrawFooterMenuGlyph(canvas, glyphRect, dpi, accent.WithAlpha(CByte(214)))
        End Sub

        ''' <summary>
        ''' Three dots at 18% of the width, each followed by a line from 38% to 88%, on rows at 28%,
        ''' 50% and 72% of the height.
        ''' </summary>
        Private Shared Sub DrawFooterMenuGlyph(canvas As SKCanvas, glyphRect As SKRect, dpi As Single, color As SKColor)
            If canvas Is Nothing OrElse glyphRect.Width <= 1.0F OrElse glyphRect.Height <= 1.0F Then Return
            dpi = PixelSnap.SafeDpi(dpi)
            Using paint As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.4F, 1.8F * dpi),
                .Color = color,
                .StrokeCap = SKStrokeCap.Round,
                .StrokeJoin = SKStrokeJoin.Round
            }
                Dim dotRadius As Single = Math.Max(1.2F, 1.45F * dpi)
                Dim dotX As Single = glyphRect.Left + glyphRect.Width * 0.18F
                Dim lineLeft As Single = glyphRect.Left + glyphRect.Width * 0.38F
                Dim lineRight As Single = glyphRect.Right - glyphRect.Width * 0.12F
                Dim topY As Single = glyphRect.Top + glyphRect.Height * 0.28F
                Dim midY As Single = glyphRect.MidY
                Dim bottomY As Single = glyphRect.Bottom - glyphRect.Height * 0.28F
                canvas.DrawCircle(dotX, topY, dotRadius, paint)
                canvas.DrawCircle(dotX, midY, dotRadius, paint)
                canvas.DrawCircle(dotX, bottomY, dotRadius, paint)
                canvas.DrawLine(lineLeft, topY, lineRight, topY, paint)
                canvas.DrawLine(lineLeft, midY, lineRight, midY, paint)
                canvas.DrawLine(lineLeft, bottomY, lineRight, bottomY, paint)
            End Using
        End Sub

        ''' <summary>
        ''' Each color resolver prefers the media theme, then a more general theme, then a fixed
        ''' fallback.
        ''' </summary>
        Private Shared Function ResolvePrimaryTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.MediaTheme IsNot Nothing Then Return ctx.MediaTheme.Text.Primary
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.PrimaryText
            Return Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.MediaTheme IsNot Nothing Then Return ctx.MediaTheme.Text.Muted
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then Return ctx.TextColorTheme.MutedText
            Return SKColors.Gray
        End Function

        Private Shared Function ResolveAccentColor(ctx As DRAVOLIOThemeContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.MediaTheme IsNot Nothing Then Return ctx.MediaTheme.Toolbar.Accent
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then Return ctx.BrandTheme.BrandPrimary
            If ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then Return ctx.SemanticTheme.Info
            Return SKColors.DodgerBlue
        End Function

        Private Shared Function ResolveMediaStyle(ctx As DRAVOLIOThemeContext, dpi As Single) As DRAVOLIOMediaVisualStyle
            Return DRAVOLIOMediaVisualStyleResolver.Resolve(ctx, dpi)
        End Function

        ''' <summary>
        ''' The shell's radius minus the largest gap between the shell base rect and the content
        ''' surface, so the inner rails curve in step with the shell. Radius 20 with insets 1, 1, 6
        ''' and 1 gives 14.
        ''' </summary>
        Private Shared Function ResolvePanelShellRailCornerRadius(shellResult As DRAVOLIOPanelShellResult, contentSurface As SKRect, dpi As Single) As Single
            If shellResult Is Nothing OrElse shellResult.BaseRectPx.Width <= 1.0F OrElse contentSurface.Width <= 1.0F Then Return 0.0F
            dpi = PixelSnap.SafeDpi(dpi)
            Dim leftInset As Single = Math.Max(0.0F, contentSurface.Left - shellResult.BaseRectPx.Left)
            Dim rightInset As Single = Math.Max(0.0F, shellResult.BaseRectPx.Right - contentSurface.Right)
            Dim topInset As Single = Math.Max(0.0F, contentSurface.Top - shellResult.BaseRectPx.Top)
            Dim bottomInset As Single = Math.Max(0.0F, shellResult.BaseRectPx.Bottom - contentSurface.Bottom)
            Dim maxInset As Single = Math.Max(Math.Max(leftInset, rightInset), Math.Max(topInset, bottomInset))
            Return PixelSnap.SafeRadius(Math.Max(0.0F, shellResult.RadiusPx - maxInset))
        End Function

        Private Shared Sub ClipToPanelShellTopRail(canvas As SKCanvas, railRect As SKRect, radiusPx As Single)
            ClipToPanelShellEdgeRail(canvas, railRect, radiusPx, True)
        End Sub

        Private Shared Sub ClipToPanelShellBottomRail(canvas As SKCanvas, railRect As SKRect, radiusPx As Single)
            ClipToPanelShellEdgeRail(canvas, railRect, radiusPx, False)
        End Sub

        ''' <summary>
        ''' The radius is clamped to half the rail's shorter side, so a rail 10 px tall with radius
        ''' 14 uses 5. A zero radius uses a plain rectangle clip.
        ''' </summary>
        Private Shared Sub ClipToPanelShellEdgeRail(canvas As SKCanvas, railRect As SKRect, radiusPx As Single, topRail As Boolean)
            If canvas Is Nothing OrElse railRect.Width <= 1.0F OrElse railRect.Height <= 1.0F Then Return
            radiusPx = Math.Max(0.0F, Math.Min(radiusPx, Math.Min(railRect.Width, railRect.Height) * 0.5F))
            If radiusPx <= 0.0F Then
                canvas.ClipRect(railRect, SKClipOperation.Intersect, True)
                Return
            End If
            Using path As New SKPath()
                Dim roundRect As New SKRoundRect()
                Dim square As New SKPoint(0.0F, 0.0F)
                Dim rounded As New SKPoint(radiusPx, radiusPx)
                If topRail Then
                    roundRect.SetRectRadii(railRect, New SKPoint() {rounded, rounded, square, square})
                Else
                    ' For the bottom rail, the lower-right and lower-left corners are rounded.
                    roundRect.SetRectRadii(railRect, New SKPoint() {square, square, rounded, rounded})
                End If
                path.AddRoundRect(roundRect, SKPathDirection.Clockwise)
                canvas.ClipPath(path, SKClipOperation.Intersect, True)
            End Using
        End Sub

#End Region

#Region "Input"

        ''' <summary>
        ''' While dragging, the pan follows the pointer's offset from the press point: a start pan
        ''' of 10, pressed at x 200 and now at 250, gives 60 before clamping. Hover is not updated
        ''' during the drag, and ViewChanged waits for mouse up.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As DRAVOLIOThemeContext, ptPx As SKPoint)
            Dim chromeChanged As Boolean = UpdateChromeHotState(ptPx)
            If _draggingPan Then
                _panX = _dragStartPanX + (ptPx.X - _dragStartPt.X)
                _panY = _dragStartPanY + (ptPx.Y - _dragStartPt.Y)
                ClampPanToViewport()
                InvalidateVisual()
                Return
            End If

            ' Repaints only when the hovered button or the AutoHide reveal state has changed.
            Dim hitAction As ImageViewerAction = HitTestToolbar(ptPx)
            If _hoverAction = hitAction Then
                If chromeChanged Then
                    InvalidateVisual()
                End If
            Else
                _hoverAction = hitAction
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Only the left button is handled. A toolbar button is armed, not executed. A press on the
        ''' image starts a drag only when the view can pan, but the press is consumed either way.
        ''' Elsewhere in the viewport it is consumed without effect.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            Dim hitAction As ImageViewerAction = HitTestToolbar(ptPx)
            If hitAction <> ImageViewerAction.None Then
                _chromeHot = True
                _pressedAction = hitAction
                InvalidateVisual()
                Return True
            End If

            If HasImage AndAlso _lastContentRect.Contains(ptPx.X, ptPx.Y) Then
                If CanPanCurrentView() Then
                    _fitMode = False
                    _draggingPan = True
                    _dragStartPt = ptPx
                    _dragStartPanX = _panX
                    _dragStartPanY = _panY
                End If
                Return True
            End If

            Return _lastViewportRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' A pending button press takes precedence over a drag. The action runs only if the release
        ''' happens over the same enabled button, so sliding off the button cancels it.
        ''' </summary>
        Protected Overrides Function OnMouseUp(ctx As DRAVOLIOThemeContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False

            If _pressedAction <> ImageViewerAction.None Then
                Dim pressed As ImageViewerAction = _pressedAction
                _pressedAction = ImageViewerAction.None
                If HitTestToolbar(ptPx) = pressed Then
                    ExecuteToolbarAction(pressed)
                End If
                InvalidateVisual()
                Return True
            End If

            If _draggingPan Then
                _draggingPan = False
                ' A drag raises ViewChanged once, on release, after a final clamp.
                ClampPanToViewport()
                RaiseViewChangedSafe()
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Wheel input is claimed only over the image window of the last render, and only while an
        ''' image is shown.
        ''' </summary>
        Friend Overrides Function WantsPointerWheel(ctx As DRAVOLIOThemeContext, ptPx As SKPoint) As Boolean
            Return HasImage AndAlso _lastContentRect.Contains(ptPx.X, ptPx.Y)
        End Function

        ''' <summary>
        ''' Declines the wheel when zoom is already at the limit in that direction, and for a zero
        ''' delta, using the same bounds as the toolbar zoom buttons.
        ''' </summary>
        Friend Overrides Function CanHandlePointerWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint) As Boolean
            If Not WantsPointerWheel(ctx, ptPx) Then Return False
            If delta > 0 Then Return _zoom < 7.9999F
            If delta < 0 Then Return _zoom > ResolveFitZoom() + 0.0001F
            Return False
        End Function

        ''' <summary>
        ''' Each event multiplies or divides the zoom by 1.2 around the pointer, for example 1.0 to
        ''' 1.2 to 1.44. The size of the delta is ignored.
        ''' </summary>
        Protected Overrides Sub OnMouseWheel(ctx As DRAVOLIOThemeContext, delta As Integer, ptPx As SKPoint)
            If delta > 0 Then
                SetZoomAroundPoint(_zoom * 1.2F, ptPx, True)
                Return
            End If
            If delta < 0 Then
                SetZoomAroundPoint(_zoom / 1.2F, ptPx, True)
            End If
        End Sub

        ''' <summary>
        ''' During a drag the state is kept, so the drag can finish when the pointer returns.
        ''' </summary>
        Protected Overrides Sub OnMouseLeave(ctx As DRAVOLIOThemeContext)
            If _draggingPan Then Return
            If _hoverAction <> ImageViewerAction.None OrElse _pressedAction <> ImageViewerAction.None OrElse _chromeHot Then
                _hoverAction = ImageViewerAction.None
                _pressedAction = ImageViewerAction.None
                _chromeHot = False
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Cancel and focus loss drop hover, press and any drag without raising ViewChanged. The
        ''' pan stays where the last move clamped it.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As DRAVOLIOThemeContext)
            ClearInteractionState()
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnHostLostFocus(ctx As DRAVOLIOThemeContext)
            ClearInteractionState()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' In AutoHide, any key reveals the toolbar, handled or not. Arrow steps are 22 × dpi
        ''' pixels, with Left and Right swapped in right-to-left layout. Keys not listed return
        ''' False.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As DRAVOLIOThemeContext, keyCode As Keys) As Boolean
            If _chromeMode = DRAVOLIOImageViewerChromeMode.AutoHide Then
                _chromeHot = True
                InvalidateVisual()
            End If

            Select Case keyCode
                Case Keys.Add, Keys.Oemplus
                    ZoomIn()
                    Return True
                Case Keys.Subtract, Keys.OemMinus
                    ZoomOut()
                    Return True
                Case Keys.F
                    FitToView()
                    Return True
                Case Keys.D0, Keys.NumPad0
                    ActualSize()
                    Return True
                Case Keys.R
                    RotateRight()
                    Return True
                Case Keys.L
                    RotateLeft()
                    Return True
                Case Keys.H
                    FlipHorizontal()
                    Return True
                Case Keys.V
                    FlipVertical()
                    Return True
                Case Keys.Home
                    ResetView()
                    Return True
                Case Keys.Left
                    PanBy(If(DRAVOLIOImageViewerVisualPolicy.ResolveRightToLeft(), 22.0F, -22.0F) * PixelSnap.SafeDpi(ctx.Dpi), 0.0F)
                    Return True
                Case Keys.Right
                    PanBy(If(DRAVOLIOImageViewerVisualPolicy.ResolveRightToLeft(), -22.0F, 22.0F) * PixelSnap.SafeDpi(ctx.Dpi), 0.0F)
                    Return True
                Case Keys.Up
                    PanBy(0.0F, -22.0F * PixelSnap.SafeDpi(ctx.Dpi))
                    Return True
                Case Keys.Down
                    PanBy(0.0F, 22.0F * PixelSnap.SafeDpi(ctx.Dpi))
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Visible, Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(_contract, Visible, Enabled, False)
        End Function

        ''' <summary>
        ''' Returns True only when the AutoHide reveal state changed. The state is frozen while a
        ''' button is held or a drag runs, so the toolbar cannot hide mid-interaction.
        ''' </summary>
        Private Function UpdateChromeHotState(ptPx As SKPoint) As Boolean
            If _chromeMode <> DRAVOLIOImageViewerChromeMode.AutoHide Then Return False
            If _pressedAction <> ImageViewerAction.None OrElse _draggingPan Then Return False

            Dim overToolbar As Boolean = False
            If _lastToolbarRect.Width > 1.0F AndAlso _lastToolbarRect.Height > 1.0F Then
                overToolbar = _lastToolbarRect.Contains(ptPx.X, ptPx.Y)
            End If
            If _chromeHot = overToolbar Then Return False
            _chromeHot = overToolbar
            Return True
        End Function

        ''' <summary>
        ''' A disabled button hits as None, so it gets no hover, press or execution.
        ''' </summary>
        Private Function HitTestToolbar(ptPx As SKPoint) As ImageViewerAction
            If Not ShouldRenderToolbarChrome() Then Return ImageViewerAction.None
            Dim actionId As Integer = 0
            If Not DRAVOLIOMediaButtonHitTester.TryHitTest(_buttons, ptPx, actionId) Then Return ImageViewerAction.None
            Dim action As ImageViewerAction = CType(actionId, ImageViewerAction)
            If IsToolbarActionEnabled(action) Then Return action
            Return ImageViewerAction.None
        End Function

        ''' <summary>
        ''' Export only raises ExportRequested; it does not call ExportTransformedImage.
        ''' </summary>
        Private Sub ExecuteToolbarAction(action As ImageViewerAction)
            If Not HasImage Then Return
            Select Case action
                Case ImageViewerAction.ZoomOut
                    ZoomOut()
                Case ImageViewerAction.ZoomIn
                    ZoomIn()
                Case ImageViewerAction.Fit
                    FitToView()
                Case ImageViewerAction.Actual
                    ActualSize()
                Case ImageViewerAction.RotateLeft
                    RotateLeft()
                Case ImageViewerAction.RotateRight
                    RotateRight()
                Case ImageViewerAction.FlipHorizontal
                    FlipHorizontal()
                Case ImageViewerAction.FlipVertical
                    FlipVertical()
                Case ImageViewerAction.Reset
                    ResetView()
                Case ImageViewerAction.Export
                    RaiseExportRequestedSafe()
            End Select
        End Sub

#End Region

#Region "View commands"

        ''' <summary>
        ''' Clears fit mode before zooming, so SetZoomInternal decides it afresh. If the 1.2 step
        ''' still lands at or below the fit zoom, fit mode is restored.
        ''' </summary>
        Public Function ZoomIn() As DRAVOLIOImageViewer
            _fitMode = False
            SetZoomInternal(_zoom * 1.2F, True)
            Return Me
        End Function

        Public Function ZoomOut() As DRAVOLIOImageViewer
            ' Already fitted at the minimum, so there is nothing to zoom out to and no event is
            ' raised.
            If _fitMode AndAlso _zoom <= ResolveFitZoom() + 0.0001F Then Return Me
            _fitMode = False
            SetZoomInternal(_zoom / 1.2F, True)
            Return Me
        End Function

        ''' <summary>
        ''' Raises ViewChanged even when the view was already fitted.
        ''' </summary>
        Public Function FitToView() As DRAVOLIOImageViewer
            _fitMode = True
            _zoom = ResolveFitZoom()
            _panX = 0.0F
            _panY = 0.0F
            RaiseViewChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        Public Function ActualSize() As DRAVOLIOImageViewer
            _fitMode = False
            ' Uses 0.02 rather than the fit zoom as the lower bound, so 100% can be smaller than
            ' the fit zoom. The next render then reverts to fit mode: with a fit zoom of 1.5, zoom
            ' 1.0 is replaced by 1.5.
            _zoom = DRAVOLIOImageViewerVisualPolicy.NormalizeZoom(1.0F, 0.02F, 8.0F)
            _panX = 0.0F
            _panY = 0.0F
            ClampPanToViewport()
            RaiseViewChangedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Goes through the RotationDegrees setter, so normalization, refitting and ViewChanged all
        ''' apply.
        ''' </summary>
        Public Function RotateLeft() As DRAVOLIOImageViewer
            RotationDegrees = _rotationDegrees - 90
            Return Me
        End Function

        Public Function RotateRight() As DRAVOLIOImageViewer
            RotationDegrees = _rotationDegrees + 90
            Return Me
        End Function

        Public Function FlipHorizontal() As DRAVOLIOImageViewer
            FlippedHorizontal = Not _flippedHorizontal
            Return Me
        End Function

        Public Function FlipVertical() As DRAVOLIOImageViewer
            FlippedVertical = Not _flippedVertical
            Return Me
        End Function

        Public Function ResetView() As DRAVOLIOImageViewer
            ResetViewCore(True)
            Return Me
        End Function

        ''' <summary>
        ''' Changes under 0.0001 are ignored and raise no event. Reaching the fit zoom switches back
        ''' to fit mode and recentres the image. Anything larger keeps the pan, clamped again for
        ''' the new size.
        ''' </summary>
        Private Sub SetZoomInternal(value As Single, raiseEvents As Boolean)
            Dim newZoom As Single = DRAVOLIOImageViewerVisualPolicy.NormalizeZoom(value, ResolveFitZoom(), 8.0F)
            If Math.Abs(_zoom - newZoom) < 0.0001F Then Return

            _zoom = newZoom
            If _zoom <= ResolveFitZoom() + 0.0001F Then
                _fitMode = True
                _panX = 0.0F
                _panY = 0.0F
            Else
                ClampPanToViewport()
            End If
            If raiseEvents Then
                RaiseViewChangedSafe()
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' The anchored-zoom helper is called before _zoom changes and receives both the old and
        ''' the new zoom along with the current pan. Without a usable content rect, that step is
        ''' skipped and the pan is only clamped.
        ''' </summary>
        Private Sub SetZoomAroundPoint(value As Single, anchorPx As SKPoint, raiseEvents As Boolean)
            Dim oldZoom As Single = _zoom
            Dim newZoom As Single = DRAVOLIOImageViewerVisualPolicy.NormalizeZoom(value, ResolveFitZoom(), 8.0F)
            If Math.Abs(_zoom - newZoom) < 0.0001F Then Return

            _fitMode = False
            If _lastContentRect.Width > 1.0F AndAlso _lastContentRect.Height > 1.0F Then
                DRAVOLIOImageViewerViewportGeometry.ApplyCursorAnchoredZoom(_lastContentRect, anchorPx, oldZoom, newZoom, _panX, _panY)
            End If
            _zoom = newZoom
            If _zoom <= ResolveFitZoom() + 0.0001F Then
                _fitMode = True
                _panX = 0.0F
                _panY = 0.0F
            Else
                ClampPanToViewport()
            End If
            If raiseEvents Then
                RaiseViewChangedSafe()
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Depends on _lastContentRect from the latest paint. Before the first paint it returns the
        ''' stored _lastFitZoom, which starts at 1.
        ''' </summary>
        Private Function ResolveFitZoom() As Single
            If _lastContentRect.Width > 1.0F AndAlso _lastContentRect.Height > 1.0F Then
                Return ResolveFitZoomForRect(_lastContentRect)
            End If
            Return _lastFitZoom
        End Function

        ''' <summary>
        ''' Returns 1 when there is no image or the window is 1 px or smaller.
        ''' </summary>
        Private Function ResolveFitZoomForRect(rect As SKRect) As Single
            If Not HasImage OrElse rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return 1.0F
            Return DRAVOLIOImageViewerViewportGeometry.ResolveFitZoom(rect, _bitmap.Width, _bitmap.Height, _rotationDegrees, _imageFitMode)
        End Function

        ''' <summary>
        ''' Fit mode never pans. Otherwise the geometry helper decides from the last content rect
        ''' and the rotated, zoomed image size.
        ''' </summary>
        Private Function CanPanCurrentView() As Boolean
            If Not HasImage Then Return False
            If _fitMode Then Return False
            Return DRAVOLIOImageViewerViewportGeometry.CanPan(_lastContentRect, _bitmap.Width, _bitmap.Height, _rotationDegrees, _zoom)
        End Function

        ''' <summary>
        ''' Does nothing when the view cannot pan, which includes fit mode, so arrow keys have no
        ''' effect on a fitted image.
        ''' </summary>
        Private Sub PanBy(dx As Single, dy As Single)
            If Not CanPanCurrentView() Then Return
            _fitMode = False
            _panX += dx
            _panY += dy
            ClampPanToViewport()
            RaiseViewChangedSafe()
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Without an image or a usable window, the pan is zeroed.
        ''' </summary>
        Private Sub ClampPanToViewport()
            If Not HasImage OrElse _lastContentRect.Width <= 1.0F OrElse _lastContentRect.Height <= 1.0F Then
                _panX = 0.0F
                _panY = 0.0F
                Return
            End If
            DRAVOLIOImageViewerViewportGeometry.ClampPan(_lastContentRect, _bitmap.Width, _bitmap.Height, _rotationDegrees, _zoom, _panX, _panY)
        End Sub

        ''' <summary>
        ''' Rotation must be reset before ResolveFitZoom runs, because the fit zoom depends on it.
        ''' Interaction state is cleared as well, so a pressed button or a drag does not survive the
        ''' reset.
        ''' </summary>
        Private Sub ResetViewCore(raiseEvents As Boolean)
            _rotationDegrees = 0
            _flippedHorizontal = False
            _flippedVertical = False
            _panX = 0.0F
            _panY = 0.0F
            _fitMode = True
            _zoom = ResolveFitZoom()
            ClearInteractionState()
            If raiseEvents Then
                RaiseViewChangedSafe()
            End If
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' In Pinned and Hidden modes, _chromeHot is left as the ChromeMode setter set it.
        ''' </summary>
        Private Sub ClearInteractionState()
            _hoverAction = ImageViewerAction.None
            _pressedAction = ImageViewerAction.None
            _draggingPan = False
            If _chromeMode = DRAVOLIOImageViewerChromeMode.AutoHide Then
                _chromeHot = False
            End If
        End Sub

#End Region

    End Class
End Namespace
