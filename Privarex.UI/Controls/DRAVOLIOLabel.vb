' Draws a non-interactive text label with SkiaSharp and reports its size to the layout system.
' Property setters normalize values through DRAVOLIOLabelTypographyPolicy, then either only
' request a repaint or also drop the cached text layout, depending on whether the change can alter
' line breaking. Render insets the bounds by padding scaled by DPI, clips to the result, and picks
' the single-line or multi-line path. Each path builds a paint from the theme typography and
' reuses or rebuilds its own layout cache, keyed on text, width, theme, DPI and font settings.
' When a theme context is present, measurement uses the same paint and line builder as drawing, so
' measured and drawn sizes agree.
Imports System.ComponentModel
Imports Privarex.UI.Architecture
Imports Privarex.UI.Composition
Imports Privarex.UI.Layout
Imports Privarex.UI.General
Imports Privarex.UI.RuntimeEnvironment
Imports Privarex.UI.TextRendering
Imports Privarex.UI.Theming
Imports Privarex.UI.Values
Imports Privarex.UI.Values.DRAVOLIOTypography
Imports SkiaSharp

Namespace Controls

    ''' <summary>
    ''' Text-capable label primitive.
    '''
    ''' DRAVOLIOLabel owns text state and text layout invalidation while delegating
    ''' typography color to the existing theme typography surface. The component
    ''' intentionally does not own input, focus, pointer capture, or cursor policy.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOLabel
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant, IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once, in the shared initializer, when the class is first used. If the resolve
        ''' call throws, the first use of the class fails with a TypeInitializationException.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOLabel))
        ''' <summary>
        ''' Guards _typefaceCache. The cache is shared by every label instance and may be reached
        ''' from more than one thread.
        ''' </summary>
        Private Shared ReadOnly _typefaceLock As New Object()
        ''' <summary>
        ''' Maps a normalized font weight to its typeface for the life of the process. Entries are
        ''' never removed, so each weight's family lookup runs at most once.
        ''' </summary>
        Private Shared ReadOnly _typefaceCache As Dictionary(Of Integer, SKTypeface) = New Dictionary(Of Integer, SKTypeface)()

        ''' <summary>
        ''' Always holds normalized text, because the constructor and the Text setter both go
        ''' through NormalizeLabelText.
        ''' </summary>
        Private _text As String = String.Empty

        ''' <summary>
        ''' LabelVariant only sets _textStyle. After that, TextStyle can change on its own and the
        ''' variant keeps its old value.
        ''' </summary>
        Private _labelVariant As DRAVOLIOLabelVariant = DRAVOLIOLabelVariant.Body
        Private _textStyle As DRAVOLIOTextStyle = DRAVOLIOTextStyle.Body

        ''' <summary>
        ''' Role, alignment and color are read at draw time and are not part of either layout cache
        ''' key. Changing them only repaints.
        ''' </summary>
        Private _textRole As DRAVOLIOLabelTextRole = DRAVOLIOLabelTextRole.Primary
        Private _horizontalAlignment As DRAVOLIOHorizontalAlignment = DRAVOLIOHorizontalAlignment.Left
        Private _verticalAlignment As DRAVOLIOVerticalAlignment = DRAVOLIOVerticalAlignment.Center

        ''' <summary>
        ''' Padding is in DIPs. Measure and Render multiply it by the context DPI to get pixels, and
        ''' every setter clamps it through SafeNonNegative.
        ''' </summary>
        Private _paddingLeft As Single = 0.0F
        Private _paddingTop As Single = 0.0F
        Private _paddingRight As Single = 0.0F
        Private _paddingBottom As Single = 0.0F

        Private _multiLine As Boolean = False
        Private _wordWrap As Boolean = True
        ''' <summary>
        ''' Passed unchanged to BuildWrappedLines and stored in the multi-line cache key, so
        ''' changing it forces a rewrap.
        ''' </summary>
        Private _maxLines As Integer = 0
        ''' <summary>
        ''' Scales paint.TextSize to get a candidate line pitch in ResolveLineHeight; the font's
        ''' natural height wins if it is larger.
        ''' </summary>
        Private _lineHeightMultiplier As Single = 1.25F

        ''' <summary>
        ''' Separates "no override" from an explicit color, since Transparent is a valid explicit
        ''' value. While the flag is False, the theme role decides the color.
        ''' </summary>
        Private _hasTextColor As Boolean = False
        Private _textColor As SKColor = SKColors.Transparent

        ''' <summary>
        ''' Zero means keep the size chosen by the theme typography; a positive value replaces it
        ''' with FontSize × DPI pixels in CreateResolvedPaint.
        ''' </summary>
        Private _fontSizeDip As Single = 0.0F
        ''' <summary>
        ''' Zero means keep the theme typeface; a positive value picks a cached typeface of that
        ''' weight in CreateResolvedPaint.
        ''' </summary>
        Private _fontWeight As Integer = 0

        ''' <summary>
        ''' Single-line cache: the inputs FitEllipsis last saw, plus its result. Any mismatch in
        ''' these inputs on the next draw triggers a refit.
        ''' </summary>
        Private _singleLineLayoutValid As Boolean
        ''' <summary>
        ''' Starts as Nothing so it can never match real rendered text before the first fit.
        ''' </summary>
        Private _singleLineLayoutText As String = Nothing
        Private _singleLineLayoutWidthPx As Single
        Private _singleLineLayoutThemeStamp As Integer
        Private _singleLineLayoutDpi As Single
        Private _singleLineLayoutTextStyle As DRAVOLIOTextStyle
        Private _singleLineLayoutFontSizeDip As Single
        Private _singleLineLayoutFontWeight As Integer
        Private _singleLineLayoutFittedText As String = String.Empty
        Private _singleLineLayoutTextWidthPx As Single
        ''' <summary>
        ''' Captures theme context and text direction. An RTL string and an LTR string with
        ''' otherwise equal inputs therefore get separate cache entries.
        ''' </summary>
        Private _singleLineLayoutEnvironmentStamp As DRAVOLIORuntimeEnvironmentStamp

        ''' <summary>
        ''' Multi-line cache: extends the single-line key with wrap, max-lines and line-height
        ''' settings, and stores the wrapped lines, their pixel widths and the font metrics used to
        ''' place them.
        ''' </summary>
        Private _multiLineLayoutValid As Boolean
        Private _multiLineLayoutText As String = Nothing
        Private _multiLineLayoutWidthPx As Single
        Private _multiLineLayoutThemeStamp As Integer
        Private _multiLineLayoutDpi As Single
        Private _multiLineLayoutTextStyle As DRAVOLIOTextStyle
        Private _multiLineLayoutFontSizeDip As Single
        Private _multiLineLayoutFontWeight As Integer
        Private _multiLineLayoutWordWrap As Boolean
        Private _multiLineLayoutMaxLines As Integer
        Private _multiLineLayoutLineHeightMultiplier As Single
        ''' <summary>
        ''' This array is handed straight to callers through ByRef. It is replaced, never changed in
        ''' place, so callers must only read it.
        ''' </summary>
        Private _multiLineLayoutLines As String()
        Private _multiLineLayoutWidthsPx As Single()
        Private _multiLineLayoutLineHeightPx As Single
        Private _multiLineLayoutTotalHeightPx As Single
        Private _multiLineLayoutAscentPx As Single
        Private _multiLineLayoutDescentPx As Single
        Private _multiLineLayoutEnvironmentStamp As DRAVOLIORuntimeEnvironmentStamp

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(text As String)
            MyBase.New()
            ' Normalizes without raising TextChanged; a label built with text starts in that state
            ' rather than changing to it.
            _text = DRAVOLIOLabelTypographyPolicy.NormalizeLabelText(text)
        End Sub

        ''' <summary>
        ''' Optional so that Create() gives an empty label; Nothing goes through the same
        ''' normalization as any other text.
        ''' </summary>
        Public Shared Function Create(Optional ByVal text As String = Nothing) As DRAVOLIOLabel
            Return New DRAVOLIOLabel(text)
        End Function

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Normalizing before the ordinal compare means that input which normalizes to the
                ' current text raises no event and keeps the cache.
                Dim nextText As String = DRAVOLIOLabelTypographyPolicy.NormalizeLabelText(value)
                If Not String.Equals(_text, nextText, StringComparison.Ordinal) Then
                    _text = nextText
                    ' The event fires before the cache is cleared and the repaint is requested.
                    RaiseTextChanged()
                    InvalidateTypographyLayoutCache()
                End If
            End Set
        End Property

        Public Property LabelVariant As DRAVOLIOLabelVariant
            Get
                Return _labelVariant
            End Get
            Set(value As DRAVOLIOLabelVariant)
                ' The variant decides the text style. Set LabelVariant first and TextStyle after
                ' it if both are needed, or the variant will overwrite the custom style.
                Dim nextVariant As DRAVOLIOLabelVariant = DRAVOLIOLabelTypographyPolicy.NormalizeVariant(value)
                If _labelVariant <> nextVariant Then
                    _labelVariant = nextVariant
                    ' Setting the variant also replaces any TextStyle set before it.
                    _textStyle = DRAVOLIOLabelTypographyPolicy.ResolveTextStyleFromVariant(nextVariant)
                    InvalidateTypographyLayoutCache()
                End If
            End Set
        End Property

        Public Property TextStyle As DRAVOLIOTextStyle
            Get
                Return _textStyle
            End Get
            Set(value As DRAVOLIOTextStyle)
                If _textStyle <> value Then
                    _textStyle = value
                    InvalidateTypographyLayoutCache()
                End If
            End Set
        End Property

        Public Property TextRole As DRAVOLIOLabelTextRole
            Get
                Return _textRole
            End Get
            Set(value As DRAVOLIOLabelTextRole)
                Dim nextRole As DRAVOLIOLabelTextRole = DRAVOLIOLabelTypographyPolicy.NormalizeTextRole(value)
                If _textRole <> nextRole Then
                    _textRole = nextRole
                    ' Role only feeds ResolveTextColor at draw time, so the layout cache stays
                    ' valid.
                    InvalidateVisual()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Kept as a Friend alias: the getter reads the field directly and the setter goes through
        ''' HorizontalAlignment, so it gets the same normalization and repaint.
        ''' </summary>
        <Obsolete("Use HorizontalAlignment instead. TextAlign is a compatibility alias and no longer exposes TypographyTextPrimitives.", False)>
        Friend Property TextAlign As DRAVOLIOHorizontalAlignment
            Get
                Return _horizontalAlignment
            End Get
            Set(value As DRAVOLIOHorizontalAlignment)
                HorizontalAlignment = value
            End Set
        End Property

        Public Property HorizontalAlignment As DRAVOLIOHorizontalAlignment
            Get
                Return _horizontalAlignment
            End Get
            Set(value As DRAVOLIOHorizontalAlignment)
                Dim nextAlignment As DRAVOLIOHorizontalAlignment = DRAVOLIOLabelTypographyPolicy.NormalizeHorizontalAlignment(value)
                If _horizontalAlignment <> nextAlignment Then
                    _horizontalAlignment = nextAlignment
                    ' Alignment is applied per draw in ResolveAlignedX or the vertical placement
                    ' code, so cached line breaks and widths are still valid.
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property VerticalAlignment As DRAVOLIOVerticalAlignment
            Get
                Return _verticalAlignment
            End Get
            Set(value As DRAVOLIOVerticalAlignment)
                Dim nextAlignment As DRAVOLIOVerticalAlignment = DRAVOLIOLabelTypographyPolicy.NormalizeVerticalAlignment(value)
                If _verticalAlignment <> nextAlignment Then
                    _verticalAlignment = nextAlignment
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property MultiLine As Boolean
            Get
                Return _multiLine
            End Get
            Set(value As Boolean)
                If _multiLine <> value Then
                    ' Both caches are cleared although only one path draws at a time; the path
                    ' switched to must not reuse a layout from before other changes.
                    _multiLine = value

                    InvalidateTypographyLayoutCache()
                End If
            End Set
        End Property

        Public Property WordWrap As Boolean
            Get
                Return _wordWrap
            End Get
            Set(value As Boolean)
                If _wordWrap <> value Then
                    _wordWrap = value
                    ' Wrapping changes how BuildWrappedLines breaks text, so cached lines would be
                    ' stale.
                    InvalidateTypographyLayoutCache()
                End If
            End Set
        End Property

        Public Property MaxLines As Integer
            Get
                Return _maxLines
            End Get
            Set(value As Integer)
                Dim nextValue As Integer = DRAVOLIOLabelTypographyPolicy.NormalizeMaxLines(value)
                If _maxLines <> nextValue Then
                    _maxLines = nextValue
                    InvalidateTypographyLayoutCache()
                End If
            End Set
        End Property

        Public Property LineHeightMultiplier As Single
            Get
                Return _lineHeightMultiplier
            End Get
            Set(value As Single)
                Dim nextValue As Single = DRAVOLIOLabelTypographyPolicy.NormalizeLineHeightMultiplier(value)
                ' Compared with a 0.001 tolerance so tiny float differences do not clear the
                ' cache; for example, 1.25 and 1.2505 count as equal.
                If Not NearlyEqual(_lineHeightMultiplier, nextValue) Then
                    _lineHeightMultiplier = nextValue
                    InvalidateTypographyLayoutCache()
                End If
            End Set
        End Property

        Public Property FontSize As Single
            Get
                Return _fontSizeDip
            End Get
            Set(value As Single)
                Dim nextValue As Single = DRAVOLIOLabelTypographyPolicy.NormalizeFontSize(value)
                ' The stored value is in DIPs; CreateResolvedPaint multiplies it by DPI. For
                ' example, 13 at DPI 1.5 gives 19.5 px before snapping.
                If Not NearlyEqual(_fontSizeDip, nextValue) Then
                    _fontSizeDip = nextValue
                    InvalidateTypographyLayoutCache()
                End If
            End Set
        End Property

        Public Property FontWeight As Integer
            Get
                Return _fontWeight
            End Get
            Set(value As Integer)
                Dim nextWeight As Integer = DRAVOLIOLabelTypographyPolicy.NormalizeFontWeight(value)
                If _fontWeight <> nextWeight Then
                    _fontWeight = nextWeight
                    InvalidateTypographyLayoutCache()
                End If
            End Set
        End Property

        Public Property TextColor As SKColor
            Get
                Return _textColor
            End Get
            Set(value As SKColor)
                ' The first assignment always sets the flag, even when the value equals the
                ' Transparent placeholder; after that, equal colors are ignored.
                If Not _hasTextColor OrElse Not _textColor.Equals(value) Then
                    _textColor = value
                    _hasTextColor = True
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public ReadOnly Property HasTextColor As Boolean
            Get
                Return _hasTextColor
            End Get
        End Property

        ''' <summary>
        ''' Returns to theme-driven color and resets the placeholder, so TextColor reads Transparent
        ''' again.
        ''' </summary>
        Public Sub ClearTextColor()
            If _hasTextColor Then
                _hasTextColor = False
                _textColor = SKColors.Transparent
                InvalidateVisual()
            End If
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property PaddingLeft As Single
            Get
                Return _paddingLeft
            End Get
            Set(value As Single)
                ' Each side setter passes the other three current values, so SetPaddingCore
                ' compares all four and invalidates at most once.
                SetPaddingCore(SafeNonNegative(value), _paddingTop, _paddingRight, _paddingBottom)
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property PaddingTop As Single
            Get
                Return _paddingTop
            End Get
            Set(value As Single)
                SetPaddingCore(_paddingLeft, SafeNonNegative(value), _paddingRight, _paddingBottom)
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property PaddingRight As Single
            Get
                Return _paddingRight
            End Get
            Set(value As Single)
                SetPaddingCore(_paddingLeft, _paddingTop, SafeNonNegative(value), _paddingBottom)
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property PaddingBottom As Single
            Get
                Return _paddingBottom
            End Get
            Set(value As Single)
                SetPaddingCore(_paddingLeft, _paddingTop, _paddingRight, SafeNonNegative(value))
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetPadding(all As Single)
            Dim value As Single = SafeNonNegative(all)
            ' Negative, NaN or infinite input becomes 0 on all four sides.
            SetPaddingCore(value, value, value, value)
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetPadding(horizontal As Single, vertical As Single)
            Dim h As Single = SafeNonNegative(horizontal)
            Dim v As Single = SafeNonNegative(vertical)
            ' Horizontal goes to left and right, vertical to top and bottom.
            SetPaddingCore(h, v, h, v)
        End Sub

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetPadding(left As Single, top As Single, right As Single, bottom As Single)
            SetPaddingCore(SafeNonNegative(left), SafeNonNegative(top), SafeNonNegative(right), SafeNonNegative(bottom))
        End Sub

        Friend Overloads Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        Friend Overloads Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            ' Negative sizes are clamped to zero, so the rect never has right < left; for example,
            ' SetBounds(10, 5, -3, 20) gives (10, 5, 10, 25).
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        End Sub

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOLabel
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOLabel
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Overloads Function WithText(value As String) As DRAVOLIOLabel
            Text = value
            Return Me
        End Function

        Public Overloads Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOLabel
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' A maximum width of 0 means unconstrained; see the overload below.
        ''' </summary>
        Friend Function MeasurePreferredSize(ctx As DRAVOLIOThemeContext) As SKSize
            Return MeasurePreferredSize(ctx, 0.0F)
        End Function

        ''' <summary>
        ''' Returns pixels, not DIPs; ResolveIntrinsicDesiredSize divides by DPI to convert back.
        ''' Padding is converted from DIPs here too.
        ''' </summary>
        Friend Function MeasurePreferredSize(ctx As DRAVOLIOThemeContext, maxWidthDip As Single) As SKSize
            ' Without a theme context or typography there is no font to measure with, so the size
            ' is empty rather than guessed.
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                Return SKSize.Empty
            End If

            ' The paint is disposed when the Using block ends; every return inside it still
            ' releases the paint.
            Using paint As SKPaint = CreateResolvedPaint(ctx)
                If paint Is Nothing Then
                    Return SKSize.Empty
                End If

                Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
                Dim horizontalPad As Single = (_paddingLeft + _paddingRight) * dpi
                Dim verticalPad As Single = (_paddingTop + _paddingBottom) * dpi
                ' Example: maxWidthDip 100 at DPI 1.5 gives 150 px; with 4 DIP padding on each
                ' side, horizontalPad is 12 and availablePx is 138.
                Dim maxWidthPx As Single = If(maxWidthDip > 0.0F, maxWidthDip * dpi, 0.0F)
                Dim availablePx As Single = Math.Max(0.0F, maxWidthPx - horizontalPad)
                Dim textWidth As Single
                Dim metrics As SKFontMetrics
                Dim oneLineHeight As Single
                ' Multi-line text wraps only when a usable width is known. Without one it falls
                ' through and is measured as a single line of its joined text.
                If _multiLine AndAlso availablePx > 1.0F Then
                    Dim lines As List(Of String) = BuildLines(_text, paint, availablePx)
                    If lines.Count = 0 Then
                        ' Nothing to draw; the size is the padding alone, so an empty label still
                        ' reserves its insets.
                        Return New SKSize(horizontalPad, verticalPad)
                    End If

                    Dim measuredWidth As Single = 0.0F
                    For Each line As String In lines
                        ' The widest wrapped line sets the width, because every line is aligned
                        ' within the same content box.
                        measuredWidth = Math.Max(measuredWidth, DRAVOLIOShapedText.MeasureWidth(line, paint))
                    Next

                    ' The height uses the same per-line pitch as DrawMultiLine. For example, 3
                    ' lines at 20 px plus 12 px padding gives 72.
                    Return New SKSize(measuredWidth + horizontalPad, ResolveTotalTextHeight(paint, lines.Count) + verticalPad)
                End If

                textWidth = DRAVOLIOShapedText.MeasureWidth(
                    DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, False),
                    paint)

                metrics = paint.FontMetrics
                ' Single-line height is ascent to descent, without the line-height multiplier.
                ' Skia's ascent is negative, so the difference is positive.
                oneLineHeight = Math.Max(0.0F, metrics.Descent - metrics.Ascent)

                Return New SKSize(textWidth + horizontalPad, oneLineHeight + verticalPad)
            End Using
        End Function

        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            ' Preferred and minimum sizes both come from the full intrinsic measurement, using
            ' this control's own size intent.
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            ' EnsureContext is also used for a Nothing context, so the code below always has a
            ' context to read AvailableSize from.
            Dim resolvedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim availableWidth As Single = resolvedContext.AvailableSize.Width
            Dim desired As SKSize = ResolveIntrinsicDesiredSize(resolvedContext, availableWidth)
            Dim minimum As SKSize = ResolveIntrinsicMinimumSize(resolvedContext)
            ' The padding is passed to the resolver in the first inset slot; the other two insets
            ' are empty and the maximum is unbounded.
            Dim margin As New DRAVOLIOLayoutInset(_paddingLeft, _paddingTop, _paddingRight, _paddingBottom)

            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                _multiLine OrElse _wordWrap,
                False,
                margin,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Function ResolveIntrinsicDesiredSize(context As DRAVOLIOSizeContext, availableWidthDip As Single) As SKSize
            Dim measureMaxWidthDip As Single = 0.0F
            ' Zero, negative or infinite widths all map to 0, which MeasurePreferredSize treats as
            ' unconstrained.
            If availableWidthDip > 0.0F AndAlso Not Single.IsInfinity(availableWidthDip) Then
                measureMaxWidthDip = availableWidthDip
            End If

            ' The preferred path measures with the real themed paint and converts pixels back to
            ' DIPs.
            If context IsNot Nothing AndAlso context.ThemeContext IsNot Nothing Then
                Return PixelSizeToLogicalSize(
                    MeasurePreferredSize(context.ThemeContext, measureMaxWidthDip),
                    context.ThemeContext)
            End If

            ' Fallback when no theme context is available: a text-measuring gateway measures
            ' against the plain text style, so FontSize, FontWeight and DPI are not applied here.
            Dim measureWidth As Single = DRAVOLIOIntrinsicControlSizeMetrics.ResolveLabelTextMeasureWidth(
                availableWidthDip,
                _paddingLeft,
                _paddingRight)
            Dim measured As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
                context?.IntegrationContext,
                DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, _multiLine),
                _textStyle,
                measureWidth,
                _multiLine AndAlso _wordWrap)
            Return DRAVOLIOIntrinsicControlSizeMetrics.ResolveLabelDesiredSize(
                measured.Size,
                _paddingLeft,
                _paddingTop,
                _paddingRight,
                _paddingBottom)
        End Function

        Private Function ResolveIntrinsicMinimumSize(context As DRAVOLIOSizeContext) As SKSize
            ' Unconstrained width, so this is the widest, no-wrap layout.
            Dim desired As SKSize = ResolveIntrinsicDesiredSize(context, 0.0F)
            If _multiLine AndAlso _wordWrap Then
                ' A wrapping label can shrink in width: the minimum takes the smaller of the two
                ' unconstrained widths and the height of a single measured line.
                Dim wordMin As DRAVOLIOTextMeasureResult = DRAVOLIOLayoutTextMeasureGateway.Measure(
                    context?.IntegrationContext,
                    DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, False),
                    _textStyle,
                    Single.PositiveInfinity,
                    False)
                Dim oneLineMinimum As SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveLabelDesiredSize(
                    wordMin.Size,
                    _paddingLeft,
                    _paddingTop,
                    _paddingRight,
                    _paddingBottom)
                ' Example: if desired is 200×60 and the one-line result is 180×20, the minimum is
                ' 180×20.
                Return New SKSize(Math.Max(0.0F, Math.Min(desired.Width, oneLineMinimum.Width)), Math.Max(0.0F, oneLineMinimum.Height))
            End If

            Return desired
        End Function

        ''' <summary>
        ''' A missing layout context still yields a usable size context through the same
        ''' EnsureContext default.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Private Shared Function PixelSizeToLogicalSize(sizePx As SKSize, ctx As DRAVOLIOThemeContext) As SKSize
            If ctx Is Nothing Then
                Return SKSize.Empty
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Second guard: even if SafeDpi gives a non-positive value, the divisor falls back to
            ' 1 so the result stays finite.
            If dpi <= 0.0F Then
                dpi = 1.0F
            End If

            Return New SKSize(
                Math.Max(0.0F, sizePx.Width / dpi),
                Math.Max(0.0F, sizePx.Height / dpi))
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then
                Return
            End If

            ' Empty text draws nothing; no paint is created and no cache is touched.
            If String.IsNullOrEmpty(_text) Then
                Return
            End If

            ' Bounds of a pixel or less cannot show glyphs, so drawing is skipped early.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then
                Return
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Padding is in DIPs and is scaled to pixels here, the same way MeasurePreferredSize
            ' does it.
            Dim contentRect As New SKRect(
                pixelBounds.Left + _paddingLeft * dpi,
                pixelBounds.Top + _paddingTop * dpi,
                pixelBounds.Right - _paddingRight * dpi,
                pixelBounds.Bottom - _paddingBottom * dpi)

            If contentRect.Width <= 1.0F OrElse contentRect.Height <= 1.0F Then
                Return
            End If

            ' Save and RestoreToCount in Finally undo the clip below even if drawing throws, so
            ' later siblings are not clipped.
            Dim saveCount As Integer = canvas.Save()
            Try
                ' Anti-aliased clip to the padded content box; ellipsized or overflowing lines
                ' cannot paint into the padding.
                canvas.ClipRect(contentRect, SKClipOperation.Intersect, True)
                If _multiLine Then
                    DrawMultiLine(canvas, ctx, contentRect)
                Else
                    DrawSingleLine(canvas, ctx, contentRect)
                End If
            Finally
                canvas.RestoreToCount(saveCount)
            End Try
        End Sub

        ''' <summary>
        ''' The label takes neither keyboard nor pointer focus, and pointer routing skips it
        ''' entirely.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return False
        End Function

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

        Private Sub DrawSingleLine(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect)
            Using paint As SKPaint = CreateResolvedPaint(ctx)
                If paint Is Nothing Then
                    Return
                End If

                Dim fittedText As String = String.Empty
                Dim textWidth As Single = 0.0F
                ' The width passed in is the padded content width, so the fit and the cache key
                ' both use the space left after padding.
                ResolveSingleLineLayout(ctx, bounds.Width, paint, fittedText, textWidth)
                If fittedText.Length = 0 Then
                    Return
                End If

                ' Aligns using the width of the fitted text, so an ellipsized string is centered
                ' or right-aligned by what is actually drawn.
                Dim x As Single = ResolveAlignedX(bounds, textWidth, fittedText, ctx)
                Dim baseline As Single = ResolveSingleLineBaseline(bounds, paint)
                DrawResolvedLabelText(canvas, fittedText, x, baseline, paint)
            End Using
        End Sub

        Private Sub DrawMultiLine(canvas As SKCanvas, ctx As DRAVOLIOThemeContext, bounds As SKRect)
            Using paint As SKPaint = CreateResolvedPaint(ctx)
                If paint Is Nothing Then
                    Return
                End If

                Dim lines As String() = Nothing
                Dim widths As Single() = Nothing
                Dim lineHeight As Single = 0.0F
                Dim totalHeight As Single = 0.0F
                Dim ascent As Single = 0.0F
                Dim descent As Single = 0.0F
                ' Fills every output from the cache or a fresh wrap. On a skipped or empty layout,
                ' lines come back Nothing or empty and nothing is drawn.
                ResolveMultiLineLayout(
                    ctx,
                    bounds.Width,
                    paint,
                    lines,
                    widths,
                    lineHeight,
                    totalHeight,
                    ascent,
                    descent)
                If lines Is Nothing OrElse lines.Length = 0 Then
                    Return
                End If

                ' y is the first line's baseline. Ascent is negative in Skia, so subtracting it
                ' moves the baseline down from the top of the block.
                Dim y As Single
                Select Case _verticalAlignment
                    Case DRAVOLIOVerticalAlignment.Top
                        y = bounds.Top - ascent
                    Case DRAVOLIOVerticalAlignment.Bottom
                        y = bounds.Bottom - totalHeight - ascent
                    Case Else
                        ' Centered example: MidY 100, total 60, ascent -15 gives y = 100 - 30 + 15
                        ' = 85.
                        y = bounds.MidY - totalHeight * 0.5F - ascent
                End Select

                For index As Integer = 0 To lines.Length - 1
                    ' Empty lines are not drawn but still advance y, so blank lines keep their
                    ' vertical space.
                    Dim line As String = If(lines(index), String.Empty)
                    If line.Length > 0 Then
                        ' Uses the cached width when one exists for this index and measures the
                        ' line otherwise.
                        Dim lineWidth As Single = If(widths IsNot Nothing AndAlso index < widths.Length, widths(index), DRAVOLIOShapedText.MeasureWidth(line, paint))
                        Dim x As Single = ResolveAlignedX(bounds, lineWidth, line, ctx)
                        DrawResolvedLabelText(canvas, line, x, y, paint)
                    End If

                    y += lineHeight
                Next
            End Using
        End Sub

        Private Sub ResolveSingleLineLayout(
            ctx As DRAVOLIOThemeContext,
            maxWidthPx As Single,
            paint As SKPaint,
            ByRef fittedText As String,
            ByRef textWidthPx As Single)

            ' Outputs are cleared first, so every early return means "draw nothing".
            fittedText = String.Empty
            textWidthPx = 0.0F

            ' A content width of 1 px or less is treated as no room; the cache is left as it was.
            If ctx Is Nothing OrElse paint Is Nothing OrElse maxWidthPx <= 1.0F Then
                Return
            End If

            Dim renderedText As String = DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, False)
            Dim environmentStamp As DRAVOLIORuntimeEnvironmentStamp = DRAVOLIORuntimeEnvironmentStampBuilder.
                FromThemeContextAndTextDirection(
                    ctx,
                    DRAVOLIOShapedText.IsRtl(renderedText)).
                Build()
            ' The text and width checks come first; the nested check below compares environment,
            ' theme, DPI and font settings.
            If _singleLineLayoutValid AndAlso
               String.Equals(_singleLineLayoutText, renderedText, StringComparison.Ordinal) AndAlso
               NearlyEqual(_singleLineLayoutWidthPx, maxWidthPx) Then

                ' The stored stamp is Nothing until the first fit, so it is replaced with Empty
                ' before SameAs is called.
                If If(_singleLineLayoutEnvironmentStamp, DRAVOLIORuntimeEnvironmentStamp.Empty).SameAs(environmentStamp) AndAlso
                   _singleLineLayoutThemeStamp = ctx.ThemeStamp AndAlso
                   NearlyEqual(_singleLineLayoutDpi, PixelSnap.SafeDpi(ctx.Dpi)) AndAlso
                   _singleLineLayoutTextStyle = _textStyle AndAlso
                   NearlyEqual(_singleLineLayoutFontSizeDip, _fontSizeDip) AndAlso
                   _singleLineLayoutFontWeight = _fontWeight Then

                    fittedText = _singleLineLayoutFittedText
                    textWidthPx = _singleLineLayoutTextWidthPx
                    Return
                End If
            End If

            ' Truncates with an ellipsis to fit maxWidthPx; an empty result skips the width
            ' measurement and leaves the width at 0.
            fittedText = DRAVOLIOTextCore.FitEllipsis(renderedText, maxWidthPx, paint)
            If fittedText.Length > 0 Then
                textWidthPx = DRAVOLIOShapedText.MeasureWidth(fittedText, paint)
            End If

            ' The result is stored even when it is empty, so repeated draws at the same narrow
            ' width skip FitEllipsis.
            _singleLineLayoutValid = True
            _singleLineLayoutText = renderedText
            _singleLineLayoutWidthPx = maxWidthPx
            _singleLineLayoutThemeStamp = ctx.ThemeStamp
            _singleLineLayoutDpi = PixelSnap.SafeDpi(ctx.Dpi)
            _singleLineLayoutTextStyle = _textStyle
            _singleLineLayoutFontSizeDip = _fontSizeDip
            _singleLineLayoutFontWeight = _fontWeight
            _singleLineLayoutFittedText = fittedText
            _singleLineLayoutTextWidthPx = textWidthPx
            _singleLineLayoutEnvironmentStamp = environmentStamp
        End Sub

        Private Sub ResolveMultiLineLayout(
            ctx As DRAVOLIOThemeContext,
            maxWidthPx As Single,
            paint As SKPaint,
            ByRef lines As String(),
            ByRef widths As Single(),
            ByRef lineHeightPx As Single,
            ByRef totalHeightPx As Single,
            ByRef ascentPx As Single,
            ByRef descentPx As Single)

            lines = Nothing
            widths = Nothing
            lineHeightPx = 0.0F
            totalHeightPx = 0.0F
            ascentPx = 0.0F
            descentPx = 0.0F

            ' Same guard as the single-line path: no context, no paint or a width of 1 px or less
            ' returns empty outputs and keeps the cache.
            If ctx Is Nothing OrElse paint Is Nothing OrElse maxWidthPx <= 1.0F Then
                Return
            End If

            ' True asks the policy for the multi-line form of the text, unlike the single-line
            ' path, which passes False.
            Dim renderedText As String = DRAVOLIOLabelTypographyPolicy.ResolveRenderableText(_text, True)
            Dim environmentStamp As DRAVOLIORuntimeEnvironmentStamp = DRAVOLIORuntimeEnvironmentStampBuilder.
                FromThemeContextAndTextDirection(
                    ctx,
                    DRAVOLIOShapedText.IsRtl(renderedText)).
                Build()
            ' The cache is reused only when every input that affects line breaks or metrics
            ' matches, including wrap, max lines and line-height multiplier.
            If _multiLineLayoutValid AndAlso
               String.Equals(_multiLineLayoutText, renderedText, StringComparison.Ordinal) AndAlso
               NearlyEqual(_multiLineLayoutWidthPx, maxWidthPx) Then

                If If(_multiLineLayoutEnvironmentStamp, DRAVOLIORuntimeEnvironmentStamp.Empty).SameAs(environmentStamp) AndAlso
                   _multiLineLayoutThemeStamp = ctx.ThemeStamp AndAlso
                   NearlyEqual(_multiLineLayoutDpi, PixelSnap.SafeDpi(ctx.Dpi)) AndAlso
                   _multiLineLayoutTextStyle = _textStyle AndAlso
                   NearlyEqual(_multiLineLayoutFontSizeDip, _fontSizeDip) AndAlso
                   _multiLineLayoutFontWeight = _fontWeight AndAlso
                   _multiLineLayoutWordWrap = _wordWrap AndAlso
                   _multiLineLayoutMaxLines = _maxLines AndAlso
                   NearlyEqual(_multiLineLayoutLineHeightMultiplier, _lineHeightMultiplier) Then

                    lines = _multiLineLayoutLines
                    widths = _multiLineLayoutWidthsPx
                    lineHeightPx = _multiLineLayoutLineHeightPx
                    totalHeightPx = _multiLineLayoutTotalHeightPx
                    ascentPx = _multiLineLayoutAscentPx
                    descentPx = _multiLineLayoutDescentPx
                    Return
                End If
            End If

            Dim wrappedLines As List(Of String) = BuildLines(renderedText, paint, maxWidthPx)
            ' An empty wrap is cached with zero metrics, so later draws return empty arrays at
            ' once without calling BuildLines again.
            If wrappedLines.Count = 0 Then
                _multiLineLayoutValid = True
                _multiLineLayoutText = renderedText
                _multiLineLayoutWidthPx = maxWidthPx
                _multiLineLayoutThemeStamp = ctx.ThemeStamp
                _multiLineLayoutDpi = PixelSnap.SafeDpi(ctx.Dpi)
                _multiLineLayoutTextStyle = _textStyle
                _multiLineLayoutFontSizeDip = _fontSizeDip
                _multiLineLayoutFontWeight = _fontWeight
                _multiLineLayoutWordWrap = _wordWrap
                _multiLineLayoutMaxLines = _maxLines
                _multiLineLayoutLineHeightMultiplier = _lineHeightMultiplier
                _multiLineLayoutLines = Array.Empty(Of String)()
                _multiLineLayoutWidthsPx = Array.Empty(Of Single)()
                _multiLineLayoutLineHeightPx = 0.0F
                _multiLineLayoutTotalHeightPx = 0.0F
                _multiLineLayoutAscentPx = 0.0F
                _multiLineLayoutDescentPx = 0.0F
                _multiLineLayoutEnvironmentStamp = environmentStamp
                lines = _multiLineLayoutLines
                widths = _multiLineLayoutWidthsPx
                Return
            End If

            ' Arrays are sized to the wrapped count; Nothing entries become empty strings so index
            ' access needs no null checks.
            Dim nextLines(wrappedLines.Count - 1) As String
            Dim nextWidths(wrappedLines.Count - 1) As Single
            Dim metrics As SKFontMetrics
            For index As Integer = 0 To wrappedLines.Count - 1
                nextLines(index) = If(wrappedLines(index), String.Empty)
                If nextLines(index).Length > 0 Then
                    nextWidths(index) = DRAVOLIOShapedText.MeasureWidth(nextLines(index), paint)
                Else
                    nextWidths(index) = 0.0F
                End If
            Next

            metrics = paint.FontMetrics
            ' Line pitch and total height come from the same helpers as measurement, so drawn text
            ' fills exactly the height that was measured.
            lineHeightPx = ResolveLineHeight(paint)
            totalHeightPx = ResolveTotalTextHeight(paint, nextLines.Length)
            ' Raw Skia metrics: ascent is negative and descent positive, measured from the
            ' baseline.
            ascentPx = metrics.Ascent
            descentPx = metrics.Descent

            _multiLineLayoutValid = True
            _multiLineLayoutText = renderedText
            _multiLineLayoutWidthPx = maxWidthPx
            _multiLineLayoutThemeStamp = ctx.ThemeStamp
            _multiLineLayoutDpi = PixelSnap.SafeDpi(ctx.Dpi)
            _multiLineLayoutTextStyle = _textStyle
            _multiLineLayoutFontSizeDip = _fontSizeDip
            _multiLineLayoutFontWeight = _fontWeight
            _multiLineLayoutWordWrap = _wordWrap
            _multiLineLayoutMaxLines = _maxLines
            _multiLineLayoutLineHeightMultiplier = _lineHeightMultiplier
            _multiLineLayoutLines = nextLines
            _multiLineLayoutWidthsPx = nextWidths
            _multiLineLayoutLineHeightPx = lineHeightPx
            _multiLineLayoutTotalHeightPx = totalHeightPx
            _multiLineLayoutAscentPx = ascentPx
            _multiLineLayoutDescentPx = descentPx
            _multiLineLayoutEnvironmentStamp = environmentStamp

            ' Callers get the cached arrays themselves, not copies.
            lines = _multiLineLayoutLines
            widths = _multiLineLayoutWidthsPx
        End Sub

        Private Function BuildLines(text As String, paint As SKPaint, maxWidth As Single) As List(Of String)
            ' Shared by measurement and drawing so both break lines with the same wrap and
            ' max-line rules.
            Return DRAVOLIOLabelTypographyPolicy.BuildWrappedLines(text, paint, maxWidth, _wordWrap, _maxLines)
        End Function

        Private Shared Sub DrawResolvedLabelText(
            canvas As SKCanvas,
            text As String,
            x As Single,
            baselineY As Single,
            paint As SKPaint)

            If canvas Is Nothing OrElse paint Is Nothing OrElse String.IsNullOrEmpty(text) Then
                Return
            End If

            ' Both the origin and the baseline are rounded to whole pixels; for example, 10.5
            ' becomes 11 and 10.49 becomes 10.
            Dim snappedX As Single = SnapLabelTextCoordinate(x)
            Dim snappedBaseline As Single = SnapLabelTextCoordinate(baselineY)
            DRAVOLIOShapedText.Draw(canvas, text, snappedX, snappedBaseline, paint)
        End Sub

        ''' <summary>
        ''' Returns a new paint that the caller owns and must dispose. Returns Nothing if the theme
        ''' cannot supply one.
        ''' </summary>
        Private Function CreateResolvedPaint(ctx As DRAVOLIOThemeContext) As SKPaint
            If ctx Is Nothing OrElse ctx.Typography Is Nothing Then
                Return Nothing
            End If

            Dim color As SKColor = ResolveTextColor(ctx)
            ' The theme decides the base font for the text style; the overrides below replace only
            ' the parts the label sets.
            Dim paint As SKPaint = ctx.Typography.CreatePaint(_textStyle, color)
            If paint Is Nothing Then
                Return Nothing
            End If

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

            If _fontSizeDip > 0.0F Then
                ' Example: 13 DIP at DPI 1.25 gives 16.25 px, which SnapLabelTextSize then rounds
                ' to 16.5.
                paint.TextSize = _fontSizeDip * dpi
            End If

            If _fontWeight > 0 Then
                Dim customTypeface As SKTypeface = ResolveTypeface(_fontWeight)
                ' If no typeface is available for the weight, the theme typeface stays.
                If customTypeface IsNot Nothing Then
                    paint.Typeface = customTypeface
                End If
            End If

            ' Snapping runs after the overrides, so theme sizes and explicit sizes are both
            ' quantized the same way.
            paint.TextSize = SnapLabelTextSize(paint.TextSize)
            ConfigureLabelTextPaint(paint)

            Return paint
        End Function

        Private Function ResolveTextColor(ctx As DRAVOLIOThemeContext) As SKColor
            ' Color depends on the control's Enabled state as well as role and override, so it is
            ' resolved for each paint rather than cached.
            Return DRAVOLIOLabelTypographyPolicy.ResolveTextColor(Enabled, _textRole, _hasTextColor, _textColor, ctx)
        End Function

        Private Function ResolveAlignedX(bounds As SKRect, textWidth As Single, text As String, ctx As DRAVOLIOThemeContext) As Single
            ' The policy may turn the requested alignment around for the text and context, for
            ' example by text direction, so the effective value is used.
            Select Case DRAVOLIOLabelTypographyPolicy.ResolveEffectiveHorizontalAlignment(_horizontalAlignment, text, ctx)
                Case DRAVOLIOHorizontalAlignment.Center
                    ' Example: bounds 10 to 110 with text width 40 gives x = 60 - 20 = 40.
                    Return bounds.MidX - textWidth * 0.5F
                Case DRAVOLIOHorizontalAlignment.Right
                    Return bounds.Right - textWidth
                Case Else
                    Return bounds.Left
            End Select
        End Function

        Private Function ResolveSingleLineBaseline(bounds As SKRect, paint As SKPaint) As Single
            ' Single-line vertical placement is delegated to the policy; the multi-line path
            ' places lines itself in DrawMultiLine.
            Return DRAVOLIOLabelTypographyPolicy.ResolveBaseline(bounds, paint, _verticalAlignment)
        End Function

        Private Function ResolveLineHeight(paint As SKPaint) As Single
            Dim metrics As SKFontMetrics = paint.FontMetrics
            ' The natural height has a floor of 1 px, so the pitch is never zero or negative.
            Dim naturalHeight As Single = Math.Max(1.0F, metrics.Descent - metrics.Ascent)
            Dim textSizeHeight As Single = paint.TextSize * _lineHeightMultiplier
            ' Example: text size 16 with multiplier 1.25 gives 20; a natural height of 18.6 loses,
            ' so the pitch is 20.
            Return Math.Max(naturalHeight, textSizeHeight)
        End Function

        Private Function ResolveTotalTextHeight(paint As SKPaint, lineCount As Integer) As Single
            ' Zero or negative counts give 0 height instead of a negative value.
            If lineCount <= 0 Then
                Return 0.0F
            End If

            Return lineCount * ResolveLineHeight(paint)
        End Function

        Private Shared Sub ConfigureLabelTextPaint(paint As SKPaint)
            If paint Is Nothing Then
                Return
            End If

            ' Applied after the theme creates the paint, so every label paint is anti-aliased and
            ' dithered whatever the theme set.
            paint.IsAntialias = True
            paint.IsDither = True
        End Sub

        Private Shared Function SnapLabelTextSize(value As Single) As Single
            ' A NaN or infinite size falls back to 12 px and a non-positive size to 1 px, so the
            ' paint always gets a finite, positive size.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Return 12.0F
            End If

            If value <= 0.0F Then
                Return 1.0F
            End If

            ' Keep DPI-resolved glyph rasterization stable across monitors and high-DPI
            ' scale factors by quantizing to half-pixel steps.
            Return CSng(Math.Round(CDbl(value * 2.0F), MidpointRounding.AwayFromZero) / 2.0)
        End Function

        Private Shared Function SnapLabelTextCoordinate(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                ' NaN or infinite coordinates collapse to 0 instead of reaching the canvas.
                Return 0.0F
            End If

            ' Draw baseline/origin on deterministic pixel boundaries to reduce
            ' subpixel shimmer in high-contrast, monochrome typography UI.
            Return CSng(Math.Round(CDbl(value), MidpointRounding.AwayFromZero))
        End Function

        Private Shared Function ResolveTypeface(fontWeight As Integer) As SKTypeface
            ' Keyed by the normalized weight, so inputs that normalize alike share one entry.
            Dim normalizedWeight As Integer = DRAVOLIOLabelTypographyPolicy.NormalizeFontWeight(fontWeight)

            SyncLock _typefaceLock
                If _typefaceCache.ContainsKey(normalizedWeight) Then
                    Return _typefaceCache(normalizedWeight)
                End If

                ' Segoe UI Variable is optimized for modern UI rendering on Windows 11.
                ' Fall back to classic Segoe UI when variable is not installed.
                Dim tf As SKTypeface = SKTypeface.FromFamilyName("Segoe UI Variable",
                    New SKFontStyle(normalizedWeight, 5, SKFontStyleSlant.Upright))

                ' The family name of the result is checked, not just whether it is Nothing,
                ' because a family lookup can return a substitute typeface.
                If tf Is Nothing OrElse Not If(tf.FamilyName, String.Empty).StartsWith("Segoe UI Variable", StringComparison.OrdinalIgnoreCase) Then
                    tf = SKTypeface.FromFamilyName("Segoe UI",
                        New SKFontStyle(normalizedWeight, 5, SKFontStyleSlant.Upright))
                End If

                ' Whatever the second lookup returns, Nothing included, is stored, so later calls
                ' for this weight do not look it up again.
                _typefaceCache(normalizedWeight) = tf
                Return tf
            End SyncLock
        End Function

        Private Shared Function NormalizeFontWeight(value As Integer) As Integer
            Return DRAVOLIOLabelTypographyPolicy.NormalizeFontWeight(value)
        End Function

        Private Shared Function NormalizeNewLines(value As String) As String
            Return DRAVOLIOLabelTypographyPolicy.NormalizeLabelText(value)
        End Function

        Private Sub SetPaddingCore(left As Single, top As Single, right As Single, bottom As Single)
            ' All four sides are compared with tolerance, so a setter that changes nothing does
            ' not clear the caches.
            If Not NearlyEqual(_paddingLeft, left) OrElse
                Not NearlyEqual(_paddingTop, top) OrElse
                Not NearlyEqual(_paddingRight, right) OrElse
                Not NearlyEqual(_paddingBottom, bottom) Then

                _paddingLeft = left
                _paddingTop = top
                _paddingRight = right
                _paddingBottom = bottom
                ' Padding changes the content width that both caches are keyed on, and the
                ' measured size, so the layout is dropped and a repaint is requested.
                InvalidateTypographyLayoutCache()
            End If
        End Sub

        Private Sub InvalidateTypographyLayoutCache()
            ' Clearing the flags is enough: the next draw rebuilds whichever layout it needs.
            ' Stale arrays stay in place until then but are never read.
            _singleLineLayoutValid = False
            _multiLineLayoutValid = False
            InvalidateVisual()
        End Sub

        Private Shared Function SafeNonNegative(value As Single) As Single
            ' NaN, positive or negative infinity and negatives all become 0.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

        Private Shared Function NearlyEqual(a As Single, b As Single) As Boolean
            ' Absolute tolerance of 0.001, shared by padding, font size, DPI, width and multiplier
            ' comparisons.
            Return Math.Abs(a - b) < 0.001F
        End Function
    End Class

End Namespace
