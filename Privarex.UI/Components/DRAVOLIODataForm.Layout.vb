' Turns a responsive layout profile into fixed pixel sizes and visibility flags for a data form.
' Create reads the profile's mode and available width to decide which header, summary and helper
' parts show and whether label and value stack. It then multiplies base sizes by the DPI scale
' combined with the profile's chrome, gap or content scale and passes them to the private
' constructor. The constructor clamps every size so that no negative, NaN or infinite value is
' stored. A null profile is replaced in both places by one resolved from an empty size against the
' shared Thresholds.
Option Strict On
Option Explicit On

Imports Privarex.UI.Layout

Namespace Components

    Friend NotInheritable Class DRAVOLIODataFormLayoutPlan
        ''' <summary>
        ''' Breakpoints handed to the resolver only when no profile is supplied; Create and the
        ''' constructor both use them, so their fallback profiles are built from the same inputs.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            720.0F,
            320.0F,
            520.0F,
            250.0F,
            340.0F,
            190.0F,
            230.0F,
            120.0F)

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property PaddingHorizontalPx As Single
        Friend ReadOnly Property PaddingVerticalPx As Single
        Friend ReadOnly Property RadiusPx As Single
        Friend ReadOnly Property HeaderTitleHeightPx As Single
        Friend ReadOnly Property HeaderDescriptionHeightPx As Single
        Friend ReadOnly Property HeaderGapPx As Single
        Friend ReadOnly Property HeaderBottomGapPx As Single
        Friend ReadOnly Property SummaryHeightPx As Single
        Friend ReadOnly Property SummaryGapPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property RowRadiusPx As Single
        Friend ReadOnly Property RowPaddingHorizontalPx As Single
        Friend ReadOnly Property RowPaddingVerticalPx As Single
        Friend ReadOnly Property LabelColumnWidthPx As Single
        Friend ReadOnly Property HelperHeightPx As Single
        Friend ReadOnly Property ShowDescription As Boolean
        Friend ReadOnly Property ShowSummary As Boolean
        Friend ReadOnly Property ShowHelperText As Boolean
        Friend ReadOnly Property StackLabelAndValue As Boolean

        ''' <summary>
        ''' Every size passes through PositiveOrZero except two: Dpi defaults to 1 when the scale is
        ''' non-positive and is then floored at 0.64, and row height is floored at 24. For example,
        ''' a DpiScale of 0 gives Dpi 1.0, while 0.5 gives 0.64.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingHorizontalPx As Single,
                        paddingVerticalPx As Single,
                        radiusPx As Single,
                        headerTitleHeightPx As Single,
                        headerDescriptionHeightPx As Single,
                        headerGapPx As Single,
                        headerBottomGapPx As Single,
                        summaryHeightPx As Single,
                        summaryGapPx As Single,
                        rowHeightPx As Single,
                        rowGapPx As Single,
                        rowRadiusPx As Single,
                        rowPaddingHorizontalPx As Single,
                        rowPaddingVerticalPx As Single,
                        labelColumnWidthPx As Single,
                        helperHeightPx As Single,
                        showDescription As Boolean,
                        showSummary As Boolean,
                        showHelperText As Boolean,
                        stackLabelAndValue As Boolean)
            ' Same fallback as in Create, so the stored profile and Mode are never null.
            Dim safeProfile = If(profile,
                                 DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                                     DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                     SkiaSharp.SKSize.Empty,
                                     DRAVOLIOSize.Default,
                                     Thresholds))
            Me._ResponsiveProfile = safeProfile
            Me._Mode = safeProfile.Mode
            Me._Dpi = Math.Max(0.64F, PositiveOrDefault(safeProfile.DpiScale, 1.0F))
            Me._PaddingHorizontalPx = PositiveOrZero(paddingHorizontalPx)
            Me._PaddingVerticalPx = PositiveOrZero(paddingVerticalPx)
            Me._RadiusPx = PositiveOrZero(radiusPx)
            Me._HeaderTitleHeightPx = PositiveOrZero(headerTitleHeightPx)
            Me._HeaderDescriptionHeightPx = PositiveOrZero(headerDescriptionHeightPx)
            Me._HeaderGapPx = PositiveOrZero(headerGapPx)
            Me._HeaderBottomGapPx = PositiveOrZero(headerBottomGapPx)
            Me._SummaryHeightPx = PositiveOrZero(summaryHeightPx)
            Me._SummaryGapPx = PositiveOrZero(summaryGapPx)
            ' A NaN or zero row height becomes 24, and 20 is raised to 24, so a row always keeps a
            ' minimum height.
            Me._RowHeightPx = Math.Max(24.0F, PositiveOrDefault(rowHeightPx, 24.0F))
            Me._RowGapPx = PositiveOrZero(rowGapPx)
            Me._RowRadiusPx = PositiveOrZero(rowRadiusPx)
            Me._RowPaddingHorizontalPx = PositiveOrZero(rowPaddingHorizontalPx)
            Me._RowPaddingVerticalPx = PositiveOrZero(rowPaddingVerticalPx)
            Me._LabelColumnWidthPx = PositiveOrZero(labelColumnWidthPx)
            Me._HelperHeightPx = PositiveOrZero(helperHeightPx)
            Me._ShowDescription = showDescription
            Me._ShowSummary = showSummary
            Me._ShowHelperText = showHelperText
            Me._StackLabelAndValue = stackLabelAndValue
        End Sub

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile,
                                      compactOverride As Boolean) As DRAVOLIODataFormLayoutPlan
            Dim safeProfile = If(profile,
                                 DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                                     DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                     SkiaSharp.SKSize.Empty,
                                     DRAVOLIOSize.Default,
                                     Thresholds))
            ' Unlike the constructor, this does not replace a non-positive DpiScale with 1; it
            ' only floors it. Each derived scale is also floored at 0.64. For example, with dpi
            ' 1.0 and ContentScale 0.5, contentScale is 0.64, so a 48 row becomes 30.72 rather
            ' than 24.
            Dim dpi = Math.Max(0.64F, safeProfile.DpiScale)
            Dim chromeScale = Math.Max(0.64F, dpi * safeProfile.ChromeScale)
            Dim gapScale = Math.Max(0.64F, dpi * safeProfile.GapScale)
            Dim contentScale = Math.Max(0.64F, dpi * safeProfile.ContentScale)
            ' A form counts as tight in Compact, Minimal or Collapsed mode, or whenever the
            ' available width is below 420 DIP, even in Full mode. Tightness drives both the
            ' stacked layout and the taller rows.
            Dim isTightForm = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact OrElse
                              safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Minimal OrElse
                              safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed OrElse
                              safeProfile.AvailableSizeDip.Width < 420.0F
            ' Description needs Full or Dense mode and no compactOverride. Summary ignores
            ' compactOverride and hides only in Minimal or Collapsed. Helper text applies both
            ' conditions.
            Dim showDescription = Not compactOverride AndAlso
                                  (safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                   safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense)
            Dim showSummary = safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                              safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showHelperText = Not compactOverride AndAlso
                                 safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                                 safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            ' The base row height is 48 only in Full mode without compactOverride, otherwise 40. A
            ' tight form is raised to at least 58 before scaling. For example, Compact mode with
            ' contentScale 1.0 gives 40, raised to 58, which is 58 px.
            Dim defaultRowHeight = If(compactOverride OrElse safeProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Full, 40.0F, 48.0F)
            If isTightForm Then
                defaultRowHeight = Math.Max(defaultRowHeight, 58.0F)
            End If

            ' Hidden parts receive 0 for their height, and for the summary also its gap, so adding
            ' up the header and summary sizes already accounts for what is shown.
            Return New DRAVOLIODataFormLayoutPlan(
                safeProfile,
                paddingHorizontalPx:=18.0F * gapScale,
                paddingVerticalPx:=16.0F * gapScale,
                radiusPx:=16.0F * chromeScale,
                headerTitleHeightPx:=26.0F * chromeScale,
                headerDescriptionHeightPx:=If(showDescription, 20.0F * contentScale, 0.0F),
                headerGapPx:=5.0F * gapScale,
                headerBottomGapPx:=14.0F * gapScale,
                summaryHeightPx:=If(showSummary, 16.0F * contentScale, 0.0F),
                summaryGapPx:=If(showSummary, 6.0F * gapScale, 0.0F),
                rowHeightPx:=defaultRowHeight * contentScale,
                rowGapPx:=8.0F * gapScale,
                rowRadiusPx:=12.0F * chromeScale,
                rowPaddingHorizontalPx:=12.0F * gapScale,
                rowPaddingVerticalPx:=7.0F * gapScale,
                labelColumnWidthPx:=190.0F * contentScale,
                helperHeightPx:=If(showHelperText, 17.0F * contentScale, 0.0F),
                showDescription:=showDescription,
                showSummary:=showSummary,
                showHelperText:=showHelperText,
                stackLabelAndValue:=isTightForm)
        End Function

        ''' <summary>
        ''' Zero counts as invalid here, so it yields the fallback, as do negatives, NaN and
        ''' infinities.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return fallback
            End If
            Return value
        End Function

        ''' <summary>
        ''' Unlike PositiveOrDefault, a zero passes through unchanged. Only negatives, NaN and
        ''' infinities collapse to 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If
            Return value
        End Function

    End Class

End Namespace
