' Tooltip theme with just two parts, a surface and its text.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASTooltipTheme

        ReadOnly Property Surface As DRAVOLIOTooltipSurfaceTheme
        ReadOnly Property Text As DRAVOLIOTooltipTextTheme

    End Interface
End Namespace
