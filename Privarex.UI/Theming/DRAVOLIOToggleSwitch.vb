' Holds the colors for a themed toggle switch. A track class keeps a top, bottom and border color
' for each of the off, on and disabled states. A recipe class bundles a track theme with a thumb
' theme and a text theme. The recipe refuses Nothing for any part, so a built recipe always has
' all three.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace Theming
''' <summary>
''' Internal low-level tone record used by the themed toggle switch.
''' This remains DRAVOLIO*-prefixed and truthful to the track role it represents.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class DRAVOLIOToggleSwitchTrackTheme
    ''' <summary>
    ''' Takes nine positional SKColor arguments in off, on, disabled order, each as top, bottom,
    ''' border, and stores them unchanged.
    ''' </summary>
    Friend Sub New(
        offTop As SkiaSharp.SKColor,
        offBottom As SkiaSharp.SKColor,
        offBorder As SkiaSharp.SKColor,
        onTop As SkiaSharp.SKColor,
        onBottom As SkiaSharp.SKColor,
        onBorder As SkiaSharp.SKColor,
        disabledTop As SkiaSharp.SKColor,
        disabledBottom As SkiaSharp.SKColor,
        disabledBorder As SkiaSharp.SKColor)
        _OffTop = offTop
        _OffBottom = offBottom
        _OffBorder = offBorder
        _OnTop = onTop
        _OnBottom = onBottom
        _OnBorder = onBorder
        _DisabledTop = disabledTop
        _DisabledBottom = disabledBottom
        _DisabledBorder = disabledBorder
    End Sub

    ''' <summary>
    ''' These read-only auto-properties are set only by the constructor, so the track colors are
    ''' fixed once built.
    ''' </summary>
    Friend ReadOnly Property OffTop As SkiaSharp.SKColor
    Friend ReadOnly Property OffBottom As SkiaSharp.SKColor
    Friend ReadOnly Property OffBorder As SkiaSharp.SKColor
    Friend ReadOnly Property OnTop As SkiaSharp.SKColor
    Friend ReadOnly Property OnBottom As SkiaSharp.SKColor
    Friend ReadOnly Property OnBorder As SkiaSharp.SKColor
    Friend ReadOnly Property DisabledTop As SkiaSharp.SKColor
    Friend ReadOnly Property DisabledBottom As SkiaSharp.SKColor
    Friend ReadOnly Property DisabledBorder As SkiaSharp.SKColor
End Class

''' <summary>
''' Internal toggle-switch recipe. The switch family keeps its own recipe so
''' it does not leak toggle-specific concepts into the broader shell wiring path.
''' </summary>
Friend NotInheritable Class ToggleSwitchThemeRecipe
    Friend Sub New(track As DRAVOLIOToggleSwitchTrackTheme,
               thumb As DRAVOLIOToggleSwitchThumbTheme,
               text As DRAVOLIOToggleSwitchTextTheme)
        ' All three checks run before any field is set, so a failing call throws
        ' ArgumentNullException naming the missing part and leaves no partly filled recipe.
        If track Is Nothing Then Throw New ArgumentNullException(NameOf(track))
        If thumb Is Nothing Then Throw New ArgumentNullException(NameOf(thumb))
        If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))

        _track = track
        _thumb = thumb
        _text = text
    End Sub

    Friend ReadOnly Property Track As DRAVOLIOToggleSwitchTrackTheme
        Get
            Return _track
        End Get
    End Property

    Friend ReadOnly Property Thumb As DRAVOLIOToggleSwitchThumbTheme
        Get
            Return _thumb
        End Get
    End Property

    Friend ReadOnly Property Text As DRAVOLIOToggleSwitchTextTheme
        Get
            Return _text
        End Get
    End Property

    ''' <summary>
    ''' Written only in the constructor after the checks, so Track, Thumb and Text never return
    ''' Nothing.
    ''' </summary>
    Private ReadOnly _track As DRAVOLIOToggleSwitchTrackTheme
    Private ReadOnly _thumb As DRAVOLIOToggleSwitchThumbTheme
    Private ReadOnly _text As DRAVOLIOToggleSwitchTextTheme

End Class
End Namespace
