Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Rendering
    ''' <summary>
    ''' Defines <see cref="DRAVOLIOSurfaceStrength"/> values.
    ''' </summary>
    Public Enum DRAVOLIOSurfaceStrength

        ''' <summary>
        ''' Represents the ThemeDefault member.
        ''' </summary>
        ThemeDefault

        ' The overall visual weight of the surface. Maps to elevation, accent clarity,
        ' and corner style. Level1 is ultra light; Level6 is ultra strong.
        ' Default is ThemeDefault which resolves to the surface's default strength.
        Level1
        Level2
        Level3
        Level4
        Level5
        ''' <summary>
        ''' Level6 is 6, so this public enum runs from 0 to 6, the same numbers
        ''' DRAVOLIOPanelShellStrength assigns explicitly.
        ''' </summary>
        Level6


    End Enum
    ''' <summary>
    ''' The members and their order are identical to DRAVOLIOSurfaceSlot, so equal names have equal
    ''' values. Keep both lists in step.
    ''' </summary>
    Friend Enum DRAVOLIOComponentSurfaceRegion
        Unknown
        Root
        Background
        Header
        Body
        Content
        Footer
        Toolbar
        Chrome
        Overlay
        Floating
        Item
        SelectedItem
        Viewport
        Badge
        Separator
    End Enum

    ''' <summary>
    ''' Unknown is 0, so an unassigned chrome role reads Unknown.
    ''' </summary>
    Friend Enum DRAVOLIOComponentChromeRole
        Unknown
        Action
        InputField
        Chip
        Bar
        Fill
        Border
        InnerStroke
        LabelPlate
    End Enum

    ''' <summary>
    ''' InheritApplication is 0, so a source left unset inherits rather than using an authored
    ''' material.
    ''' </summary>
    Friend Enum DRAVOLIOComponentSurfaceMaterialSourceKind
        InheritApplication
        AuthoredMaterial
    End Enum

    ''' <summary>
    ''' Canonical surface role catalog used by visual component host descriptors.
    ''' Runtime adoption is still intentionally narrow, but the catalog keeps
    ''' cards, dialogs, toasts, drop-downs, popups, and picker shells on one role
    ''' vocabulary instead of divergent string identifiers.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceRole
        Unknown
        PanelShell
        Dialog
        Toast
        DropDown
        Popup
        FilePicker
        Card
        ApplicationChrome
        Control
    End Enum

    ''' <summary>
    ''' These values match DRAVOLIOComponentSurfaceRegion name for name, Unknown 0 through Separator 15.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceSlot
        Unknown
        Root
        Background
        Header
        Body
        Content
        Footer
        Toolbar
        Chrome
        Overlay
        Floating
        Item
        SelectedItem
        Viewport
        Badge
        Separator
    End Enum

    ''' <summary>
    ''' Defines <see cref="DRAVOLIOSurfaceVisualState"/> values.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceVisualState

        ''' <summary>
        ''' Represents the Normal member.
        ''' </summary>
        Normal

        ''' <summary>
        ''' Represents the Hovered member.
        ''' </summary>
        Hovered

        ''' <summary>
        ''' Represents the Pressed member.
        ''' </summary>
        Pressed

        ''' <summary>
        ''' Represents the Focused member.
        ''' </summary>
        Focused

        ''' <summary>
        ''' Represents the Disabled member.
        ''' </summary>
        Disabled
    End Enum
#Region "Surface Frame Family"
    ''' <summary>
    ''' There is no member for 0, yet a field of this type defaults to 0. An unassigned strength is
    ''' therefore not a named level.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceFrameStrength
        Level1 = 1
        Level2 = 2
        Level3 = 3
        Level4 = 4
        Level5 = 5
        Level6 = 6
    End Enum
#End Region
#Region "Surface Treatment Slot Routing"
    ''' <summary>
    ''' The values are explicit and have gaps: 4, 5, 7, 11 and 12 are unused. Do not assume a
    ''' contiguous range.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceTreatmentConsumerKind
        Unknown = 0
        ApplicationChromeSurface = 1
        PanelShellSurface = 2
        FloatingOverlaySurface = 3
        ''' <summary>
        ''' Card is 6 here, while DRAVOLIOSurfaceRole numbers Card implicitly as 7.
        ''' </summary>
        CardSurface = 6
        ToastSurface = 8
        TooltipSurface = 9
        ProgressSurface = 10
        BackgroundSurface = 13
        TopBarSurface = 14
        ToolbarSurface = 15
        GroupBoxSurface = 16
    End Enum
    ''' <summary>
    ''' Unknown is 0, so an unassigned mode applies no theme influence rule.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Unknown
        ThemeBound
        ThemeTinted
        IdentityPreserving
        AccentOnly
    End Enum

    ''' <summary>
    ''' Unknown is 0. Only the Resolved members, 1 to 4, are not blocked states.
    ''' </summary>
    Friend Enum DRAVOLIOSurfaceTreatmentCompatibilityStatus
        Unknown
        ResolvedDefaultPreservesCurrentVisual
        ResolvedOverrideReady
        ResolvedOverrideRequiresConsumerMigration
        ResolvedWithMaterialFallback
        BlockedByUnknownConsumer
        BlockedByParallelSurfacePath
        BlockedByFrameOverrideMismatch
    End Enum


#End Region
    ''' <summary>
    ''' Defines <see cref="DRAVOLIOPanelShellDensity"/> values.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellDensity

        ''' <summary>
        ''' Represents the Compact member.
        ''' </summary>
        Compact

        ''' <summary>
        ''' Represents the Normal member.
        ''' </summary>
        Normal

        ''' <summary>
        ''' Represents the Comfortable member.
        ''' </summary>
        Comfortable
    End Enum

    ''' <summary>
    ''' These are the body and lift fields of DRAVOLIOSurfaceFrameSpec in flat form, plus a colour-only
    ''' border. Stroke widths and draw flags are not included.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFramePalette
        Friend TopColor As SKColor
        Friend MidColor As SKColor
        Friend BottomColor As SKColor
        Friend WashColor As SKColor
        Friend DrawColdTint As Boolean
        Friend ColdTintColor As SKColor
        Friend ColdTintAlpha As Byte

        ''' <summary>
        ''' DrawLift defaults to False, and the lift sizes default to 0 in a new instance.
        ''' </summary>
        Friend DrawLift As Boolean
        Friend LiftTopColor As SKColor
        Friend LiftMidColor As SKColor
        Friend LiftInsetXPx As Single
        Friend LiftInsetTopPx As Single
        Friend LiftHeightPx As Single

        Friend Border As DRAVOLIOSurfaceFrameBorderPalette
    End Structure

    ''' <summary>
    ''' An unset SKColor is zero, which is fully transparent.
    ''' </summary>
    Friend Structure DRAVOLIOCardSurfaceVisualPalette
        Friend SurfaceTop As SKColor
        Friend SurfaceMid As SKColor
        Friend SurfaceBot As SKColor
        Friend Sheen As SKColor
        Friend InnerShade As SKColor
        Friend NoiseTint As SKColor
        Friend BorderOuter As SKColor
        Friend BorderInner As SKColor
        Friend ColdTint As SKColor
        Friend AccentTint As SKColor
        ''' <summary>
        ''' The three AccentT values are Single. They are independent per band and not normalised to
        ''' sum to any total.
        ''' </summary>
        Friend AccentTopT As Single
        Friend AccentMidT As Single
        Friend AccentBotT As Single
    End Structure

    ''' <summary>
    ''' The explicit values 0 to 6 equal the implicit values of the public DRAVOLIOSurfaceStrength. A
    ''' numeric cast therefore maps level to level while the two stay equal.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellStrength
        ThemeDefault = 0
        Level1 = 1
        Level2 = 2
        Level3 = 3
        Level4 = 4
        Level5 = 5
        Level6 = 6
    End Enum

    ''' <summary>
    ''' None is 0, so an unassigned layout has no header.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellHeaderLayout
        None = 0
        TitleOnly = 1
        IconTitle = 2
        TitleSubtitle = 3
        IconTitleSubtitle = 4
    End Enum

    ''' <summary>
    ''' None is 0, and the sizes rise in order from Thin at 1 to Hero at 5.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellHeaderSize
        None = 0
        Thin = 1
        Compact = 2
        Normal = 3
        Comfortable = 4
        Hero = 5
    End Enum

    ''' <summary>
    ''' None is 0, so an unassigned result means no target was hit.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellHitTarget
        None = 0
        Header = 1
        CloseButton = 2
        Content = 3
    End Enum

    ''' <summary>
    ''' Acrylic is 0 and is what an unassigned recipe reads.
    ''' </summary>
    Friend Enum DRAVOLIOPanelShellSurfaceRecipeKind
        Acrylic = 0
        ListSurface = 1
    End Enum

    ''' <summary>
    ''' The Boolean result of RequestPanelShellClose lets hosted content answer a close request
    ''' instead of being closed without a reply.
    ''' </summary>
    Friend Interface IMASPanelShellHostedContent
        Sub SetPanelShellCloseButtonInteraction(ByVal isHover As Boolean, ByVal isPressed As Boolean)
        Function RequestPanelShellClose() As Boolean
        ReadOnly Property LastPanelShellResult As DRAVOLIOPanelShellResult
        ReadOnly Property PanelShellDragEnabled As Boolean
        ReadOnly Property PanelShellCloseEnabled As Boolean
    End Interface

    ''' <summary>
    ''' Implementers must provide all four pointer handlers and the cancel method. Each handler
    ''' takes the theme context for the current call.
    ''' </summary>
    Friend Interface IMASPanelShellScrollableHostedContent

        ''' <summary>
        ''' ptPx is an SKPoint, so points arrive as Single coordinates rather than a Windows Forms
        ''' Point.
        ''' </summary>
        Function TryHandlePanelShellScrollPointerMove(
        ByVal ctx As DRAVOLIOThemeContext,
        ByVal ptPx As SKPoint) As Boolean

        Function TryHandlePanelShellScrollPointerDown(
        ByVal ctx As DRAVOLIOThemeContext,
        ByVal ptPx As SKPoint,
        ByVal button As MouseButtons) As Boolean

        Function TryHandlePanelShellScrollPointerUp(
        ByVal ctx As DRAVOLIOThemeContext,
        ByVal ptPx As SKPoint,
        ByVal button As MouseButtons) As Boolean

        ''' <summary>
        ''' delta is passed as the Integer wheel value, not as a line or pixel count.
        ''' </summary>
        Function TryHandlePanelShellScrollWheel(
        ByVal ctx As DRAVOLIOThemeContext,
        ByVal ptPx As SKPoint,
        ByVal delta As Integer) As Boolean

        ''' <summary>
        ''' Cancel takes no point or button, so the implementer must end any active scroll
        ''' interaction from its own state.
        ''' </summary>
        Sub CancelPanelShellScrollInteraction()
    End Interface

    ''' <summary>
    ''' Every colour in a new instance is transparent, and DrawColdTint is False.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameBodySpec
        Friend TopColor As SKColor
        Friend MidColor As SKColor
        Friend BottomColor As SKColor
        Friend WashColor As SKColor
        Friend DrawColdTint As Boolean
        Friend ColdTintColor As SKColor
        Friend ColdTintAlpha As Byte
    End Structure

    ''' <summary>
    ''' Draw defaults to False, so a zero-initialized lift is off.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameLiftSpec
        Friend Draw As Boolean
        Friend TopColor As SKColor
        Friend MidColor As SKColor
        Friend InsetXPx As Single
        Friend InsetTopPx As Single
        Friend HeightPx As Single
    End Structure

    ''' <summary>
    ''' This holds colours only. Widths and alphas for the same layers live in
    ''' DRAVOLIOSurfaceFrameBorderSpec.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameBorderPalette
        Friend OuterColor As SKColor
        Friend InnerColor As SKColor
        Friend HairlineColor As SKColor
        Friend GlowColor As SKColor
    End Structure

    ''' <summary>
    ''' In a new instance every Draw flag is False and every stroke width is 0.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameBorderSpec
        Friend OuterColor As SKColor
        Friend InnerColor As SKColor
        Friend HairlineColor As SKColor
        Friend GlowColor As SKColor
        Friend OuterStrokePx As Single
        Friend InnerStrokePx As Single
        Friend HairlineStrokePx As Single
        Friend GlowStrokePx As Single
        Friend InnerInsetPx As Single
        ''' <summary>
        ''' HairlineAlpha and GlowAlpha are Byte values, limited to 0 to 255.
        ''' </summary>
        Friend HairlineAlpha As Byte
        Friend GlowAlpha As Byte
        Friend GlowBlurSigmaPx As Single
        Friend DrawOuter As Boolean
        Friend DrawInner As Boolean
        Friend DrawHairline As Boolean
        Friend DrawGlow As Boolean
    End Structure

    ''' <summary>
    ''' This combines the body, lift and border specs. A default instance has every layer's draw
    ''' flag off.
    ''' </summary>
    Friend Structure DRAVOLIOSurfaceFrameSpec
        Friend Body As DRAVOLIOSurfaceFrameBodySpec
        Friend Lift As DRAVOLIOSurfaceFrameLiftSpec
        Friend Border As DRAVOLIOSurfaceFrameBorderSpec
    End Structure

    ''' <summary>
    ''' Both rects default to empty in a new instance.
    ''' </summary>
    Friend Structure DRAVOLIOReadyFormShellResult
        Friend PanelRect As SKRect
        Friend ContentRect As SKRect
    End Structure

End Namespace
