' Defines four value-type records of SkiaSharp colors, alpha bytes and scale numbers for menus: an
' item's surface, item text and icons, the menu bar with its popups, and the menu surface with its
' layered overlays. All fields are ReadOnly and set only in constructors, so once built a value
' never changes, and each assignment copies it. MenuThemeRecipe takes one of each and MenuTheme
' exposes them. A default-constructed value of any of them has every color all-zero and every
' number 0.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

Namespace Theming
''' <summary>
''' Describes an item's background: a top and bottom fill and a border, plus a wash and an inner
''' gloss. Each of those two overlays is a color with a separate Byte alpha, and three Single values
''' cover the gloss fade and inner geometry.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> Friend Structure DRAVOLIOMenuItemSurfaceTheme
    ''' <summary>
    ''' Stores every argument as given; the Single values are not checked against any range, so
    ''' callers must supply sensible numbers themselves.
    ''' </summary>
    Friend Sub New(
        fillTop As SkiaSharp.SKColor,
        fillBottom As SkiaSharp.SKColor,
        border As SkiaSharp.SKColor,
        washColor As SkiaSharp.SKColor,
        washAlpha As Byte,
        innerGlossColor As SkiaSharp.SKColor,
        innerGlossAlpha As Byte,
        innerGlossFadeT As Single,
        innerInsetMul As Single,
        innerRadMul As Single)

        Me.FillTop = fillTop
        Me.FillBottom = fillBottom
        Me.Border = border
        Me.WashColor = washColor
        Me.WashAlpha = washAlpha
        Me.InnerGlossColor = innerGlossColor
        Me.InnerGlossAlpha = innerGlossAlpha
        Me.InnerGlossFadeT = innerGlossFadeT
        Me.InnerInsetMul = innerInsetMul
        Me.InnerRadMul = innerRadMul
    End Sub

    ''' <summary>
    ''' Flat variant: both fills get the same color, so a blend from FillTop to FillBottom yields
    ''' that one color, and wash and gloss are switched off with transparent colors and alpha 0. The
    ''' three Single values still get 0.28, 0.08 and 0.82 rather than the 0 a default instance would
    ''' hold.
    ''' </summary>
    Friend Sub New(fill As SkiaSharp.SKColor, border As SkiaSharp.SKColor)
        Me.FillTop = fill
        Me.FillBottom = fill
        Me.Border = border
        Me.WashColor = SkiaSharp.SKColors.Transparent
        Me.WashAlpha = 0
        Me.InnerGlossColor = SkiaSharp.SKColors.Transparent
        Me.InnerGlossAlpha = 0
        Me.InnerGlossFadeT = 0.28F
        Me.InnerInsetMul = 0.08F
        Me.InnerRadMul = 0.82F
    End Sub

    ''' <summary>
    ''' The alpha Bytes are kept apart from the colors and nothing here combines them, so both the
    ''' color's own alpha channel and the Byte are stored exactly as passed.
    ''' </summary>
    Friend ReadOnly FillTop As SkiaSharp.SKColor
    Friend ReadOnly FillBottom As SkiaSharp.SKColor
    Friend ReadOnly Border As SkiaSharp.SKColor
    Friend ReadOnly WashColor As SkiaSharp.SKColor
    Friend ReadOnly WashAlpha As Byte
    Friend ReadOnly InnerGlossColor As SkiaSharp.SKColor
    Friend ReadOnly InnerGlossAlpha As Byte
    ''' <summary>
    ''' InnerGlossFadeT, InnerInsetMul and InnerRadMul are plain Singles with no stored unit; the
    ''' flat constructor's 0.28, 0.08 and 0.82 are the only values this file fixes for them.
    ''' </summary>
    Friend ReadOnly InnerGlossFadeT As Single
    Friend ReadOnly InnerInsetMul As Single
    Friend ReadOnly InnerRadMul As Single
End Structure

''' <summary>
''' Four colors: text and its disabled form, icon and its muted form, stored unchanged by the
''' constructor.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> Friend Structure DRAVOLIOMenuItemTextTheme
    Friend Sub New(
        text As SkiaSharp.SKColor,
        textDisabled As SkiaSharp.SKColor,
        icon As SkiaSharp.SKColor,
        iconMuted As SkiaSharp.SKColor)

        Me.Text = text
        Me.TextDisabled = textDisabled
        Me.Icon = icon
        Me.IconMuted = iconMuted
    End Sub

    Friend ReadOnly Text As SkiaSharp.SKColor
    Friend ReadOnly TextDisabled As SkiaSharp.SKColor
    Friend ReadOnly Icon As SkiaSharp.SKColor
    Friend ReadOnly IconMuted As SkiaSharp.SKColor
End Structure

<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> Friend Structure DRAVOLIOMenuBarPaletteTheme
    ''' <summary>
    ''' Takes 24 positional SKColor arguments in five groups: bar, item text, item fills, focus ring
    ''' and popup. The assignments and field declarations below keep that same order, so named
    ''' arguments are the safest way to call it.
    ''' </summary>
    Friend Sub New(
        barTop As SkiaSharp.SKColor,
        barMid As SkiaSharp.SKColor,
        barBottom As SkiaSharp.SKColor,
        barBorder As SkiaSharp.SKColor,
        barSeparator As SkiaSharp.SKColor,
        itemText As SkiaSharp.SKColor,
        itemMutedText As SkiaSharp.SKColor,
        itemActiveText As SkiaSharp.SKColor,
        itemDisabledText As SkiaSharp.SKColor,
        itemHoverFill As SkiaSharp.SKColor,
        itemPressedFill As SkiaSharp.SKColor,
        itemSelectedFill As SkiaSharp.SKColor,
        itemSelectedIndicator As SkiaSharp.SKColor,
        itemPopupOpenFill As SkiaSharp.SKColor,
        focusRing As SkiaSharp.SKColor,
        popupTop As SkiaSharp.SKColor,
        popupMid As SkiaSharp.SKColor,
        popupBottom As SkiaSharp.SKColor,
        popupBorder As SkiaSharp.SKColor,
        popupSeparator As SkiaSharp.SKColor,
        popupText As SkiaSharp.SKColor,
        popupMutedText As SkiaSharp.SKColor,
        popupHoverFill As SkiaSharp.SKColor,
        popupSelectedFill As SkiaSharp.SKColor)

        Me.BarTop = barTop
        Me.BarMid = barMid
        Me.BarBottom = barBottom
        Me.BarBorder = barBorder
        Me.BarSeparator = barSeparator

        Me.ItemText = itemText
        Me.ItemMutedText = itemMutedText
        Me.ItemActiveText = itemActiveText
        Me.ItemDisabledText = itemDisabledText

        Me.ItemHoverFill = itemHoverFill
        Me.ItemPressedFill = itemPressedFill
        Me.ItemSelectedFill = itemSelectedFill
        Me.ItemSelectedIndicator = itemSelectedIndicator
        Me.ItemPopupOpenFill = itemPopupOpenFill

        Me.FocusRing = focusRing

        ' The popup group repeats the bar's top, mid and bottom stops with its own border,
        ' separator, text and fills, so bar and popup colors are set independently.
        Me.PopupTop = popupTop
        Me.PopupMid = popupMid
        Me.PopupBottom = popupBottom
        Me.PopupBorder = popupBorder
        Me.PopupSeparator = popupSeparator
        Me.PopupText = popupText
        Me.PopupMutedText = popupMutedText
        Me.PopupHoverFill = popupHoverFill
        Me.PopupSelectedFill = popupSelectedFill
    End Sub

    Friend ReadOnly BarTop As SkiaSharp.SKColor
    Friend ReadOnly BarMid As SkiaSharp.SKColor
    Friend ReadOnly BarBottom As SkiaSharp.SKColor
    Friend ReadOnly BarBorder As SkiaSharp.SKColor
    Friend ReadOnly BarSeparator As SkiaSharp.SKColor

    Friend ReadOnly ItemText As SkiaSharp.SKColor
    Friend ReadOnly ItemMutedText As SkiaSharp.SKColor
    Friend ReadOnly ItemActiveText As SkiaSharp.SKColor
    Friend ReadOnly ItemDisabledText As SkiaSharp.SKColor

    Friend ReadOnly ItemHoverFill As SkiaSharp.SKColor
    Friend ReadOnly ItemPressedFill As SkiaSharp.SKColor
    Friend ReadOnly ItemSelectedFill As SkiaSharp.SKColor
    Friend ReadOnly ItemSelectedIndicator As SkiaSharp.SKColor
    Friend ReadOnly ItemPopupOpenFill As SkiaSharp.SKColor

    Friend ReadOnly FocusRing As SkiaSharp.SKColor

    Friend ReadOnly PopupTop As SkiaSharp.SKColor
    Friend ReadOnly PopupMid As SkiaSharp.SKColor
    Friend ReadOnly PopupBottom As SkiaSharp.SKColor
    Friend ReadOnly PopupBorder As SkiaSharp.SKColor
    Friend ReadOnly PopupSeparator As SkiaSharp.SKColor
    Friend ReadOnly PopupText As SkiaSharp.SKColor
    Friend ReadOnly PopupMutedText As SkiaSharp.SKColor
    Friend ReadOnly PopupHoverFill As SkiaSharp.SKColor
    Friend ReadOnly PopupSelectedFill As SkiaSharp.SKColor
End Structure

<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)> Friend Structure DRAVOLIOMenuSurfaceTheme
    ''' <summary>
    ''' Takes seven base colors followed by eight overlay layers, each layer a color immediately
    ''' followed by its Byte alpha; every value is stored unchanged.
    ''' </summary>
    Friend Sub New(
        surfaceTop As SkiaSharp.SKColor,
        surfaceMid As SkiaSharp.SKColor,
        surfaceBot As SkiaSharp.SKColor,
        borderOuter As SkiaSharp.SKColor,
        borderInner As SkiaSharp.SKColor,
        separator As SkiaSharp.SKColor,
        shadowBase As SkiaSharp.SKColor,
        topVeilColor As SkiaSharp.SKColor,
        topVeilAlpha As Byte,
        centerDensityColor As SkiaSharp.SKColor,
        centerDensityAlpha As Byte,
        sideFalloffColor As SkiaSharp.SKColor,
        sideFalloffAlpha As Byte,
        bottomAnchorColor As SkiaSharp.SKColor,
        bottomAnchorAlpha As Byte,
        topInnerEdgeColor As SkiaSharp.SKColor,
        topInnerEdgeAlpha As Byte,
        topInnerEdgeSoftColor As SkiaSharp.SKColor,
        topInnerEdgeSoftAlpha As Byte,
        bottomInnerEdgeColor As SkiaSharp.SKColor,
        bottomInnerEdgeAlpha As Byte,
        bottomInnerEdgeSoftColor As SkiaSharp.SKColor,
        bottomInnerEdgeSoftAlpha As Byte)

        Me.SurfaceTop = surfaceTop
        Me.SurfaceMid = surfaceMid
        Me.SurfaceBot = surfaceBot
        Me.BorderOuter = borderOuter
        Me.BorderInner = borderInner
        Me.Separator = separator
        Me.ShadowBase = shadowBase
        Me.TopVeilColor = topVeilColor
        Me.TopVeilAlpha = topVeilAlpha
        Me.CenterDensityColor = centerDensityColor
        Me.CenterDensityAlpha = centerDensityAlpha
        Me.SideFalloffColor = sideFalloffColor
        Me.SideFalloffAlpha = sideFalloffAlpha
        Me.BottomAnchorColor = bottomAnchorColor
        Me.BottomAnchorAlpha = bottomAnchorAlpha
        Me.TopInnerEdgeColor = topInnerEdgeColor
        Me.TopInnerEdgeAlpha = topInnerEdgeAlpha
        Me.TopInnerEdgeSoftColor = topInnerEdgeSoftColor
        Me.TopInnerEdgeSoftAlpha = topInnerEdgeSoftAlpha
        Me.BottomInnerEdgeColor = bottomInnerEdgeColor
        Me.BottomInnerEdgeAlpha = bottomInnerEdgeAlpha
        Me.BottomInnerEdgeSoftColor = bottomInnerEdgeSoftColor
        Me.BottomInnerEdgeSoftAlpha = bottomInnerEdgeSoftAlpha
    End Sub

    Friend ReadOnly SurfaceTop As SkiaSharp.SKColor
    Friend ReadOnly SurfaceMid As SkiaSharp.SKColor
    Friend ReadOnly SurfaceBot As SkiaSharp.SKColor
    Friend ReadOnly BorderOuter As SkiaSharp.SKColor
    Friend ReadOnly BorderInner As SkiaSharp.SKColor
    Friend ReadOnly Separator As SkiaSharp.SKColor
    Friend ReadOnly ShadowBase As SkiaSharp.SKColor

    ''' <summary>
    ''' Each overlay layer keeps its color and alpha as a pair; a default instance holds 0 in every
    ''' alpha field.
    ''' </summary>
    Friend ReadOnly TopVeilColor As SkiaSharp.SKColor
    Friend ReadOnly TopVeilAlpha As Byte
    Friend ReadOnly CenterDensityColor As SkiaSharp.SKColor
    Friend ReadOnly CenterDensityAlpha As Byte
    Friend ReadOnly SideFalloffColor As SkiaSharp.SKColor
    Friend ReadOnly SideFalloffAlpha As Byte
    Friend ReadOnly BottomAnchorColor As SkiaSharp.SKColor
    Friend ReadOnly BottomAnchorAlpha As Byte

    ''' <summary>
    ''' The inner-edge layers come in hard and soft pairs for top and bottom, four color-and-alpha
    ''' pairs in all.
    ''' </summary>
    Friend ReadOnly TopInnerEdgeColor As SkiaSharp.SKColor
    Friend ReadOnly TopInnerEdgeAlpha As Byte
    Friend ReadOnly TopInnerEdgeSoftColor As SkiaSharp.SKColor
    Friend ReadOnly TopInnerEdgeSoftAlpha As Byte
    Friend ReadOnly BottomInnerEdgeColor As SkiaSharp.SKColor
    Friend ReadOnly BottomInnerEdgeAlpha As Byte
    Friend ReadOnly BottomInnerEdgeSoftColor As SkiaSharp.SKColor
    Friend ReadOnly BottomInnerEdgeSoftAlpha As Byte
End Structure
End Namespace
