' Turns a responsive layout profile into the pixel metrics used to lay out a tooltip: padding,
' screen gap, width limits, minimum text width, line cap and arrow size. Create resolves the
' profile from the theme context, the available bounds and a size intent, using the shared
' Thresholds. The private constructor then derives every metric once, and the instance is
' read-only afterwards. Each length is a base value times the DPI scale times one of three clamped
' scale factors (chrome, gap or content). A collapsed profile lowers those factors further.
Imports Privarex.UI.General
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Controls

    Friend NotInheritable Class DRAVOLIOTooltipLayoutPlan

        ''' <summary>
        ''' Shared by Create and by the constructor's fallback profile, so a plan built without a
        ''' profile uses the same thresholds as one built from a theme.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds = New DRAVOLIOResponsiveLayoutThresholds(
            320.0F,
            96.0F,
            220.0F,
            72.0F,
            150.0F,
            48.0F,
            78.0F,
            24.0F)

        Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private _Dpi As Single
        Private _MetricDpi As Single
        Private _PaddingXPx As Single
        Private _PaddingYPx As Single
        Private _ScreenGapPx As Single
        Private _MinWidthPx As Single
        Private _MaxWidthPx As Single
        Private _MinTextWidthPx As Single
        Private _MaxLines As Integer
        Private _ArrowSizePx As Single

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
            Get
                Return _ResponsiveProfile
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                Return _Dpi
            End Get
        End Property

        Friend ReadOnly Property MetricDpi As Single
            Get
                Return _MetricDpi
            End Get
        End Property

        Friend ReadOnly Property PaddingXPx As Single
            Get
                Return _PaddingXPx
            End Get
        End Property

        Friend ReadOnly Property PaddingYPx As Single
            Get
                Return _PaddingYPx
            End Get
        End Property

        Friend ReadOnly Property ScreenGapPx As Single
            Get
                Return _ScreenGapPx
            End Get
        End Property

        Friend ReadOnly Property MinWidthPx As Single
            Get
                Return _MinWidthPx
            End Get
        End Property

        Friend ReadOnly Property MaxWidthPx As Single
            Get
                Return _MaxWidthPx
            End Get
        End Property

        Friend ReadOnly Property MinTextWidthPx As Single
            Get
                Return _MinTextWidthPx
            End Get
        End Property

        Friend ReadOnly Property MaxLines As Integer
            Get
                Return _MaxLines
            End Get
        End Property

        Friend ReadOnly Property ArrowSizePx As Single
            Get
                Return _ArrowSizePx
            End Get
        End Property

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A Nothing profile is replaced by one resolved from an empty integration context, an
            ' empty size and the default size intent, so the field setup below always has a
            ' profile to read.
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

            ' Each factor is clamped into its own range, and ClampScale turns NaN, infinity or
            ' non-positive input into 1. For example, a ChromeScale of 1.5 becomes 1.22, 0.4
            ' becomes 0.66, and -2 becomes 1.
            Dim chromeScale As Single = ClampScale(safeProfile.ChromeScale, 0.66F, 1.22F)
            Dim gapScale As Single = ClampScale(safeProfile.GapScale, 0.56F, 1.16F)
            Dim contentScale As Single = ClampScale(safeProfile.ContentScale, 0.66F, 1.22F)

            ' Collapsed mode only lowers the upper bounds. A chromeScale of 1.0 drops to 0.72
            ' here, while 0.68 is kept.
            If safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.72F)
                gapScale = Math.Min(gapScale, 0.62F)
                contentScale = Math.Min(contentScale, 0.74F)
            End If

            _ResponsiveProfile = safeProfile
            _Dpi = safeProfile.DpiScale
            ' MetricDpi folds the content scale into the DPI scale, so text metrics shrink with
            ' content while Dpi keeps the raw scale.
            _MetricDpi = safeProfile.DpiScale * contentScale
            ' Padding, minimum width and arrow follow chromeScale, the screen gap follows
            ' gapScale, and the maximum and text widths follow contentScale. At DpiScale 1.5 with
            ' chromeScale 1, the horizontal padding is 10 × 1.5 = 15 px and the vertical padding
            ' is 9 px.
            _PaddingXPx = 10.0F * safeProfile.DpiScale * chromeScale
            _PaddingYPx = 6.0F * safeProfile.DpiScale * chromeScale
            _ScreenGapPx = 8.0F * safeProfile.DpiScale * gapScale
            _MinWidthPx = 46.0F * safeProfile.DpiScale * chromeScale
            _MaxWidthPx = 320.0F * safeProfile.DpiScale * contentScale
            _MinTextWidthPx = 32.0F * safeProfile.DpiScale * contentScale
            ' Line cap is 2 in Collapsed mode, 3 in Minimal mode, and 8 in every other mode.
            _MaxLines = If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed, 2,
                           If(safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal, 3, 8))
            ' The arrow is floored at 4 px before SafeRadius. At DpiScale 1 with the collapsed
            ' chromeScale of 0.72, the raw size is 5.04, which is already above the floor.
            _ArrowSizePx = PixelSnap.SafeRadius(Math.Max(4.0F, 7.0F * safeProfile.DpiScale * chromeScale))
        End Sub

        Friend Shared Function Create(ctx As DRAVOLIOThemeContext,
                              availableBoundsPx As SKRect,
                              sizeIntent As DRAVOLIOSize) As DRAVOLIOTooltipLayoutPlan

            Return New DRAVOLIOTooltipLayoutPlan(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' Invalid or non-positive input falls back to a neutral 1 instead of being clamped.
        ''' Otherwise the value is bounded to the given minimum and maximum.
        ''' </summary>
        Private Shared Function ClampScale(value As Single, minimum As Single, maximum As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Min(maximum, Math.Max(minimum, value))
        End Function

    End Class
End Namespace
