Option Strict On
Option Explicit On

Namespace Values
    ''' <summary>
    ''' How strongly the acrylic effects speak on each surface family: top band, bottom anchor,
    ''' borders, sheen and body glow. Painters read these on top of the fixed acrylic tuning.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOVisualEffectIntensityProfiles
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Signature theme presets that pick the effect intensity of a theme's background recipe.
        ''' </summary>
        Friend Enum ThemePreset
            PremiumOfficeDRAVOLIOSignature
            GreenOceanDRAVOLIOSignature
            DarkBlueNightSkyDRAVOLIOSignature
        End Enum

        ''' <summary>
        ''' Strengths lie in 0..1. TopBandEmphasis 0.18 and BottomAnchorStrength 0.14 are the neutral
        ''' points of the acrylic painters; SheenHeightMul 1 keeps the sheen band at its recipe height.
        ''' </summary>
        Friend Structure AcrylicSurfaceIntensityProfile
            Friend TopBandEmphasis As Single
            Friend BottomAnchorStrength As Single
            Friend OuterBorderStrength As Single
            Friend InnerBorderStrength As Single
            Friend SheenStrength As Single
            Friend SheenHeightMul As Single
            Friend BodyGlowStrength As Single
            Friend UseTopSheen As Boolean
            Friend UseBodyGlow As Boolean
        End Structure

        ''' <summary>
        ''' Floating glass (shells, windows, pop-ups, toasts) gets the strongest sheen and band,
        ''' inputs and check marks the quietest; families not listed get the neutral profile.
        ''' </summary>
        Friend Shared Function ResolveAcrylic(family As CommonEnums.SurfaceFamily) As AcrylicSurfaceIntensityProfile
            Select Case family
                Case CommonEnums.SurfaceFamily.PanelShell, CommonEnums.SurfaceFamily.Fenster
                    Return Create(0.42F, 0.34F, 0.62F, 0.66F, 0.72F, 1.0F, 0.35F, True, True)
                Case CommonEnums.SurfaceFamily.DropDown, CommonEnums.SurfaceFamily.Menu,
                     CommonEnums.SurfaceFamily.ContextMenu, CommonEnums.SurfaceFamily.DropDownMenu
                    Return Create(0.36F, 0.28F, 0.58F, 0.7F, 0.66F, 0.9F, 0.0F, True, False)
                Case CommonEnums.SurfaceFamily.Toast, CommonEnums.SurfaceFamily.Tooltip
                    Return Create(0.34F, 0.3F, 0.56F, 0.6F, 0.62F, 0.92F, 0.25F, True, True)
                Case CommonEnums.SurfaceFamily.TopBar
                    Return Create(0.3F, 0.22F, 0.48F, 0.52F, 0.56F, 0.86F, 0.0F, True, False)
                Case CommonEnums.SurfaceFamily.Card, CommonEnums.SurfaceFamily.GroupBox, CommonEnums.SurfaceFamily.ColorPicker
                    Return Create(0.26F, 0.22F, 0.5F, 0.56F, 0.5F, 0.88F, 0.3F, True, True)
                Case CommonEnums.SurfaceFamily.ButtonDravolio, CommonEnums.SurfaceFamily.ButtonTal,
                     CommonEnums.SurfaceFamily.TabStrip, CommonEnums.SurfaceFamily.TabItem
                    Return Create(0.24F, 0.18F, 0.5F, 0.5F, 0.48F, 0.8F, 0.0F, True, False)
                Case CommonEnums.SurfaceFamily.Chip
                    Return Create(0.2F, 0.16F, 0.46F, 0.5F, 0.44F, 0.78F, 0.0F, True, False)
                Case CommonEnums.SurfaceFamily.Input, CommonEnums.SurfaceFamily.ComboBox,
                     CommonEnums.SurfaceFamily.CheckBox, CommonEnums.SurfaceFamily.ToggleSwitch
                    Return Create(0.12F, 0.1F, 0.52F, 0.4F, 0.3F, 0.7F, 0.0F, False, False)
                Case Else
                    Return Create(0.18F, 0.14F, 0.5F, 0.5F, 0.5F, 1.0F, 0.0F, True, False)
            End Select
        End Function

        Private Shared Function Create(topBand As Single, bottomAnchor As Single, outerBorder As Single, innerBorder As Single,
                                       sheen As Single, sheenHeightMul As Single, bodyGlow As Single,
                                       useTopSheen As Boolean, useBodyGlow As Boolean) As AcrylicSurfaceIntensityProfile
            Return New AcrylicSurfaceIntensityProfile With {
                .TopBandEmphasis = topBand,
                .BottomAnchorStrength = bottomAnchor,
                .OuterBorderStrength = outerBorder,
                .InnerBorderStrength = innerBorder,
                .SheenStrength = sheen,
                .SheenHeightMul = sheenHeightMul,
                .BodyGlowStrength = bodyGlow,
                .UseTopSheen = useTopSheen,
                .UseBodyGlow = useBodyGlow
            }
        End Function
    End Class
End Namespace
