' Three small value-type records for a panel shell: five border colors, two default strength
' integers, and five divider colors. Each constructor copies its arguments into ReadOnly fields
' unchanged, so values are fixed once built. A default instance holds all-zero colors and zero
' strengths.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace Theming
''' <summary>
''' All five tones share one type, so argument order alone decides which of outer, inner, strong,
''' accent and hairline each color lands in.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> Friend Structure DRAVOLIOPanelShellBorderTheme
    Friend Sub New(
        outer As SkiaSharp.SKColor,
        inner As SkiaSharp.SKColor,
        strong As SkiaSharp.SKColor,
        accent As SkiaSharp.SKColor,
        hairline As SkiaSharp.SKColor)

        Me.Outer = outer
        Me.Inner = inner
        Me.Strong = strong
        Me.Accent = accent
        Me.Hairline = hairline
    End Sub

    Friend ReadOnly Outer As SkiaSharp.SKColor
    Friend ReadOnly Inner As SkiaSharp.SKColor
    Friend ReadOnly Strong As SkiaSharp.SKColor
    Friend ReadOnly Accent As SkiaSharp.SKColor
    Friend ReadOnly Hairline As SkiaSharp.SKColor
End Structure

''' <summary>
''' Unlike DRAVOLIOSurfaceChromeTheme, these strengths are stored as given with no 1 to 6 clamp. A
''' default instance holds 0 for both, so a reader of this structure cannot assume the range.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> Friend Structure DRAVOLIOPanelShellChromeTheme
    ''' <summary>
    ''' A value such as 9 or -2 passes through here untouched, where DRAVOLIOSurfaceChromeTheme
    ''' would turn it into 6 or 1.
    ''' </summary>
    Friend Sub New(
        defaultBorderStrength As Integer,
        defaultSurfaceStrength As Integer)

        Me.DefaultBorderStrength = defaultBorderStrength
        Me.DefaultSurfaceStrength = defaultSurfaceStrength
    End Sub

    Friend ReadOnly DefaultBorderStrength As Integer
    Friend ReadOnly DefaultSurfaceStrength As Integer
End Structure

''' <summary>
''' Holds a light and dark divider pair plus an accent, and separate colors for header and content
''' separators, all stored unchanged.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> Friend Structure DRAVOLIOPanelShellDividerTheme
    Friend Sub New(
        light As SkiaSharp.SKColor,
        dark As SkiaSharp.SKColor,
        accent As SkiaSharp.SKColor,
        headerSeparator As SkiaSharp.SKColor,
        contentSeparator As SkiaSharp.SKColor)

        Me.Light = light
        Me.Dark = dark
        Me.Accent = accent
        Me.HeaderSeparator = headerSeparator
        Me.ContentSeparator = contentSeparator
    End Sub

    Friend ReadOnly Light As SkiaSharp.SKColor
    Friend ReadOnly Dark As SkiaSharp.SKColor
    Friend ReadOnly Accent As SkiaSharp.SKColor
    Friend ReadOnly HeaderSeparator As SkiaSharp.SKColor
    Friend ReadOnly ContentSeparator As SkiaSharp.SKColor
End Structure
End Namespace
