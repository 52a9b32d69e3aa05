' Turns a responsive layout profile into a fixed set of pixel metrics and visibility flags for a
' command palette, then uses them to split a bounding rectangle into stacked header, search and
' results areas. The theme-based Create resolves a profile from the theme context, available
' bounds and size intent using the shared Thresholds, then hands it to the profile-based Create.
' That method clamps the profile's scale factors, tightens them in Collapsed mode, picks which row
' parts to show from the mode, and passes everything to the private constructor. The constructor
' clamps each metric to a floor before storing it, and the instance is read-only afterwards. The
' Resolve* methods read only these stored values and the bounds they are given.
Option Explicit On
Option Strict On
Option Infer Off

Imports Privarex.UI.Host
Imports Privarex.UI.Layout
Imports Privarex.UI.Theming
Imports Privarex.UI.Rendering
Imports Privarex.UI.Diagnostics
Imports SkiaSharp
Namespace Controls

    Friend NotInheritable Class DRAVOLIOCommandPaletteLayoutPlan

        ''' <summary>
        ''' One shared threshold set, passed to the resolver both by the theme-based Create and by
        ''' CreateFallbackProfile, so a plan built from a missing profile is resolved against the
        ''' same values as a normal one.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            520.0!,
            420.0!,
            420.0!,
            320.0!,
            300.0!,
            220.0!,
            190.0!,
            126.0!)

        Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        ''' <summary>
        ''' _Dpi is the raw DpiScale of the profile, while _MetricDpi also folds in the profile's
        ''' ContentScale, clamped to 0.64 to 1.28.
        ''' </summary>
        Private _Dpi As Single
        Private _MetricDpi As Single
        Private _PaddingPx As Single
        Private _HeaderHeightPx As Single
        Private _HeaderSearchGapPx As Single
        Private _SearchHeightPx As Single
        Private _SearchResultsGapPx As Single
        Private _RowHeightPx As Single
        Private _RowGapPx As Single
        Private _RowPaddingHorizontalPx As Single
        Private _RowPaddingVerticalPx As Single
        Private _CategoryWidthPx As Single
        Private _ShortcutWidthPx As Single
        Private _CornerRadiusPx As Single
        Private _SearchRadiusPx As Single
        Private _RowRadiusPx As Single
        Private _StrokePx As Single
        Private _FocusStrokePx As Single
        ''' <summary>
        ''' The Show* flags are decided once in Create from the profile's Mode and are only stored
        ''' here.
        ''' </summary>
        Private _ShowHeader As Boolean
        Private _ShowMetadata As Boolean
        Private _ShowCategory As Boolean
        Private _ShowShortcut As Boolean
        Private _ShowDescription As Boolean
        Private _IsCollapsed As Boolean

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

        Friend ReadOnly Property PaddingPx As Single
            Get
                Return _PaddingPx
            End Get
        End Property

        Friend ReadOnly Property HeaderHeightPx As Single
            Get
                Return _HeaderHeightPx
            End Get
        End Property

        Friend ReadOnly Property HeaderSearchGapPx As Single
            Get
                Return _HeaderSearchGapPx
            End Get
        End Property

        Friend ReadOnly Property SearchHeightPx As Single
            Get
                Return _SearchHeightPx
            End Get
        End Property

        Friend ReadOnly Property SearchResultsGapPx As Single
            Get
                Return _SearchResultsGapPx
            End Get
        End Property

        Friend ReadOnly Property RowHeightPx As Single
            Get
                Return _RowHeightPx
            End Get
        End Property

        Friend ReadOnly Property RowGapPx As Single
            Get
                Return _RowGapPx
            End Get
        End Property

        Friend ReadOnly Property RowPaddingHorizontalPx As Single
            Get
                Return _RowPaddingHorizontalPx
            End Get
        End Property

        Friend ReadOnly Property RowPaddingVerticalPx As Single
            Get
                Return _RowPaddingVerticalPx
            End Get
        End Property

        Friend ReadOnly Property CategoryWidthPx As Single
            Get
                Return _CategoryWidthPx
            End Get
        End Property

        Friend ReadOnly Property ShortcutWidthPx As Single
            Get
                Return _ShortcutWidthPx
            End Get
        End Property

        Friend ReadOnly Property CornerRadiusPx As Single
            Get
                Return _CornerRadiusPx
            End Get
        End Property

        Friend ReadOnly Property SearchRadiusPx As Single
            Get
                Return _SearchRadiusPx
            End Get
        End Property

        Friend ReadOnly Property RowRadiusPx As Single
            Get
                Return _RowRadiusPx
            End Get
        End Property

        Friend ReadOnly Property StrokePx As Single
            Get
                Return _StrokePx
            End Get
        End Property

        Friend ReadOnly Property FocusStrokePx As Single
            Get
                Return _FocusStrokePx
            End Get
        End Property

        Friend ReadOnly Property ShowHeader As Boolean
            Get
                Return _ShowHeader
            End Get
        End Property

        Friend ReadOnly Property ShowMetadata As Boolean
            Get
                Return _ShowMetadata
            End Get
        End Property

        Friend ReadOnly Property ShowCategory As Boolean
            Get
                Return _ShowCategory
            End Get
        End Property

        Friend ReadOnly Property ShowShortcut As Boolean
            Get
                Return _ShowShortcut
            End Get
        End Property

        Friend ReadOnly Property ShowDescription As Boolean
            Get
                Return _ShowDescription
            End Get
        End Property

        Friend ReadOnly Property IsCollapsed As Boolean
            Get
                Return _IsCollapsed
            End Get
        End Property

        Private Sub New(
            profile As DRAVOLIOResponsiveLayoutProfile,
            paddingPx As Single,
            headerHeightPx As Single,
            headerSearchGapPx As Single,
            searchHeightPx As Single,
            searchResultsGapPx As Single,
            rowHeightPx As Single,
            rowGapPx As Single,
            rowPaddingHorizontalPx As Single,
            rowPaddingVerticalPx As Single,
            categoryWidthPx As Single,
            shortcutWidthPx As Single,
            cornerRadiusPx As Single,
            searchRadiusPx As Single,
            rowRadiusPx As Single,
            strokePx As Single,
            focusStrokePx As Single,
            showHeader As Boolean,
            showMetadata As Boolean,
            showCategory As Boolean,
            showShortcut As Boolean,
            showDescription As Boolean)

            ' A Nothing profile is replaced by the fallback profile, so _ResponsiveProfile and
            ' every property read from it are never Nothing.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, CreateFallbackProfile())
            _ResponsiveProfile = resolvedProfile
            _Dpi = resolvedProfile.DpiScale
            ' Example: DpiScale 1.5 with ContentScale 2.0 clamps to 1.28, giving a MetricDpi of
            ' 1.92. A NaN or non-positive ContentScale counts as 1.0, so MetricDpi equals
            ' DpiScale.
            _MetricDpi = resolvedProfile.DpiScale * ClampScale(resolvedProfile.ContentScale, 0.64!, 1.28!)
            ' Spacing values are floored at 0 and drawn sizes (search height, row height, radii,
            ' stroke) at 1, so a tiny scale never produces a negative or zero-sized part.
            _PaddingPx = Math.Max(0.0!, paddingPx)
            _HeaderHeightPx = Math.Max(0.0!, headerHeightPx)
            _HeaderSearchGapPx = Math.Max(0.0!, headerSearchGapPx)
            _SearchHeightPx = Math.Max(1.0!, searchHeightPx)
            _SearchResultsGapPx = Math.Max(0.0!, searchResultsGapPx)
            _RowHeightPx = Math.Max(1.0!, rowHeightPx)
            _RowGapPx = Math.Max(0.0!, rowGapPx)
            _RowPaddingHorizontalPx = Math.Max(0.0!, rowPaddingHorizontalPx)
            _RowPaddingVerticalPx = Math.Max(0.0!, rowPaddingVerticalPx)
            _CategoryWidthPx = Math.Max(0.0!, categoryWidthPx)
            _ShortcutWidthPx = Math.Max(0.0!, shortcutWidthPx)
            _CornerRadiusPx = Math.Max(1.0!, cornerRadiusPx)
            _SearchRadiusPx = Math.Max(1.0!, searchRadiusPx)
            _RowRadiusPx = Math.Max(1.0!, rowRadiusPx)
            _StrokePx = Math.Max(1.0!, strokePx)
            ' This reads StrokePx, which was set on the line above, so the focus stroke is never
            ' thinner than the normal stroke and is always at least 1.
            _FocusStrokePx = Math.Max(StrokePx, focusStrokePx)
            _ShowHeader = showHeader
            _ShowMetadata = showMetadata
            _ShowCategory = showCategory
            _ShowShortcut = showShortcut
            _ShowDescription = showDescription
            ' IsCollapsed comes from the resolved profile, not from the show flags, so it stays
            ' true in Collapsed mode even though ShowHeader is also what hides the header.
            _IsCollapsed = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        ''' <summary>
        ''' Entry point from a themed control: it resolves the profile from the live theme context
        ''' and the space on offer, then builds through the profile-based overload.
        ''' </summary>
        Friend Shared Function Create(ctx As DRAVOLIOThemeContext,
                                      availableBoundsPx As SKRect,
                                      sizeIntent As DRAVOLIOSize) As DRAVOLIOCommandPaletteLayoutPlan
            Dim profile As DRAVOLIOResponsiveLayoutProfile =
                DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds)
            Return Create(profile)
        End Function

        ''' <summary>
        ''' Repeats the Nothing check so that the scale clamps and mode checks below always work on
        ''' a real profile.
        ''' </summary>
        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOCommandPaletteLayoutPlan
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, CreateFallbackProfile())
            Dim chromeScale As Single = ClampScale(resolvedProfile.ChromeScale, 0.62!, 1.28!)
            Dim gapScale As Single = ClampScale(resolvedProfile.GapScale, 0.52!, 1.24!)
            ' ContentScale is clamped to 0.62 to 1.3 here, which is a different range from the one
            ' the constructor uses for MetricDpi.
            Dim contentScale As Single = ClampScale(resolvedProfile.ContentScale, 0.62!, 1.3!)

            ' Collapsed mode caps each scale at a lower ceiling, but never raises it. For example,
            ' a contentScale of 1.1 drops to 0.72, while 0.65 stays at 0.65.
            If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.66!)
                gapScale = Math.Min(gapScale, 0.56!)
                contentScale = Math.Min(contentScale, 0.72!)
            End If

            ' Only Collapsed hides the header. Its height and its gap to the search box are then
            ' passed as 0, which moves the search box up to the top padding.
            Dim showHeader As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            ' These comparisons depend on the declared order of DRAVOLIOResponsiveLayoutMode. Metadata
            ' and shortcut show for modes at or below Compact, and category and description for
            ' modes at or below Regular. Reordering the enum changes what is visible.
            Dim compactVisible As Boolean = resolvedProfile.Mode <= DRAVOLIOResponsiveLayoutMode.Compact
            ' regularVisible and showDescription compare against Full. Category and description
            ' therefore show for every mode declared at or before Full, while metadata and
            ' shortcut use the Compact bound.
            Dim regularVisible As Boolean = resolvedProfile.Mode <= DRAVOLIOResponsiveLayoutMode.Full
            Dim showShortcut As Boolean = resolvedProfile.Mode <= DRAVOLIOResponsiveLayoutMode.Compact
            Dim showDescription As Boolean = resolvedProfile.Mode <= DRAVOLIOResponsiveLayoutMode.Full

            ' Most metrics go through the profile's Chrome, Gap or Content DipToPx conversions.
            ' The category and shortcut column widths are instead computed here from DpiScale
            ' times the clamped contentScale. Example: at DpiScale 1.25 and contentScale 0.8, the
            ' category is 112 px and the shortcut 76 px.
            Return New DRAVOLIOCommandPaletteLayoutPlan(
                profile:=resolvedProfile,
                paddingPx:=resolvedProfile.ChromeDipToPx(16.0!),
                headerHeightPx:=If(showHeader, resolvedProfile.ChromeDipToPx(28.0!), 0.0!),
                headerSearchGapPx:=If(showHeader, resolvedProfile.GapDipToPx(10.0!), 0.0!),
                searchHeightPx:=resolvedProfile.ChromeDipToPx(44.0!),
                searchResultsGapPx:=resolvedProfile.GapDipToPx(12.0!),
                rowHeightPx:=resolvedProfile.ContentDipToPx(56.0!),
                rowGapPx:=resolvedProfile.GapDipToPx(6.0!),
                rowPaddingHorizontalPx:=resolvedProfile.GapDipToPx(14.0!),
                rowPaddingVerticalPx:=resolvedProfile.GapDipToPx(8.0!),
                categoryWidthPx:=112.0! * resolvedProfile.DpiScale * contentScale,
                shortcutWidthPx:=76.0! * resolvedProfile.DpiScale * contentScale,
                cornerRadiusPx:=resolvedProfile.ChromeDipToPx(18.0!),
                searchRadiusPx:=resolvedProfile.ChromeDipToPx(12.0!),
                rowRadiusPx:=resolvedProfile.ChromeDipToPx(12.0!),
                strokePx:=resolvedProfile.ChromeDipToPx(1.0!),
                focusStrokePx:=resolvedProfile.ChromeDipToPx(2.0!),
                showHeader:=showHeader,
                showMetadata:=compactVisible,
                showCategory:=regularVisible,
                showShortcut:=showShortcut,
                showDescription:=showDescription)
        End Function

        Friend Function ResolveHeaderRect(bounds As SKRect) As SKRect
            ' A hidden header returns SKRect.Empty instead of a zero-height strip, so callers can
            ' test for emptiness.
            If Not ShowHeader Then Return SKRect.Empty

            Return New SKRect(
                bounds.Left + PaddingPx,
                bounds.Top + PaddingPx,
                bounds.Right - PaddingPx,
                bounds.Top + PaddingPx + HeaderHeightPx)
        End Function

        Friend Function ResolveSearchRect(bounds As SKRect) As SKRect
            ' The search box sits below the padding, header and header gap. Those last two are 0
            ' when the header is hidden, so this method needs no ShowHeader check of its own.
            Dim top As Single = bounds.Top + PaddingPx + HeaderHeightPx + HeaderSearchGapPx
            Return New SKRect(
                bounds.Left + PaddingPx,
                top,
                bounds.Right - PaddingPx,
                top + SearchHeightPx)
        End Function

        Friend Function ResolveResultsRect(bounds As SKRect) As SKRect
            ' The results area starts at the search box's bottom plus SearchResultsGapPx and runs
            ' down to the bottom padding. Example: with bounds 0 to 400 tall, padding 16, header
            ' 28, gap 10, search 44 and results gap 12, the search box spans 54 to 98 and the
            ' results span 110 to 384. Nothing clamps the result, so short bounds can give a
            ' Bottom above the Top.
            Dim searchRect As SKRect = ResolveSearchRect(bounds)
            Return New SKRect(
                bounds.Left + PaddingPx,
                searchRect.Bottom + SearchResultsGapPx,
                bounds.Right - PaddingPx,
                bounds.Bottom - PaddingPx)
        End Function

        ''' <summary>
        ''' Builds a profile from an empty integration context, an empty logical size and the
        ''' default size intent. Both the constructor and Create use it in place of a Nothing
        ''' profile.
        ''' </summary>
        Private Shared Function CreateFallbackProfile() As DRAVOLIOResponsiveLayoutProfile
            Return DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds)
        End Function

        Private Shared Function ClampScale(value As Single,
                                           minimum As Single,
                                           maximum As Single) As Single
            ' Any invalid or non-positive scale becomes 1.0, not the minimum. With a range of 0.62
            ' to 1.28, an input of 0 gives 1.0, 0.5 gives 0.62, and 2.0 gives 1.28.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0! Then Return 1.0!
            Return Math.Min(maximum, Math.Max(minimum, value))
        End Function

    End Class

End Namespace
