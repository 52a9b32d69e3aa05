' Draws a startup or splash style shell panel with SkiaSharp and lets a borderless WinForms form
' be dragged by that panel's header. Each draw turns the pixel size, DPI and an outer margin into
' shell bounds, builds a panel shell spec from the stored options, and hands drawing to
' DRAVOLIOApplicationPanelShellChrome. The returned result is cached in _lastResult, which the
' mouse handlers use for header hit-testing and the geometry helpers use for content and base
' rectangles. Draw therefore has to run before MouseDown can start a drag or GetContentRectLogical
' can return anything but an empty rect. A drag then runs MouseDown, MouseMove and MouseUp in that
' order, sharing _isDragging and _dragOffsetScreen.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports Privarex.UI.Diagnostics
Imports System.Drawing
Imports System.Windows.Forms
Imports SkiaSharp
Imports Privarex.UI.Icons
Imports Privarex.UI.Rendering

Namespace Application
    ''' <summary>
    ''' Startup/splash/admin shell chrome for DRAVOLIO applications.
    ''' 
    ''' - owns shell policy/options
    ''' - draws through DRAVOLIOApplicationPanelShellChrome
    ''' - exposes hit-testing/content-rect helpers for hosts
    ''' - implements optional header dragging for borderless shell forms
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOApplicationStartupShellChrome

        ' -------------------------
        ' Fields
        ' -------------------------

        Private _options As DRAVOLIOApplicationStartupShellOptions

        ''' <summary>
        ''' Starts as Empty and is replaced only by a Draw call that gets past its input checks.
        ''' Hit-testing and the geometry helpers read it, so they always reflect the most recent
        ''' successful draw, not the current form size.
        ''' </summary>
        Private _lastResult As DRAVOLIOApplicationPanelShellChromeResult = DRAVOLIOApplicationPanelShellChromeResult.Empty

        Private _isDragging As Boolean
        ''' <summary>
        ''' Distance from the form's top-left corner to the cursor in screen coordinates, taken at
        ''' MouseDown. MouseMove subtracts it, so the point that was grabbed stays under the cursor.
        ''' </summary>
        Private _dragOffsetScreen As Point

        ' -------------------------
        ' Constructors
        ' -------------------------

        Friend Sub New(Optional options As DRAVOLIOApplicationStartupShellOptions = Nothing)
            ' Stores a Clone of the options, not the caller's instance. A missing argument falls
            ' back to the "DRAVOLIO" startup dialog preset.
            _options = If(options, DRAVOLIOApplicationStartupShellOptions.StartupDialog("DRAVOLIO")).Clone()
        End Sub

        Friend Shared Function StartupDialog(Optional title As String = "DRAVOLIO") As DRAVOLIOApplicationStartupShellChrome
            ' The title goes into the options preset, and the constructor then clones those
            ' options.
            Return New DRAVOLIOApplicationStartupShellChrome(DRAVOLIOApplicationStartupShellOptions.StartupDialog(title))
        End Function

        ' -------------------------
        ' Public-ish shell API
        ' -------------------------

        Friend Property Options As DRAVOLIOApplicationStartupShellOptions
            Get
                ' Returns a clone, so callers can change options only through the setter, which
                ' also cancels a drag.
                Return _options.Clone()
            End Get
            Set(value As DRAVOLIOApplicationStartupShellOptions)
                _options = If(value, DRAVOLIOApplicationStartupShellOptions.StartupDialog("DRAVOLIO")).Clone()
                ' Nothing is passed for the owner, so this only clears the drag flag. Mouse
                ' capture stays with the form until the host releases it.
                CancelDrag(Nothing)
            End Set
        End Property

        Friend ReadOnly Property LastResult As DRAVOLIOApplicationPanelShellChromeResult
            Get
                ' Falls back to Empty so callers never get Nothing.
                Return If(_lastResult, DRAVOLIOApplicationPanelShellChromeResult.Empty)
            End Get
        End Property

        Friend ReadOnly Property IsDragging As Boolean
            Get
                Return _isDragging
            End Get
        End Property

        ' -------------------------
        ' Draw
        ' -------------------------

        Friend Function Draw(canvas As SKCanvas,
                             width As Integer,
                             height As Integer,
                             context As DRAVOLIOApplicationLayeredSceneContext) As DRAVOLIOApplicationPanelShellChromeResult

            ' These early returns leave _lastResult as it was, so hit-testing keeps using the
            ' previous frame's header.
            If canvas Is Nothing Then Return DRAVOLIOApplicationPanelShellChromeResult.Empty
            If context Is Nothing Then Return DRAVOLIOApplicationPanelShellChromeResult.Empty
            If width <= 0 OrElse height <= 0 Then Return DRAVOLIOApplicationPanelShellChromeResult.Empty

            Dim opts As DRAVOLIOApplicationStartupShellOptions = If(_options, DRAVOLIOApplicationStartupShellOptions.StartupDialog("DRAVOLIO"))

            If opts.ClearCanvasBeforeDraw Then
                canvas.Clear(SKColors.Transparent)
            End If

            ' The normalized DPI is used only for the margin. The context itself goes to the panel
            ' chrome unchanged.
            Dim dpi As Single = NormalizeDpi(context.Dpi)
            Dim shellBoundsPx As SKRect = ResolveShellBoundsPx(width, height, dpi, opts)

            ' A shell that is 1 px or smaller in either dimension is stored as Empty. This turns
            ' off header dragging and the content rect until the next draw that has room.
            If Not HasArea(shellBoundsPx) Then
                _lastResult = DRAVOLIOApplicationPanelShellChromeResult.Empty
                Return _lastResult
            End If

            Dim shellSpec As DRAVOLIOPanelShellSpec = CreatePanelShellSpec(shellBoundsPx, opts)

            _lastResult = DRAVOLIOApplicationPanelShellChrome.Draw(
                canvas,
                context,
                shellSpec
            )

            Return _lastResult
        End Function

        ' -------------------------
        ' MouseInput helpers
        ' -------------------------

        Friend Function MouseDown(owner As Form, e As MouseEventArgs) As Boolean
            If owner Is Nothing Then Return False
            If e Is Nothing Then Return False
            ' A drag starts only on a left-button press, with dragging enabled in the options,
            ' when the last draw produced a header.
            If e.Button <> MouseButtons.Left Then Return False
            If _options Is Nothing OrElse Not _options.AllowHeaderDrag Then Return False
            If _lastResult Is Nothing OrElse Not _lastResult.HasHeader Then Return False

            Dim pointPx As New SKPoint(CSng(e.X), CSng(e.Y))
            ' Event coordinates are client pixels, so they are tested directly against the header
            ' rect of the last draw.
            If Not _lastResult.IsInsideHeader(pointPx, False) Then Return False

            Dim screen As Point = owner.PointToScreen(New Point(e.X, e.Y))
            ' For example, a borderless form at (100, 50) clicked at client point (20, 10) gives
            ' screen (120, 60) and offset (20, 10). A later move to screen (300, 200) puts the
            ' form at (280, 190).
            _dragOffsetScreen = New Point(screen.X - owner.Left, screen.Y - owner.Top)
            _isDragging = True
            ' Capturing the mouse keeps move and up events coming to this form when the cursor
            ' moves faster than the window follows.
            owner.Capture = True

            Return True
        End Function

        Friend Function MouseMove(owner As Form, e As MouseEventArgs) As Boolean
            If owner Is Nothing Then Return False
            If e Is Nothing Then Return False
            If Not _isDragging Then Return False

            Dim screen As Point = owner.PointToScreen(New Point(e.X, e.Y))
            ' Moving the form changes the client coordinates of later events. Each move is
            ' therefore converted back to screen space before the offset is applied.
            owner.Location = New Point(screen.X - _dragOffsetScreen.X,
                                       screen.Y - _dragOffsetScreen.Y)
            Return True
        End Function

        Friend Function MouseUp(owner As Form, e As MouseEventArgs) As Boolean
            ' Returns False when no drag is active, so the host can handle the release itself.
            If Not _isDragging Then Return False

            _isDragging = False
            If owner IsNot Nothing Then
                owner.Capture = False
            End If

            Return True
        End Function

        Friend Function MouseLeave(owner As Form, e As EventArgs) As Boolean
            ' Leaving the form does not end a drag. Capture keeps events arriving, and the return
            ' value only tells the host whether a drag is in progress.
            Return _isDragging
        End Function

        Friend Sub CancelDrag(owner As Form)
            _isDragging = False

            If owner IsNot Nothing Then
                ' A failure to release capture is passed to the input-boundary silencer rather
                ' than propagated, and the drag flag is already cleared by then.
                Try
                    owner.Capture = False
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOApplicationStartupShellChrome.CancelDrag", "CancelDrag")
                End Try
            End If
        End Sub

        ' -------------------------
        ' Geometry helpers
        ' -------------------------

        Friend Function GetContentRectLogical(dpi As Single) As SKRect
            ' Divides the cached pixel rect by the DPI given here, which should match the one used
            ' in the last draw. For example, content (20, 40, 420, 340) at DPI 2 becomes (10, 20,
            ' 210, 170).
            Dim scale As Single = NormalizeDpi(dpi)

            If _lastResult Is Nothing OrElse Not _lastResult.HasContent Then
                Return SKRect.Empty
            End If

            Return ToLogicalRect(_lastResult.ContentRectPx, scale)
        End Function

        Friend Function MeasureContentRectLogical(width As Integer,
                                                  height As Integer,
                                                  dpi As Single) As SKRect

            ' Uses the same bounds and spec steps as Draw, but calls Measure and never touches
            ' _lastResult. Hosts can lay out content for a size before it is drawn.
            If width <= 0 OrElse height <= 0 Then Return SKRect.Empty

            Dim scale As Single = NormalizeDpi(dpi)
            Dim opts As DRAVOLIOApplicationStartupShellOptions = If(_options, DRAVOLIOApplicationStartupShellOptions.StartupDialog("DRAVOLIO"))
            Dim shellBoundsPx As SKRect = ResolveShellBoundsPx(width, height, scale, opts)

            If Not HasArea(shellBoundsPx) Then
                Return SKRect.Empty
            End If

            Dim shellSpec As DRAVOLIOPanelShellSpec = CreatePanelShellSpec(shellBoundsPx, opts)
            Dim result As DRAVOLIOApplicationPanelShellChromeResult = DRAVOLIOApplicationPanelShellChrome.Measure(scale, shellSpec)

            If result Is Nothing OrElse Not result.HasContent Then
                Return SKRect.Empty
            End If

            Return ToLogicalRect(result.ContentRectPx, scale)
        End Function

        Friend Function GetBaseRectLogical(dpi As Single) As SKRect
            Dim scale As Single = NormalizeDpi(dpi)

            ' Unlike the content helper, this does not check HasContent, so it returns the Empty
            ' result's base rect before the first draw.
            If _lastResult Is Nothing Then
                Return SKRect.Empty
            End If

            Return ToLogicalRect(_lastResult.BaseRectPx, scale)
        End Function

        ' -------------------------
        ' Internals
        ' -------------------------

        Private Shared Function CreatePanelShellSpec(boundsPx As SKRect,
                                                     opts As DRAVOLIOApplicationStartupShellOptions) As DRAVOLIOPanelShellSpec

            ' Blank or whitespace-only values fall back to defaults: the title to "DRAVOLIO", the
            ' visual style to "platform.dialog-frame" and the material to "auto". A blank subtitle
            ' stays empty.
            Dim title As String = If(opts.Title, String.Empty).Trim()
            If title.Length = 0 Then
                title = "DRAVOLIO"
            End If

            Dim subtitle As String = If(opts.Subtitle, String.Empty).Trim()
            Dim surfaceVisualStyleKey As String = If(opts.SurfaceVisualStyleKey, String.Empty).Trim()

            If surfaceVisualStyleKey.Length = 0 Then
                surfaceVisualStyleKey = "platform.dialog-frame"
            End If

            Dim surfaceMaterialKey As String = If(opts.SurfaceMaterialKey, String.Empty).Trim()

            If surfaceMaterialKey.Length = 0 Then
                surfaceMaterialKey = "auto"
            End If

            ' Copy passes DrawSeparator, DrawGloss, DrawCrown, DrawSeam and DrawInnerRim from the
            ' options as its last five arguments. The other arguments are Nothing, plus False in
            ' the ninth position.
            Dim headerSpec As DRAVOLIOPanelShellHeaderSpec =
                DRAVOLIOPanelShellHeaderSpec.Create(
                    title,
                    subtitle,
                    opts.IconKind,
                    opts.ShowIcon,
                    opts.ShowCloseButton,
                    opts.HeaderSize,
                    opts.Density
                ).Copy(
                    Nothing,
                    Nothing,
                    Nothing,
                    Nothing,
                    Nothing,
                    Nothing,
                    Nothing,
                    Nothing,
                    False,
                    Nothing,
                    Nothing,
                    Nothing,
                    opts.DrawSeparator,
                    opts.DrawGloss,
                    opts.DrawCrown,
                    opts.DrawSeam,
                    opts.DrawInnerRim
                )

            ' The bounds are in pixels, while the padding values are passed as DIP for the shell
            ' spec to handle.
            Dim shellSpec As DRAVOLIOPanelShellSpec =
                DRAVOLIOPanelShellSpec.Create(boundsPx) _
                    .WithDensity(opts.Density) _
                    .WithHeader(headerSpec) _
                    .WithPadding(
                        opts.PaddingLeftDip,
                        opts.PaddingTopDip,
                        opts.PaddingRightDip,
                        opts.PaddingBottomDip
                    ) _
                    .WithStrengths(
                        opts.BorderStrength,
                        opts.SurfaceStrength
                    ) _
                    .WithSurfaceVisualStyleKey(surfaceVisualStyleKey) _
                    .WithSurfaceMaterialKey(surfaceMaterialKey) _
                    .Build()

            Return shellSpec
        End Function

        Private Shared Function ResolveShellBoundsPx(width As Integer,
                                                     height As Integer,
                                                     dpi As Single,
                                                     opts As DRAVOLIOApplicationStartupShellOptions) As SKRect
            Dim scale As Single = NormalizeDpi(dpi)
            ' A negative margin is clamped to zero. For example, a 400 by 300 surface with margin
            ' 8 at DPI 1.5 gives margin 12 and bounds (12, 12, 388, 288).
            Dim margin As Single = Math.Max(0.0F, opts.ShellMarginLogical * scale)

            ' When the size is less than twice the margin, Right or Bottom is clamped to the
            ' margin. The rect then has zero width or height and fails HasArea.
            Return New SKRect(
                margin,
                margin,
                Math.Max(margin, CSng(width - margin)),
                Math.Max(margin, CSng(height - margin))
            )
        End Function

        Private Shared Function NormalizeDpi(value As Single) As Single
            ' Zero, negative, NaN and infinite values become 1. Valid values below 0.75 are raised
            ' to 0.75, so 0.5 is treated as 0.75.
            If value <= 0.0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 1.0F
            End If

            Return Math.Max(0.75F, value)
        End Function

        Private Shared Function HasArea(rect As SKRect) As Boolean
            ' The test is strictly greater than 1 px, so a 1-pixel-wide shell counts as having no
            ' area.
            Return rect.Width > 1.0F AndAlso rect.Height > 1.0F
        End Function

        Private Shared Function ToLogicalRect(rectPx As SKRect, dpi As Single) As SKRect
            ' Callers pass an already normalized scale. Normalizing twice gives the same value, so
            ' the division here never uses zero or NaN.
            Dim scale As Single = NormalizeDpi(dpi)

            Return New SKRect(
                rectPx.Left / scale,
                rectPx.Top / scale,
                rectPx.Right / scale,
                rectPx.Bottom / scale
            )
        End Function

    End Class
End Namespace
