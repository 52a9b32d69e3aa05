Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Rendering

    ''' <summary>
    ''' Chrome colours of a surface: header gradient, sheen and separator, text colours, the three
    ''' shadow colours, default strength levels, dividers and glow.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceChromeThemeProfile

        ''' <summary>
        ''' Every argument is stored unchanged. No colour is adjusted, and neither strength level is
        ''' range-checked or clamped, so the caller must pass valid values.
        ''' </summary>
        Friend Sub New(headerTop As SKColor, headerMid As SKColor, headerBottom As SKColor, headerSheen As SKColor, headerSeparator As SKColor,
                       textTitle As SKColor, textSubtitle As SKColor, textIcon As SKColor, textDetail As SKColor, textAccent As SKColor,
                       shadowBase As SKColor, shadowAmbient As SKColor, shadowContact As SKColor,
                       defaultBorderStrengthLevel As Integer, defaultSurfaceStrengthLevel As Integer,
                       dividerLight As SKColor, dividerDark As SKColor, glow As SKColor)
            ' All colour parameters share the SKColor type, so two swapped positional arguments
            ' still compile and only paint the wrong colour. Calls must follow the order header,
            ' text, shadow, strength levels, dividers, glow.
            Me.HeaderTop = headerTop
            Me.HeaderMid = headerMid
            Me.HeaderBottom = headerBottom
            Me.HeaderSheen = headerSheen
            Me.HeaderSeparator = headerSeparator
            Me.TextTitle = textTitle
            Me.TextSubtitle = textSubtitle
            Me.TextIcon = textIcon
            Me.TextDetail = textDetail
            Me.TextAccent = textAccent
            Me.ShadowBase = shadowBase
            Me.ShadowAmbient = shadowAmbient
            Me.ShadowContact = shadowContact
            ' These two levels are plain integers here. Nothing in this class ties them to a
            ' strength type or a range.
            Me.DefaultBorderStrengthLevel = defaultBorderStrengthLevel
            Me.DefaultSurfaceStrengthLevel = defaultSurfaceStrengthLevel
            Me.DividerLight = dividerLight
            Me.DividerDark = dividerDark
            Me.Glow = glow
        End Sub

        ''' <summary>
        ''' Every property is read-only and set only by the constructor. SKColor is a value type, so
        ''' a profile never changes once it is built.
        ''' </summary>
        Friend ReadOnly Property HeaderTop As SKColor
        Friend ReadOnly Property HeaderMid As SKColor
        Friend ReadOnly Property HeaderBottom As SKColor
        Friend ReadOnly Property HeaderSheen As SKColor
        Friend ReadOnly Property HeaderSeparator As SKColor
        Friend ReadOnly Property TextTitle As SKColor
        Friend ReadOnly Property TextSubtitle As SKColor
        Friend ReadOnly Property TextIcon As SKColor
        Friend ReadOnly Property TextDetail As SKColor
        Friend ReadOnly Property TextAccent As SKColor
        Friend ReadOnly Property ShadowBase As SKColor
        Friend ReadOnly Property ShadowAmbient As SKColor
        Friend ReadOnly Property ShadowContact As SKColor
        Friend ReadOnly Property DefaultBorderStrengthLevel As Integer
        Friend ReadOnly Property DefaultSurfaceStrengthLevel As Integer
        Friend ReadOnly Property DividerLight As SKColor
        Friend ReadOnly Property DividerDark As SKColor
        Friend ReadOnly Property Glow As SKColor

    End Class

End Namespace
