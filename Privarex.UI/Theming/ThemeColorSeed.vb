Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports SkiaSharp

Namespace Theming
    ''' <summary>
    ''' The raw colours a preset starts from. ThemeColorsFactory pulls every one of them into a
    ''' fixed perceptual window, so a seed sets hue and ordering rather than exact tones.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class ThemeColorSeed

        Friend Property Primary As SKColor
        Friend Property PrimaryStrong As SKColor
        Friend Property PrimarySoft As SKColor
        Friend Property Secondary As SKColor
        Friend Property SecondarySoft As SKColor
        Friend Property Silver As SKColor
        Friend Property SilverSoft As SKColor
        Friend Property Highlight As SKColor

        Friend Property Neutral0 As SKColor
        Friend Property Neutral1 As SKColor
        Friend Property Neutral2 As SKColor
        Friend Property Neutral3 As SKColor
        Friend Property BorderSubtle As SKColor
        Friend Property BorderDefault As SKColor
        Friend Property BorderStrong As SKColor
        Friend Property MetallicSoft As SKColor
        Friend Property MetallicEdge As SKColor

        Friend Property TextPrimary As SKColor
        Friend Property ShadowBase As SKColor
        Friend Property Success As SKColor
        Friend Property Warning As SKColor
        Friend Property Danger As SKColor

        ''' <summary>
        ''' Brand seeds come from the preset's signature menu bar ramp (soft, mid, strong, deep and
        ''' indicator). Neutral, border, text and shadow seeds come from the neutral surface chrome
        ''' that the chrome factory builds without a panel shell or frame theme; they are made
        ''' opaque because the perceptual windows keep alpha. The status seeds are the middle stops
        ''' of the signature progress fills.
        ''' </summary>
        Friend Shared Function FromSignaturePalettes(preset As DRAVOLIOSignatureMenuBarPalettePreset) As ThemeColorSeed
            Dim ramp = DRAVOLIOSignatureMenuThemeRecipeFactory.ResolveMenuBarRamp(preset)
            Dim chrome As IMASSurfaceChromeTheme = DRAVOLIOSignatureSurfaceChromeThemeFactory.Create(Nothing, Nothing)

            Dim light = chrome.HeaderTop.WithAlpha(255)
            Dim mid = chrome.HeaderMid.WithAlpha(255)
            Dim deep = chrome.HeaderBottom.WithAlpha(255)
            Dim detail = chrome.TextDetail.WithAlpha(255)
            Dim progressFill = DRAVOLIOSignatureProgressThemeRecipeFactory.CreateFill()

            Return New ThemeColorSeed With {
                .Primary = ramp.Mid,
                .PrimaryStrong = ramp.Deep,
                .PrimarySoft = ramp.Soft,
                .Secondary = ramp.Strong,
                .SecondarySoft = ramp.Soft,
                .Silver = deep,
                .SilverSoft = light,
                .Highlight = ramp.Indicator,
                .Neutral0 = light,
                .Neutral1 = mid,
                .Neutral2 = deep,
                .Neutral3 = detail,
                .BorderSubtle = deep,
                .BorderDefault = detail,
                .BorderStrong = chrome.TextSubtitle.WithAlpha(255),
                .MetallicSoft = light,
                .MetallicEdge = detail,
                .TextPrimary = chrome.TextTitle.WithAlpha(255),
                .ShadowBase = chrome.ShadowBase.WithAlpha(255),
                .Success = progressFill.Success.Mid,
                .Warning = progressFill.Warning.Mid,
                .Danger = progressFill.Danger.Mid
            }
        End Function

    End Class
End Namespace
