' Menu theme: menu surface, item surface and item text, plus a separate menu bar palette part.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASMenuTheme

        ReadOnly Property Surface As DRAVOLIOMenuSurfaceTheme
        ReadOnly Property ItemSurface As DRAVOLIOMenuItemSurfaceTheme
        ReadOnly Property ItemText As DRAVOLIOMenuItemTextTheme
        ReadOnly Property MenuBar As DRAVOLIOMenuBarPaletteTheme

    End Interface
End Namespace
