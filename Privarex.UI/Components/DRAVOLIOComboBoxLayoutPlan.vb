' Turns a responsive layout profile into the pixel measurements a combo box dropdown uses: a DPI
' scale, a clamped metric scale and the DPI derived from it, the gap under the control, and popup
' height bounds. The theme-based Create resolves a profile against the shared thresholds and
' passes it to the profile-based Create. That overload picks design-unit heights for the layout
' mode, converts them to pixels through the profile, and hands everything to the private
' constructor, which sanitizes the values. Instances do not change after construction.
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports SkiaSharp

Namespace Components
Friend NotInheritable Class DRAVOLIOComboBoxLayoutPlan

    ''' <summary>
    ''' Both Create paths resolve their profile against these eight values, so the theme-resolved
    ''' profile and the fallback profile use the same breakpoints.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
        New DRAVOLIOResponsiveLayoutThresholds(
            260.0F,
            42.0F,
            200.0F,
            34.0F,
            140.0F,
            26.0F,
            84.0F,
            18.0F)

    Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Private _Dpi As Single
    Private _MetricScale As Single
    Private _MetricDpi As Single
    Private _DropGapPx As Single
    Private _PopupMaxHeightPx As Single
    Private _PopupMinHeightPx As Single
    Private _CollapsePopup As Boolean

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

    Friend ReadOnly Property MetricScale As Single
        Get
            Return _MetricScale
        End Get
    End Property

    Friend ReadOnly Property MetricDpi As Single
        Get
            Return _MetricDpi
        End Get
    End Property

    Friend ReadOnly Property DropGapPx As Single
        Get
            Return _DropGapPx
        End Get
    End Property

    Friend ReadOnly Property PopupMaxHeightPx As Single
        Get
            Return _PopupMaxHeightPx
        End Get
    End Property

    Friend ReadOnly Property PopupMinHeightPx As Single
        Get
            Return _PopupMinHeightPx
        End Get
    End Property

    Friend ReadOnly Property CollapsePopup As Boolean
        Get
            Return _CollapsePopup
        End Get
    End Property

    ''' <summary>
    ''' Inputs are sanitized rather than trusted. A non-finite or non-positive DPI or metric scale
    ''' becomes 1, a negative gap becomes 0, and both popup heights are kept at one pixel or more.
    ''' </summary>
    Private Sub New(
        profile As DRAVOLIOResponsiveLayoutProfile,
        dpi As Single,
        metricScale As Single,
        dropGapPx As Single,
        popupMaxHeightPx As Single,
        popupMinHeightPx As Single,
        collapsePopup As Boolean)

        Dim safeDpi As Single = SanitizeScale(dpi, 1.0F)
        Dim safeMetricScale As Single = SanitizeScale(metricScale, 1.0F)

        _ResponsiveProfile = profile
        _Dpi = safeDpi
        ' This repeats ResolveMetricScale's 0.68 to 1.22 clamp so the constructor keeps the range
        ' by itself. MetricDpi uses the clamped value: a DPI of 2 with a scale of 0.5 gives 0.68
        ' and a MetricDpi of 1.36.
        _MetricScale = Math.Min(1.22F, Math.Max(0.68F, safeMetricScale))
        _MetricDpi = safeDpi * Me.MetricScale
        _DropGapPx = Math.Max(0.0F, dropGapPx)
        _PopupMaxHeightPx = Math.Max(1.0F, popupMaxHeightPx)
        ' This reads the stored maximum, so it must come after the line above. For example, a
        ' minimum of 80 px with a maximum of 60 px is lowered to 60.
        _PopupMinHeightPx = Math.Max(1.0F, Math.Min(popupMinHeightPx, Me.PopupMaxHeightPx))
        _CollapsePopup = collapsePopup

    End Sub

    Friend Shared Function Create(
        ctx As DRAVOLIOThemeContext,
        availableBoundsPx As SKRect,
        sizeIntent As DRAVOLIOSize) As DRAVOLIOComboBoxLayoutPlan

        Return Create(
            DRAVOLIOResponsiveLayoutResolver.FromTheme(
                ctx,
                availableBoundsPx,
                sizeIntent,
                Thresholds))

    End Function

    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOComboBoxLayoutPlan

        ' A null profile is replaced by one resolved from an empty context, an empty size and the
        ' default size intent, using the same thresholds.
        Dim layoutProfile As DRAVOLIOResponsiveLayoutProfile =
            If(profile,
               DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                   DRAVOLIOSizeLayoutIntegrationContext.Empty,
                   SKSize.Empty,
                   DRAVOLIOSize.Default,
                   Thresholds))

        Dim dpiScale As Single = layoutProfile.DpiScale
        Dim metricScale As Single = ResolveMetricScale(layoutProfile)
        Dim popupMaxHeightDip As Single = ResolvePopupMaxHeightDip(layoutProfile)
        Dim popupMinHeightDip As Single = ResolvePopupMinHeightDip(layoutProfile)

        ' Only Collapsed mode sets CollapsePopup. The 6-unit drop gap goes through the gap
        ' conversion, while both popup heights use the content conversion.
        Return New DRAVOLIOComboBoxLayoutPlan(
            layoutProfile,
            dpiScale,
            metricScale,
            layoutProfile.GapDipToPx(6.0F),
            layoutProfile.ContentDipToPx(popupMaxHeightDip),
            layoutProfile.ContentDipToPx(popupMinHeightDip),
            layoutProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed)

    End Function

    ''' <summary>
    ''' Takes the smaller of the chrome and content scales, caps Collapsed mode at 0.72, then clamps
    ''' to 0.68..1.22. For example, chrome 1.1 with content 0.9 gives 0.9, or 0.72 when Collapsed.
    ''' </summary>
    Private Shared Function ResolveMetricScale(profile As DRAVOLIOResponsiveLayoutProfile) As Single
        If profile Is Nothing Then Return 1.0F

        Dim scale As Single = Math.Min(
            profile.ChromeScale,
            profile.ContentScale)
        If profile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            scale = Math.Min(scale, 0.72F)
        End If

        Return Math.Min(1.22F, Math.Max(0.68F, scale))

    End Function

    ''' <summary>
    ''' The maximum shrinks as the mode gets denser: 260, 224, 176 and then 124. Any mode not
    ''' listed, Collapsed included, falls to Case Else and gets 76. The Min against 260 keeps every
    ''' value at or below the Full height.
    ''' </summary>
    Private Shared Function ResolvePopupMaxHeightDip(profile As DRAVOLIOResponsiveLayoutProfile) As Single
        If profile Is Nothing Then Return 260.0F

        Select Case profile.Mode
            Case DRAVOLIOResponsiveLayoutMode.Full
                Return 260.0F
            Case DRAVOLIOResponsiveLayoutMode.Dense
                Return Math.Min(224.0F, 260.0F)
            Case DRAVOLIOResponsiveLayoutMode.Compact
                Return Math.Min(176.0F, 260.0F)
            Case DRAVOLIOResponsiveLayoutMode.Minimal
                Return Math.Min(124.0F, 260.0F)
            Case Else
                Return Math.Min(76.0F, 260.0F)
        End Select

    End Function

    ''' <summary>
    ''' In design units, each mode's minimum stays below its maximum: 42 against 76 for Collapsed,
    ''' 56 against 124 for Minimal, and 80 against 176 or more for the rest.
    ''' </summary>
    Private Shared Function ResolvePopupMinHeightDip(profile As DRAVOLIOResponsiveLayoutProfile) As Single
        If profile Is Nothing Then Return 80.0F
        If profile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
            Return Math.Min(42.0F, 80.0F)
        End If

        If profile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal Then
            Return Math.Min(56.0F, 80.0F)
        End If

        Return 80.0F

    End Function

    ''' <summary>
    ''' NaN, either infinity, zero and negative values return the fallback. Any other positive value
    ''' passes through unchanged, with no upper bound.
    ''' </summary>
    Private Shared Function SanitizeScale(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return fallback
        End If

        Return value

    End Function

End Class
End Namespace
