' A card control that paints its surface with Skia through a private painter and takes part in
' layout through three size contracts. Layout callers reach GetPreferredLayoutSize or
' GetMinLayoutSize, which turn a layout measure context into a size context and go through
' MeasureIntrinsicSize to the privately implemented MeasureSurfaceLayout, where a shared card
' resolver does the sizing. The VisualStyle and SurfaceMaterial setters store a value and request
' a surface invalidate, and RenderControl later hands both values to the painter. Fluent With
' methods change state and return the same instance for chaining.
Imports Privarex.UI.Composition
Imports Privarex.UI.Components
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Controls
<System.ComponentModel.DefaultEvent("Click")>
<System.ComponentModel.DefaultProperty("VisualStyle")>
<System.ComponentModel.ToolboxItem(True)>
Public NotInheritable Class DRAVOLIOCard
    Inherits DRAVOLIOWinControlBase
    Implements IMASIntrinsicSizeContract, IMASSurfaceLayoutContract, IMASLayoutParticipant

    ''' <summary>
    ''' Created in the constructor and owned by this card; Dispose releases it when disposing is
    ''' True.
    ''' </summary>
    Private ReadOnly _painter As CardPainter
    Private _visualStyle As DRAVOLIOCardVisualStyle =
        DRAVOLIOCardVisualStyle.Default
    ''' <summary>
    ''' Holds the normalizer's output once the setter has run; the initial "auto" matches the
    ''' DefaultValue attribute on SurfaceMaterial, so the designer treats it as unchanged.
    ''' </summary>
    Private _surfaceMaterialKey As String = "auto"
    ''' <summary>
    ''' Keeps the painter from being disposed a second time when Dispose is called repeatedly.
    ''' </summary>
    Private _disposed As Boolean
    ''' <summary>
    ''' Resolved once for the type, when the class is first used; if resolution throws, that first
    ''' use fails with a TypeInitializationException.
    ''' </summary>
    Private Shared ReadOnly _contract As Privarex.UI.Architecture.DRAVOLIOResolvedComponentContract =
        Privarex.UI.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCard))

    ''' <summary>
    ''' Sets spacing defaults of 8 margin outside and 16 padding inside, and a transparent back
    ''' color so only the painted card shows.
    ''' </summary>
    Public Sub New()
        _painter = New CardPainter()
        Margin = New Padding(8)
        Padding = New Padding(16)
        BackColor = Color.Transparent
    End Sub

    Public Shared Function Create() As DRAVOLIOCard
        Return New DRAVOLIOCard()
    End Function

    Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize _
        Implements IMASLayoutParticipant.GetPreferredLayoutSize
        ' Runs a full measurement with the inherited SizeIntent on each call and keeps only
        ' DesiredSize; GetMinLayoutSize does the same but keeps MinSize.
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
    End Function

    Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize _
        Implements IMASLayoutParticipant.GetMinLayoutSize
        Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
    End Function

    Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
        Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
        ' MeasureSurfaceLayout is Private, so it is only reachable through this interface cast.
        ' The one-argument overload passes an empty size, which fails the validity check, so the
        ' available size comes from the context alone.
        Return CType(Me, IMASSurfaceLayoutContract).MeasureSurfaceLayout(
            context,
            ResolveAvailableSurfaceSize(context),
            intent)
    End Function

    Private Function MeasureSurfaceLayout(context As DRAVOLIOSizeContext,
                                          availableSize As SkiaSharp.SKSize,
                                          intent As DRAVOLIOSize) As DRAVOLIOSizeResult _
        Implements IMASSurfaceLayoutContract.MeasureSurfaceLayout
        ' A null context is replaced here, so the resolver always receives one.
        Dim resolvedContext = EnsureSurfaceSizeContext(context, availableSize)
        Return DRAVOLIOSurfaceLayoutSizeResolver.Resolve(
            DRAVOLIOSurfaceLayoutKind.Card,
            resolvedContext,
            availableSize,
            intent,
            Nothing)
    End Function

    Private Shared Function EnsureSurfaceSizeContext(context As DRAVOLIOSizeContext,
                                                     availableSize As SkiaSharp.SKSize) As DRAVOLIOSizeContext
        If context IsNot Nothing Then
            Return context
        End If

        ' With no context to fall back on, invalid axes of availableSize become infinity; Default
        ' density and scale 1.0 match the null case of CreateSizeContext.
        Return New DRAVOLIOSizeContext(
            ResolveAvailableSurfaceSize(Nothing, availableSize),
            DRAVOLIOControlDensity.Default,
            1.0F,
            Nothing)
    End Function

    Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
        If context Is Nothing Then
            ' No layout context means unbounded space: infinite width and height, default density
            ' and scale 1.0.
            Return New DRAVOLIOSizeContext(New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                                      DRAVOLIOControlDensity.Default,
                                      1.0F,
                                      Nothing)
        End If

        Return context.ToSizeContext(context.AvailableSize)
    End Function

    Private Shared Function ResolveAvailableSurfaceSize(context As DRAVOLIOSizeContext) As SkiaSharp.SKSize
        Return ResolveAvailableSurfaceSize(context, SkiaSharp.SKSize.Empty)
    End Function

    ''' <summary>
    ''' Per axis, a NaN, zero, negative or negative-infinite value is replaced by the context's
    ''' value, and if that is still invalid, by positive infinity; positive infinity counts as
    ''' valid. Example: availableSize (0, 300) with context size (500, 400) gives (500, 300); with
    ''' no context it gives (infinity, 300).
    ''' </summary>
    Private Shared Function ResolveAvailableSurfaceSize(context As DRAVOLIOSizeContext,
                                                        availableSize As SkiaSharp.SKSize) As SkiaSharp.SKSize
        Dim width = availableSize.Width
        Dim height = availableSize.Height
        If Single.IsNaN(width) OrElse width <= 0F OrElse Single.IsNegativeInfinity(width) Then
            If context IsNot Nothing Then width = context.AvailableSize.Width
        End If
        If Single.IsNaN(height) OrElse height <= 0F OrElse Single.IsNegativeInfinity(height) Then
            If context IsNot Nothing Then height = context.AvailableSize.Height
        End If
        If Single.IsNaN(width) OrElse width <= 0F OrElse Single.IsNegativeInfinity(width) Then width = Single.PositiveInfinity
        If Single.IsNaN(height) OrElse height <= 0F OrElse Single.IsNegativeInfinity(height) Then height = Single.PositiveInfinity
        Return New SkiaSharp.SKSize(width, height)
    End Function

    Friend Overloads Sub SetBounds(bounds As SkiaSharp.SKRect)
        SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Sub

    Friend Overloads Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
        ' Negative widths and heights clamp to 0. CInt rounds to nearest with ties to even, so
        ' 10.5 becomes 10 and 11.5 becomes 12, and values outside Integer range throw
        ' OverflowException.
        MyBase.SetBounds(CInt(x), CInt(y), CInt(Math.Max(0.0F, width)), CInt(Math.Max(0.0F, height)))
    End Sub

    Friend Function WithBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOCard
        Return WithBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
    End Function

    Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOCard
        SetBounds(x, y, width, height)
        Return Me
    End Function

    Public Function WithVisualStyle(value As DRAVOLIOCardVisualStyle) As DRAVOLIOCard
        VisualStyle = value
        Return Me
    End Function

    Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOCard
        SurfaceMaterial = materialKey
        Return Me
    End Function

    <System.ComponentModel.Category("Privarex UI")>
    <System.ComponentModel.Description("Card visual style.")>
    <System.ComponentModel.DefaultValue(GetType(DRAVOLIOCardVisualStyle), "Default")>
    Public Property VisualStyle As DRAVOLIOCardVisualStyle
        Get
            Return _visualStyle
        End Get
        Set(value As DRAVOLIOCardVisualStyle)
            ' Skips the invalidate when the style is unchanged.
            If _visualStyle = value Then Return
            _visualStyle = value
            RequestSurfaceInvalidate()
        End Set
    End Property

    <System.ComponentModel.Category("Privarex UI")>
    <System.ComponentModel.Description("Optional Surface Treatment material key. Auto preserves the current card visual.")>
    <System.ComponentModel.DefaultValue(GetType(String), "auto")>
    Public Property SurfaceMaterial As String
        Get
            Return _surfaceMaterialKey
        End Get
        Set(value As String)
            Dim normalized = Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
            ' The comparison ignores case, so a key that differs from the stored one only in case
            ' is neither stored nor repainted.
            If String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then Return
            _surfaceMaterialKey = normalized
            RequestSurfaceInvalidate()
        End Set
    End Property

    Protected Overrides Sub RenderControl(canvas As SkiaSharp.SKCanvas, info As SkiaSharp.SKImageInfo, ctx As DRAVOLIOThemeContext)
        If canvas Is Nothing Then Return

        ' A surface of 1 pixel or less on either axis is neither cleared nor drawn.
        If info.Width <= 1 OrElse info.Height <= 1 Then Return
        If ctx Is Nothing Then Return
        ' Clears to transparent first, so the painter draws onto an empty surface.
        canvas.Clear(SkiaSharp.SKColors.Transparent)

        ' The card fills the whole surface in pixel units; ctx.Dpi goes to the painter separately
        ' from this rect.
        Dim cardRect = New SkiaSharp.SKRect(0, 0, info.Width, info.Height)
        _painter.Draw(canvas, ctx, cardRect, ctx.Dpi, _visualStyle, _surfaceMaterialKey)
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' On a repeat call only the base Dispose runs, so the painter is released once.
        If _disposed Then
            MyBase.Dispose(disposing)
            Return
        End If

        If disposing Then
            Try
                _painter.Dispose()
            Catch ex As Exception
                ' A failure in painter cleanup goes to the silencer, so _disposed is still set and
                ' the base Dispose still runs.
                Privarex.UI.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing)
            End Try
        End If
        _disposed = True
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' SetSize is inherited; like the other With methods, this returns the card for chaining.
    ''' </summary>
    Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOCard
        SetSize(sizeIntent)
        Return Me
    End Function

End Class
End Namespace
