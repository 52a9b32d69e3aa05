' Adapts a TopBarThemeRecipe to IMASTopBarTheme. The constructor copies the recipe's eleven colors
' into ReadOnly fields, and each interface property returns its matching field unchanged. SKColor
' is a value type, so the theme holds its own copies and keeps no reference to the recipe. No
' color is derived, blended or adjusted in this class.
Imports System.ComponentModel
Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace TopBar.Theming

    ''' <summary>
    ''' Standard TopBar theme that exposes the chrome palette of a <see cref="TopBarThemeRecipe"/>.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class TopBarTheme
        Implements IMASTopBarTheme

        ''' <summary>
        ''' A Nothing recipe throws ArgumentNullException before any field is read.
        ''' </summary>
        Friend Sub New(recipe As TopBarThemeRecipe)
            If recipe Is Nothing Then
                Throw New ArgumentNullException("recipe")
            End If

            ' Each field takes the recipe property of the same name. A new color needs a recipe
            ' property, a field here, a property here and an IMASTopBarTheme member, all added
            ' together.
            _barBase = recipe.BarBase
            _barTopLift = recipe.BarTopLift
            _barBottomShade = recipe.BarBottomShade
            _barSheen = recipe.BarSheen
            _outerHairlineBase = recipe.OuterHairlineBase
            _innerHighlightBase = recipe.InnerHighlightBase
            _innerShadeBase = recipe.InnerShadeBase
            _bottomSeparator = recipe.BottomSeparator
            _shadowBase = recipe.ShadowBase
            _innerShadowBase = recipe.InnerShadowBase
            _titleText = recipe.TitleText
        End Sub
        ' --- Fields ---
        Private ReadOnly _barBase As SKColor
        Private ReadOnly _barTopLift As SKColor
        Private ReadOnly _barBottomShade As SKColor
        Private ReadOnly _barSheen As SKColor
        Private ReadOnly _outerHairlineBase As SKColor
        Private ReadOnly _innerHighlightBase As SKColor
        Private ReadOnly _innerShadeBase As SKColor
        Private ReadOnly _bottomSeparator As SKColor
        Private ReadOnly _shadowBase As SKColor
        Private ReadOnly _innerShadowBase As SKColor
        Private ReadOnly _titleText As SKColor

        ' --- Properties ---
        Public ReadOnly Property BarBase As SKColor Implements IMASTopBarTheme.BarBase
            Get
                Return _barBase
            End Get
        End Property
        ''' <summary>
        ''' As with every property below, the stored color is returned exactly as the recipe
        ''' supplied it, alpha included.
        ''' </summary>
        Public ReadOnly Property BarTopLift As SKColor Implements IMASTopBarTheme.BarTopLift
            Get
                Return _barTopLift
            End Get
        End Property
        Public ReadOnly Property BarBottomShade As SKColor Implements IMASTopBarTheme.BarBottomShade
            Get
                Return _barBottomShade
            End Get
        End Property
        ''' <summary>
        ''' The sheen is passed through as stored; any scaling of its strength is not applied here.
        ''' </summary>
        Public ReadOnly Property BarSheen As SKColor Implements IMASTopBarTheme.BarSheen
            Get
                Return _barSheen
            End Get
        End Property
        ''' <summary>
        ''' The outer hairline base is returned unmodified; this class applies no opacity or
        ''' contrast step to any base color.
        ''' </summary>
        Public ReadOnly Property OuterHairlineBase As SKColor Implements IMASTopBarTheme.OuterHairlineBase
            Get
                Return _outerHairlineBase
            End Get
        End Property
        Public ReadOnly Property InnerHighlightBase As SKColor Implements IMASTopBarTheme.InnerHighlightBase
            Get
                Return _innerHighlightBase
            End Get
        End Property
        Public ReadOnly Property InnerShadeBase As SKColor Implements IMASTopBarTheme.InnerShadeBase
            Get
                Return _innerShadeBase
            End Get
        End Property
        ''' <summary>
        ''' The separator color is stored as a finished color, not as a base value.
        ''' </summary>
        Public ReadOnly Property BottomSeparator As SKColor Implements IMASTopBarTheme.BottomSeparator
            Get
                Return _bottomSeparator
            End Get
        End Property
        ''' <summary>
        ''' The drop shadow base keeps the recipe's alpha unchanged.
        ''' </summary>
        Public ReadOnly Property ShadowBase As SKColor Implements IMASTopBarTheme.ShadowBase
            Get
                Return _shadowBase
            End Get
        End Property
        ''' <summary>
        ''' The inner shadow base is kept separate from ShadowBase, so the two can differ within one
        ''' recipe.
        ''' </summary>
        Public ReadOnly Property InnerShadowBase As SKColor Implements IMASTopBarTheme.InnerShadowBase
            Get
                Return _innerShadowBase
            End Get
        End Property
        ''' <summary>
        ''' The title text color is fixed for the theme's lifetime because its field is ReadOnly.
        ''' </summary>
        Public ReadOnly Property TitleText As SKColor Implements IMASTopBarTheme.TitleText
            Get
                Return _titleText
            End Get
        End Property
    End Class

End Namespace
