' Tile theme split into surface, text and icon parts, each a typed read-only object.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTileTheme

        ReadOnly Property Surface As DRAVOLIOTileSurfaceTheme
        ReadOnly Property Text As DRAVOLIOTileTextTheme
        ReadOnly Property Icon As DRAVOLIOTileIconTheme

    End Interface
End Namespace
