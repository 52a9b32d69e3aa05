' Holds the colors and default strengths for surface chrome: a header gradient with sheen and
' separator, five text colors, three shadow colors, a light and dark divider, and a glow. It
' implements IMASSurfaceChromeTheme with read-only auto-properties whose backing fields are set
' once in the constructor. The sixteen colors are stored as given. Only the two strength integers
' change on the way in, clamped by ClampStrength into 1 through 6.
Imports SkiaSharp

Namespace Theming
Friend NotInheritable Class DRAVOLIOSurfaceChromeTheme
    Implements IMASSurfaceChromeTheme

    Friend Sub New(
       headerTop As SKColor,
       headerMid As SKColor,
       headerBottom As SKColor,
       headerSheen As SKColor,
       headerSeparator As SKColor,
       textTitle As SKColor,
       textSubtitle As SKColor,
       textIcon As SKColor,
       textDetail As SKColor,
       textAccent As SKColor,
       shadowBase As SKColor,
       shadowAmbient As SKColor,
       shadowContact As SKColor,
       defaultBorderStrength As Integer,
       defaultSurfaceStrength As Integer,
       dividerLight As SKColor,
       dividerDark As SKColor,
       glow As SKColor)

        _HeaderTop = headerTop
        _HeaderMid = headerMid
        _HeaderBottom = headerBottom
        _HeaderSheen = headerSheen
        _HeaderSeparator = headerSeparator

        _TextTitle = textTitle
        _TextSubtitle = textSubtitle
        _TextIcon = textIcon
        _TextDetail = textDetail
        _TextAccent = textAccent

        _ShadowBase = shadowBase
        _ShadowAmbient = shadowAmbient
        _ShadowContact = shadowContact

        ' Clamping here means both strength properties always report 1 to 6: 0 becomes 1, 9
        ' becomes 6, and 4 stays 4.
        _DefaultBorderStrength = ClampStrength(defaultBorderStrength)
        _DefaultSurfaceStrength = ClampStrength(defaultSurfaceStrength)

        _DividerLight = dividerLight
        _DividerDark = dividerDark
        _Glow = glow
    End Sub

    Public ReadOnly Property HeaderTop As SKColor Implements IMASSurfaceChromeTheme.HeaderTop
    Public ReadOnly Property HeaderMid As SKColor Implements IMASSurfaceChromeTheme.HeaderMid
    Public ReadOnly Property HeaderBottom As SKColor Implements IMASSurfaceChromeTheme.HeaderBottom
    Public ReadOnly Property HeaderSheen As SKColor Implements IMASSurfaceChromeTheme.HeaderSheen
    Public ReadOnly Property HeaderSeparator As SKColor Implements IMASSurfaceChromeTheme.HeaderSeparator

    Public ReadOnly Property TextTitle As SKColor Implements IMASSurfaceChromeTheme.TextTitle
    Public ReadOnly Property TextSubtitle As SKColor Implements IMASSurfaceChromeTheme.TextSubtitle
    Public ReadOnly Property TextIcon As SKColor Implements IMASSurfaceChromeTheme.TextIcon
    Public ReadOnly Property TextDetail As SKColor Implements IMASSurfaceChromeTheme.TextDetail
    Public ReadOnly Property TextAccent As SKColor Implements IMASSurfaceChromeTheme.TextAccent

    Public ReadOnly Property ShadowBase As SKColor Implements IMASSurfaceChromeTheme.ShadowBase
    Public ReadOnly Property ShadowAmbient As SKColor Implements IMASSurfaceChromeTheme.ShadowAmbient
    Public ReadOnly Property ShadowContact As SKColor Implements IMASSurfaceChromeTheme.ShadowContact

    ''' <summary>
    ''' For the same input these two values can differ from the same-named fields of
    ''' DRAVOLIOPanelShellChromeTheme, because that structure keeps them unclamped.
    ''' </summary>
    Public ReadOnly Property DefaultBorderStrength As Integer Implements IMASSurfaceChromeTheme.DefaultBorderStrength
    Public ReadOnly Property DefaultSurfaceStrength As Integer Implements IMASSurfaceChromeTheme.DefaultSurfaceStrength

    Public ReadOnly Property DividerLight As SKColor Implements IMASSurfaceChromeTheme.DividerLight
    Public ReadOnly Property DividerDark As SKColor Implements IMASSurfaceChromeTheme.DividerDark

    Public ReadOnly Property Glow As SKColor Implements IMASSurfaceChromeTheme.Glow

    ''' <summary>
    ''' Compares and returns without arithmetic, so even Integer.MinValue and Integer.MaxValue map
    ''' cleanly to 1 and 6; changing the bounds here changes the range every instance can report.
    ''' </summary>
    Private Shared Function ClampStrength(value As Integer) As Integer
        If value < 1 Then Return 1
        If value > 6 Then Return 6
        Return value
    End Function
End Class
End Namespace
