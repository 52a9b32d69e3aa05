' Builds the menu theme in two steps. MenuThemeRecipe gathers the four menu value records, and
' MenuTheme takes a recipe, copies those four values into its own fields and exposes them through
' IMASMenuTheme. Because the records are structures, the theme holds its own copies and each
' property read returns another copy.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace Theming
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> Friend NotInheritable Class MenuTheme
    Implements IMASMenuTheme

    Friend Sub New(recipe As MenuThemeRecipe)
        ' Only the recipe can be Nothing; its four members are structures, so each holds at least
        ' a default all-zero value.
        If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))

        _surface = recipe.Surface
        _itemSurface = recipe.ItemSurface
        _itemText = recipe.ItemText
        _menuBar = recipe.MenuBar
    End Sub

    Public ReadOnly Property Surface As DRAVOLIOMenuSurfaceTheme Implements IMASMenuTheme.Surface
        Get
            Return _surface
        End Get
    End Property

    Public ReadOnly Property ItemSurface As DRAVOLIOMenuItemSurfaceTheme Implements IMASMenuTheme.ItemSurface
        Get
            Return _itemSurface
        End Get
    End Property

    Public ReadOnly Property ItemText As DRAVOLIOMenuItemTextTheme Implements IMASMenuTheme.ItemText
        Get
            Return _itemText
        End Get
    End Property

    Public ReadOnly Property MenuBar As DRAVOLIOMenuBarPaletteTheme Implements IMASMenuTheme.MenuBar
        Get
            Return _menuBar
        End Get
    End Property

    Private ReadOnly _surface As DRAVOLIOMenuSurfaceTheme
    Private ReadOnly _itemSurface As DRAVOLIOMenuItemSurfaceTheme
    Private ReadOnly _itemText As DRAVOLIOMenuItemTextTheme
    Private ReadOnly _menuBar As DRAVOLIOMenuBarPaletteTheme

End Class

''' <summary>
''' The constructor runs no checks, unlike ToggleSwitchThemeRecipe, since none of its structure
''' arguments can be Nothing; a default value passed in is stored as is.
''' </summary>
Friend NotInheritable Class MenuThemeRecipe

    Friend Sub New(
        surface As DRAVOLIOMenuSurfaceTheme,
        itemSurface As DRAVOLIOMenuItemSurfaceTheme,
        itemText As DRAVOLIOMenuItemTextTheme,
        menuBar As DRAVOLIOMenuBarPaletteTheme)

        _surface = surface
        _itemSurface = itemSurface
        _itemText = itemText
        _menuBar = menuBar
    End Sub

    Friend ReadOnly Property Surface As DRAVOLIOMenuSurfaceTheme
        Get
            Return _surface
        End Get
    End Property

    Friend ReadOnly Property ItemSurface As DRAVOLIOMenuItemSurfaceTheme
        Get
            Return _itemSurface
        End Get
    End Property

    Friend ReadOnly Property ItemText As DRAVOLIOMenuItemTextTheme
        Get
            Return _itemText
        End Get
    End Property

    Friend ReadOnly Property MenuBar As DRAVOLIOMenuBarPaletteTheme
        Get
            Return _menuBar
        End Get
    End Property

    ''' <summary>
    ''' Set only in the constructor, so the recipe's values are fixed, and a MenuTheme built from it
    ''' at any time copies the same four records.
    ''' </summary>
    Private ReadOnly _surface As DRAVOLIOMenuSurfaceTheme
    Private ReadOnly _itemSurface As DRAVOLIOMenuItemSurfaceTheme
    Private ReadOnly _itemText As DRAVOLIOMenuItemTextTheme
    Private ReadOnly _menuBar As DRAVOLIOMenuBarPaletteTheme

End Class
End Namespace
