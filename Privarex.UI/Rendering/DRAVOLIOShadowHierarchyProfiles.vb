' Maps surface families to elevation tiers, and tiers to fixed sets of shadow values, plus two
' standalone ambient specs. A caller first gets a tier from a SurfaceFamily with
' ResolveLayeredTier or ResolveOuterTier. It then passes that tier to ResolveLayeredProfile or
' ResolveOuterProfile to get a two-layer or single-layer profile. For example, Card resolves to
' Floating, whose layered profile has SigmaA_Dip 10.4 and PadMinPx 18. Card profiles and the
' ambient specs take no tier and return constants directly. No state is shared: every call builds
' a new value from literals.
Option Strict On
Option Explicit On

Imports Privarex.UI.Values

Namespace Rendering

    ''' <summary>
    ''' Holds only shared lookup functions; the private constructor stops instances from being
    ''' created.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOShadowHierarchyProfiles

        Private Sub New()
        End Sub

        ''' <summary>
        ''' In the tables below, each step up from Hairline to Overlay has a larger sigma and an
        ''' equal or larger minimum pad, in both the layered and outer profiles. None has no table
        ''' entry and falls through to the empty profiles.
        ''' </summary>
        Friend Enum ElevationTier
            None = 0
            Hairline = 1
            Compact = 2
            Raised = 3
            Floating = 4
            Overlay = 5
        End Enum

        ''' <summary>
        ''' Two stacked shadows, A and B, each with its own sigma, alpha and vertical offset, plus
        ''' one pair of pad fields for the profile. In every tier table, layer A has the larger
        ''' sigma, alpha and offset.
        ''' </summary>
        Friend Structure LayeredProfile
            Friend SigmaA_Dip As Single
            Friend AlphaA As Integer
            Friend OffY_A_Dip As Single

            Friend SigmaB_Dip As Single
            Friend AlphaB As Integer
            Friend OffY_B_Dip As Single

            Friend PadMinPx As Integer
            Friend PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Single-shadow counterpart of LayeredProfile. For the same tier, its sigma is below
        ''' LayeredProfile's SigmaA_Dip, for example 5.1 against 8.4 for Raised.
        ''' </summary>
        Friend Structure OuterProfile
            Friend SigmaDip As Single
            Friend Alpha As Integer
            Friend OffsetYDip As Single
            Friend PadMinPx As Integer
            Friend PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Has the same fields as LayeredProfile but is a distinct type, so a card value cannot be
        ''' used where a LayeredProfile is expected without copying the fields one by one.
        ''' </summary>
        Friend Structure CardProfile
            Friend SigmaA_Dip As Single
            Friend AlphaA As Integer
            Friend OffY_A_Dip As Single
            Friend SigmaB_Dip As Single
            Friend AlphaB As Integer
            Friend OffY_B_Dip As Single
            Friend PadMinPx As Integer
            Friend PadSigmaMul As Single
        End Structure

        ''' <summary>
        ''' Returns the tier whose layered profile a surface family uses. Any family not listed,
        ''' including values outside the enum, gets None and so ends up with EmptyLayeredProfile.
        ''' </summary>
        Friend Shared Function ResolveLayeredTier(fam As CommonEnums.SurfaceFamily) As ElevationTier
            Select Case fam
                Case CommonEnums.SurfaceFamily.Tile, CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate, CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.TopBar
                    Return ElevationTier.Raised
                Case CommonEnums.SurfaceFamily.Card, CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.ListBox, CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker, CommonEnums.SurfaceFamily.DataGrid,
                     CommonEnums.SurfaceFamily.PropertyGrid, CommonEnums.SurfaceFamily.Media,
                     CommonEnums.SurfaceFamily.ColorPickerPreview
                    Return ElevationTier.Floating
                Case CommonEnums.SurfaceFamily.Toast, CommonEnums.SurfaceFamily.Tooltip,
                     CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu, CommonEnums.SurfaceFamily.PanelShell,
                     CommonEnums.SurfaceFamily.Fenster, CommonEnums.SurfaceFamily.DropDown
                    Return ElevationTier.Overlay
                Case CommonEnums.SurfaceFamily.CheckBox, CommonEnums.SurfaceFamily.RadioButton,
                     CommonEnums.SurfaceFamily.ScrollBar, CommonEnums.SurfaceFamily.ProgressBar,
                     CommonEnums.SurfaceFamily.ToggleSwitch, CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox, CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerMarker, CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch
                    ' Small controls and color picker parts get the lightest tier that still casts
                    ' a shadow.
                    Return ElevationTier.Hairline
                ' Besides the named members, the raw values 10 and 11 of SurfaceFamily are cast in
                ' here, so they also resolve to Compact.
                Case CommonEnums.SurfaceFamily.Chip, CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.ButtonTal, CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.TabStrip, CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.Chart,
                     CType(10, CommonEnums.SurfaceFamily), CType(11, CommonEnums.SurfaceFamily)
                    Return ElevationTier.Compact
                Case Else
                    Return ElevationTier.None
            End Select
        End Function

        ''' <summary>
        ''' Carries the same family-to-tier table as ResolveLayeredTier, case for case. A change to
        ''' one mapping needs the same change here to keep layered and outer shadows on matching
        ''' tiers.
        ''' </summary>
        Friend Shared Function ResolveOuterTier(fam As CommonEnums.SurfaceFamily) As ElevationTier
            Select Case fam
                Case CommonEnums.SurfaceFamily.Tile, CommonEnums.SurfaceFamily.TileBox,
                     CommonEnums.SurfaceFamily.GroupBoxTitlePlate, CommonEnums.SurfaceFamily.SelectorItem,
                     CommonEnums.SurfaceFamily.TopBar
                    Return ElevationTier.Raised
                Case CommonEnums.SurfaceFamily.Card, CommonEnums.SurfaceFamily.ListSurface,
                     CommonEnums.SurfaceFamily.ListBox, CommonEnums.SurfaceFamily.GroupBox,
                     CommonEnums.SurfaceFamily.ColorPicker, CommonEnums.SurfaceFamily.DataGrid,
                     CommonEnums.SurfaceFamily.PropertyGrid, CommonEnums.SurfaceFamily.Media,
                     CommonEnums.SurfaceFamily.ColorPickerPreview
                    Return ElevationTier.Floating
                Case CommonEnums.SurfaceFamily.Toast, CommonEnums.SurfaceFamily.Tooltip,
                     CommonEnums.SurfaceFamily.Menu, CommonEnums.SurfaceFamily.ContextMenu,
                     CommonEnums.SurfaceFamily.DropDownMenu, CommonEnums.SurfaceFamily.PanelShell,
                     CommonEnums.SurfaceFamily.Fenster, CommonEnums.SurfaceFamily.DropDown
                    Return ElevationTier.Overlay
                Case CommonEnums.SurfaceFamily.CheckBox, CommonEnums.SurfaceFamily.RadioButton,
                     CommonEnums.SurfaceFamily.ScrollBar, CommonEnums.SurfaceFamily.ProgressBar,
                     CommonEnums.SurfaceFamily.ToggleSwitch, CommonEnums.SurfaceFamily.Row,
                     CommonEnums.SurfaceFamily.ColorPickerSVBox, CommonEnums.SurfaceFamily.ColorPickerHueBar,
                     CommonEnums.SurfaceFamily.ColorPickerMarker, CommonEnums.SurfaceFamily.ColorPickerSlot,
                     CommonEnums.SurfaceFamily.ColorPickerSwatch
                    Return ElevationTier.Hairline
                Case CommonEnums.SurfaceFamily.Chip, CommonEnums.SurfaceFamily.SegmentedControl,
                     CommonEnums.SurfaceFamily.ButtonTal, CommonEnums.SurfaceFamily.ButtonDravolio,
                     CommonEnums.SurfaceFamily.TabStrip, CommonEnums.SurfaceFamily.TabItem,
                     CommonEnums.SurfaceFamily.Chart,
                     CType(10, CommonEnums.SurfaceFamily), CType(11, CommonEnums.SurfaceFamily)
                    Return ElevationTier.Compact
                Case Else
                    Return ElevationTier.None
            End Select
        End Function

        ''' <summary>
        ''' Builds a fresh LayeredProfile on each call from the tier's literals. Because it is a
        ''' structure, the caller receives its own copy and may change it freely. For example,
        ''' Raised gives SigmaA_Dip 8.4 with AlphaA 17, and SigmaB_Dip 2.4 with AlphaB 15.
        ''' </summary>
        Friend Shared Function ResolveLayeredProfile(tier As ElevationTier) As LayeredProfile
            Select Case tier
                Case ElevationTier.Hairline
                    Return New LayeredProfile With {
                .SigmaA_Dip = 3.0F, .AlphaA = 9, .OffY_A_Dip = 0.2F,
                .SigmaB_Dip = 1.0F, .AlphaB = 7, .OffY_B_Dip = 0.05F,
                .PadMinPx = 8, .PadSigmaMul = 2.95F
            }
                Case ElevationTier.Compact
                    Return New LayeredProfile With {
                .SigmaA_Dip = 6.4F, .AlphaA = 15, .OffY_A_Dip = 0.72F,
                .SigmaB_Dip = 1.9F, .AlphaB = 12, .OffY_B_Dip = 0.14F,
                .PadMinPx = 12, .PadSigmaMul = 3.4F
            }
                Case ElevationTier.Raised
                    Return New LayeredProfile With {
                .SigmaA_Dip = 8.4F, .AlphaA = 17, .OffY_A_Dip = 1.02F,
                .SigmaB_Dip = 2.4F, .AlphaB = 15, .OffY_B_Dip = 0.22F,
                .PadMinPx = 14, .PadSigmaMul = 3.6F
            }
                ' Layer A alpha here (30) is above Overlay's (24), so tier order does not imply
                ' alpha order for layer A, even though sigma and offset do rise.
                Case ElevationTier.Floating
                    Return New LayeredProfile With {
                .SigmaA_Dip = 10.4F, .AlphaA = 30, .OffY_A_Dip = 1.48F,
                .SigmaB_Dip = 3.1F, .AlphaB = 18, .OffY_B_Dip = 0.32F,
                .PadMinPx = 18, .PadSigmaMul = 3.95F
            }
                Case ElevationTier.Overlay
                    Return New LayeredProfile With {
                .SigmaA_Dip = 12.2F, .AlphaA = 24, .OffY_A_Dip = 1.92F,
                .SigmaB_Dip = 3.7F, .AlphaB = 21, .OffY_B_Dip = 0.42F,
                .PadMinPx = 22, .PadSigmaMul = 4.2F
            }
                ' None and any unlisted value land here. The result has zero sigma, alpha and
                ' offset on both layers but keeps PadMinPx 10 and PadSigmaMul 3.
                Case Else
                    Return EmptyLayeredProfile()
            End Select
        End Function

        ''' <summary>
        ''' Outer counterpart of ResolveLayeredProfile, with one shadow per tier. Compact's PadMinPx
        ''' is 10 here against 12 in the layered table; every other tier has the same minimum pad in
        ''' both.
        ''' </summary>
        Friend Shared Function ResolveOuterProfile(tier As ElevationTier) As OuterProfile
            Select Case tier
                Case ElevationTier.Hairline
                    Return New OuterProfile With {
                .SigmaDip = 2.1F, .Alpha = 7, .OffsetYDip = 0.08F,
                .PadMinPx = 8, .PadSigmaMul = 2.85F
            }
                Case ElevationTier.Compact
                    Return New OuterProfile With {
                .SigmaDip = 3.8F, .Alpha = 11, .OffsetYDip = 0.26F,
                .PadMinPx = 10, .PadSigmaMul = 3.15F
            }
                Case ElevationTier.Raised
                    Return New OuterProfile With {
                .SigmaDip = 5.1F, .Alpha = 13, .OffsetYDip = 0.46F,
                .PadMinPx = 14, .PadSigmaMul = 3.35F
            }
                Case ElevationTier.Floating
                    Return New OuterProfile With {
                .SigmaDip = 6.9F, .Alpha = 17, .OffsetYDip = 0.84F,
                .PadMinPx = 18, .PadSigmaMul = 3.6F
            }
                Case ElevationTier.Overlay
                    Return New OuterProfile With {
                .SigmaDip = 8.8F, .Alpha = 22, .OffsetYDip = 1.28F,
                .PadMinPx = 22, .PadSigmaMul = 3.9F
            }
                ' Same fallback as the layered resolver: zero shadow values, with pad 10 and
                ' multiplier 3.
                Case Else
                    Return EmptyOuterProfile()
            End Select
        End Function

        ''' <summary>
        ''' Ignores the tier tables. The primary card (secondary False, the default) is the stronger
        ''' of the two: SigmaA_Dip 12.8, AlphaA 21 and PadMinPx 18, against 11.0, 18 and 16 for
        ''' secondary.
        ''' </summary>
        Friend Shared Function ResolveCardProfile(Optional secondary As Boolean = False) As CardProfile
            ' The early return keeps the two literal sets apart; only True selects the lighter
            ' set.
            If secondary Then
                Return New CardProfile With {
                .SigmaA_Dip = 11.0F, .AlphaA = 18, .OffY_A_Dip = 1.18F,
                .SigmaB_Dip = 3.0F, .AlphaB = 15, .OffY_B_Dip = 0.24F,
                .PadMinPx = 16, .PadSigmaMul = 4.0F
            }
            End If
            Return New CardProfile With {
                .SigmaA_Dip = 12.8F, .AlphaA = 21, .OffY_A_Dip = 1.42F,
                .SigmaB_Dip = 3.45F, .AlphaB = 17, .OffY_B_Dip = 0.3F,
                .PadMinPx = 18, .PadSigmaMul = 4.15F
            }
        End Function

        ''' <summary>
        ''' Used by the Case Else branch of ResolveLayeredProfile. Its nonzero pad values mean the
        ''' fallback differs from an all-zero New LayeredProfile(), which is what the default
        ''' structure alone would give.
        ''' </summary>
        Private Shared Function EmptyLayeredProfile() As LayeredProfile
            Return New LayeredProfile() With {
                .SigmaA_Dip = 0F, .AlphaA = 0, .OffY_A_Dip = 0F,
                .SigmaB_Dip = 0F, .AlphaB = 0, .OffY_B_Dip = 0F,
                .PadMinPx = 10, .PadSigmaMul = 3.0F
            }
        End Function

        ''' <summary>
        ''' Outer counterpart of EmptyLayeredProfile, with the same pad 10 and multiplier 3.
        ''' </summary>
        Private Shared Function EmptyOuterProfile() As OuterProfile
            Return New OuterProfile() With {
                .SigmaDip = 0F, .Alpha = 0, .OffsetYDip = 0F,
                .PadMinPx = 10, .PadSigmaMul = 3.0F
            }
        End Function

    End Class

    ''' <summary>
    ''' Tier-independent shadows for two specific surfaces, returned as DRAVOLIOShadowSpec rather
    ''' than the structures above. Both have zero vertical offset and a pad multiplier of 3.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOAmbientSurfaceShadowProfiles

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The weaker of the two ambient specs: sigma 7, alpha 26 and minimum pad 10.
        ''' </summary>
        Friend Shared Function ResolveWovenSlate() As DRAVOLIOShadowSpec
            Return New DRAVOLIOShadowSpec() With {
                .SigmaDip = 7.0F,
                .Alpha = 26,
                .OffsetYDip = 0.0F,
                .PadMinPx = 10,
                .PadSigmaMul = 3.0F
            }
        End Function

        ''' <summary>
        ''' Stronger than ResolveWovenSlate in sigma, alpha and minimum pad. A new spec is built on
        ''' every call, so each caller gets its own value to change.
        ''' </summary>
        Friend Shared Function ResolveCoolDialogShell() As DRAVOLIOShadowSpec
            Return New DRAVOLIOShadowSpec() With {
                .SigmaDip = 10.0F,
                .Alpha = 36,
                .OffsetYDip = 0.0F,
                .PadMinPx = 12,
                .PadSigmaMul = 3.0F
            }
        End Function

    End Class

End Namespace
