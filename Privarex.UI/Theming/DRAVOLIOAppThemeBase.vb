' Defines the abstract base for application themes. It holds an identity (id, display name,
' version) plus two composed parts, a foundation and a set of control families. The class
' implements the public theme contract and both internal contracts itself. Every foundation and
' family member forwards to the matching member of the held object, so the base adds no values of
' its own. Because it implements both internal contracts directly, a theme derived from it passes
' the casts that rendering code performs before it reads foundation or family values.
Imports Privarex.UI.Buttons.Theming
Imports Privarex.UI.Cards.Theming
Imports Privarex.UI.Frames.Theming
Imports Privarex.UI.Identity.Theming
Imports Privarex.UI.Input.Theming
Imports Privarex.UI.Lists.Theming
Imports Privarex.UI.Media.Theming
Imports Privarex.UI.Menus.Theming
Imports Privarex.UI.Progress.Theming
Imports Privarex.UI.Scroll.Theming
Imports Privarex.UI.Tabs.Theming
Imports Privarex.UI.TopBar.Theming
Imports Privarex.UI.Toasts.Theming
Imports Privarex.UI.Tooltips.Theming
Imports Privarex.UI.Tiles.Theming
Imports System.ComponentModel

Namespace Theming

    ''' <summary>
    ''' The constructor is Friend, so any derived theme must be declared in this assembly. Outside
    ''' the assembly, theme types can only be obtained, not subclassed. EditorBrowsable Advanced
    ''' hides the type from default IntelliSense listings but does not restrict its use.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public MustInherit Class DRAVOLIOAppThemeBase
        Implements IMASAppTheme
        Implements IMASThemeFoundation
        Implements IMASThemeFamilies

        ''' <summary>
        ''' All five fields are ReadOnly and set once in the constructor, so an instance cannot
        ''' change after it is built. The foundation and families objects are held by reference and
        ''' are not copied.
        ''' </summary>
        Private ReadOnly _id As String
        Private ReadOnly _displayName As String
        Private ReadOnly _version As Integer
        Private ReadOnly _foundation As IMASThemeFoundation
        Private ReadOnly _families As IMASThemeFamilies

        ''' <summary>
        ''' Derived themes pass a fully built foundation and families pair, for example the two
        ''' parts produced together by ThemeAssembly.Build. This matters because the families are
        ''' built from that foundation.
        ''' </summary>
        Friend Sub New(
            id As String,
            displayName As String,
            version As Integer,
            foundation As IMASThemeFoundation,
            families As IMASThemeFamilies)

            ' Validation runs before any field is assigned, so a rejected composition throws
            ' before a partly initialised instance exists.
            ThemeValidator.ValidateComposition(id, displayName, version, foundation, families)

            ' Only the stored text is trimmed, after validation. For example, an id of "  dark "
            ' is stored and returned as "dark". The version is kept exactly as passed.
            _id = id.Trim()
            _displayName = displayName.Trim()
            _version = version
            _foundation = foundation
            _families = families
        End Sub

        ''' <summary>
        ''' Id, DisplayName and Version are the only Public members of the class. Everything else
        ''' here is Friend and is reached through the internal interfaces.
        ''' </summary>
        Public ReadOnly Property Id As String Implements IMASAppTheme.Id
            Get
                Return _id
            End Get
        End Property

        Public ReadOnly Property DisplayName As String Implements IMASAppTheme.DisplayName
            Get
                Return _displayName
            End Get
        End Property

        Public ReadOnly Property Version As Integer Implements IMASAppTheme.Version
            Get
                Return _version
            End Get
        End Property

        ''' <summary>
        ''' Each foundation member reads the held foundation on every call instead of caching the
        ''' result. A caller therefore sees whatever that object returns at that moment. These
        ''' members are Friend on the class, so code outside the assembly can reach them only
        ''' through a reference of the interface type.
        ''' </summary>
        Friend ReadOnly Property Background As IMASBackgroundTheme Implements IMASThemeFoundation.Background
            Get
                Return _foundation.Background
            End Get
        End Property

        Friend ReadOnly Property Brand As IMASBrandTheme Implements IMASThemeFoundation.Brand
            Get
                Return _foundation.Brand
            End Get
        End Property

        Friend ReadOnly Property Neutrals As IMASNeutralTheme Implements IMASThemeFoundation.Neutrals
            Get
                Return _foundation.Neutrals
            End Get
        End Property

        Friend ReadOnly Property Semantics As IMASSemanticTheme Implements IMASThemeFoundation.Semantics
            Get
                Return _foundation.Semantics
            End Get
        End Property

        Friend ReadOnly Property TextColors As IMASTextColorTheme Implements IMASThemeFoundation.TextColors
            Get
                Return _foundation.TextColors
            End Get
        End Property

        Friend ReadOnly Property Interaction As IMASInteractionTheme Implements IMASThemeFoundation.Interaction
            Get
                Return _foundation.Interaction
            End Get
        End Property

        ''' <summary>
        ''' The Tal and Dravolio members are separate contract members. Each one forwards to the matching
        ''' member of the foundation, never to Interaction or Surface.
        ''' </summary>
        Friend ReadOnly Property TalNeutralInteraction As IMASInteractionTheme Implements IMASThemeFoundation.TalNeutralInteraction
            Get
                Return _foundation.TalNeutralInteraction
            End Get
        End Property

        Friend ReadOnly Property TalPrimaryInteraction As IMASInteractionTheme Implements IMASThemeFoundation.TalPrimaryInteraction
            Get
                Return _foundation.TalPrimaryInteraction
            End Get
        End Property

        ''' <summary>
        ''' Surface is a slot separate from the four button-surface slots below it. Mapping one to
        ''' another would silently change what controls draw, because the type system does not catch
        ''' a swap between the four, which all share one type.
        ''' </summary>
        Friend ReadOnly Property Surface As IMASFoundationSurfaceTheme Implements IMASThemeFoundation.Surface
            Get
                Return _foundation.Surface
            End Get
        End Property

        ''' <summary>
        ''' The four surface members share the DRAVOLIOButtonSurfaceTheme type but are separate slots.
        ''' Keep each one mapped to its own foundation member.
        ''' </summary>
        Friend ReadOnly Property TalNeutralSurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.TalNeutralSurface
            Get
                Return _foundation.TalNeutralSurface
            End Get
        End Property

        Friend ReadOnly Property TalPrimarySurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.TalPrimarySurface
            Get
                Return _foundation.TalPrimarySurface
            End Get
        End Property

        Friend ReadOnly Property DravolioNeutralSurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.DravolioNeutralSurface
            Get
                Return _foundation.DravolioNeutralSurface
            End Get
        End Property

        Friend ReadOnly Property DravolioPrimarySurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.DravolioPrimarySurface
            Get
                Return _foundation.DravolioPrimarySurface
            End Get
        End Property

        Friend ReadOnly Property DravolioSubtleSurface As DRAVOLIOButtonSurfaceTheme Implements IMASThemeFoundation.DravolioSubtleSurface
            Get
                Return _foundation.DravolioSubtleSurface
            End Get
        End Property

        ''' <summary>
        ''' The family members follow the same pattern as the foundation members. Each forwards to
        ''' the held families object with no caching or fallback, so a Nothing returned by that
        ''' object reaches the caller unchanged.
        ''' </summary>
        Friend ReadOnly Property SelectorItem As IMASSelectorItemTheme Implements IMASThemeFamilies.SelectorItem
            Get
                Return _families.SelectorItem
            End Get
        End Property

        Friend ReadOnly Property List As IMASListTheme Implements IMASThemeFamilies.List
            Get
                Return _families.List
            End Get
        End Property

        Friend ReadOnly Property Input As IMASInputTheme Implements IMASThemeFamilies.Input
            Get
                Return _families.Input
            End Get
        End Property

        Friend ReadOnly Property Tile As IMASTileTheme Implements IMASThemeFamilies.Tile
            Get
                Return _families.Tile
            End Get
        End Property

        Friend ReadOnly Property Buttons As IMASButtonTheme Implements IMASThemeFamilies.Buttons
            Get
                Return _families.Buttons
            End Get
        End Property

        Friend ReadOnly Property Cards As IMASCardsTheme Implements IMASThemeFamilies.Cards
            Get
                Return _families.Cards
            End Get
        End Property

        Friend ReadOnly Property Media As IMASMediaTheme Implements IMASThemeFamilies.Media
            Get
                Return _families.Media
            End Get
        End Property

        Friend ReadOnly Property Menu As IMASMenuTheme Implements IMASThemeFamilies.Menu
            Get
                Return _families.Menu
            End Get
        End Property

        Friend ReadOnly Property Scroll As IMASScrollTheme Implements IMASThemeFamilies.Scroll
            Get
                Return _families.Scroll
            End Get
        End Property

        Friend ReadOnly Property TopBar As IMASTopBarTheme Implements IMASThemeFamilies.TopBar
            Get
                Return _families.TopBar
            End Get
        End Property

        Friend ReadOnly Property Progress As IMASProgressTheme Implements IMASThemeFamilies.Progress
            Get
                Return _families.Progress
            End Get
        End Property

        Friend ReadOnly Property SegmentedControl As IMASSegmentedControlTheme Implements IMASThemeFamilies.SegmentedControl
            Get
                Return _families.SegmentedControl
            End Get
        End Property

        Friend ReadOnly Property Toast As IMASToastTheme Implements IMASThemeFamilies.Toast
            Get
                Return _families.Toast
            End Get
        End Property

        Friend ReadOnly Property Tooltip As IMASTooltipTheme Implements IMASThemeFamilies.Tooltip
            Get
                Return _families.Tooltip
            End Get
        End Property

        ''' <summary>
        ''' CheckBox, RadioButton and ToggleSwitch are separate family slots with separate theme
        ''' types. Each reads its own member of the families object.
        ''' </summary>
        Friend ReadOnly Property CheckBox As IMASCheckBoxTheme Implements IMASThemeFamilies.CheckBox
            Get
                Return _families.CheckBox
            End Get
        End Property

        Friend ReadOnly Property RadioButton As IMASRadioButtonTheme Implements IMASThemeFamilies.RadioButton
            Get
                Return _families.RadioButton
            End Get
        End Property

        Friend ReadOnly Property ToggleSwitch As IMASToggleSwitchTheme Implements IMASThemeFamilies.ToggleSwitch
            Get
                Return _families.ToggleSwitch
            End Get
        End Property

        Friend ReadOnly Property Tabs As IMASTabTheme Implements IMASThemeFamilies.Tabs
            Get
                Return _families.Tabs
            End Get
        End Property

        Friend ReadOnly Property PanelShell As IMASPanelShellTheme Implements IMASThemeFamilies.PanelShell
            Get
                Return _families.PanelShell
            End Get
        End Property

        Friend ReadOnly Property FrameSurface As IMASFrameSurfaceTheme Implements IMASThemeFamilies.FrameSurface
            Get
                Return _families.FrameSurface
            End Get
        End Property

        Friend ReadOnly Property SurfaceChrome As IMASSurfaceChromeTheme Implements IMASThemeFamilies.SurfaceChrome
            Get
                Return _families.SurfaceChrome
            End Get
        End Property

        Friend ReadOnly Property ColorPicker As IMASColorPickerTheme Implements IMASThemeFamilies.ColorPicker
            Get
                Return _families.ColorPicker
            End Get
        End Property

        Friend ReadOnly Property GroupBox As IMASGroupBoxTheme Implements IMASThemeFamilies.GroupBox
            Get
                Return _families.GroupBox
            End Get
        End Property

        ''' <summary>
        ''' The display name appears first, followed by the id and version in parentheses. For
        ''' example, DisplayName "Dark", Id "dark" and Version 3 give "Dark (Id=dark, Version=3)".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{_displayName} (Id={_id}, Version={_version})"
        End Function

    End Class
End Namespace
