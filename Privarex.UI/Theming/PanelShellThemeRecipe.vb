Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The eight panel shell parts. They are structures, so none can be Nothing.
    ''' </summary>
    Friend NotInheritable Class PanelShellThemeRecipe

        ''' <summary>
        ''' Unlike the other recipes, this constructor has no Nothing checks. It also cannot tell a
        ''' default-valued structure from a filled one, so an unset part passes straight through to
        ''' PanelShellTheme.
        ''' </summary>
        Friend Sub New(surface As DRAVOLIOPanelShellSurfaceTheme,
                       header As DRAVOLIOPanelShellHeaderTheme,
                       text As DRAVOLIOPanelShellTextTheme,
                       chrome As DRAVOLIOPanelShellChromeTheme,
                       border As DRAVOLIOPanelShellBorderTheme,
                       shadow As DRAVOLIOPanelShellShadowTheme,
                       divider As DRAVOLIOPanelShellDividerTheme,
                       effects As DRAVOLIOPanelShellEffectsTheme)
            ' Each assignment stores the argument's value. Later changes to the caller's variables
            ' do not reach the recipe.
            _Surface = surface
            _Header = header
            _Text = text
            _Chrome = chrome
            _Border = border
            _Shadow = shadow
            _Divider = divider
            _Effects = effects
        End Sub

        ''' <summary>
        ''' PanelShellTheme reads these eight properties once, in its constructor. The constructor
        ''' here is their only writer.
        ''' </summary>
        Friend ReadOnly Property Surface As DRAVOLIOPanelShellSurfaceTheme
        Friend ReadOnly Property Header As DRAVOLIOPanelShellHeaderTheme
        Friend ReadOnly Property Text As DRAVOLIOPanelShellTextTheme
        Friend ReadOnly Property Chrome As DRAVOLIOPanelShellChromeTheme
        Friend ReadOnly Property Border As DRAVOLIOPanelShellBorderTheme
        Friend ReadOnly Property Shadow As DRAVOLIOPanelShellShadowTheme
        Friend ReadOnly Property Divider As DRAVOLIOPanelShellDividerTheme
        Friend ReadOnly Property Effects As DRAVOLIOPanelShellEffectsTheme

    End Class
End Namespace
