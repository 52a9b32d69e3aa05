' Panel shell theme split into eight read-only parts that cover the shell from text, surface and
' header to chrome, border, shadow, divider and effects. Each part has its own type, so a renderer
' can read one part without the others.
Imports System.ComponentModel

Namespace Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASPanelShellTheme

        ReadOnly Property Text As DRAVOLIOPanelShellTextTheme
        ReadOnly Property Surface As DRAVOLIOPanelShellSurfaceTheme
        ReadOnly Property Header As DRAVOLIOPanelShellHeaderTheme
        ReadOnly Property Chrome As DRAVOLIOPanelShellChromeTheme
        ReadOnly Property Border As DRAVOLIOPanelShellBorderTheme
        ReadOnly Property Shadow As DRAVOLIOPanelShellShadowTheme
        ReadOnly Property Divider As DRAVOLIOPanelShellDividerTheme
        ReadOnly Property Effects As DRAVOLIOPanelShellEffectsTheme

    End Interface
End Namespace
