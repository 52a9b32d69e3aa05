' WinForms UserControl base that paints through a child SkiaSharp SKControl filling its area, and
' hands each paint to the subclass's RenderControl with a theme context. The theme is resolved
' from ThemeOverride first, then from the nearest DRAVOLIOWinControlBase ancestor when AutoTheme
' is on, then from ThemeManager.CurrentCore. When a control's resolved theme reference changes, it
' raises ResolvedThemeChanged, and descendants subscribed to it refresh in turn. Global theme
' events reach directly only those controls without a themed ancestor. ThemeHost's context is
' rebuilt lazily during paint when the theme or DPI scale changes. SetSize records a size intent
' and resizes subclasses that implement IMASIntrinsicSizeContract.
Imports SkiaSharp
Imports SkiaSharp.Views.Desktop
Imports System.ComponentModel
Imports Privarex.UI.Layout
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming

Namespace Controls

    ''' <summary>
    ''' Base control for WinForms hosting on top of SKControl.
    ''' Renders in WM_PAINT and inherits Privarex.UI theme.
    ''' </summary>
    <ToolboxItem(False)>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public MustInherit Class DRAVOLIOWinControlBase
        Inherits UserControl
        Implements Privarex.UI.Architecture.IMASArchitecturalComponent

        ''' <summary>
        ''' Child SKControl that actually receives paint; it is docked to fill and kept at the back
        ''' of the z-order.
        ''' </summary>
        Private ReadOnly _surfaceHost As SurfaceHost
        ''' <summary>
        ''' Caches the theme context: Invalidate marks it stale, and EnsureWithResolvedTheme
        ''' rebuilds it for a DPI scale and theme.
        ''' </summary>
        Private ReadOnly _themeHost As ThemeHost

        Private _autoTheme As Boolean = True
        Private _themeOverride As IMASAppTheme
        Private _resolvedTheme As IMASAppTheme
        ''' <summary>
        ''' Ancestor whose ResolvedThemeChanged this control is subscribed to; Nothing means the
        ''' global theme is followed.
        ''' </summary>
        Private _parentThemeSource As DRAVOLIOWinControlBase

        Private _disposed As Boolean
        ''' <summary>
        ''' -1 guarantees that the first EnsureThemeSnapshot sees a difference and invalidates the
        ''' theme host.
        ''' </summary>
        Private _lastDpiScale As Single = -1.0F
        Private _sizeIntent As DRAVOLIOSize = DRAVOLIOSize.Default

        Protected Sub New()
            ' Makes the global theme available before RefreshResolvedTheme runs at the end of the
            ' constructor.
            ThemeManager.EnsureInitializedCore()

            SetStyle(ControlStyles.UserPaint Or
                     ControlStyles.ResizeRedraw Or
                     ControlStyles.SupportsTransparentBackColor Or
                     ControlStyles.AllPaintingInWmPaint Or
                     ControlStyles.OptimizedDoubleBuffer, True)

            BackColor = Color.Transparent
            DoubleBuffered = True
            TabStop = False

            _themeHost = New ThemeHost()
            _surfaceHost = New SurfaceHost(Me) With {
                .Dock = DockStyle.Fill,
                .TabStop = False,
                .BackColor = Color.Transparent
            }

            ' The surface host is added first and sent back, and OnControlAdded keeps it there, so
            ' WinForms children draw above the Skia surface.
            Controls.Add(_surfaceHost)
            _surfaceHost.SendToBack()

            ' The handler ignores global changes whenever an override, AutoTheme off or a parent
            ' source makes the global theme irrelevant.
            AddHandler ThemeManager.CurrentChangedCore, AddressOf OnThemeManagerCurrentChanged
            ' Parent is not yet set while the base constructor runs, so the effective attachment
            ' happens in OnParentChanged.
            AttachToNearestParentThemeSource()
            ' No invalidate: the control has no handle yet.
            RefreshResolvedTheme(False)
        End Sub

        <Category("Privarex UI")>
        <Description("When enabled, the control resolves its theme automatically from local override, parent DRAVOLIO control, then ThemeManager.Current.")>
        <DefaultValue(True)>
        Public Property AutoTheme As Boolean
            Get
                Return _autoTheme
            End Get
            Set(value As Boolean)
                If _autoTheme = value Then Return
                _autoTheme = value
                RefreshResolvedTheme(True)
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public Property ThemeOverride As IMASAppTheme
            Get
                Return _themeOverride
            End Get
            Set(value As IMASAppTheme)
                ' The comparison is by reference, so a different instance with equal content still
                ' counts as a change and forces a refresh.
                If ReferenceEquals(_themeOverride, value) Then Return
                _themeOverride = value
                RefreshResolvedTheme(True)
            End Set
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property ResolvedTheme As IMASAppTheme
            Get
                Return _resolvedTheme
            End Get
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Protected ReadOnly Property ThemeContextValue As DRAVOLIOThemeContext
            Get
                ' Brings the snapshot up to date for the current DPI and theme before reading it;
                ' a failure in the theme host yields Nothing.
                EnsureThemeSnapshot()
                Try
                    Return _themeHost.Context
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "ThemeContextValue", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\WinForms\DRAVOLIOWinControlBase.vb", 116)
                    Return Nothing
                End Try
            End Get
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Protected ReadOnly Property SurfaceHostControl As Control
            Get
                Return _surfaceHost
            End Get
        End Property

        <Browsable(False)>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
        Public ReadOnly Property SizeIntent As DRAVOLIOSize
            Get
                ' Normalized again on read, even though SetSize already stores the normalized
                ' value.
                Return DRAVOLIOSize.Normalize(_sizeIntent)
            End Get
        End Property

        Public Function SetSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOWinControlBase
            ' After disposal the intent is left unchanged, but Me is still returned so fluent
            ' chains do not break.
            If _disposed Then Return Me

            Dim normalized As DRAVOLIOSize = DRAVOLIOSize.Normalize(sizeIntent)
            _sizeIntent = normalized

            ' Only subclasses implementing the contract are resized; others just record the intent
            ' and repaint.
            Dim contract As IMASIntrinsicSizeContract = TryCast(Me, IMASIntrinsicSizeContract)
            If contract IsNot Nothing Then
                ' Measures with unbounded space, default density and scale 1.0, so the result does
                ' not depend on this control's DeviceDpi.
                Dim result As DRAVOLIOSizeResult = contract.MeasureIntrinsicSize(
                    New DRAVOLIOSizeContext(
                        New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                        DRAVOLIOControlDensity.Default,
                        1.0F,
                        Nothing
                    ),
                    normalized
                )
                ' Without a usable desired size, the current Size is kept.
                If result IsNot Nothing AndAlso result.HasUsableDesiredSize Then
                    Size = New Size(
                        ToWinFormsPixels(result.DesiredSize.Width),
                        ToWinFormsPixels(result.DesiredSize.Height)
                    )
                End If
            End If

            RequestSurfaceInvalidate()
            Return Me
        End Function

        ''' <summary>
        ''' WithSize and the preset helpers below all route through SetSize, so they share its
        ''' normalization and resizing.
        ''' </summary>
        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOWinControlBase
            Return SetSize(sizeIntent)
        End Function

        Public Function WithDefaultSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.Default)
        End Function

        Public Function WithCompactSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.Compact)
        End Function

        Public Function WithLargeSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.Large)
        End Function

        Public Function WithFillWidthSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.FillWidth)
        End Function

        Public Function WithHugContentSize() As DRAVOLIOWinControlBase
            Return SetSize(DRAVOLIOSize.HugContent)
        End Function

        ''' <summary>
        ''' NaN and infinity map to 0. Finite values round up and are clamped to at least 1: 24.2
        ''' gives 25, 0.3 gives 1, and -5 gives 1.
        ''' </summary>
        Private Shared Function ToWinFormsPixels(value As Single) As Integer
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0
            Return Math.Max(1, CInt(Math.Ceiling(value)))
        End Function

        ''' <summary>
        ''' Called once per surface paint with a non-null context. The canvas and info come from the
        ''' surface host, so info carries its pixel size.
        ''' </summary>
        Protected MustOverride Sub RenderControl(canvas As SKCanvas,
                                                 info As SKImageInfo,
                                                 ctx As DRAVOLIOThemeContext)

        Protected Overrides Sub OnCreateControl()
            MyBase.OnCreateControl()
            RefreshResolvedTheme(False)
        End Sub

        ''' <summary>
        ''' The handler is detached from the old ancestor before the parent changes and re-attached
        ''' after, so only one parent subscription exists. The new ancestor chain may resolve a
        ''' different theme, hence the invalidate.
        ''' </summary>
        Protected Overrides Sub OnParentChanged(e As EventArgs)
            DetachFromParentThemeSource()
            MyBase.OnParentChanged(e)
            AttachToNearestParentThemeSource()
            RefreshResolvedTheme(True)
        End Sub

        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            RefreshResolvedTheme(False)
        End Sub

        Protected Overrides Sub OnControlAdded(e As ControlEventArgs)
            MyBase.OnControlAdded(e)

            ' Every other child is brought to the front, and the surface host is pushed back
            ' again, so Skia drawing stays behind them.
            If e IsNot Nothing AndAlso e.Control IsNot Nothing AndAlso Not ReferenceEquals(e.Control, _surfaceHost) Then
                e.Control.BringToFront()
                _surfaceHost.SendToBack()
            End If
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            ' Queues a repaint for the new size even though the docked host resizes itself.
            RequestSurfaceInvalidate()
        End Sub

        ''' <summary>
        ''' Background painting is suppressed; everything visible comes from the Skia surface.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
        End Sub

        ''' <summary>
        ''' Invoked by SurfaceHost.OnPaintSurface. The theme is refreshed first, which picks up
        ''' global changes this control ignored as events, for example with AutoTheme off. Then the
        ''' snapshot is rebuilt for the DPI, and a failure or a Nothing context skips RenderControl
        ''' for this frame.
        ''' </summary>
        Private Sub HandleSurfacePaint(e As SKPaintSurfaceEventArgs)
            If _disposed OrElse e Is Nothing OrElse e.Surface Is Nothing Then Return

            RefreshResolvedTheme(False)
            EnsureThemeSnapshot()

            Dim ctx As DRAVOLIOThemeContext = Nothing
            Try
                ctx = _themeHost.Context
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex, Nothing, "HandleSurfacePaint", "D:\My Work Space\Visual Basic\Privarex\Privarex.UI\DRAVOLIOSystem\Core\Framework\Controls\WinForms\DRAVOLIOWinControlBase.vb", 247)
                Return
            End Try

            If ctx Is Nothing Then Return

            RenderControl(e.Surface.Canvas, e.Info, ctx)
        End Sub

        Protected Sub RequestSurfaceInvalidate()
            If _disposed Then Return

            ' Prefers the surface host once its handle exists and falls back to this control's own
            ' handle; with neither, nothing is queued.
            If _surfaceHost IsNot Nothing AndAlso Not _surfaceHost.IsDisposed AndAlso _surfaceHost.IsHandleCreated Then
                _surfaceHost.Invalidate()
            ElseIf IsHandleCreated Then
                Invalidate()
            End If
        End Sub

        Private Sub AttachToNearestParentThemeSource()
            ' Must stay paired with DetachFromParentThemeSource to avoid subscribing twice to an
            ' ancestor.
            _parentThemeSource = FindNearestParentThemeSource()
            If _parentThemeSource IsNot Nothing Then
                AddHandler _parentThemeSource.ResolvedThemeChanged, AddressOf OnParentResolvedThemeChanged
            End If
        End Sub

        Private Sub DetachFromParentThemeSource()
            If _parentThemeSource IsNot Nothing Then
                RemoveHandler _parentThemeSource.ResolvedThemeChanged, AddressOf OnParentResolvedThemeChanged
                _parentThemeSource = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Skips ordinary containers up to the first DRAVOLIO ancestor. Nothing means the global theme
        ''' applies.
        ''' </summary>
        Private Function FindNearestParentThemeSource() As DRAVOLIOWinControlBase
            ' Starts at Parent, so a control never treats itself as its own theme source.
            Dim current As Control = Parent
            While current IsNot Nothing
                Dim themed As DRAVOLIOWinControlBase = TryCast(current, DRAVOLIOWinControlBase)
                If themed IsNot Nothing Then Return themed
                current = current.Parent
            End While

            Return Nothing
        End Function

        Private Sub OnParentResolvedThemeChanged(sender As Object, e As EventArgs)
            ' A parent theme is irrelevant under an override or with AutoTheme off, so the event
            ' is ignored.
            If _themeOverride IsNot Nothing OrElse Not _autoTheme Then Return
            RefreshResolvedTheme(True)
        End Sub

        Private Sub OnThemeManagerCurrentChanged(newTheme As IMASAppTheme)
            ' Controls with a themed ancestor receive global changes through the ancestor's
            ' ResolvedThemeChanged instead, so handling it here too would refresh them twice.
            If _disposed OrElse _themeOverride IsNot Nothing OrElse Not _autoTheme OrElse _parentThemeSource IsNot Nothing Then Return
            RefreshResolvedTheme(True)
        End Sub

        Private Function ResolveTheme() As IMASAppTheme
            ' With AutoTheme off and no override, the parent step is skipped and the global theme
            ' is used.
            If _themeOverride IsNot Nothing Then Return _themeOverride
            If _autoTheme AndAlso _parentThemeSource IsNot Nothing AndAlso _parentThemeSource.ResolvedTheme IsNot Nothing Then
                Return _parentThemeSource.ResolvedTheme
            End If

            ThemeManager.EnsureInitializedCore()
            Return ThemeManager.CurrentCore
        End Function

        Private Sub RefreshResolvedTheme(requestInvalidate As Boolean)
            Dim nextTheme As IMASAppTheme = ResolveTheme()
            ' A Nothing result keeps the previous theme rather than clearing it.
            If nextTheme Is Nothing Then Return

            ' The event and host invalidation fire only on an actual reference change, which
            ' limits cascades to descendants. The surface invalidate below still runs whenever
            ' requested.
            Dim changed As Boolean = Not ReferenceEquals(_resolvedTheme, nextTheme)
            _resolvedTheme = nextTheme

            If changed Then
                _themeHost.Invalidate()
                RaiseEvent ResolvedThemeChanged(Me, EventArgs.Empty)
            End If

            If requestInvalidate Then
                RequestSurfaceInvalidate()
            End If
        End Sub

        Private Sub EnsureThemeSnapshot()
            Dim dpiScale As Single = GetDpiScale()
            ' For example, DeviceDpi 144 gives 1.5. A change beyond the 0.001 tolerance marks the
            ' host stale, so EnsureWithResolvedTheme rebuilds.
            If Math.Abs(_lastDpiScale - dpiScale) > 0.001F Then
                _lastDpiScale = dpiScale
                _themeHost.Invalidate()
            End If

            ' This can stay Nothing if no theme resolves; the snapshot is then left untouched.
            If _resolvedTheme Is Nothing Then
                RefreshResolvedTheme(False)
                If _resolvedTheme Is Nothing Then Return
            End If

            _themeHost.EnsureWithResolvedTheme(dpiScale, _resolvedTheme)
        End Sub

        Private Function GetDpiScale() As Single
            If DeviceDpi > 0 Then
                ' 96 DPI is scale 1.0, so 120 gives 1.25; a non-positive DeviceDpi falls back to
                ' 1.0.
                Return DeviceDpi / 96.0F
            End If

            Return 1.0F
        End Function

        ''' <summary>
        ''' Friend so that descendant controls in this assembly can subscribe through
        ''' AttachToNearestParentThemeSource.
        ''' </summary>
        Friend Event ResolvedThemeChanged As EventHandler

        Private Sub DRAVOLIOWinControlBase_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        End Sub

        ''' <summary>
        ''' Nested so that it can call the owner's private HandleSurfacePaint.
        ''' </summary>
        Private NotInheritable Class SurfaceHost
            Inherits SKControl

            Private ReadOnly _owner As DRAVOLIOWinControlBase

            Friend Sub New(owner As DRAVOLIOWinControlBase)
                ' Every paint is forwarded to the owner, so one is required.
                If owner Is Nothing Then
                    Throw New ArgumentNullException(NameOf(owner))
                End If

                _owner = owner
                SetStyle(ControlStyles.UserPaint Or
                         ControlStyles.ResizeRedraw Or
                         ControlStyles.SupportsTransparentBackColor Or
                         ControlStyles.AllPaintingInWmPaint Or
                         ControlStyles.OptimizedDoubleBuffer, True)

                BackColor = Color.Transparent
                TabStop = False
            End Sub

            Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
            End Sub

            Protected Overrides Sub OnPaintSurface(e As SKPaintSurfaceEventArgs)
                ' Base handling runs first, then the owner draws with the theme context.
                MyBase.OnPaintSurface(e)
                _owner.HandleSurfacePaint(e)
            End Sub
        End Class

    End Class

End Namespace
