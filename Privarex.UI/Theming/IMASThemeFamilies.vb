Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace Theming
    ''' <summary>
    ''' The control family themes of a theme, all built from one foundation.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Interface IMASThemeFamilies

        ''' <summary>
        ''' Declares twenty-three read-only family themes with no setters, so consumers can read a
        ''' family but never replace one. FamiliesTheme implements each member through an Implements
        ''' clause, so the declaration order here carries no meaning, even though it differs from
        ''' that class's constructor.
        ''' </summary>
        ReadOnly Property SelectorItem As IMASSelectorItemTheme
        ReadOnly Property List As IMASListTheme
        ReadOnly Property Input As IMASInputTheme
        ReadOnly Property Tile As IMASTileTheme
        ReadOnly Property Buttons As IMASButtonTheme
        ReadOnly Property Cards As IMASCardsTheme
        ReadOnly Property Media As IMASMediaTheme
        ReadOnly Property Menu As IMASMenuTheme
        ''' <summary>
        ''' Scroll and TopBar use Global-qualified names because their interfaces live in separate
        ''' Privarex.UI namespaces. Global makes the lookup start at the root rather than inside
        ''' Theming.
        ''' </summary>
        ReadOnly Property Scroll As Global.Privarex.UI.Scroll.Theming.IMASScrollTheme
        ReadOnly Property TopBar As Global.Privarex.UI.TopBar.Theming.IMASTopBarTheme
        ReadOnly Property Progress As IMASProgressTheme
        ReadOnly Property SegmentedControl As IMASSegmentedControlTheme
        ReadOnly Property Toast As IMASToastTheme
        ReadOnly Property Tooltip As IMASTooltipTheme
        ReadOnly Property CheckBox As IMASCheckBoxTheme
        ReadOnly Property RadioButton As IMASRadioButtonTheme
        ReadOnly Property ToggleSwitch As IMASToggleSwitchTheme
        ReadOnly Property Tabs As IMASTabTheme
        ReadOnly Property PanelShell As IMASPanelShellTheme
        ReadOnly Property FrameSurface As IMASFrameSurfaceTheme
        ReadOnly Property SurfaceChrome As IMASSurfaceChromeTheme
        ReadOnly Property ColorPicker As IMASColorPickerTheme
        ReadOnly Property GroupBox As IMASGroupBoxTheme

    End Interface
End Namespace
