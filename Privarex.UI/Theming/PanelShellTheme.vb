Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Panel shell family theme. Its parts are structures, so it holds its own copies.
    ''' </summary>
    Friend NotInheritable Class PanelShellTheme
        Implements IMASPanelShellTheme

        ''' <summary>
        ''' Only the recipe reference can be Nothing. Its eight parts are structures, so they need
        ''' no check. No part depends on another, so the order of these assignments does not matter.
        ''' </summary>
        Friend Sub New(recipe As PanelShellThemeRecipe)
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            _Surface = recipe.Surface
            _Header = recipe.Header
            _Text = recipe.Text
            _Chrome = recipe.Chrome
            _Border = recipe.Border
            _Shadow = recipe.Shadow
            _Divider = recipe.Divider
            _Effects = recipe.Effects
        End Sub

        ''' <summary>
        ''' Reading one of these properties returns the stored structure by value. A caller that
        ''' changes fields on the returned value alters only its own copy, not this theme.
        ''' </summary>
        Public ReadOnly Property Surface As DRAVOLIOPanelShellSurfaceTheme Implements IMASPanelShellTheme.Surface
        Public ReadOnly Property Header As DRAVOLIOPanelShellHeaderTheme Implements IMASPanelShellTheme.Header
        Public ReadOnly Property Text As DRAVOLIOPanelShellTextTheme Implements IMASPanelShellTheme.Text
        Public ReadOnly Property Chrome As DRAVOLIOPanelShellChromeTheme Implements IMASPanelShellTheme.Chrome
        Public ReadOnly Property Border As DRAVOLIOPanelShellBorderTheme Implements IMASPanelShellTheme.Border
        Public ReadOnly Property Shadow As DRAVOLIOPanelShellShadowTheme Implements IMASPanelShellTheme.Shadow
        Public ReadOnly Property Divider As DRAVOLIOPanelShellDividerTheme Implements IMASPanelShellTheme.Divider
        Public ReadOnly Property Effects As DRAVOLIOPanelShellEffectsTheme Implements IMASPanelShellTheme.Effects

    End Class
End Namespace
