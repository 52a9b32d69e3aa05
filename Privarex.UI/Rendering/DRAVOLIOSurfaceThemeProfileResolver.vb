' Builds the surface theme profile from the app theme's frame-surface and surface-chrome families,
' using built-in colours for any family that is missing. The frame is resolved first because the
' fallback chrome and the whole material profile are derived from it. The result bundles the
' material, frame and chrome profiles. A new profile is returned on every call, including when the
' theme context is Nothing.
Imports SkiaSharp
Imports Privarex.UI.Theming

Namespace Rendering
Friend NotInheritable Class DRAVOLIOSurfaceThemeProfileResolver
    Private Sub New()
    End Sub

    Friend Shared Function Resolve(themeContext As DRAVOLIOThemeContext) As DRAVOLIOSurfaceThemeProfile
        Dim frameSource As IMASFrameSurfaceTheme = Nothing
        Dim chromeSource As IMASSurfaceChromeTheme = Nothing

        ' With no context or no theme, both sources stay Nothing, so the profile is built entirely
        ' from the fallbacks below.
        If themeContext IsNot Nothing AndAlso themeContext.Theme IsNot Nothing Then
            Dim families = DRAVOLIOAppThemeContracts.Families(themeContext.Theme)
            frameSource = families.FrameSurface
            chromeSource = families.SurfaceChrome
        End If

        Dim frame = ResolveFrame(frameSource)
        Dim chrome = ResolveChrome(chromeSource, frame)
        Dim material = ResolveMaterial(frame, chrome)
        Return New DRAVOLIOSurfaceThemeProfile(material, frame, chrome)
    End Function

    Private Shared Function ResolveFrame(frameSource As IMASFrameSurfaceTheme) As DRAVOLIOSurfaceFrameThemeProfile
        If frameSource IsNot Nothing Then
            Return New DRAVOLIOSurfaceFrameThemeProfile(
                frameSource.FallbackFill, frameSource.BorderHairline, frameSource.SeparatorHairline,
                frameSource.SurfaceTop, frameSource.SurfaceMid, frameSource.SurfaceBot,
                frameSource.MaterialWash, frameSource.ColdTint, frameSource.BorderOuter, frameSource.BorderInner,
                frameSource.ShadowBase, frameSource.BorderAccent, frameSource.TopLift, frameSource.BottomAnchor)
        End If

        ' Of these fallback frame colours, only the shadow base comes from the shared core colour
        ' values.
        Return New DRAVOLIOSurfaceFrameThemeProfile(
            New SKColor(225, 234, 242, 244),
            New SKColor(255, 255, 255, 32),
            New SKColor(255, 255, 255, 36),
            New SKColor(238, 244, 249, 245),
            New SKColor(225, 234, 242, 244),
            New SKColor(211, 223, 234, 242),
            New SKColor(255, 255, 255, 24),
            New SKColor(180, 220, 255, 28),
            New SKColor(86, 155, 226, 96),
            New SKColor(255, 255, 255, 72),
            Values.Color.Core.ShadowBase,
            New SKColor(86, 155, 226, 255),
            New SKColor(255, 255, 255, 70),
            New SKColor(0, 0, 0, 28))
    End Function

    Private Shared Function ResolveChrome(chromeSource As IMASSurfaceChromeTheme, frame As DRAVOLIOSurfaceFrameThemeProfile) As DRAVOLIOSurfaceChromeThemeProfile
        If chromeSource IsNot Nothing Then
            Return New DRAVOLIOSurfaceChromeThemeProfile(
                chromeSource.HeaderTop, chromeSource.HeaderMid, chromeSource.HeaderBottom, chromeSource.HeaderSheen, chromeSource.HeaderSeparator,
                chromeSource.TextTitle, chromeSource.TextSubtitle, chromeSource.TextIcon, chromeSource.TextDetail, chromeSource.TextAccent,
                chromeSource.ShadowBase, chromeSource.ShadowAmbient, chromeSource.ShadowContact,
                chromeSource.DefaultBorderStrength, chromeSource.DefaultSurfaceStrength,
                chromeSource.DividerLight, chromeSource.DividerDark, chromeSource.Glow)
        End If

        ' Without a chrome family, the header reuses the frame's surface gradient, with TopLift as
        ' sheen and the separator hairline as separator. Only the four text colours are fixed
        ' here. All three shadows share the frame's shadow base, and both default strengths are 3.
        Return New DRAVOLIOSurfaceChromeThemeProfile(
            frame.SurfaceTop, frame.SurfaceMid, frame.SurfaceBottom, frame.TopLift, frame.SeparatorHairline,
            New SKColor(28, 36, 46, 255), New SKColor(79, 92, 108, 255), New SKColor(50, 64, 82, 255), New SKColor(95, 108, 124, 255),
            frame.BorderAccent, frame.ShadowBase, frame.ShadowBase, frame.ShadowBase,
            3, 3, frame.SeparatorHairline, frame.BottomAnchor, frame.TopLift)
    End Function

    ''' <summary>
    ''' Every material colour is taken from the frame profile, so a theme's chrome family does not
    ''' change the material colours.
    ''' </summary>
    Private Shared Function ResolveMaterial(frame As DRAVOLIOSurfaceFrameThemeProfile, chrome As DRAVOLIOSurfaceChromeThemeProfile) As DRAVOLIOSurfaceMaterialThemeProfile
        Return New DRAVOLIOSurfaceMaterialThemeProfile(
            frame.SurfaceTop, frame.SurfaceMid, frame.SurfaceBottom,
            frame.MaterialWash, frame.ColdTint, frame.BorderAccent, frame.SeparatorHairline,
            frame.TopLift, frame.BorderInner, frame.ShadowBase)
    End Function
End Class
End Namespace
