' Menu bar palette presets; PremiumOffice, value zero, is the unassigned default.
Namespace Theming
    Friend Enum DRAVOLIOSignatureMenuBarPalettePreset
        PremiumOffice
        GreenOcean
        DarkBlueNightSky
    End Enum
End Namespace
