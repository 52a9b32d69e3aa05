Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' The control family themes of one built-in theme, stored as given in the order the family
    ''' factory passes them.
    ''' </summary>
    Friend NotInheritable Class FamiliesTheme
        Implements IMASThemeFamilies

        ''' <summary>
        ''' Takes the twenty-three family themes by position and stores each without a Nothing
        ''' check, so a missing family only shows when a control reads that property. The parameter
        ''' order differs from the member order of IMASThemeFamilies, so callers must follow this
        ''' signature. Each parameter has its own interface type, so under Option Strict an argument
        ''' whose type implements only its own family interface cannot be passed in the wrong
        ''' position.
        ''' </summary>
        Friend Sub New(selectorItem As IMASSelectorItemTheme,
                       segmentedControl As IMASSegmentedControlTheme,
                       list As IMASListTheme,
                       input As IMASInputTheme,
                       tile As IMASTileTheme,
                       buttons As IMASButtonTheme,
                       cards As IMASCardsTheme,
                       media As IMASMediaTheme,
                       menu As IMASMenuTheme,
                       scroll As Global.Privarex.UI.Scroll.Theming.IMASScrollTheme,
                       topBar As Global.Privarex.UI.TopBar.Theming.IMASTopBarTheme,
                       progress As IMASProgressTheme,
                       toast As IMASToastTheme,
                       tooltip As IMASTooltipTheme,
                       checkBox As IMASCheckBoxTheme,
                       radioButton As IMASRadioButtonTheme,
                       toggleSwitch As IMASToggleSwitchTheme,
                       colorPicker As IMASColorPickerTheme,
                       tabs As IMASTabTheme,
                       panelShell As IMASPanelShellTheme,
                       frameSurface As IMASFrameSurfaceTheme,
                       surfaceChrome As IMASSurfaceChromeTheme,
                       groupBox As IMASGroupBoxTheme)
            ' Each assignment writes the backing field of a ReadOnly auto-property, the only place
            ' these values are set. The references passed in are kept, so this object shares the
            ' family themes with its creator rather than copying them.
            _SelectorItem = selectorItem
            _SegmentedControl = segmentedControl
            _List = list
            _Input = input
            _Tile = tile
            _Buttons = buttons
            _Cards = cards
            _Media = media
            _Menu = menu
            ' Scroll and TopBar come from their own Privarex.UI namespaces. Global makes their
            ' type names resolve from the root namespace rather than relative to this Theming
            ' namespace.
            _Scroll = scroll
            _TopBar = topBar
            _Progress = progress
            _Toast = toast
            _Tooltip = tooltip
            _CheckBox = checkBox
            _RadioButton = radioButton
            _ToggleSwitch = toggleSwitch
            _ColorPicker = colorPicker
            _Tabs = tabs
            _PanelShell = panelShell
            _FrameSurface = frameSurface
            _SurfaceChrome = surfaceChrome
            _GroupBox = groupBox
        End Sub

        ''' <summary>
        ''' Each property implements the same-named IMASThemeFamilies member through its Implements
        ''' clause. VB binds an implementation by that clause, not by declaration order, so the
        ''' order here need not match the interface or the constructor.
        ''' </summary>
        Public ReadOnly Property SelectorItem As IMASSelectorItemTheme Implements IMASThemeFamilies.SelectorItem
        Public ReadOnly Property SegmentedControl As IMASSegmentedControlTheme Implements IMASThemeFamilies.SegmentedControl
        Public ReadOnly Property List As IMASListTheme Implements IMASThemeFamilies.List
        Public ReadOnly Property Input As IMASInputTheme Implements IMASThemeFamilies.Input
        Public ReadOnly Property Tile As IMASTileTheme Implements IMASThemeFamilies.Tile
        Public ReadOnly Property Buttons As IMASButtonTheme Implements IMASThemeFamilies.Buttons
        Public ReadOnly Property Cards As IMASCardsTheme Implements IMASThemeFamilies.Cards
        Public ReadOnly Property Media As IMASMediaTheme Implements IMASThemeFamilies.Media
        Public ReadOnly Property Menu As IMASMenuTheme Implements IMASThemeFamilies.Menu
        ''' <summary>
        ''' Scroll and TopBar repeat the Global-qualified types so that their signatures match the
        ''' interface members exactly.
        ''' </summary>
        Public ReadOnly Property Scroll As Global.Privarex.UI.Scroll.Theming.IMASScrollTheme Implements IMASThemeFamilies.Scroll
        Public ReadOnly Property TopBar As Global.Privarex.UI.TopBar.Theming.IMASTopBarTheme Implements IMASThemeFamilies.TopBar
        Public ReadOnly Property Progress As IMASProgressTheme Implements IMASThemeFamilies.Progress
        Public ReadOnly Property Toast As IMASToastTheme Implements IMASThemeFamilies.Toast
        Public ReadOnly Property Tooltip As IMASTooltipTheme Implements IMASThemeFamilies.Tooltip
        Public ReadOnly Property CheckBox As IMASCheckBoxTheme Implements IMASThemeFamilies.CheckBox
        Public ReadOnly Property RadioButton As IMASRadioButtonTheme Implements IMASThemeFamilies.RadioButton
        Public ReadOnly Property ToggleSwitch As IMASToggleSwitchTheme Implements IMASThemeFamilies.ToggleSwitch
        Public ReadOnly Property ColorPicker As IMASColorPickerTheme Implements IMASThemeFamilies.ColorPicker
        Public ReadOnly Property Tabs As IMASTabTheme Implements IMASThemeFamilies.Tabs
        Public ReadOnly Property PanelShell As IMASPanelShellTheme Implements IMASThemeFamilies.PanelShell
        Public ReadOnly Property FrameSurface As IMASFrameSurfaceTheme Implements IMASThemeFamilies.FrameSurface
        Public ReadOnly Property SurfaceChrome As IMASSurfaceChromeTheme Implements IMASThemeFamilies.SurfaceChrome
        Public ReadOnly Property GroupBox As IMASGroupBoxTheme Implements IMASThemeFamilies.GroupBox

    End Class
End Namespace
