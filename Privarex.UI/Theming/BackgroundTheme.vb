Option Strict On
Option Explicit On

Imports System.ComponentModel

Namespace Theming
    ''' <summary>
    ''' The backdrop theme: both palettes and the lift, vignette, noise and overlay settings, copied
    ''' from the recipe so later changes to the recipe do not reach it.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class BackgroundTheme
        Implements IMASBackgroundTheme

        ''' <summary>
        ''' The two null checks on the palettes run before any field is set, so a failed call leaves
        ''' no half-filled theme. A recipe with Default set but Secondary Nothing throws
        ''' ArgumentException with ParamName "recipe", not ArgumentNullException.
        ''' </summary>
        Friend Sub New(recipe As BackgroundThemeRecipe)
            ' A missing recipe is reported as ArgumentNullException, and missing palettes as
            ' ArgumentException, so callers can tell the two cases apart by exception type.
            If recipe Is Nothing Then Throw New ArgumentNullException(NameOf(recipe))
            If recipe.Default Is Nothing Then Throw New ArgumentException("The default background palette is missing.", NameOf(recipe))
            If recipe.Secondary Is Nothing Then Throw New ArgumentException("The secondary background palette is missing.", NameOf(recipe))
            ' Only the two palette references are validated; every numeric and Boolean setting
            ' below is accepted as is, with no range check, so out-of-range values pass straight
            ' to whoever draws the backdrop.
            _Default = recipe.[Default]
            _Secondary = recipe.Secondary
            ' Each assignment targets the backing field of a read-only auto property, so these
            ' values are fixed once the constructor returns. Any new setting needs its line here,
            ' or its property stays at zero, False or Nothing.
            _TopLift = recipe.TopLift
            _BottomCool = recipe.BottomCool
            _VignetteAlpha = recipe.VignetteAlpha
            _NoiseEnabled = recipe.NoiseEnabled
            _NoiseAlpha = recipe.NoiseAlpha
            _NoiseFrequency = recipe.NoiseFrequency
            _NoiseOctaves = recipe.NoiseOctaves
            _OverlayTintStrength = recipe.OverlayTintStrength
            _OverlayTintMix = recipe.OverlayTintMix
            _OverlayGrainAlpha = recipe.OverlayGrainAlpha
            _OverlayGrainScale = recipe.OverlayGrainScale
            _OverlayNoiseFrequency = recipe.OverlayNoiseFrequency
            _OverlayNoiseOctaves = recipe.OverlayNoiseOctaves
            _VignetteRadiusFactor = recipe.VignetteRadiusFactor
            _TopGlowHeightBias = recipe.TopGlowHeightBias
            _VignetteCenterLiftMul = recipe.VignetteCenterLiftMul
            _VignetteInnerStopBase = recipe.VignetteInnerStopBase
            _VignetteInnerStopLiftMul = recipe.VignetteInnerStopLiftMul
            _VignetteInnerStopMax = recipe.VignetteInnerStopMax
        End Sub

        ''' <summary>
        ''' These members satisfy IMASBackgroundTheme and have no setters, so consumers can only
        ''' read them. The two palette properties are never Nothing, because the constructor rejects
        ''' that case.
        ''' </summary>
        Public ReadOnly Property [Default] As IMASBackgroundPaletteTheme Implements IMASBackgroundTheme.[Default]
        Public ReadOnly Property Secondary As IMASBackgroundPaletteTheme Implements IMASBackgroundTheme.Secondary
        Public ReadOnly Property TopLift As Single Implements IMASBackgroundTheme.TopLift
        Public ReadOnly Property BottomCool As Single Implements IMASBackgroundTheme.BottomCool
        ''' <summary>
        ''' The alpha settings are Byte, so they are limited to 0 through 255 by type. The Single
        ''' settings carry no such bound.
        ''' </summary>
        Public ReadOnly Property VignetteAlpha As Byte Implements IMASBackgroundTheme.VignetteAlpha
        Public ReadOnly Property NoiseEnabled As Boolean Implements IMASBackgroundTheme.NoiseEnabled
        Public ReadOnly Property NoiseAlpha As Byte Implements IMASBackgroundTheme.NoiseAlpha
        Public ReadOnly Property NoiseFrequency As Single Implements IMASBackgroundTheme.NoiseFrequency
        Public ReadOnly Property NoiseOctaves As Integer Implements IMASBackgroundTheme.NoiseOctaves
        Public ReadOnly Property OverlayTintStrength As Single Implements IMASBackgroundTheme.OverlayTintStrength
        Public ReadOnly Property OverlayTintMix As Single Implements IMASBackgroundTheme.OverlayTintMix
        Public ReadOnly Property OverlayGrainAlpha As Byte Implements IMASBackgroundTheme.OverlayGrainAlpha
        Public ReadOnly Property OverlayGrainScale As Single Implements IMASBackgroundTheme.OverlayGrainScale
        Public ReadOnly Property OverlayNoiseFrequency As Single Implements IMASBackgroundTheme.OverlayNoiseFrequency
        Public ReadOnly Property OverlayNoiseOctaves As Integer Implements IMASBackgroundTheme.OverlayNoiseOctaves
        Public ReadOnly Property VignetteRadiusFactor As Single Implements IMASBackgroundTheme.VignetteRadiusFactor
        Public ReadOnly Property TopGlowHeightBias As Single Implements IMASBackgroundTheme.TopGlowHeightBias
        Public ReadOnly Property VignetteCenterLiftMul As Single Implements IMASBackgroundTheme.VignetteCenterLiftMul
        Public ReadOnly Property VignetteInnerStopBase As Single Implements IMASBackgroundTheme.VignetteInnerStopBase
        Public ReadOnly Property VignetteInnerStopLiftMul As Single Implements IMASBackgroundTheme.VignetteInnerStopLiftMul
        Public ReadOnly Property VignetteInnerStopMax As Single Implements IMASBackgroundTheme.VignetteInnerStopMax

    End Class
End Namespace
