' Holds the immutable colour and alpha data that a scroll theme supplies to the painter. Four
' value structures group the channel gradient and rim colour, the arrow cap gradient, the thumb
' gradient with its rim and overlay colours, and the two rim alphas. ScrollThemeRecipe bundles one
' of each, and ScrollTheme copies them out of a recipe once and serves them through
' IMASScrollTheme. Every field is ReadOnly and set only in a constructor, so a built theme never
' changes; new colours mean building a new recipe and theme.
Imports System.ComponentModel
Imports System
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Scroll.Theming

    ''' <summary>
    ''' Advanced hides the type from standard editor member lists without affecting compilation or
    ''' access.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOScrollChannelTheme
        ' Channel background gradient stops (pill/strip material).
        Friend ReadOnly Top As SKColor
        Friend ReadOnly Bottom As SKColor

        ' Rim edge colour. The scroll rim paints the channel with
        ' RimEdgeRgb @ DRAVOLIOScrollMetricsTheme.ChannelRimAlpha; transparent alpha only describes
        ' a fade endpoint in gradients.
        Friend ReadOnly RimEdgeRgb As SKColor

        ''' <summary>
        ''' Stores the arguments unchanged; ScrollbarPainter discards the alpha of rimEdgeRgb,
        ''' painting the rim edge at ChannelRimAlpha and the band's inner tail at alpha zero.
        ''' </summary>
        Friend Sub New(ByVal top As SKColor, ByVal bottom As SKColor, ByVal rimEdgeRgb As SKColor)
            Me.Top = top
            Me.Bottom = bottom
            Me.RimEdgeRgb = rimEdgeRgb
        End Sub
    End Structure

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOScrollCapTheme
        ' Arrow cap backgrounds at the ends of the strip.
        Friend ReadOnly Top As SKColor
        Friend ReadOnly Bottom As SKColor

        ''' <summary>
        ''' Used as the top and bottom stops of the vertical gradient that fills each arrow cap, so
        ''' both caps share these colours whichever end they sit at.
        ''' </summary>
        Friend Sub New(ByVal top As SKColor, ByVal bottom As SKColor)
            Me.Top = top
            Me.Bottom = bottom
        End Sub
    End Structure

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOScrollThumbTheme
        ' Thumb gradient stops.
        Friend ReadOnly Top As SKColor
        Friend ReadOnly Bottom As SKColor

        ' Rim colour (alpha is overridden by ThumbRimAlpha at paint time).
        Friend ReadOnly RimRgb As SKColor

        ' Interaction overlay colours for the hover and pressed states.
        Friend ReadOnly HoverFill As SKColor
        Friend ReadOnly HoverRing As SKColor
        Friend ReadOnly PressedFill As SKColor
        Friend ReadOnly PressedRing As SKColor

        ''' <summary>
        ''' Seven colours are taken in field order; because all share the SKColor type, passing them
        ''' in the wrong order swaps their roles without any error.
        ''' </summary>
        Friend Sub New(ByVal top As SKColor,
                       ByVal bottom As SKColor,
                       ByVal rimRgb As SKColor,
                       ByVal hoverFill As SKColor,
                       ByVal hoverRing As SKColor,
                       ByVal pressedFill As SKColor,
                       ByVal pressedRing As SKColor)
            Me.Top = top
            Me.Bottom = bottom
            Me.RimRgb = rimRgb
            Me.HoverFill = hoverFill
            Me.HoverRing = hoverRing
            Me.PressedFill = pressedFill
            Me.PressedRing = pressedRing
        End Sub
    End Structure

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Structure DRAVOLIOScrollMetricsTheme
        ' Alpha values for the channel rim and the thumb rim.
        Friend ReadOnly ChannelRimAlpha As Byte
        Friend ReadOnly ThumbRimAlpha As Byte

        ''' <summary>
        ''' Byte alphas range from 0 to 255; once applied with WithAlpha, 0 makes the matching rim
        ''' fully transparent and 255 fully opaque.
        ''' </summary>
        Friend Sub New(ByVal channelRimAlpha As Byte,
                       ByVal thumbRimAlpha As Byte)
            Me.ChannelRimAlpha = channelRimAlpha
            Me.ThumbRimAlpha = thumbRimAlpha
        End Sub
    End Structure

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ScrollTheme
        Implements IMASScrollTheme

        Private ReadOnly _channel As DRAVOLIOScrollChannelTheme
        Private ReadOnly _cap As DRAVOLIOScrollCapTheme
        Private ReadOnly _thumb As DRAVOLIOScrollThumbTheme
        Private ReadOnly _metrics As DRAVOLIOScrollMetricsTheme

        Friend Sub New(ByVal recipe As ScrollThemeRecipe)
            ' A null recipe throws at once; otherwise each of the four structures is copied by
            ' value into this theme's own fields.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _channel = recipe.Channel
            _cap = recipe.Cap
            _thumb = recipe.Thumb
            _metrics = recipe.Metrics
        End Sub

        ''' <summary>
        ''' Because the types are structures, this and every other property here returns a copy of
        ''' the stored value.
        ''' </summary>
        Public ReadOnly Property Channel As DRAVOLIOScrollChannelTheme Implements IMASScrollTheme.Channel
            Get
                Return _channel
            End Get
        End Property

        Public ReadOnly Property Cap As DRAVOLIOScrollCapTheme Implements IMASScrollTheme.Cap
            Get
                Return _cap
            End Get
        End Property

        Public ReadOnly Property Thumb As DRAVOLIOScrollThumbTheme Implements IMASScrollTheme.Thumb
            Get
                Return _thumb
            End Get
        End Property

        Public ReadOnly Property Metrics As DRAVOLIOScrollMetricsTheme Implements IMASScrollTheme.Metrics
            Get
                Return _metrics
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Carries the four parts from their construction to a ScrollTheme; it performs no validation,
    ''' so whatever structures are passed flow through unchanged.
    ''' </summary>
    Friend NotInheritable Class ScrollThemeRecipe
        Private ReadOnly _channel As DRAVOLIOScrollChannelTheme
        Private ReadOnly _cap As DRAVOLIOScrollCapTheme
        Private ReadOnly _thumb As DRAVOLIOScrollThumbTheme
        Private ReadOnly _metrics As DRAVOLIOScrollMetricsTheme

        Friend Sub New(ByVal channel As DRAVOLIOScrollChannelTheme,
                       ByVal cap As DRAVOLIOScrollCapTheme,
                       ByVal thumb As DRAVOLIOScrollThumbTheme,
                       ByVal metrics As DRAVOLIOScrollMetricsTheme)
            _channel = channel
            _cap = cap
            _thumb = thumb
            _metrics = metrics
        End Sub

        Friend ReadOnly Property Channel As DRAVOLIOScrollChannelTheme
            Get
                Return _channel
            End Get
        End Property

        Friend ReadOnly Property Cap As DRAVOLIOScrollCapTheme
            Get
                Return _cap
            End Get
        End Property

        Friend ReadOnly Property Thumb As DRAVOLIOScrollThumbTheme
            Get
                Return _thumb
            End Get
        End Property

        Friend ReadOnly Property Metrics As DRAVOLIOScrollMetricsTheme
            Get
                Return _metrics
            End Get
        End Property
    End Class

End Namespace
