' Works out the drop-down menu's DPI scale and a smaller metric scale from a responsive layout
' profile. Create resolves that profile from the theme, viewport and size intent. The constructor
' then clamps the profile's chrome, content and gap scales, caps them lower in Collapsed mode, and
' multiplies DpiScale by the smallest of them.
Imports SkiaSharp
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming

Namespace Components.DropDownMenu

    Friend NotInheritable Class DropDownMenuLayoutPlan

        ''' <summary>
        ''' Used by Create and by the constructor's fallback, so both resolve against the same
        ''' breakpoints.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            260.0F,
            260.0F,
            180.0F,
            190.0F,
            132.0F,
            124.0F,
            92.0F,
            64.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property IsCollapsed As Boolean

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A Nothing profile falls back to a resolution from an empty context and size with the
            ' default size intent.
            Dim source As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
            Dim chromeScale As Single = ClampScale(source.ChromeScale, 0.64F, 1.22F)
            Dim contentScale As Single = ClampScale(source.ContentScale, 0.64F, 1.22F)
            Dim gapScale As Single = ClampScale(source.GapScale, 0.56F, 1.18F)
            ' The caps apply after clamping, so in Collapsed mode a gap scale of 1.0 becomes 0.6.
            If source.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.68F)
                contentScale = Math.Min(contentScale, 0.72F)
                gapScale = Math.Min(gapScale, 0.6F)
            End If

            Me._ResponsiveProfile = source
            Me._Dpi = source.DpiScale
            ' With DpiScale 1.5 and chrome 1.0, content 0.9 and gap 0.8, MetricDpi is 1.5 × 0.8 =
            ' 1.2.
            Me._MetricDpi = source.DpiScale * Math.Min(chromeScale, Math.Min(contentScale, gapScale))
            Me._IsCollapsed = source.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        Friend Shared Function Create(ctx As DRAVOLIOThemeContext, viewportBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DropDownMenuLayoutPlan
            Return New DropDownMenuLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, viewportBoundsPx, sizeIntent, Thresholds))
        End Function

        Private Shared Function ClampScale(value As Single, minimum As Single, maximum As Single) As Single
            ' Zero, negative, NaN or infinite scales become 1.0 instead of being clamped into
            ' range.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Min(maximum, Math.Max(minimum, value))
        End Function

    End Class

End Namespace
