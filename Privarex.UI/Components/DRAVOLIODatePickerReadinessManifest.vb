Namespace Components
    ''' <summary>
    ''' Immutable record of capability flags for the date picker; instances are built only through
    ''' the private constructor, which the shown code calls from CreateCurrent, so every flag is
    ''' fixed once created.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODatePickerReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIODatePickerReadinessStatus
        Friend ReadOnly Property ControlName As String
        Friend ReadOnly Property HasOfficialFloatPopup As Boolean
        Friend ReadOnly Property HasFriendCalendarContent As Boolean
        Friend ReadOnly Property HasCultureDisplayAndParse As Boolean
        Friend ReadOnly Property HasKeyboardDateTraversal As Boolean
        Friend ReadOnly Property HasRangeClampPolicy As Boolean
        Friend ReadOnly Property HasMonthYearSelector As Boolean
        Friend ReadOnly Property HasTwoHundredYearWindowPolicy As Boolean
        Friend ReadOnly Property HasNoParallelCalendarOrNativeWrapper As Boolean

        ''' <summary>
        ''' Readiness is a strict conjunction: the status must be Ready and every capability flag
        ''' must be True, so a single False flag reports not ready even when Status says Ready.
        ''' ControlName plays no part in the result.
        ''' </summary>
        Friend ReadOnly Property IsReady As Boolean
            Get
                Return Status = DRAVOLIODatePickerReadinessStatus.Ready AndAlso
                       HasOfficialFloatPopup AndAlso
                       HasFriendCalendarContent AndAlso
                       HasCultureDisplayAndParse AndAlso
                       HasKeyboardDateTraversal AndAlso
                       HasRangeClampPolicy AndAlso
                       HasMonthYearSelector AndAlso
                       HasTwoHundredYearWindowPolicy AndAlso
                       HasNoParallelCalendarOrNativeWrapper
            End Get
        End Property

        Private Sub New(status As DRAVOLIODatePickerReadinessStatus, controlName As String,
                        hasOfficialFloatPopup As Boolean, hasFriendCalendarContent As Boolean,
                        hasCultureDisplayAndParse As Boolean, hasKeyboardDateTraversal As Boolean,
                        hasRangeClampPolicy As Boolean, hasMonthYearSelector As Boolean,
                        hasTwoHundredYearWindowPolicy As Boolean,
                        hasNoParallelCalendarOrNativeWrapper As Boolean)
            Me.Status = status
            ' A Nothing control name is stored as an empty string, so readers of ControlName never
            ' receive Nothing.
            Me.ControlName = If(controlName, String.Empty)
            Me.HasOfficialFloatPopup = hasOfficialFloatPopup
            Me.HasFriendCalendarContent = hasFriendCalendarContent
            Me.HasCultureDisplayAndParse = hasCultureDisplayAndParse
            Me.HasKeyboardDateTraversal = hasKeyboardDateTraversal
            Me.HasRangeClampPolicy = hasRangeClampPolicy
            Me.HasMonthYearSelector = hasMonthYearSelector
            Me.HasTwoHundredYearWindowPolicy = hasTwoHundredYearWindowPolicy
            Me.HasNoParallelCalendarOrNativeWrapper = hasNoParallelCalendarOrNativeWrapper
        End Sub

        ''' <summary>
        ''' Builds the manifest with status Ready and all eight flags True, so IsReady on the result
        ''' evaluates to True.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIODatePickerReadinessManifest
            Return New DRAVOLIODatePickerReadinessManifest(
                DRAVOLIODatePickerReadinessStatus.Ready,
                "DRAVOLIODatePicker",
                hasOfficialFloatPopup:=True,
                hasFriendCalendarContent:=True,
                hasCultureDisplayAndParse:=True,
                hasKeyboardDateTraversal:=True,
                hasRangeClampPolicy:=True,
                hasMonthYearSelector:=True,
                hasTwoHundredYearWindowPolicy:=True,
                hasNoParallelCalendarOrNativeWrapper:=True)
        End Function
    End Class

    ''' <summary>
    ''' Turns a responsive layout profile into pixel metrics for drawing the calendar popup, scaling
    ''' each base size by the DPI factor and one of three clamped scales, with floors so small sizes
    ''' stay visible.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODatePickerCalendarLayoutPlan
        ''' <summary>
        ''' Shared thresholds passed to both resolver paths, so a theme-based plan and a fallback
        ''' plan use the same breakpoints.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New Privarex.UI.Layout.DRAVOLIOResponsiveLayoutThresholds(292.0F, 326.0F, 260.0F, 284.0F, 220.0F, 226.0F, 172.0F, 156.0F)

        Friend ReadOnly Property ResponsiveProfile As Privarex.UI.Layout.DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property OuterPadPx As Single
        Friend ReadOnly Property InnerPadPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property WeekdayHeightPx As Single
        Friend ReadOnly Property CellGapPx As Single
        Friend ReadOnly Property CellMinHeightPx As Single
        Friend ReadOnly Property NavButtonSizePx As Single
        Friend ReadOnly Property SelectedRadiusPx As Single
        Friend ReadOnly Property RingStrokePx As Single
        Friend ReadOnly Property IconStrokePx As Single
        Friend ReadOnly Property MonthSelectorHeightPx As Single
        Friend ReadOnly Property SelectorLabelHeightPx As Single
        Friend ReadOnly Property ShowWeekdays As Boolean
        Friend ReadOnly Property IsCollapsed As Boolean

        Private Sub New(profile As Privarex.UI.Layout.DRAVOLIOResponsiveLayoutProfile)
            ' A Nothing profile falls back to one resolved from an empty integration context, an
            ' empty size and the default size intent, so the plan can always be built.
            Dim size = If(profile, Privarex.UI.Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                Privarex.UI.Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SkiaSharp.SKSize.Empty,
                Privarex.UI.Layout.DRAVOLIOSize.Default,
                Thresholds))
            ' Each raw scale is bounded to its own range, and invalid values become 1.0 through
            ' ClampScale. For example, a ChromeScale of 1.5 becomes 1.24 and a GapScale of 0.3
            ' becomes 0.54.
            Dim chromeScale = ClampScale(size.ChromeScale, 0.62F, 1.24F)
            Dim gapScale = ClampScale(size.GapScale, 0.54F, 1.18F)
            Dim contentScale = ClampScale(size.ContentScale, 0.62F, 1.22F)
            ' Collapsed mode caps the scales further, but only downward: a contentScale of 1.0
            ' becomes 0.72, while 0.65 stays 0.65.
            If size.Mode = Privarex.UI.Layout.DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.66F)
                gapScale = Math.Min(gapScale, 0.56F)
                contentScale = Math.Min(contentScale, 0.72F)
            End If

            ResponsiveProfile = size
            Dpi = size.DpiScale
            ' Combined factor for content-sized metrics: DpiScale 2.0 with contentScale 0.8 gives
            ' 1.6.
            MetricDpi = size.DpiScale * contentScale
            ' Each metric is base × DpiScale × scale, with a floor. At DpiScale 1.25 and
            ' chromeScale 1.0, OuterPadPx is 15, HeaderHeightPx is 52.5 and NavButtonSizePx is
            ' 37.5.
            OuterPadPx = Math.Max(2.0F, 12.0F * size.DpiScale * chromeScale)
            InnerPadPx = Math.Max(1.0F, 8.0F * size.DpiScale * gapScale)
            HeaderHeightPx = Math.Max(16.0F * size.DpiScale, 42.0F * size.DpiScale * chromeScale)
            WeekdayHeightPx = Math.Max(12.0F * size.DpiScale, 24.0F * size.DpiScale * contentScale)
            CellGapPx = Math.Max(0.0F, 4.0F * size.DpiScale * gapScale)
            CellMinHeightPx = Math.Max(12.0F * size.DpiScale, 30.0F * size.DpiScale * contentScale)
            NavButtonSizePx = Math.Max(16.0F * size.DpiScale, 30.0F * size.DpiScale * chromeScale)
            SelectedRadiusPx = Math.Max(3.0F, 9.0F * size.DpiScale * chromeScale)
            RingStrokePx = Math.Max(1.0F, 1.25F * size.DpiScale * chromeScale)
            IconStrokePx = Math.Max(1.0F, 1.45F * size.DpiScale * chromeScale)
            ' In collapsed mode at DpiScale 1.0 and contentScale 0.72, this gives max(52, 63.36) =
            ' 63.36.
            MonthSelectorHeightPx = Math.Max(52.0F * size.DpiScale, 88.0F * size.DpiScale * contentScale)
            SelectorLabelHeightPx = Math.Max(10.0F * size.DpiScale, 16.0F * size.DpiScale * contentScale)
            ' ShowWeekdays and IsCollapsed are always opposites, because both are read from the
            ' same mode check.
            ShowWeekdays = size.Mode <> Privarex.UI.Layout.DRAVOLIOResponsiveLayoutMode.Collapsed
            IsCollapsed = size.Mode = Privarex.UI.Layout.DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        ''' <summary>
        ''' Resolves the profile from the theme context, the available pixel bounds and the
        ''' requested size intent, using the shared thresholds.
        ''' </summary>
        Friend Shared Function Create(ctx As Privarex.UI.Theming.DRAVOLIOThemeContext,
                                      availableBoundsPx As SkiaSharp.SKRect,
                                      sizeIntent As Privarex.UI.Layout.DRAVOLIOSize) As DRAVOLIODatePickerCalendarLayoutPlan
            Return New DRAVOLIODatePickerCalendarLayoutPlan(
                Privarex.UI.Layout.DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx,
                                                                        sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' Accepts a pre-resolved profile. Nothing is allowed and takes the default fallback in the
        ''' constructor.
        ''' </summary>
        Friend Shared Function Create(profile As Privarex.UI.Layout.DRAVOLIOResponsiveLayoutProfile) As DRAVOLIODatePickerCalendarLayoutPlan
            Return New DRAVOLIODatePickerCalendarLayoutPlan(profile)
        End Function

        ''' <summary>
        ''' Non-finite and non-positive inputs return the neutral 1.0 rather than the minimum, so a
        ''' zero scale does not shrink the layout. For example, -0.3 gives 1.0, 0.4 with a minimum
        ''' of 0.62 gives 0.62, and 0.9 passes through unchanged.
        ''' </summary>
        Private Shared Function ClampScale(value As Single, minimum As Single, maximum As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Min(maximum, Math.Max(minimum, value))
        End Function
    End Class
End Namespace
