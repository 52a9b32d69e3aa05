Imports SkiaSharp

Namespace TopBar.Theming

    ''' <summary>
    ''' Stores the concrete color recipe used by <see cref="TopBarTheme"/> before it is exposed to consumers.
    ''' </summary>
    Friend NotInheritable Class TopBarThemeRecipe

        ''' <summary>
        ''' Eleven positional arguments of the same type, so swapping two still compiles and
        ''' silently swaps colours. No argument is checked or derived.
        ''' </summary>
        Friend Sub New(barBase As SKColor,
                       barTopLift As SKColor,
                       barBottomShade As SKColor,
                       barSheen As SKColor,
                       outerHairlineBase As SKColor,
                       innerHighlightBase As SKColor,
                       innerShadeBase As SKColor,
                       bottomSeparator As SKColor,
                       shadowBase As SKColor,
                       innerShadowBase As SKColor,
                       titleText As SKColor)
            ' Stored once with no setters, so one recipe can back several themes without any of
            ' them seeing changes.
            _barBase = barBase
            _barTopLift = barTopLift
            _barBottomShade = barBottomShade
            _barSheen = barSheen
            _outerHairlineBase = outerHairlineBase
            _innerHighlightBase = innerHighlightBase
            _innerShadeBase = innerShadeBase
            _bottomSeparator = bottomSeparator
            _shadowBase = shadowBase
            _innerShadowBase = innerShadowBase
            _titleText = titleText
        End Sub

        ''' <summary>Recommended middle color for gradients.</summary>
        Friend ReadOnly Property BarBase As SKColor
            Get
                ' Read by TopBarTheme only at construction; later reads of the recipe do not
                ' affect an existing theme.
                Return _barBase
            End Get
        End Property
        Private ReadOnly _barBase As SKColor
        ''' <summary>Recommended top color for gradients.</summary>
        Friend ReadOnly Property BarTopLift As SKColor
            Get
                Return _barTopLift
            End Get
        End Property
        Private ReadOnly _barTopLift As SKColor
        ''' <summary>Recommended bottom color for gradients.</summary>
        Friend ReadOnly Property BarBottomShade As SKColor
            Get
                Return _barBottomShade
            End Get
        End Property
        Private ReadOnly _barBottomShade As SKColor
        ''' <summary>Subtle sheen that stays light in both themes.</summary>
        Friend ReadOnly Property BarSheen As SKColor
            Get
                Return _barSheen
            End Get
        End Property
        Private ReadOnly _barSheen As SKColor
        ''' <summary>Base color for the outer hairline stroke.</summary>
        Friend ReadOnly Property OuterHairlineBase As SKColor
            Get
                Return _outerHairlineBase
            End Get
        End Property
        Private ReadOnly _outerHairlineBase As SKColor
        ''' <summary>Base color for the inner highlight stroke.</summary>
        Friend ReadOnly Property InnerHighlightBase As SKColor
            Get
                Return _innerHighlightBase
            End Get
        End Property
        Private ReadOnly _innerHighlightBase As SKColor
        ''' <summary>Base color for the subtle inner shade stroke.</summary>
        Friend ReadOnly Property InnerShadeBase As SKColor
            Get
                Return _innerShadeBase
            End Get
        End Property
        Private ReadOnly _innerShadeBase As SKColor
        ''' <summary>Color of the baseline separator.</summary>
        Friend ReadOnly Property BottomSeparator As SKColor
            Get
                Return _bottomSeparator
            End Get
        End Property
        Private ReadOnly _bottomSeparator As SKColor
        ''' <summary>Base color for the main drop shadow.</summary>
        Friend ReadOnly Property ShadowBase As SKColor
            Get
                Return _shadowBase
            End Get
        End Property
        Private ReadOnly _shadowBase As SKColor
        ''' <summary>Base color for the inner shadow used near the bottom border.</summary>
        Friend ReadOnly Property InnerShadowBase As SKColor
            Get
                Return _innerShadowBase
            End Get
        End Property
        Private ReadOnly _innerShadowBase As SKColor
        ''' <summary>Default title text color provided by the theme.</summary>
        Friend ReadOnly Property TitleText As SKColor
            Get
                Return _titleText
            End Get
        End Property
        Private ReadOnly _titleText As SKColor
    End Class

End Namespace
