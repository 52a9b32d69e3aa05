' Declares the vocabulary of the component architecture. It has interfaces through which
' components expose their descriptors and relations and renderers expose their resolved contract.
' It also has the enums for capabilities, interaction states and the visual roles a component can
' take. Capability and interaction state are flag sets combined with Or and tested with And, while
' the other enums hold one value at a time. Several role enums share names but not numbers, so
' conversions between them go by name.
Namespace Architecture
    Friend Interface IMASComponentRegistrationProvider
        Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor)
    End Interface

    Friend Interface IMASComponentRelationProvider
        Function GetRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration)
    End Interface

    Friend Interface IMASContractAwareRenderer
        ReadOnly Property ArchitectureContract As DRAVOLIOResolvedComponentContract
    End Interface

    Friend Enum DRAVOLIOArchitectureValidationSeverity
        Info = 0
        Warning = 1
        [Error] = 2
    End Enum

    ''' <summary>
    ''' Each member is a distinct power of two from 1 (bit 0) up to 67108864 (bit 26), so any
    ''' combination fits in the Integer backing type. For example, PointerInput Or KeyboardInput Or
    ''' Focusable is 1 + 2 + 8 = 11, and None (0) means no capability at all.
    ''' </summary>
    <Flags>
    Friend Enum DRAVOLIOCapability
        None = 0
        PointerInput = 1
        KeyboardInput = 2
        TextInput = 4
        Focusable = 8
        Selectable = 16
        Toggleable = 32
        Draggable = 64
        Scrollable = 128
        OverlayHost = 256
        OverlayContent = 512
        Popup = 1024
        Dialog = 2048
        Navigation = 4096
        Composite = 8192
        Container = 16384
        ListPresentation = 32768
        TreePresentation = 65536
        TilePresentation = 131072
        TextEditing = 262144
        NumericEditing = 524288
        PathEditing = 1048576
        SearchEditing = 2097152
        PasswordEditing = 4194304
        ColorEditing = 8388608
        FileBrowsing = 16777216
        FilePicking = 33554432
        FloatContent = 67108864
    End Enum

    Friend Enum DRAVOLIOComponentCategory
        Control = 0
        OverlayContent = 1
        PopupContent = 2
        Shell = 3
        MenuContent = 4
        HostContent = 5
        InternalSurface = 6
        DialogContent = 7
        ToastContent = 8
        TooltipContent = 9
        CompositeContent = 10
        FloatContent = 11
    End Enum

    ''' <summary>
    ''' Unknown is 0, so a relation declared without a kind reads as Unknown.
    ''' </summary>
    Friend Enum DRAVOLIOComponentRelationKind
        Unknown = 0
        Contains = 1
        Hosts = 2
        Opens = 3
        Uses = 4
        DependsOn = 5
        ProvidesSurface = 6
        InheritsContract = 7
        CompositeChild = 8
    End Enum

    ''' <summary>
    ''' The names overlap DRAVOLIOOverlayRole but the numbers differ (Toast is 10 here and 4 there), so
    ''' convert by name, not by cast.
    ''' </summary>
    Friend Enum DRAVOLIOFloatRole
        None = 0
        Popup = 1
        Dialog = 2
        Blocking = 3
        Picker = 4
        Panel = 5
        Menu = 6
        Tooltip = 7
        Flyout = 8
        Explorer = 9
        Toast = 10
    End Enum

    Friend Enum DRAVOLIOFocusRole
        None = 0
        NotFocusable = 1
        Focusable = 2
        FocusScope = 3
        ModalFocusScope = 4
    End Enum

    Friend Enum DRAVOLIOInputRole
        None = 0
        Passive = 1
        PointerOnly = 2
        KeyboardOnly = 3
        PointerAndKeyboard = 4
        TextInput = 5
        RoutedContainer = 6
        IMETextInput = 7
    End Enum

    Friend Enum DRAVOLIOInteractionRole
        None = 0
        Passive = 1
        Button = 2
        Input = 3
        Selectable = 4
        Menu = 5
        Floating = 6
        Scrollable = 7
        Draggable = 8
        Composite = 9
    End Enum

    ''' <summary>
    ''' Bits run from 1 to 262144 (bit 18). Enabled and Disabled are separate bits, as are Opened
    ''' and Closed, so one value can carry both or neither. The enum itself does not keep them
    ''' exclusive, and testing one bit says nothing about the other.
    ''' </summary>
    <Flags>
    Friend Enum DRAVOLIOInteractionState
        None = 0
        Visible = 1
        Enabled = 2
        Hovered = 4
        Pressed = 8
        Focused = 16
        Selected = 32
        Checked = 64
        Expanded = 128
        Dragging = 256
        Editing = 512
        Busy = 1024
        Loading = 2048
        Invalid = 4096
        ReadOnlyState = 8192
        Active = 16384
        Disabled = 32768
        Opened = 65536
        Closed = 131072
        Modal = 262144
    End Enum

    Friend Enum DRAVOLIOMaterialRole
        None = 0
        Control = 1
        Action = 2
        Input = 3
        ListSurface = 4
        Popup = 5
        Shell = 6
        Panel = 7
        Dialog = 8
        Toast = 9
        Tooltip = 10
    End Enum

    ''' <summary>
    ''' ContextMenu exists only here, while only DRAVOLIOFloatRole has Picker, Panel and Explorer,
    ''' so a name-based conversion between the two has no match for those members.
    ''' </summary>
    Friend Enum DRAVOLIOOverlayRole
        None = 0
        Popup = 1
        Dialog = 2
        Blocking = 3
        Toast = 4
        Tooltip = 5
        ContextMenu = 6
        Menu = 7
        Flyout = 8
    End Enum

    ''' <summary>
    ''' None is 2, not 0, so a default or unset value reads as SurfaceFamily.
    ''' </summary>
    Friend Enum DRAVOLIORadiusRole
        SurfaceFamily = 0
        Capsule = 1
        None = 2
    End Enum

    ''' <summary>
    ''' Values come in numbered bands with gaps between them: 1 to 3 for background and surface,
    ''' then the 10s, 20s, 30s and 40s, then 50 and the 60s. If layers are ordered by number, Debug
    ''' at 999 comes after all others.
    ''' </summary>
    Friend Enum DRAVOLIORenderLayer
        None = 0
        Background = 1
        Surface = 2
        Acrylic = 3
        Border = 10
        PremiumBorder = 11
        Shadow = 20
        InnerShadow = 21
        Content = 30
        Text = 31
        Glyph = 32
        Image = 33
        Selection = 40
        Hover = 41
        Pressed = 42
        Focus = 43
        Disabled = 44
        ScrollIndicators = 50
        FloatingDim = 60
        FloatingChrome = 61
        Debug = 999
    End Enum

    Friend Enum DRAVOLIOShadowRole
        None = 0
        Control = 1
        Soft = 2
        Floating = 3
        Popup = 4
        Shell = 5
        Dialog = 6
        Toast = 7
        Tooltip = 8
    End Enum

    Friend Enum DRAVOLIOTypographyRole
        None = 0
        Body = 1
        Caption = 2
        Button = 3
        Menu = 4
        Title = 5
        Header = 6
        Code = 7
    End Enum

    Friend Enum PrivarexUIColorRole
        None = 0
        TextBody = 1
        TextMuted = 2
        TextTitle = 3
        TextOnAccent = 4
        Border = 5
        BorderStrong = 6
        Accent = 7
        AccentSoft = 8
        Danger = 9
        Warning = 10
        Success = 11
        Selection = 12
        Icon = 13
        IconMuted = 14
    End Enum

    Friend Enum PrivarexUIStateRole
        None = 0
        Passive = 1
        Interactive = 2
        Selectable = 3
        Editable = 4
        Destructive = 5
        Navigation = 6
    End Enum

    Friend Enum PrivarexUISurfaceRole
        None = 0
        Control = 1
        Button = 2
        Input = 3
        Panel = 4
        Popup = 5
        Menu = 6
        Dialog = 7
        Shell = 8
        Acrylic = 9
        Overlay = 10
        List = 11
        Toast = 12
        Tooltip = 13
        Header = 14
    End Enum
End Namespace
