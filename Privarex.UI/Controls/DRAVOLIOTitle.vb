' A title control that holds normalized text and a divider flag, reports its size to layout, and
' paints through a TitleSeparator renderer that it owns and disposes. The property setters
' normalize and compare the new value first, so an assignment that changes nothing causes no
' InvalidateVisual. Layout calls GetPreferredLayoutSize or GetMinLayoutSize; both convert the
' context and run MeasureIntrinsicSize, which measures the text in Title style and maps that size
' through divider-dependent metrics. Render resolves theme colors on every paint, and HitTest
' returns False for every point. The With* methods return the same instance so calls can be
' chained.
Imports Privarex.UI.Values
Imports Privarex.UI.Layout
Imports Privarex.UI.Diagnostics
Imports Privarex.UI.Theming
Imports Privarex.UI.Rendering
Imports SkiaSharp

Namespace Controls

Public NotInheritable Class DRAVOLIOTitle
    Inherits DRAVOLIOControlBase
    Implements Privarex.UI.Composition.IMASLayoutParticipant, Privarex.UI.Layout.IMASIntrinsicSizeContract

    ''' <summary>
    ''' Created together with the control and released in Dispose; Render checks _disposed before it
    ''' uses this renderer.
    ''' </summary>
    Private ReadOnly _renderer As New TitleSeparator()

    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Private _text As String = String.Empty
    Private _drawDivider As Boolean = True
    ''' <summary>
    ''' Makes Render stop early after disposal and makes the cleanup in Dispose run only once.
    ''' </summary>
    Private _disposed As Boolean

    Public Sub New()
        Name = "DRAVOLIOTitle"
    End Sub

    ''' <summary>
    ''' Calls Me.New() first so Name is set, then normalizes the text the same way the Text setter
    ''' does.
    ''' </summary>
    Public Sub New(ByVal text As String)
        Me.New()
        _text = DRAVOLIOTitleTypographyPolicy.NormalizeTitleText(text)
    End Sub

    Public Shared Function Create(ByVal text As String) As DRAVOLIOTitle
        Return New DRAVOLIOTitle(text)
    End Function

    Public Property Text As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            ' Compares the normalized value with an ordinal comparison, so assigning a value that
            ' normalizes to the current text neither stores nor repaints anything.
            Dim normalizedText = DRAVOLIOTitleTypographyPolicy.NormalizeTitleText(value)
            If String.Equals(_text, normalizedText, StringComparison.Ordinal) Then Return
            _text = normalizedText
            InvalidateVisual()
        End Set
    End Property

    Public Property DrawDivider As Boolean
        Get
            Return _drawDivider
        End Get
        Set(ByVal value As Boolean)
            ' Only an actual change of the flag triggers a repaint.
            If _drawDivider = value Then Return
            _drawDivider = value
            InvalidateVisual()
        End Set
    End Property

    Friend Function SetBounds(ByVal bounds As SKRect) As DRAVOLIOTitle
        SetLocalLayoutBoundsInternal(bounds)
        Return Me
    End Function

    ''' <summary>
    ''' Converts width and height to right and bottom edges. For example, x 10, y 20, width 100,
    ''' height 30 give the rectangle (10,20,110,50).
    ''' </summary>
    Friend Function SetBounds(ByVal x As Single,
                              ByVal y As Single,
                              ByVal width As Single,
                              ByVal height As Single) As DRAVOLIOTitle
        SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        Return Me
    End Function

    ''' <summary>
    ''' Both WithBounds overloads just forward to SetBounds and return the same instance.
    ''' </summary>
    Friend Function WithBounds(ByVal bounds As SKRect) As DRAVOLIOTitle
        Return SetBounds(bounds)
    End Function

    Friend Function WithBounds(ByVal x As Single,
                               ByVal y As Single,
                               ByVal width As Single,
                               ByVal height As Single) As DRAVOLIOTitle
        Return SetBounds(x, y, width, height)
    End Function

    Public Function WithText(ByVal text As String) As DRAVOLIOTitle
        Me.Text = text
        Return Me
    End Function

    Public Function WithDivider(ByVal value As Boolean) As DRAVOLIOTitle
        DrawDivider = value
        Return Me
    End Function

    ''' <summary>
    ''' Runs a full measurement and keeps only DesiredSize; GetMinLayoutSize repeats the same
    ''' measurement and keeps MinSize.
    ''' </summary>
    Friend Function GetPreferredLayoutSize(ByVal context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As SKSize _
        Implements Privarex.UI.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(ByVal context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As SKSize _
        Implements Privarex.UI.Composition.IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(ByVal context As Privarex.UI.Layout.DRAVOLIOSizeContext,
                                         ByVal intent As Privarex.UI.Layout.DRAVOLIOSize) As Privarex.UI.Layout.DRAVOLIOSizeResult _
        Implements Privarex.UI.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
        Dim measureContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
        ' Infinite available width means the text measurement is not limited by the control's
        ' current width.
        Dim textMeasure As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
            measureContext.IntegrationContext,
            _text,
            DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
            Single.PositiveInfinity,
            False)
        ' The divider flag changes the desired size, the minimum size and the content inset passed
        ' below.
        Dim desiredSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTitleDesiredSize(
            textMeasure.Size,
            _drawDivider)
        Dim minimumSize As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveTitleMinimumSize(
            textMeasure.Size,
            _drawDivider)
        ' The maximum size passed in is infinite in both directions, so no upper limit is set
        ' here.
        Return DRAVOLIOSizeResolver.FromMeasured(desiredSize,
                                            minimumSize,
                                            New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                            intent,
                                            measureContext,
                                            True,
                                            False,
                                            DRAVOLIOIntrinsicControlSizeMetrics.CreateTitleContentInset(_drawDivider),
                                            DRAVOLIOLayoutInset.Empty,
                                            DRAVOLIOLayoutInset.Empty,
                                            False)
    End Function

    ''' <summary>
    ''' A null layout context still produces a size context through EnsureContext(Nothing);
    ''' otherwise the context converts itself.
    ''' </summary>
    Private Shared Function CreateSizeContext(ByVal context As Privarex.UI.Composition.DRAVOLIOLayoutMeasureContext) As Privarex.UI.Layout.DRAVOLIOSizeContext
        If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
        Return context.ToSizeContext()
    End Function

    Protected Overrides Sub Render(ByVal canvas As SKCanvas,
                                   ByVal ctx As DRAVOLIOThemeContext,
                                   ByVal pixelBounds As SKRect)
        ' Nothing is drawn after disposal, without a canvas or theme context, or when the pixel
        ' bounds are 1 pixel or less in either direction.
        If _disposed Then Return
        If canvas Is Nothing OrElse ctx Is Nothing Then Return
        If pixelBounds.IsEmpty OrElse pixelBounds.Width <= 1 OrElse pixelBounds.Height <= 1 Then Return

        ' Both colors start as Transparent; if ResolveTitleColors leaves them unchanged, the title
        ' and divider are drawn transparent.
        Dim titleColor As SKColor = SKColors.Transparent
        Dim dividerColor As SKColor = SKColors.Transparent
        DRAVOLIOTitleTypographyPolicy.ResolveTitleColors(ctx, titleColor, dividerColor)
        ' The divider flag and the context's Dpi are passed straight to the renderer.
        _renderer.DrawTitleWithSeparator(canvas, ctx, pixelBounds, ctx.Dpi, _text, titleColor, dividerColor, _drawDivider)
    End Sub

    ''' <summary>
    ''' Returns False for every point, whatever the bounds.
    ''' </summary>
    Protected Overrides Function HitTest(ByVal ctx As DRAVOLIOThemeContext,
                                         ByVal ptPx As SKPoint) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' _disposed is set before cleanup, so a second call skips it. A renderer failure is handed to
    ''' the exception silencer, so MyBase.Dispose still runs, and it runs on every call.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            _disposed = True
            If disposing Then
                Try
                    _renderer.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
                End Try
            End If
        End If

        MyBase.Dispose(disposing)
    End Sub


    ''' <summary>
    ''' Passes the size intent to SetSize and returns the same instance for chaining.
    ''' </summary>
    Public Function WithSize(ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTitle
        SetSize(sizeIntent)
        Return Me
    End Function

End Class
End Namespace
