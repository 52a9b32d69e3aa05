' Exposes a finished color-picker theme through IMASColorPickerTheme by copying the seven
' sub-theme references out of a ColorPickerThemeRecipe once, in the constructor. The recipe has
' already rejected Nothing for every part, so after construction each property returns a non-null
' object. The fields are read-only, so the set of parts never changes for the life of the
' instance.
Imports System.ComponentModel

Namespace Theming
    ''' <summary>
    ''' Standard color-picker presentation theme.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ColorPickerTheme
        Implements IMASColorPickerTheme

        ''' <summary>
        ''' Rejects a missing recipe before any field is read. The recipe's own constructor
        ''' guarantees that its seven properties are set, so no per-part check is repeated here.
        ''' </summary>
        Friend Sub New(recipe As ColorPickerThemeRecipe)

            If recipe Is Nothing Then
                Throw New ArgumentNullException(NameOf(recipe))
            End If

            ' Copies references, not values, so the theme and the recipe share the same sub-theme
            ' objects. Those classes expose only read-only properties, so the sharing cannot alter
            ' the theme later.
            _surface = recipe.Surface
            _preview = recipe.Preview
            _slot = recipe.Slot
            _text = recipe.Text
            _gradientSurface = recipe.GradientSurface
            _marker = recipe.Marker
            _swatch = recipe.Swatch

        End Sub

        ''' <summary>
        ''' Each interface property below returns its field directly, with no computation or
        ''' fallback.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOColorPickerSurfaceTheme Implements IMASColorPickerTheme.Surface
            Get
                Return Me._surface
            End Get
        End Property

        Public ReadOnly Property Preview As DRAVOLIOColorPickerPreviewTheme Implements IMASColorPickerTheme.Preview
            Get
                Return Me._preview
            End Get
        End Property

        Public ReadOnly Property Slot As DRAVOLIOColorPickerSlotTheme Implements IMASColorPickerTheme.Slot
            Get
                Return Me._slot
            End Get
        End Property

        Public ReadOnly Property Text As DRAVOLIOColorPickerTextTheme Implements IMASColorPickerTheme.Text
            Get
                Return Me._text
            End Get
        End Property

        Public ReadOnly Property GradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme Implements IMASColorPickerTheme.GradientSurface
            Get
                Return Me._gradientSurface
            End Get
        End Property

        Public ReadOnly Property Marker As DRAVOLIOColorPickerMarkerTheme Implements IMASColorPickerTheme.Marker
            Get
                Return Me._marker
            End Get
        End Property

        Public ReadOnly Property Swatch As DRAVOLIOColorPickerSwatchTheme Implements IMASColorPickerTheme.Swatch
            Get
                Return Me._swatch
            End Get
        End Property

        Private ReadOnly _surface As DRAVOLIOColorPickerSurfaceTheme
        Private ReadOnly _preview As DRAVOLIOColorPickerPreviewTheme
        Private ReadOnly _slot As DRAVOLIOColorPickerSlotTheme
        Private ReadOnly _text As DRAVOLIOColorPickerTextTheme
        Private ReadOnly _gradientSurface As DRAVOLIOColorPickerGradientSurfaceTheme
        Private ReadOnly _marker As DRAVOLIOColorPickerMarkerTheme
        Private ReadOnly _swatch As DRAVOLIOColorPickerSwatchTheme

    End Class
End Namespace
