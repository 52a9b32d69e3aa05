' Holds an immutable theme context: a normalized DPI scale, a typography set, the active app theme
' and an integer stamp, all fixed at construction. The many theme properties do no work of their
' own. Each forwards to DRAVOLIOAppThemeContracts and reads either its Foundation or its Families
' grouping for the stored theme, so one object gives access to every control family's theme. The
' only constructor is Friend, so instances are created only inside the assembly.
Imports Privarex.UI.General
Imports Privarex.UI.Progress.Theming
Imports Privarex.UI.Scroll.Theming
Imports Privarex.UI.Theming
Imports Privarex.UI.Tiles.Theming
Imports Privarex.UI.TopBar.Theming
Imports Privarex.UI.Values

Namespace Theming

    ''' <summary>
    ''' Snapshot state of the theme context for a given DPI and theme.
    ''' It is never mutated directly.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIOThemeContext
        Private Const DPI_MIN As Single = 1.0F

        Private ReadOnly _dpi As Single
        Private ReadOnly _typography As DRAVOLIOTypography
        Private ReadOnly _theme As IMASAppTheme

        ''' <summary>
        ''' Stored as given, with no range check; this class only exposes it through ThemeStamp and
        ''' never reads it otherwise.
        ''' </summary>
        Private ReadOnly _themeStamp As Integer

        ''' <summary>
        ''' Both required arguments are checked before any field is assigned, so a failed call
        ''' leaves no partly built instance. dpiScale is never rejected here but always goes through
        ''' NormalizeDpi first, so Dpi can differ from the value passed in.
        ''' </summary>
        Friend Sub New(dpiScale As Single,
                       typography As DRAVOLIOTypography,
                       theme As IMASAppTheme,
                       themeStamp As Integer)

            If typography Is Nothing Then Throw New ArgumentNullException(NameOf(typography))
            If theme Is Nothing Then Throw New ArgumentNullException(NameOf(theme))

            _dpi = NormalizeDpi(dpiScale)
            _typography = typography
            _theme = theme
            _themeStamp = themeStamp

        End Sub

        ''' <summary>
        ''' Returns the normalized value, not the raw dpiScale given to the constructor.
        ''' </summary>
        Public ReadOnly Property Dpi As Single
            Get
                Return _dpi
            End Get
        End Property
        Public ReadOnly Property Typography As DRAVOLIOTypography
            Get
                Return _typography
            End Get
        End Property

        ''' <summary>
        ''' The same theme instance passed to the constructor; every foundation and family property
        ''' below resolves against it.
        ''' </summary>
        Public ReadOnly Property Theme As IMASAppTheme
            Get
                Return _theme
            End Get
        End Property

        ''' <summary>
        ''' Friend only, so code outside the assembly can read the theme but not its stamp.
        ''' </summary>
        Friend ReadOnly Property ThemeStamp As Integer
            Get
                Return _themeStamp
            End Get
        End Property

        ''' <summary>
        ''' Each family and foundation property resolves through DRAVOLIOAppThemeContracts on every get.
        ''' Nothing from that lookup is cached in this snapshot, so the result is whatever the
        ''' lookup returns for _theme at call time.
        ''' </summary>
        Friend ReadOnly Property ColorPickerTheme As IMASColorPickerTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).ColorPicker
            End Get
        End Property

        Friend ReadOnly Property PanelShellTheme As IMASPanelShellTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).PanelShell
            End Get
        End Property

        ''' <summary>
        ''' Brand and the six properties after it read from Foundation; all the other theme
        ''' properties read from Families. Some property names differ from the member they read,
        ''' such as NeutralTheme reading Neutrals and TextColorTheme reading TextColors.
        ''' </summary>
        Friend ReadOnly Property BrandTheme As IMASBrandTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Brand
            End Get
        End Property

        Friend ReadOnly Property NeutralTheme As IMASNeutralTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Neutrals
            End Get
        End Property

        Friend ReadOnly Property SemanticTheme As IMASSemanticTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Semantics
            End Get
        End Property

        Friend ReadOnly Property TextColorTheme As IMASTextColorTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).TextColors
            End Get
        End Property

        Friend ReadOnly Property InteractionTheme As IMASInteractionTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Interaction
            End Get
        End Property

        Friend ReadOnly Property SurfaceTheme As IMASFoundationSurfaceTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Surface
            End Get
        End Property

        Friend ReadOnly Property BackgroundTheme As IMASBackgroundTheme
            Get
                Return DRAVOLIOAppThemeContracts.Foundation(_theme).Background
            End Get
        End Property

        Friend ReadOnly Property ProgressTheme As IMASProgressTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Progress
            End Get
        End Property

        Friend ReadOnly Property SelectorItemTheme As IMASSelectorItemTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).SelectorItem
            End Get
        End Property

        Friend ReadOnly Property ListTheme As IMASListTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).List
            End Get
        End Property

        Friend ReadOnly Property InputTheme As IMASInputTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Input
            End Get
        End Property

        Friend ReadOnly Property TileTheme As IMASTileTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Tile
            End Get
        End Property

        ''' <summary>
        ''' The names differ here as well: ButtonTheme reads Buttons, and TabTheme further down
        ''' reads Tabs.
        ''' </summary>
        Friend ReadOnly Property ButtonTheme As IMASButtonTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Buttons
            End Get
        End Property

        Friend ReadOnly Property CardsTheme As IMASCardsTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Cards
            End Get
        End Property

        Friend ReadOnly Property MediaTheme As IMASMediaTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Media
            End Get
        End Property

        Friend ReadOnly Property MenuTheme As IMASMenuTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Menu
            End Get
        End Property

        Friend ReadOnly Property ScrollTheme As IMASScrollTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Scroll
            End Get
        End Property

        Friend ReadOnly Property TopBarTheme As IMASTopBarTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).TopBar
            End Get
        End Property

        Friend ReadOnly Property ToastTheme As IMASToastTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Toast
            End Get
        End Property

        Friend ReadOnly Property TooltipTheme As IMASTooltipTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Tooltip
            End Get
        End Property

        Friend ReadOnly Property CheckBoxTheme As IMASCheckBoxTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).CheckBox
            End Get
        End Property

        Friend ReadOnly Property RadioButtonTheme As IMASRadioButtonTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).RadioButton
            End Get
        End Property

        Friend ReadOnly Property ToggleSwitchTheme As IMASToggleSwitchTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).ToggleSwitch
            End Get
        End Property

        Friend ReadOnly Property TabTheme As IMASTabTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).Tabs
            End Get
        End Property

        Friend ReadOnly Property GroupBoxTheme As IMASGroupBoxTheme
            Get
                Return DRAVOLIOAppThemeContracts.Families(_theme).GroupBox
            End Get
        End Property

        ''' <summary>
        ''' Delegates entirely to PixelSnap.NormalizeDpiScale, so any change to that function
        ''' changes the Dpi of every context created afterwards.
        ''' </summary>
        Private Shared Function NormalizeDpi(dpiScale As Single) As Single
            Return PixelSnap.NormalizeDpiScale(dpiScale)
        End Function

    End Class

End Namespace
