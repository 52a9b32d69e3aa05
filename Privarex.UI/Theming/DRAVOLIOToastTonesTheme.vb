Option Strict On
Option Explicit On

Namespace Theming
    ''' <summary>
    ''' Toast tone palettes, one per status.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOToastTonesTheme

        ''' <summary>
        ''' Stores the five palettes in status order: neutral, info, success, warning, danger. The
        ''' palettes are passed through without any validation or derivation, so each status must be
        ''' supplied by the caller.
        ''' </summary>
        Friend Sub New(neutral As ToastTonePaletteTheme,
                       info As ToastTonePaletteTheme,
                       success As ToastTonePaletteTheme,
                       warning As ToastTonePaletteTheme,
                       danger As ToastTonePaletteTheme)
            _Neutral = neutral
            _Info = info
            _Success = success
            _Warning = warning
            _Danger = danger
        End Sub

        ''' <summary>
        ''' Each status has its own read-only property set only in the constructor. Which palette a
        ''' given toast uses is decided by whoever reads these, not here.
        ''' </summary>
        Friend ReadOnly Property Neutral As ToastTonePaletteTheme
        Friend ReadOnly Property Info As ToastTonePaletteTheme
        Friend ReadOnly Property Success As ToastTonePaletteTheme
        Friend ReadOnly Property Warning As ToastTonePaletteTheme
        Friend ReadOnly Property Danger As ToastTonePaletteTheme

    End Class
End Namespace
