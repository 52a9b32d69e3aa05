Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace Layout

    ''' <summary>
    ''' Builds DRAVOLIOResponsiveLayoutProfile snapshots from a logical size or from pixel bounds,
    ''' using the integration context's size profile and DPI scale.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' An axis that is not finite and positive counts as unconstrained, so an unknown size
        ''' (such as SKSize.Empty) resolves to Full rather than Collapsed.
        ''' </summary>
        Friend Shared Function ResolveMode(sizeDip As SKSize, thresholds As DRAVOLIOResponsiveLayoutThresholds) As DRAVOLIOResponsiveLayoutMode
            ' A Nothing thresholds argument falls back to the Default set. Modes are tried from
            ' largest to smallest, and the first threshold that both axes reach wins. With the
            ' default values (Full 340x240, Dense 280x200), a 300x220 DIP surface misses Full on
            ' width but reaches Dense, so it resolves to Dense.
            Dim t As DRAVOLIOResponsiveLayoutThresholds = If(thresholds, DRAVOLIOResponsiveLayoutThresholds.Default)
            If Fits(sizeDip, t.Full) Then Return DRAVOLIOResponsiveLayoutMode.Full
            If Fits(sizeDip, t.Dense) Then Return DRAVOLIOResponsiveLayoutMode.Dense
            If Fits(sizeDip, t.Compact) Then Return DRAVOLIOResponsiveLayoutMode.Compact
            If Fits(sizeDip, t.Minimal) Then Return DRAVOLIOResponsiveLayoutMode.Minimal
            ' Reached only when even the Minimal pair is missed on some axis. For example, 100x200
            ' DIP is below the default Minimal width of 120.
            Return DRAVOLIOResponsiveLayoutMode.Collapsed
        End Function

        ''' <summary>
        ''' The pixel bounds are the logical size times the DPI scale, placed at the origin.
        ''' </summary>
        Friend Shared Function FromLogicalSize(context As DRAVOLIOSizeLayoutIntegrationContext, sizeDip As SKSize, intent As DRAVOLIOSize, thresholds As DRAVOLIOResponsiveLayoutThresholds) As DRAVOLIOResponsiveLayoutProfile
            ' A Nothing context is replaced by Empty, so the DpiScale and SizeProfile reads below
            ' always have an object to read from.
            Dim integration As DRAVOLIOSizeLayoutIntegrationContext = If(context, DRAVOLIOSizeLayoutIntegrationContext.Empty)
            Dim dpi As Single = integration.DpiScale
            ' The bounds start at the origin. For example, 200x100 DIP at DPI 1.5 gives a
            ' rectangle of 0,0 to 300,150 px. Build still receives the unsanitized sizeDip, so
            ' mode and pressure see a non-finite or non-positive axis as unconstrained.
            Dim boundsPx As New SKRect(0.0F, 0.0F, FiniteOrZero(sizeDip.Width) * dpi, FiniteOrZero(sizeDip.Height) * dpi)
            Return Build(integration, sizeDip, boundsPx, intent, thresholds)
        End Function

        ''' <summary>
        ''' The logical size is the pixel bounds divided by the DPI scale.
        ''' </summary>
        Friend Shared Function FromIntegration(context As DRAVOLIOSizeLayoutIntegrationContext, boundsPx As SKRect, intent As DRAVOLIOSize, thresholds As DRAVOLIOResponsiveLayoutThresholds) As DRAVOLIOResponsiveLayoutProfile
            Dim integration As DRAVOLIOSizeLayoutIntegrationContext = If(context, DRAVOLIOSizeLayoutIntegrationContext.Empty)
            Dim dpi As Single = integration.DpiScale
            ' For example, 600x400 px at DPI 2 gives 300x200 DIP. If the DPI scale were 0, the
            ' Single division would produce infinity or NaN, which FitsAxis and Pressure both
            ' treat as an unconstrained axis.
            Dim sizeDip As New SKSize(FiniteOrZero(boundsPx.Width) / dpi, FiniteOrZero(boundsPx.Height) / dpi)
            Return Build(integration, sizeDip, boundsPx, intent, thresholds)
        End Function

        ''' <summary>
        ''' Uses the theme's DPI and the current runtime size profile.
        ''' </summary>
        Friend Shared Function FromTheme(themeContext As Theming.DRAVOLIOThemeContext, boundsPx As SKRect, intent As DRAVOLIOSize, thresholds As DRAVOLIOResponsiveLayoutThresholds) As DRAVOLIOResponsiveLayoutProfile
            ' The gateway turns the theme context into an integration context; from there the path
            ' is the same as FromIntegration.
            Return FromIntegration(DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(themeContext), boundsPx, intent, thresholds)
        End Function

        Private Shared Function Build(integration As DRAVOLIOSizeLayoutIntegrationContext, sizeDip As SKSize, boundsPx As SKRect, intent As DRAVOLIOSize, thresholds As DRAVOLIOResponsiveLayoutThresholds) As DRAVOLIOResponsiveLayoutProfile
            ' The fallback is repeated here because Build receives the caller's raw thresholds,
            ' which may be Nothing.
            Dim t As DRAVOLIOResponsiveLayoutThresholds = If(thresholds, DRAVOLIOResponsiveLayoutThresholds.Default)
            Dim normalizedIntent As DRAVOLIOSize = DRAVOLIOSize.Normalize(intent)
            Dim profile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(integration.SizeProfile)
            ' The mode comes from the DIP size, not the pixels, so the same logical space gives
            ' the same mode at any DPI.
            Dim mode As DRAVOLIOResponsiveLayoutMode = ResolveMode(sizeDip, t)

            Dim chrome As Single
            Dim content As Single
            Dim gap As Single
            ' Base scales per mode: gaps shrink fastest and content least. Case Else covers
            ' Collapsed and any value outside the named modes.
            Select Case mode
                Case DRAVOLIOResponsiveLayoutMode.Full : chrome = 1.0F : content = 1.0F : gap = 1.0F
                Case DRAVOLIOResponsiveLayoutMode.Dense : chrome = 0.94F : content = 0.97F : gap = 0.88F
                Case DRAVOLIOResponsiveLayoutMode.Compact : chrome = 0.88F : content = 0.94F : gap = 0.76F
                Case DRAVOLIOResponsiveLayoutMode.Minimal : chrome = 0.8F : content = 0.9F : gap = 0.64F
                Case Else : chrome = 0.72F : content = 0.86F : gap = 0.5F
            End Select

            ' Compact intent scales chrome and content by 0.92, Large by 1.08, and every other
            ' kind leaves them at 1.
            Dim intentFactor As Single = 1.0F
            Select Case normalizedIntent.Kind
                Case DRAVOLIOSizeIntentKind.Compact : intentFactor = 0.92F
                Case DRAVOLIOSizeIntentKind.Large : intentFactor = 1.08F
            End Select

            ' Chrome follows the profile's height scale and content its width scale, and both take
            ' the intent factor; gaps use only the profile gap scale. For example, Compact mode,
            ' Large intent and profile scales of 1 give chrome 0.9504, content 1.0152 and gap
            ' 0.76.
            chrome *= profile.HeightScale * intentFactor
            content *= profile.WidthScale * intentFactor
            gap *= profile.GapScale

            Return New DRAVOLIOResponsiveLayoutProfile(mode,
                                                       profile,
                                                       normalizedIntent,
                                                       integration.DpiScale,
                                                       sizeDip,
                                                       boundsPx,
                                                       chrome,
                                                       content,
                                                       gap,
                                                       Pressure(sizeDip.Width, t.Full.Width, t.Minimal.Width),
                                                       Pressure(sizeDip.Height, t.Full.Height, t.Minimal.Height))
        End Function

        ''' <summary>
        ''' Both axes must reach the threshold, so one short axis is enough to drop the surface to a
        ''' smaller mode.
        ''' </summary>
        Private Shared Function Fits(sizeDip As SKSize, threshold As SKSize) As Boolean
            Return FitsAxis(sizeDip.Width, threshold.Width) AndAlso FitsAxis(sizeDip.Height, threshold.Height)
        End Function

        Private Shared Function FitsAxis(value As Single, threshold As Single) As Boolean
            ' An unknown axis (NaN, infinite, zero or negative) fits every threshold, so it never
            ' demotes the mode. A 0x50 size is judged by its height alone.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return True
            Return value >= threshold
        End Function

        ''' <summary>
        ''' 0 at or above the Full threshold (or when the axis is unconstrained), 1 at or below the
        ''' Minimal threshold, linear in between.
        ''' </summary>
        Private Shared Function Pressure(value As Single, fullLength As Single, minimalLength As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 0.0F
            ' At or beyond the Full length there is no pressure.
            If value >= fullLength Then Return 0.0F
            ' Also covers thresholds where Minimal has been clamped up to Full. Equal lengths
            ' would otherwise divide by zero, so any value below Full counts as full pressure.
            If value <= minimalLength OrElse fullLength <= minimalLength Then Return 1.0F
            ' Linear between the two lengths. For example, width 230 with Full 340 and Minimal 120
            ' gives (340-230)/(340-120) = 0.5.
            Return Math.Max(0.0F, Math.Min(1.0F, (fullLength - value) / (fullLength - minimalLength)))
        End Function

        Private Shared Function FiniteOrZero(value As Single) As Single
            Return DRAVOLIOLayoutSafeNumber.NonNegative(value)
        End Function

    End Class

End Namespace
